Imports System.ServiceModel
Imports System.Windows.Media
Imports MELRADEXComConfigLib.MELRADEXComConfig
Imports MELRADEXComServiceSetLib.ComServiceSet
Imports MELRADEXComServiceSetLib
Imports MELRADEXComConfigLib
Imports MELRADEXStdBaseLib
Imports SPIWPFLib
Imports System.ComponentModel

Public Class SchedulerServiceItem
    Implements IComparable(Of SchedulerServiceItem), INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(name As String)
        ' The delegate is copied first so that a listener detaching between the check and the
        ' call cannot leave a null invoke.
        Dim handler As PropertyChangedEventHandler = Me.PropertyChangedEvent

        ' Event will be null if there are no listeners
        If handler IsNot Nothing Then
            handler(Me, New PropertyChangedEventArgs(name))
        End If
    End Sub

    ''' <summary>
    ''' Indidates the connection status has changed and should be refreshed in the views
    ''' </summary>
    Public Sub ConnectionStatusChanged()
        ' Raises every property derived from the connection state so that bound views re-read
        ' them.
        OnPropertyChanged(NameOf(StatusMessage))
        OnPropertyChanged(NameOf(StatusIconFill))
        OnPropertyChanged(NameOf(ToolTipMessage))
    End Sub

    ''' <summary>
    ''' Indicates that the connectionstatus has been reported recently
    ''' </summary>
    Public Property ReportedAsConnected As Boolean

    ''' <summary>
    ''' Indicates that the reported connection status is a disrupted connection
    ''' </summary>
    Public Property ReportedAsError As Boolean

    ''' <summary>
    ''' Time stamp of when the service will next attempt to reconnect for scheduler server services
    ''' </summary>
    Public Property NextConnectionAttempt As Date = MELRADEXBase.DBDateZero

#Region "Licensed Property with OnPropertyChanged Setters"
    Public Property Licensed As Boolean
        Get
            Return _Licensed
        End Get
        Set(value As Boolean)
            If value = Me._Licensed Then Return
            Me._Licensed = value

            ' When not running as the client config program, or when the product is the email
            ' or notification server, licensing also sets the configured flag. It writes the
            ' backing field, so no ConfiguredOnServer notification fires; the StatusMessage
            ' and StatusIconFill notifications below cover the display.
            If cMELRADEX.MELRADEXProgramId <> MELRADEXBase.MELRADEXProgramIds.MELRADEXClientConfig OrElse
                ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.ProductId = MELRADEXBase.ProductIds.EMailServer OrElse
                ClientConfigGlobals.ServiceSet.clsMELRADEXComConfig.ProductId = MELRADEXBase.ProductIds.NotificationServer Then
                'will not broadcast status for these services so copy this to the config server setting
                _ConfiguredOnServer = value
            End If

            OnPropertyChanged(NameOf(Licensed))
            OnPropertyChanged(NameOf(StatusMessage))
            OnPropertyChanged(NameOf(StatusIconFill))
        End Set
    End Property

    Private _Licensed As Boolean
#End Region

#Region "ConfiguredOnServer Property with OnPropertyChanged Setters"
    ''' <summary>
    ''' a flag that will return true if no scheduler client is being accessed
    ''' because this flag is not being set by the scheduler client
    ''' </summary>
    ''' <remarks>This property is here for convenience to control other serves by this one</remarks>
    Public Property ConfiguredOnServer As Boolean
        Get
            ' Outside the client config program this is always True, whatever was stored.
            Return _ConfiguredOnServer OrElse cMELRADEX.MELRADEXProgramId <> MELRADEXBase.MELRADEXProgramIds.MELRADEXClientConfig
        End Get
        Set(value As Boolean)
            ' Compares against the stored field, not the getter, so setting False outside
            ' client config still notifies even though the getter keeps returning True.
            If value = Me._ConfiguredOnServer Then Return
            Me._ConfiguredOnServer = value
            OnPropertyChanged(NameOf(ConfiguredOnServer))
            OnPropertyChanged(NameOf(StatusMessage))
            OnPropertyChanged(NameOf(StatusIconFill))
        End Set
    End Property

    Private _ConfiguredOnServer As Boolean
#End Region

#Region "ComService Property"
    Public ReadOnly Property ComService As ComServiceItem
#End Region

#Region "DisplayName Property"
    Public ReadOnly Property DisplayName As String
        Get
            Return _ComService.DisplayName
        End Get
    End Property
#End Region

    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            If value = Me._IsSelected Then Return
            Me._IsSelected = value
            OnPropertyChanged(NameOf(IsSelected))
        End Set
    End Property

    Private _IsSelected As Boolean = False

#Region "JobStartsArePending Property - Not Serialized - with custom Setter to update StatusMessage"

    Public Property JobStartsArePending As Boolean
        Get
            Return _JobStartsArePending
        End Get
        Set(ByVal Value As Boolean)
            If Value = Me._JobStartsArePending Then Return
            Me._JobStartsArePending = Value

            ' Only StatusMessage is notified, because it is the only derived text that reads
            ' this flag; no notification is raised under this property's own name.
            OnPropertyChanged(NameOf(StatusMessage))
        End Set
    End Property

    Private _JobStartsArePending As Boolean
#End Region
    Public ReadOnly Property StatusMessage As String
        Get
            Dim message As String = ""

            ' The flag tests are ordered and the first set flag picks the prefix. If no flag
            ' is set and the item was not auto-discovered, the prefix stays empty.
            If ComService.ComputerConfig.ServiceConfigsFlags And (ComputerService.IsService) Then
                message &= MELRADEX_Msg(6720) '"Service "
            ElseIf ComService.ComputerConfig.ServiceConfigsFlags And (ComputerService.IsDesktopApplication) Then
                message &= MELRADEX_Msg(6721) ' "Runtime "
            ElseIf ComService.ComputerConfig.ServiceConfigsFlags And (ComputerService.MELRADEXClientConfigApp) Then
                message &= MELRADEX_Msg(5727) '"MELRADEX Client Config "
            ElseIf ComService.AutoDiscovered Then
                message &= MELRADEX_Msg(5698) ' "Auto Discovered "
            End If

            If ComService.StatusConnected Then

                ' A service reported as connected whose channel is not Opened is shown as
                ' unavailable.
                If ComService.StatusClientState <> CommunicationState.Opened Then
                    message &= MELRADEX_Msg(6722) 'Unavailable"
                Else
                    If ComService.HasScheduler Then
                        'was initialized with scheduler server so this a scheduler client
                        If Me.JobStartsArePending Then
                            message &= MELRADEX_Msg(6723) 'Connected and Ready
                            message &= MELRADEX_Msg(6724) 'Licensed and Configured have been Skipped 'because job starts are pending and may be damaged
                        ElseIf Me.Licensed Then
                            'was initialized with scheduler server so this a scheduler client
                            message &= MELRADEX_Msg(5699) '"Connected and Licensed to work with the selected databases"
                            If Not Me.ConfiguredOnServer Then
                                message &= MELRADEX_Msg(6725)
                            End If
                        Else
                            message &= MELRADEX_Msg(6726) '"Connected and Ready"
                        End If
                    Else
                        message &= MELRADEX_Msg(5728) 'Service with no scheduler
                    End If
                End If
            Else
                message &= MELRADEX_Msg(5701) ' "Is not connected."
            End If

            Return message
        End Get
    End Property

    Public Property ToolTipMessage As String
        Get
            Return _ToolTipMessage
        End Get
        Set(ByVal Value As String)
            ' There is no equality check, so every assignment logs and notifies, even when the
            ' value is unchanged.
            _ToolTipMessage = Value
            cMELRADEX.cMELRADEXLog.InsertMsg("ToolTipMessage=" & _ToolTipMessage, True, True)
            OnPropertyChanged(NameOf(ToolTipMessage))
            OnPropertyChanged(NameOf(StatusMessage))
        End Set
    End Property

    Private _ToolTipMessage As String

    ''' <summary>
    ''' StatusIconFill reads this value, but the setter raises no notification;
    ''' ConnectionStatusChanged raises StatusIconFill.
    ''' </summary>
    Public Property SchedulerRunning As Boolean
        Get
            Return _SchedulerRunning
        End Get
        Set(ByVal Value As Boolean)
            _SchedulerRunning = Value
        End Set
    End Property

    Private _SchedulerRunning As Boolean

    Public ReadOnly Property StatusIconFill As Brush
        Get
            ' The channel state is checked before anything else, so a closed or faulted
            ' channel is DarkRed regardless of licensing. StatusConnected is not consulted
            ' here.
            If Not ComService.StatusClientState = CommunicationState.Opened Then
                Return Brushes.DarkRed
            End If

            If Not ComService.HasScheduler Then
                Return Brushes.LightBlue
            End If

            ' Outside client config, ConfiguredOnServer is always True, so only Licensed
            ' decides here. Inside it, the scheduler must also be running for Green.
            If Me.Licensed AndAlso Me.ConfiguredOnServer AndAlso (Me.SchedulerRunning OrElse cMELRADEX.MELRADEXProgramId <> MELRADEXBase.MELRADEXProgramIds.MELRADEXClientConfig) Then
                'the status bar icon will match the scheduler status icons
                Return Brushes.Green
            Else
                'the status bar icon will match the scheduler status icons
                Return Brushes.Yellow
            End If

        End Get
    End Property

    Public ReadOnly Property ServiceConfig As ServiceConfig

    Public Overrides Function ToString() As String
        Dim Message As String = ComService.DisplayName

        ' The client config app flag is not tested here, so such items fall through to the
        ' later branches.
        If ComService.ComputerConfig.ServiceConfigsFlags And (ComputerService.IsService) Then
            Message &= MELRADEX_Msg(6727) '& " Service "
        ElseIf ComService.ComputerConfig.ServiceConfigsFlags And (ComputerService.IsDesktopApplication) Then
            Message &= MELRADEX_Msg(6728) '& " Runtime "
        ElseIf ComService.AutoDiscovered Then
            Message &= MELRADEX_Msg(5703) ' "Auto Discovered Service "
        Else
            ' This is the only branch that reads ServiceConfig, so ServiceConfig must be set
            ' when none of the earlier conditions match.
            Message &= String.Format(MELRADEX_Msg(5704), ServiceConfig.SourceDBName) '"DB Service for " & ServiceConfig.SourceDBName
        End If

        Return Message
    End Function


    ''' <summary>
    ''' Assigns the backing fields of the read-only properties; ComService must not be Nothing,
    ''' because the display members dereference it.
    ''' </summary>
    Public Sub New(ServiceConfig As ServiceConfig, ComService As ComServiceItem)
        _ServiceConfig = ServiceConfig
        _ComService = ComService
    End Sub

    Public Function CompareTo(other As SchedulerServiceItem) As Integer Implements IComparable(Of SchedulerServiceItem).CompareTo
        ' Sorts by display name with the culture-sensitive String.CompareTo; a Nothing other
        ' throws.
        Return Me.DisplayName.CompareTo(other.DisplayName)
    End Function

End Class ' each selected service with a config
