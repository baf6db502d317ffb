Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports MELRADEXStdBaseLib
Imports MELRADEXStdBaseWLib
Imports MELRADEXStdEnumLib
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib
Imports MELRADEXFileIOShared
Imports SPIWPFLib


Partial Friend Class ServerEdit
	Private Const ModuleName As String = "ServerEdit"

#Region "Private Constants"

#End Region

#Region "Private Variables"
	''' <summary>
	''' Holds the connection currently shown in the listener editor. While it is non-null, any
	''' change of listener selection, Save, Add or Test first runs it through SaveNewListenerChange.
	''' Handlers that change the selection from code set it to Nothing first, so the old connection
	''' is not validated or saved against the wrong target.
	''' </summary>
	Private m_LastAgentConfig As ConnectionConfig = Nothing
	''' <summary>
	''' Declared WithEvents so that the DoWork and RunWorkerCompleted handlers below are wired to
	''' whichever worker is assigned here. Each Test Connection click creates a new worker, and
	''' closing the window cancels the worker and waits for it to finish.
	''' </summary>
	Private WithEvents m_TestConnectionThread As BackgroundWorker
	''' <summary>
	''' Written by TestAgentConnection on the worker thread. RunWorkerCompleted shows it on the UI
	''' thread and then resets it to an empty string.
	''' </summary>
	Private m_TestConnectionMessage As String
	Private m_TestAgentConfigId As Guid
	Private m_ClientConfigFile As String
#End Region

	''' <summary>
	''' Constructor.
	''' </summary>
	''' <remarks></remarks>
	Public Sub New()

		' This call is required by the designer.
		Me.InitializeComponent()


	End Sub

	''' <summary>
	''' The Label* properties supply the window's text through bindings once Loaded sets DataContext
	''' to Me. Most of them look up localized text by message number, and a few return fixed strings
	''' or config values.
	''' </summary>
	Public ReadOnly Property LabelSelectComputer() As String
		Get
			Return MELRADEX_Msg(6917)
		End Get
	End Property

	Public ReadOnly Property LabelMachineEmptyList() As String
		Get
			Return MELRADEX_Msg(6918)
		End Get
	End Property

	Public ReadOnly Property LabelAddNewMachine() As String
		Get
			Return MELRADEX_Msg(6919)
		End Get
	End Property

	Public ReadOnly Property LabelDeleteNewMachine() As String
		Get
			Return MELRADEX_Msg(6920)
		End Get
	End Property

	''' <summary>
	''' The text is chosen on two axes: whether the product id is BKW or MFT, and whether the
	''' product category is the endpoint category. That gives four cases, and only the BKW/MFT
	''' endpoint case uses a literal English sentence instead of the message table.
	''' </summary>
	Public ReadOnly Property LabelSchedulerRuns() As String
		Get
			Dim tResult As String
			If ServiceSet.clsMELRADEXComConfig.ProductId = MELRADEXBase.ProductIds.BKW OrElse ServiceSet.clsMELRADEXComConfig.ProductId = MELRADEXBase.ProductIds.MFT Then
				If ServiceSet.clsMELRADEXComConfig.ProductCategory = MELRADEXBase.ProductCategories.SureSync_Endpoint Then
					tResult = "This SureSync MFT Hub runs jobs that synchronize with this machine. "
				Else
					tResult = MELRADEX_Msg(6921)
				End If
			Else
				If ServiceSet.clsMELRADEXComConfig.ProductCategory = MELRADEXBase.ProductCategories.SureSync_Endpoint Then
					tResult = MELRADEX_Msg(6277)
				Else
					tResult = MELRADEX_Msg(6922)
				End If
			End If
			Return tResult
		End Get
	End Property

	Public ReadOnly Property LabelOnlyQueries() As String
		Get
			Return MELRADEX_Msg(6923)
		End Get
	End Property

	Public ReadOnly Property LabelDisplayStandAlone() As String
		Get
			Return MELRADEX_Msg(6924)
		End Get
	End Property

	Public ReadOnly Property LabelDisplayStandAloneTooltip() As String
		Get
			Return MELRADEX_Msg(6925)
		End Get
	End Property

	Public ReadOnly Property LabelDefineConnection() As String
		Get
			Return MELRADEX_Msg(6926) & MELRADEX_Msg(6927)
		End Get
	End Property

	Public ReadOnly Property LabelSelectAddRemove() As String
		Get
			Return MELRADEX_Msg(6928)
		End Get
	End Property

	Public ReadOnly Property LabelConnectionEmpty() As String
		Get
			Return MELRADEX_Msg(6929)
		End Get
	End Property

	Public ReadOnly Property LabelAddConnection() As String
		Get
			Return MELRADEX_Msg(6930)
		End Get
	End Property

	Public ReadOnly Property LabelRemoveConnection() As String
		Get
			Return MELRADEX_Msg(6931)
		End Get
	End Property

	Public ReadOnly Property LabelConnectionConfigured() As String
		Get
			Return MELRADEX_Msg(6932)
		End Get
	End Property

	Public ReadOnly Property LabelAccessName() As String
		Get
			Return MELRADEX_Msg(6902)
		End Get
	End Property

	Public ReadOnly Property LabelDNSName() As String
		Get
			Return MELRADEX_Msg(6903)
		End Get
	End Property

	Public ReadOnly Property LabelDNSNameTooltip() As String
		Get
			Return MELRADEX_Msg(6904)
		End Get
	End Property

	''' <summary>
	''' A leading underscore in WPF label content marks the next letter as the access key, so here
	''' Alt+P focuses the port field. The same applies to the timeout and encryption labels.
	''' </summary>
	Public ReadOnly Property LabelPort() As String
		Get
			Return "_Port"
		End Get
	End Property

	''' <summary>
	''' Unlike the other labels, this text comes from the com configuration and not from the message
	''' table.
	''' </summary>
	Public ReadOnly Property LabelPortDescription() As String
		Get
			Return ServiceSet.clsMELRADEXComConfig.PortDescription
		End Get

	End Property

	Public ReadOnly Property LabelTimeout() As String
		Get
			Return "_Timeout"
		End Get
	End Property

	Public ReadOnly Property LabelTimeoutDescription() As String
		Get
			Return MELRADEX_Msg(6933) & MELRADEX_Msg(6934) & MELRADEX_Msg(6935)
		End Get
	End Property

	Public ReadOnly Property LabelEncryption() As String
		Get
			Return "_Encryption"
		End Get
	End Property

	Public ReadOnly Property LabelEncryptDesc1() As String
		Get
			Return MELRADEX_Msg(6936) & MELRADEX_Msg(6937)
		End Get

	End Property

	Public ReadOnly Property LabelEncryptDesc2() As String
		Get
			Return MELRADEX_Msg(6938)
		End Get
	End Property

	Public ReadOnly Property LabelTestConnection() As String
		Get
			Return MELRADEX_Msg(6939)
		End Get
	End Property

	Public ReadOnly Property LabelCancel() As String
		Get
			Return MELRADEX_Msg(3)
		End Get
	End Property

	Public ReadOnly Property LabelSave() As String
		Get
			Return MELRADEX_Msg(6271)
		End Get
	End Property

	''' <summary>
	''' Returns the global server collection itself. Deleting a server removes it from g_Servers,
	''' and LoadSchedulersOntoForm uses its count to decide whether to select the first machine.
	''' </summary>
	Public ReadOnly Property Servers() As ObservableCollection(Of SchedulerServiceItem)
		Get
			Return g_Servers
		End Get
	End Property

	''' <summary>
	''' Both the getter and the setter find or create the local machine's service config with the
	''' same defaults: NetTcp binding, RC4 encryption, port 0 and the ContainsChanges flag. Because
	''' of this, merely reading the property can create that entry. The getter returns True when the
	''' DisableAutoDiscover bit is set.
	''' </summary>
	Public Property AutoDiscover() As Nullable(Of Boolean)
		Get
			Dim tServiceConfig As ServiceConfig

			tServiceConfig = ServiceSet.clsMELRADEXComConfig.FindOrCreateServiceConfig(MachineName.LocalMachine.ComputerName, "", MFTEnums.AgentConfig_Flags.ProbeForNewScheduler, MFTEnums.BindingTypes.NetTcp, MFTEnums.EncryptionTypes.RC4, 0, MFTEnums.Server_ServiceConfigsFlags.ContainsChanges)

			Return (tServiceConfig.Flags And MFTEnums.Server_ServiceConfigsFlags.DisableAutoDiscover) <> 0
		End Get
		Set(value As Boolean?)
			Dim tServiceConfig As ServiceConfig

			tServiceConfig = ServiceSet.clsMELRADEXComConfig.FindOrCreateServiceConfig(MachineName.LocalMachine.ComputerName, "", MFTEnums.AgentConfig_Flags.ProbeForNewScheduler, MFTEnums.BindingTypes.NetTcp, MFTEnums.EncryptionTypes.RC4, 0, MFTEnums.Server_ServiceConfigsFlags.ContainsChanges)
			' VB treats a Nothing Boolean? as False in an If, so a null value clears the bit the
			' same way False does.
			If value Then
				tServiceConfig.Flags = tServiceConfig.Flags Or MFTEnums.Server_ServiceConfigsFlags.DisableAutoDiscover
			Else
				tServiceConfig.Flags = tServiceConfig.Flags And (Not MFTEnums.Server_ServiceConfigsFlags.DisableAutoDiscover)
			End If

			' The flag change lives in the shared config, so the buttons are refreshed; Save
			' enables when the config reports changes.
			SetButtonStates()

		End Set
	End Property

	''' <summary>
	''' Closing works in three steps. If there are unsaved edits, the user is asked to confirm, and
	''' declining cancels the close. Pending edits in the shared com config are then discarded so
	''' they do not outlive the window. Finally, any running connection test is cancelled and waited
	''' for before the window goes away.
	''' </summary>
	Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
		Const cFunctName As String = "MainWindow_Closing"
		Dim tFunctEntered As Integer

		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			'check for unsaved changes
			If HasUnsavedChanges Then
				If Not g_WPFThemes.DisplayConfirm(MELRADEX_Msg(807) & MELRADEX_Msg(4863), Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400, False) Then
					e.Cancel = True
					Return
				End If
			End If
			' This runs on every close, including after the user confirms; confirming the prompt
			' means the edits are thrown away.
			DiscardChanges()
			If Me.m_TestConnectionThread IsNot Nothing Then
				Me.m_TestConnectionThread.CancelAsync()
				Do While Me.m_TestConnectionThread.IsBusy
					'the worker's completion is posted to this thread, so let the dispatcher run it while waiting
					Me.Dispatcher.Invoke(Sub() System.Threading.Thread.Sleep(250), System.Windows.Threading.DispatcherPriority.Background)
				Loop
				Me.m_TestConnectionThread = Nothing
			End If

		Catch tEx As Exception
			MELRADEX_AssertNotify(tEx)
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try
	End Sub

	''' <summary>
	''' The Save button's enabled state serves as the dirty flag. SetButtonStates derives it from
	''' DBHasChanges, but txtAccessName_TextChanged forces it on, so typing in the access name also
	''' counts as unsaved.
	''' </summary>
	Private ReadOnly Property HasUnsavedChanges As Boolean
		Get
			Return btnSaveConfig.IsEnabled
		End Get
	End Property

	Private Sub ServerEdit_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
		Const cFunctName As String = "ServerEdit_Loaded"
		Dim tFunctEntered As Integer

		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			' Selecting the first server raises the machine combo's SelectionChanged, which loads
			' that server's connections.
			LoadSchedulersOntoForm()
			Me.DataContext = Me
			g_WPFThemes.SetWindowToTheme(Me)
			g_WPFThemes.SetPanelToTheme(panelPage)
			g_WPFThemes.SetNonRadControlToTheme(lblAccessName)
			g_WPFThemes.SetNonRadControlToTheme(lblListenPort)
			g_WPFThemes.SetNonRadControlToTheme(lblEncryption)
			SetButtonStates()
			'customize the form title
			Me.Title = MELRADEX_Msg(6940)
			' AndAlso binds tighter than OrElse. The checkbox is therefore shown either for the
			' SyncLockStatus_Client category, or when the program is Studio and IsMFT is false.
			If ServiceSet.clsMELRADEXComConfig.ProductCategory = MELRADEXBase.ProductCategories.SyncLockStatus_Client OrElse cMELRADEX.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.Studio AndAlso Not cMELRADEX.IsMFT Then
				Me.chkIncludeStandAloneJobs.Visibility = Windows.Visibility.Visible
			End If
		Catch tEx As Exception
			MELRADEX_AssertNotify(tEx)
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try
	End Sub


	''' <summary>
	''' For two product categories this opens an online help page through the shell. For every other
	''' category it opens the compiled help file at topic "2", or at topic "1048" when the product
	''' id is BKW or MFT.
	''' </summary>
	Private Sub ShowHelp()
		Const cFunctName As String = "ShowHelp"
		Dim tFunctEntered As Integer
		Dim tTopicID As String

		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			If ServiceSet.clsMELRADEXComConfig.ProductCategory = MELRADEXBase.ProductCategories.SureSync_Endpoint Then
				Process.Start(New ProcessStartInfo("http://www.vendor.example/suresync/HelpFile_v7/#endpoint/endpoint_client/communications.htm%3FTocPath%3DEndpoint|Endpoint%2520Client|_____1"))
			ElseIf ServiceSet.clsMELRADEXComConfig.ProductCategory = MELRADEXBase.ProductCategories.SyncLockStatus Then
				Process.Start(New ProcessStartInfo("http://www.vendor.example/suresync/HelpFile_v7/#suresync/suresync_add-ons/synclockstatus/synclockstatus_client/connections.htm%3FTocPath%3DSureSync|SureSync%2520Add-ons|SyncLockStatus|SyncLockStatus%2520Client|_____3"))
			Else
				tTopicID = "2"
				If ServiceSet.clsMELRADEXComConfig.ProductId = MELRADEXBase.ProductIds.BKW OrElse ServiceSet.clsMELRADEXComConfig.ProductId = MELRADEXBase.ProductIds.MFT Then
					tTopicID = "1048"
				End If
				' The working directory is moved to the help file's folder before the help viewer
				' is opened.
				Environment.CurrentDirectory = cMELRADEX.MELRADEX_GetDirFromPath(g_ClientConfig.HelpNameSpace)
				Call System.Windows.Forms.Help.ShowHelp(Nothing, g_ClientConfig.HelpNameSpace, System.Windows.Forms.HelpNavigator.TopicId, tTopicID)
			End If

		Catch tEx As Exception
			MELRADEX_AssertNotify(tEx)
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try

	End Sub

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' Handles the Executed event of the Help for the window.  
	''' </summary>
	''' <param name="sender">The sender event.</param>
	''' <param name="e">The actual event parameters, including the command parameters.</param>
	''' <remarks>
	''' </remarks>
	''' -----------------------------------------------------------------------------
	Private Sub CmdHelp_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
		Call ShowHelp()
	End Sub

	''' <summary>
	''' The index is reset to -1 first so that setting it to 0 still raises SelectionChanged when
	''' entry 0 was already selected. That way the connection area is always reloaded.
	''' </summary>
	Private Sub LoadSchedulersOntoForm()
		'show the selected scheduler
		Me.comboMachineName.SelectedIndex = -1
		If Servers.Count > 0 Then
			Me.comboMachineName.SelectedIndex = 0
		End If
	End Sub


	''' <summary>
	''' Save works in order. It needs a selected machine, then validates and stores the edited
	''' connection. A MELRADEXException from that validation shows as an alert and stops the save
	''' before anything more is written. After that it writes the XML database, refreshes the
	''' buttons and replaces the com service's ComputerConfig with a freshly reloaded copy.
	''' </summary>
	Private Sub btnSaveConfig_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveConfig.Click
		Const cFunctName As String = "btnSaveConfig_Click"
		Dim tFunctEntered As Integer
		Dim tServerItem As SchedulerServiceItem

		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			tServerItem = Me.comboMachineName.SelectedItem
			If tServerItem Is Nothing Then
				g_WPFThemes.DisplayAlert(MELRADEX_Msg(4612), Me)
				Exit Sub
			End If

			'add save the last change to the listener
			SaveNewListenerChange()

			ServiceSet.clsMELRADEXComConfig.WriteXMLDatabase()
			SetButtonStates()
			'reload the com configuration
			If tServerItem.ComService IsNot Nothing Then
				tServerItem.ComService.ComputerConfig = ServiceSet.clsMELRADEXComConfig.ReloadComputerConfig(tServerItem.ComService.ComServerName)
			End If

		Catch tEx As MELRADEXException
			g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(tEx), Me)
		Catch tEx As Exception
			MELRADEX_AssertNotify(tEx)
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try
	End Sub

	''' <summary>
	''' The port and timeout spinners share this handler; both changes only refresh the button
	''' states.
	''' </summary>
	Private Sub numListenPort_ValueChanged(sender As Object, e As Telerik.Windows.Controls.RadRangeBaseValueChangedEventArgs) Handles numListenPort.ValueChanged, numTimeoutSeconds.ValueChanged
		SetButtonStates()
	End Sub

	''' <summary>
	''' Cancel discards all changes and closes this form
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub btnCancelOptions_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelConfig.Click
		Const cFunctName As String = "btnCancelOptions_Click"
		Dim tFunctEntered As Integer

		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			DiscardChanges()
			Me.Close()
		Catch tEx As Exception
			MELRADEX_AssertNotify(tEx)
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try
	End Sub

	''' <summary>
	''' m_LastAgentConfig is cleared before the selections are reset. Without that, the listener
	''' SelectionChanged raised by the reset would try to validate and save the connection that is
	''' being discarded. Errors are attached and rethrown, so callers such as the Closing and Cancel
	''' handlers report them.
	''' </summary>
	Private Sub DiscardChanges()
		Const cFunctName As String = "DiscardChanges"
		Dim tFunctEntered As Integer

		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			m_LastAgentConfig = Nothing
			ServiceSet.clsMELRADEXComConfig.DiscardChanges()
			Me.comboListeners.SelectedIndex = -1

			Me.comboMachineName.SelectedIndex = -1
			SetButtonStates()

		Catch tEx As Exception
			MELRADEX_AssertErrAttach(tEx)
			Throw
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try
	End Sub

	''' <summary>
	''' Save and Cancel are both enabled exactly when the com config reports changes. While they are
	''' enabled the machine combo is locked, so the user cannot switch machines with pending edits.
	''' </summary>
	Private Sub SetButtonStates()

		'turn off the connections area if we don't have a server selected
		If Me.comboMachineName.SelectedItem Is Nothing Then
			Me.stackConnections.IsEnabled = False
		Else
			Me.stackConnections.IsEnabled = True
		End If

		Me.btnSaveConfig.IsEnabled = ServiceSet.clsMELRADEXComConfig.DBHasChanges
		btnCancelConfig.IsEnabled = Me.btnSaveConfig.IsEnabled
		Me.comboMachineName.IsEnabled = Not btnSaveConfig.IsEnabled

	End Sub

	''' <summary>
	''' Fills the encryption choices, then selects the first listener if any exist. That selection
	''' raises lstListeners_SelectionChanged, which makes it the edited connection and updates the
	''' display. With no listeners the index becomes -1 and the editor is hidden.
	''' </summary>
	Private Sub LoadConfigValuesOntoForm()
		Const cFunctName As String = "LoadConfigValuesOntoForm"
		Dim tFunctEntered As Integer
		Dim tServerItem As SchedulerServiceItem

		Try

			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			tServerItem = Me.comboMachineName.SelectedItem

			'load the encryption combo
			Me.comboEncryption.ItemsSource = ConnectionConfig.DisplayEncryptionTypes

			If Me.comboListeners.Items.Count > 0 Then
				Me.comboListeners.SelectedIndex = 0
			Else
				Me.comboListeners.SelectedIndex = -1
			End If

			Me.stackConnections.IsEnabled = True
			SetButtonStates()
		Catch tEx As Exception
			MELRADEX_AssertNotify(tEx)
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try
	End Sub


	''' <summary>
	''' Before switching, the previously shown connection is validated and stored. If that
	''' validation throws a MELRADEXException, the user sees the alert and the selection is put back
	''' to the previous connection, so invalid edits are not silently left behind.
	''' </summary>
	Private Sub lstListeners_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles comboListeners.SelectionChanged
		Const cFunctName As String = "lstListeners_SelectionChanged"
		Dim tFunctEntered As Integer
		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			If m_LastAgentConfig IsNot Nothing Then
				'switching to another listener
				Me.SaveNewListenerChange()
			End If

			If comboListeners.SelectedValue Is Nothing Then
				m_LastAgentConfig = Nothing
				If cMELRADEX.cMELRADEXLog.LogIsActive Then
					cMELRADEX.cMELRADEXLog.InsertMsg(("No connection selected for " & comboMachineName.Text), True)
				End If
			Else
				' SelectedValue is the ConnectionConfig object itself, so later edits go straight
				' to the config's in-memory record.
				Me.m_LastAgentConfig = comboListeners.SelectedValue
				'log this change
				If cMELRADEX.cMELRADEXLog.LogIsActive Then
					cMELRADEX.cMELRADEXLog.InsertMsg("Selected connection for " & comboMachineName.Text & ":" & vbCrLf & m_LastAgentConfig.ToString, True)
				End If
			End If
			' The editor's visibility is refreshed for the new selection, whether or not one
			' exists.
			LoadListenerDisplay()
		Catch tEx As MELRADEXException
			g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(tEx), Me)
			comboListeners.SelectedValue = m_LastAgentConfig
		Catch tEx As Exception
			MELRADEX_AssertNotify(tEx)
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try

	End Sub

	''' <summary>
	''' Does nothing unless both a machine and a current connection exist. It skips connections
	''' belonging to another service config and named-pipe connections. Otherwise it validates: it
	''' trims the access name, requires it to be non-empty, requires a NetTcp or WSDualHttp binding
	''' and a port from 0 to 65535, and checks that the name and port form a URI. A duplicate check
	''' and the write happen only when the config reports changes.
	''' </summary>
	Private Sub SaveNewListenerChange()
		Const cFunctName As String = "SaveNewListenerChange"
		Dim tFunctEntered As Integer
		Dim tServerItem As SchedulerServiceItem

		tServerItem = Me.comboMachineName.SelectedItem
		If tServerItem IsNot Nothing AndAlso m_LastAgentConfig IsNot Nothing Then
			Try

				tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
				Dim tConfig As ConnectionConfig = m_LastAgentConfig
				' After a machine switch the old connection may still be referenced, so one whose
				' ServiceConfigId differs from the selected machine's is left untouched.
				If m_LastAgentConfig.ServiceConfigId <> tServerItem.ServiceConfig.ServiceConfigId Then
					'selected connection is not with our selected scheduler.  Don't save it.
					Exit Sub
				End If

				'make sure we aren't listening to just one machine and not the other
				If tConfig.BindingType = MFTEnums.BindingTypes.PipeName Then
					Exit Sub
				End If
				tConfig.AccessName = tConfig.AccessName.Trim

				If Len(tConfig.AccessName) = 0 Then
					Throw New MELRADEXException(cMELRADEX, MELRADEX_Msg(5705))
				End If

				If Not tConfig.IsNetTcp AndAlso Not tConfig.IsWSDualHttp AndAlso tConfig.BindingType <> MFTEnums.BindingTypes.PipeName Then
					Throw New MELRADEXException(cMELRADEX, MELRADEX_Msg(5706))
				End If

				' The two checks bound the port to 0..65535. For example, 70000 fails the upper
				' check and -1 fails the lower one.
				If tConfig.Port < 0 Then
					Throw New MELRADEXException(cMELRADEX, MELRADEX_Msg(5707))
				End If

				If tConfig.Port > 65535 Then
					Throw New MELRADEXException(cMELRADEX, MELRADEX_Msg(5744) & MELRADEX_Msg(5745))
				End If

				'shorten localhost to the name of the machine
				If tConfig.AccessName = "." OrElse tConfig.AccessName.ToUpperInvariant = "LOCALHOST" Then
					tConfig.AccessName = MachineName.LocalMachine.ComputerName
				End If

				'make sure that the URI computes
				Try
					' The Uri is discarded; only whether its constructor throws matters.
					Dim dummy As Uri = New Uri(String.Format("net.tcp://{0}:{1}", tConfig.AccessName, tConfig.Port))
				Catch tex As Exception
					Throw New MELRADEXException(cMELRADEX, MELRADEX_Msg(5747))
				End Try

				'If they are changing the listener access name of a config that was more of a machine name, make sure it doesn't already exist

				If ServiceSet.clsMELRADEXComConfig.DBHasChanges Then
					' A non-empty return is the name of the entry already using this access name,
					' and it becomes part of the error. An empty return means there is no
					' conflict.
					Dim tDuplicateName As String = tServerItem.ServiceConfig.DuplicateAccessNameUse(tConfig.AccessName)
					If Len(tDuplicateName) > 0 Then
						Throw New MELRADEXException(cMELRADEX, String.Format(MELRADEX_Msg(6278), tDuplicateName) & MELRADEX_Msg(5750) & MELRADEX_Msg(5751))
					End If
					'log this change
					If cMELRADEX.cMELRADEXLog.LogIsActive Then
						cMELRADEX.cMELRADEXLog.InsertMsg("Saving changed connection for " & comboMachineName.Text & ":" & vbCrLf & m_LastAgentConfig.ToString, True)
					End If
					'turn off the probe for a new scheduler
					tConfig.Flags = tConfig.Flags And (Not (MFTEnums.AgentConfig_Flags.ProbeForNewScheduler Or MFTEnums.AgentConfig_Flags.ProbePending))
					' NeedsRefresh is set before the write so that the persisted service config
					' carries it.
					tServerItem.ServiceConfig.Flags = tServerItem.ServiceConfig.Flags Or MFTEnums.Server_ServiceConfigsFlags.NeedsRefresh
					ServiceSet.clsMELRADEXComConfig.WriteXMLDatabase()
					'reload the com configuration
					If tServerItem.ComService IsNot Nothing Then
						tServerItem.ComService.ComputerConfig = ServiceSet.clsMELRADEXComConfig.ReloadComputerConfig(tServerItem.ComService.ComServerName)
					End If
				End If

				tConfig = Nothing
				' Reached only when the connection was not skipped and passed validation, whether
				' or not anything was written.
				tServerItem.ConnectionStatusChanged()

			Catch tEx As Exception
				MELRADEX_AssertErrAttach(tEx)
				Throw
			Finally
				cMELRADEX.MELRADEXExit(tFunctEntered)
			End Try
		End If
	End Sub

	''' <summary>
	''' With no current connection the fields are blanked and the editor is hidden. Named-pipe
	''' connections also hide the editor, which matches SaveNewListenerChange skipping them. Only
	''' visibility is set here for the other cases.
	''' </summary>
	Private Sub LoadListenerDisplay()
		Const cFunctName As String = "LoadListenerDisplay"
		Dim tFunctEntered As Integer
		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)

			If m_LastAgentConfig Is Nothing Then
				Me.txtAccessName.Text = ""
				Me.numListenPort.Value = 0
				comboEncryption.SelectedValue = Nothing
				Me.grpListnerConfig.Visibility = Windows.Visibility.Hidden
				Exit Sub
			End If


			'make sure we aren't listening to just one machine and not the other
			If m_LastAgentConfig.BindingType = MFTEnums.BindingTypes.PipeName Then
				Me.grpListnerConfig.Visibility = Windows.Visibility.Hidden
			Else
				Me.grpListnerConfig.Visibility = Windows.Visibility.Visible
			End If

		Catch tEx As Exception
			MELRADEX_AssertErrAttach(tEx)
			Throw
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try
	End Sub

	''' <summary>
	''' Any pending edit is saved first, so a validation error shows as an alert and no connection
	''' is added. m_LastAgentConfig is cleared before the new connection is selected, so the
	''' selection handler does not save the old one a second time. It is then set to the new
	''' connection.
	''' </summary>
	Private Sub btnConfigAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnConfigAdd.Click
		Const cFunctName As String = "btnConfigAdd_Click"
		Dim tFunctEntered As Integer
		Dim tConfig As ConnectionConfig
		Try

			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)

			'get any changes before we add a listener
			SaveNewListenerChange()

			tConfig = CType(Me.comboMachineName.SelectedItem, SchedulerServiceItem).ServiceConfig.AddConnection
			m_LastAgentConfig = Nothing
			Me.comboListeners.SelectedItem = tConfig
			m_LastAgentConfig = tConfig

			g_WPFThemes.DisplayAlert(MELRADEX_Msg(5708) & MELRADEX_Msg(5709), Nothing)

		Catch tEx As MELRADEXException
			g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(tEx), Me)
		Catch tEx As Exception
			MELRADEX_AssertNotify(tEx)
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try
	End Sub

	''' <summary>
	''' Requires a selected connection and a confirmation. The delete uses m_LastAgentConfig's id,
	''' which the selection handler keeps equal to the selected connection. It is cleared before the
	''' selection is reset, so the handler does not try to validate the deleted connection.
	''' </summary>
	Private Sub btnConfigRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnConfigRemove.Click
		Const cFunctName As String = "btnConfigRemove_Click"
		Dim tFunctEntered As Integer

		Dim tResult As Boolean
		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)

			'removing config

			If comboListeners.SelectedValue Is Nothing Then
				g_WPFThemes.DisplayAlert(MELRADEX_Msg(4616), Me)
				Exit Sub
			End If


			tResult = g_WPFThemes.DisplayConfirm(MELRADEX_Msg(4617) & MELRADEX_Msg(4618), Me)
			If Not tResult Then Exit Sub

			CType(Me.comboMachineName.SelectedItem, SchedulerServiceItem).ServiceConfig.DeleteConnection(m_LastAgentConfig.AgentConfigId)
			m_LastAgentConfig = Nothing
			Me.comboListeners.SelectedIndex = -1
			Me.comboListeners.SelectedValue = Nothing

		Catch tEx As MELRADEXException
			g_WPFThemes.DisplayAlert(tEx.Message, Me)
		Catch tEx As Exception
			MELRADEX_AssertNotify(tEx)
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try
	End Sub

	Private Sub comboEncryption_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles comboEncryption.SelectionChanged
		Const cFunctName As String = "comboEncryption_SelectionChanged"
		Dim tFunctEntered As Integer

		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			SetButtonStates()
		Catch tEx As Exception
			MELRADEX_AssertNotify(tEx)
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)

		End Try
	End Sub


	''' <summary>
	''' Clearing m_LastAgentConfig first keeps the listener selection changes caused by loading the
	''' new machine from saving the previous machine's connection.
	''' </summary>
	Private Sub comboMachineName_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles comboMachineName.SelectionChanged
		Const cFunctName As String = "comboMachineName_SelectionChanged"
		Dim tFunctEntered As Integer

		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			m_LastAgentConfig = Nothing

			If Me.comboMachineName.SelectedIndex = -1 Then
				'no machine selected
				Me.stackConnections.IsEnabled = False
				If cMELRADEX.cMELRADEXLog.LogIsActive Then
					cMELRADEX.cMELRADEXLog.InsertMsg("No machine selected.", True)
				End If
			Else
				'selecting existing agent to connect to
				If cMELRADEX.cMELRADEXLog.LogIsActive Then
					cMELRADEX.cMELRADEXLog.InsertMsg(("Selecting " & comboMachineName.Text), True)
				End If

				Me.LoadConfigValuesOntoForm()
			End If

		Catch tEx As Exception
			MELRADEX_AssertNotify(tEx)
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try
	End Sub

	''' <summary>
	''' The add dialog returns a computer name, and an empty name means the user cancelled. The
	''' service config is then found or created with NetTcp, RC4 and port 0. The explicit flag ORs
	''' afterwards make sure NeedsRefresh, ContainsChanges and ClientMFTUserDefaulted are also set
	''' on a config that already existed.
	''' </summary>
	Private Sub btnNewServer_Click(sender As Object, e As RoutedEventArgs) Handles btnNewServer.Click
		Const cFunctName As String = "btnNewServer_Click"
		Dim tFunctEntered As Integer

		Dim tForm As ServerAddForm
		Dim tComputerName As String
		Dim tAccessName As String
		Dim tScheduler As ComServiceItem

		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			Me.comboMachineName.SelectedIndex = -1

			tForm = New ServerAddForm
			tForm.Owner = Me
			tForm.Icon = Me.Icon
			tAccessName = ""
			tComputerName = tForm.AddNewServer(tAccessName)
			If Len(tComputerName) = 0 Then Exit Sub

			'just connecting to existing machine
			Dim tConfig As ServiceConfig = ServiceSet.clsMELRADEXComConfig.FindOrCreateServiceConfig(tComputerName, tAccessName, MFTEnums.AgentConfig_Flags.ProbeForNewScheduler, MFTEnums.BindingTypes.NetTcp, MFTEnums.EncryptionTypes.RC4, 0, MFTEnums.Server_ServiceConfigsFlags.ContainsChanges Or MFTEnums.Server_ServiceConfigsFlags.NeedsRefresh Or MFTEnums.Server_ServiceConfigsFlags.ClientMFTUserDefaulted)

			tConfig.Flags = tConfig.Flags Or MFTEnums.Server_ServiceConfigsFlags.NeedsRefresh Or MFTEnums.Server_ServiceConfigsFlags.ContainsChanges
			tConfig.Flags = tConfig.Flags Or MFTEnums.Server_ServiceConfigsFlags.ClientMFTUserDefaulted
			tScheduler = ServiceSet.FindOrCreateServiceItem(tComputerName, tAccessName, MFTEnums.AgentConfig_Flags.ProbeForNewScheduler)
			'reselect our listing
			g_ClientConfig.LoadServersList()
			For tIndex As Integer = 0 To Me.comboMachineName.Items.Count - 1
				If CType(comboMachineName.Items.Item(tIndex), SchedulerServiceItem).ServiceConfig.ComputerName.ToUpperInvariant = tConfig.ComputerName.ToUpperInvariant Then
					Me.comboMachineName.SelectedIndex = tIndex
					Exit For
				End If
			Next tIndex
			SetButtonStates()
			Exit Sub

		Catch tEx As Exception
			MELRADEX_AssertNotify(tEx)
			' Clears the busy overlay in case an earlier step left it showing.
			Me.BusyIndicator.IsBusy = False
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try
	End Sub


	''' <summary>
	''' Pending changes are saved first so the test runs against the stored settings. The test then
	''' starts on a BackgroundWorker with the server item as its argument. The busy overlay stays up
	''' until RunWorkerCompleted shows the result.
	''' </summary>
	Private Sub btnTestConnection_Click(sender As Object, e As RoutedEventArgs) Handles btnTestConnection.Click
		Const cFunctName As String = "btnTestConnection_Click"
		Dim tFunctEntered As Integer

		Dim tServerItem As SchedulerServiceItem
		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			tServerItem = Me.comboMachineName.SelectedItem

			'first save if need be
			If ServiceSet.clsMELRADEXComConfig.DBHasChanges Then
				'add save the last change to the listener
				SaveNewListenerChange()

				ServiceSet.clsMELRADEXComConfig.WriteXMLDatabase()
				SetButtonStates()
				'reload the com configuration
				If tServerItem.ComService IsNot Nothing Then
					tServerItem.ComService.ComputerConfig = ServiceSet.clsMELRADEXComConfig.ReloadComputerConfig(tServerItem.ComService.ComServerName)
				End If
			End If

			Me.BusyIndicator.BusyContent = String.Format(MELRADEX_Msg(4619), tServerItem.ComService.DisplayName)
			Me.BusyIndicator.IsBusy = True
			m_TestAgentConfigId = tServerItem.ServiceConfig.CurConnAgentConfigId
			m_TestConnectionThread = New BackgroundWorker
			m_TestConnectionThread.WorkerSupportsCancellation = True
			m_TestConnectionThread.RunWorkerAsync(tServerItem)

		Catch tEx As Exception
			MELRADEX_AssertNotify(tEx)
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try
	End Sub

	''' <summary>
	''' After confirmation the server is removed from three places: the shared list, the com service
	''' set and the config database, by its id. SetButtonStates then reflects any resulting config
	''' changes.
	''' </summary>
	Private Sub btnDeleteServer_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteServer.Click
		Const cFunctName As String = "btnDeleteServer_Click"
		Dim tFunctEntered As Integer

		Dim tResult As Boolean
		Dim tServerItem As SchedulerServiceItem
		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			tServerItem = Me.comboMachineName.SelectedItem
			If tServerItem Is Nothing Then
				Call g_WPFThemes.DisplayAlert(MELRADEX_Msg(2170), Me)
				Me.comboMachineName.Focus()

				Exit Sub
			End If


			tResult = g_WPFThemes.DisplayConfirm(String.Format(MELRADEX_Msg(6279), tServerItem.DisplayName) & MELRADEX_Msg(4618), Me)
			If Not tResult Then
				Exit Sub
			End If

			g_Servers.Remove(tServerItem)
			ServiceSet.RemoveComServiceItem(tServerItem.ComService)
			ServiceSet.clsMELRADEXComConfig.DeleteServiceConfig(tServerItem.ServiceConfig.ServiceConfigId)
			Me.comboMachineName.SelectedIndex = -1

			SetButtonStates()

		Catch tEx As Exception
			MELRADEX_AssertNotify(tEx)
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try

	End Sub


	''' <summary>
	''' Runs on the worker thread. Exceptions are sent to DebugNotify instead of propagating, so
	''' RunWorkerCompleted still shows whatever message was built, which may be empty.
	''' </summary>
	Private Sub m_TestConnectionThread_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_TestConnectionThread.DoWork
		Try
			If e.Argument Is Nothing Then Exit Sub
			Dim tServerItem As SchedulerServiceItem = e.Argument

			TestAgentConnection(tServerItem)
		Catch tEx As Exception
			g_WPFThemes.DebugNotify(tEx)
		End Try
	End Sub

	''' <summary>
	''' Connection to the server thread has completed.  Need to display the results
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub m_TestConnectionThread_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_TestConnectionThread.RunWorkerCompleted
		' This handler runs on the UI thread because the worker was started from it, so touching
		' controls here is allowed.
		Me.BusyIndicator.IsBusy = False
		g_WPFThemes.DisplayAlert(m_TestConnectionMessage, Me)
		m_TestConnectionMessage = ""
	End Sub

	''' <summary>
	''' The test has two stages. A failed status query builds an error message and stops. Otherwise
	''' a success message is built, cancellation is checked once, and a ReloadSetup command is sent;
	''' its outcome appends whether the service responded. The Finally block drops connections only
	''' for a non-local service that was not already connected before the test.
	''' </summary>
	Private Sub TestAgentConnection(ServerItem As SchedulerServiceItem)
		Const cFunctName As String = "TestAgentConnection"
		Dim tFunctEntered As Integer

		Dim tComService As ComServiceItem = Nothing
		Dim tAlreadyConnected As Boolean

		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			m_TestConnectionMessage = ""
			tComService = ServerItem.ComService
			Dim tException As MELRADEXException = Nothing
			Dim tCommand As CommandRequest
			With tComService
				Try
					' This is recorded before the status call so the Finally block can tell
					' whether the connection already existed before the test.
					tAlreadyConnected = (.StatusConnected OrElse .HasScheduler)
					.StatusGetServiceStatus()
				Catch tEx As Exception
					tException = New MELRADEXException(cMELRADEX, tEx)
				End Try
				If tException IsNot Nothing Then
					m_TestConnectionMessage = String.Format(MELRADEX_Msg(4578), tComService.DisplayName) & MELRADEX_Msg(4624)
					If tException IsNot Nothing Then
						m_TestConnectionMessage &= vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(tException)
					End If
					Exit Sub
				End If
			End With

			m_TestConnectionMessage = String.Format(MELRADEX_Msg(5374), tComService.DisplayName)
			If Me.m_TestConnectionThread.CancellationPending Then
				m_TestConnectionMessage &= vbCrLf & MELRADEX_Msg(4625)
				Exit Sub
			End If
			tCommand = New CommandRequest
			tCommand.CommandType = CommandRequest.CommandTypes.ReloadSetup
			Try
				tComService.StatusSendCommand(tCommand)
			Catch tEx As Exception
				tException = New MELRADEXException(cMELRADEX, tEx)
			End Try
			If tException IsNot Nothing Then
				If cMELRADEX.IsMFT Then
					m_TestConnectionMessage &= vbCrLf & "The MFT Hub service needed to start jobs and report status does not appear to be running. "
				Else
					m_TestConnectionMessage &= vbCrLf & MELRADEX_Msg(5375)
				End If
			Else
				If cMELRADEX.IsMFT Then
					m_TestConnectionMessage &= vbCrLf & "Successfully communicated with the MFT Hub Service. "
				Else
					m_TestConnectionMessage &= vbCrLf & MELRADEX_Msg(5376)
				End If
			End If

		Catch tEx As Exception
			MELRADEX_AssertErrAttach(tEx)
			Dim tMachineName As String = MELRADEX_Msg(4626)
			If ServerItem IsNot Nothing Then
				tMachineName = ServerItem.ComService.MachineName.ComputerName
			End If
			' Any unexpected error replaces the partial message with a generic failure naming the
			' machine.
			m_TestConnectionMessage = MELRADEX_Msg(2196, tMachineName) & MELRADEX_Msg(2197) & cMELRADEX.MELRADEXErr_Description
		Finally

			' Errors while dropping connections are swallowed so they cannot replace the test
			' result message.
			Try
				If tComService IsNot Nothing AndAlso tComService IsNot ServiceSet.LocalServiceItem AndAlso Not tAlreadyConnected Then
					'don't close connections
					tComService.DropConnections(False, False, False, cMELRADEX.LogTaskId)
				End If
			Catch tEx As Exception
			End Try
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try
	End Sub

	''' <summary>
	''' Both check boxes only refresh the button states.
	''' </summary>
	Private Sub chkScheduler_Click(sender As Object, e As RoutedEventArgs) Handles chkScheduler.Click, chkIncludeStandAloneJobs.Click

		SetButtonStates()

	End Sub


	''' <summary>
	''' After SetButtonStates, Save and Cancel are forced on and the machine combo is locked. A
	''' typed access name therefore counts as an unsaved change before the config reports one.
	''' </summary>
	Private Sub txtAccessName_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtAccessName.TextChanged
		SetButtonStates()
		btnSaveConfig.IsEnabled = True
		btnCancelConfig.IsEnabled = True
		Me.comboMachineName.IsEnabled = Not Me.btnSaveConfig.IsEnabled
	End Sub

	Private Sub ServerEdit_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
		' Runs on every resize so the window stays fitted to the screen.
		WPFScreen.FitOntoScreen(Me, e)
	End Sub
End Class
