Imports System.IO
Imports System.Net.Sockets
Imports System.ServiceModel
Imports MELRADEXComConfigLib
Imports MELRADEXFileIOShared
Imports MELRADEXStdBaseLib
Imports MELRADEXStdBaseWLib
Imports MELRADEXStdEnumLib

Namespace MELRADEXComServiceSetLib

	''' <summary>
	''' The machines whose scheduler services this program talks to, one ComServiceItem a computer.
	''' </summary>
	Public Class ComServiceSet
		Private ReadOnly m_Items As New List(Of ComServiceItem)

		Public ReadOnly Property clsMELRADEXComConfig As MELRADEXComConfig

		Public Sub New(clsMELRADEXComConfig As MELRADEXComConfig)
			_clsMELRADEXComConfig = clsMELRADEXComConfig
		End Sub

		''' <summary>
		''' The item of ComputerName, made with the machine's connection from the configuration when
		''' there is none yet. AccessName and Flags say how the caller came to the machine; what the
		''' item connects to is the configuration's.
		''' </summary>
		Public Function FindOrCreateServiceItem(ComputerName As String, AccessName As String, Flags As MFTEnums.AgentConfig_Flags) As ComServiceItem
			Dim tItem As ComServiceItem = FindServiceItem(ComputerName)

			If tItem Is Nothing Then
				tItem = New ComServiceItem(ComputerName) With {.ComputerConfig = clsMELRADEXComConfig.ReloadComputerConfig(ComputerName)}
				m_Items.Add(tItem)
			End If
			Return tItem
		End Function

		Private Function FindServiceItem(ComputerName As String) As ComServiceItem
			Return m_Items.Find(Function(tItem) tItem.ComServerName.Equals(ComputerName, StringComparison.OrdinalIgnoreCase))
		End Function

		Public Sub RemoveComServiceItem(Item As ComServiceItem)
			Item.DropConnections(False, False, False, cMELRADEX.LogTaskId)
			m_Items.Remove(Item)
		End Sub

		''' <summary>The item of this computer, Nothing while there is none.</summary>
		Public ReadOnly Property LocalServiceItem As ComServiceItem
			Get
				Return FindServiceItem(MachineName.LocalMachine.ComputerName)
			End Get
		End Property
	End Class

	''' <summary>
	''' One machine's scheduler service and the TCP connection to it, open from the first request
	''' until DropConnections. A request is one line and so is its reply: STATUS is answered
	''' "OK flags scheduler" (the ComputerService flags, and 1 or 0 for a scheduler), COMMAND with a
	''' CommandType "OK", and a request that fails "ERROR text".
	''' </summary>
	Public Class ComServiceItem
		Private Const ModuleName As String = "ComServiceItem"
		Private m_Client As TcpClient
		Private m_Reader As StreamReader
		Private m_Writer As StreamWriter

		Public ReadOnly Property ComServerName As String
		Public ReadOnly Property MachineName As MachineName
		Public Property ComputerConfig As ComputerConfig
		Public ReadOnly Property AutoDiscovered As Boolean
		Public ReadOnly Property StatusConnected As Boolean
		Public ReadOnly Property StatusClientState As CommunicationState = CommunicationState.Created
		Public ReadOnly Property HasScheduler As Boolean

		Public Sub New(ComServerName As String)
			_ComServerName = ComServerName
			_MachineName = New MachineName(ComServerName)
		End Sub

		Public ReadOnly Property DisplayName As String
			Get
				Return ComServerName
			End Get
		End Property

		''' <summary>
		''' Asks the service how it runs and whether it has a scheduler.
		''' </summary>
		Public Sub StatusGetServiceStatus()
			Const cFunctName As String = "StatusGetServiceStatus"
			Dim tFunctEntered As Integer
			Dim tReply() As String

			Try
				tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
				tReply = Request("STATUS")
				ComputerConfig.ServiceConfigsFlags = CInt(tReply(1))
				_HasScheduler = tReply(2) = "1"
				_StatusConnected = True
			Finally
				cMELRADEX.MELRADEXExit(tFunctEntered)
			End Try
		End Sub

		Public Sub StatusSendCommand(Command As CommandRequest)
			Const cFunctName As String = "StatusSendCommand"
			Dim tFunctEntered As Integer

			Try
				tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
				Request("COMMAND " & Command.CommandType.ToString())
			Finally
				cMELRADEX.MELRADEXExit(tFunctEntered)
			End Try
		End Sub

		''' <summary>
		''' Closes the connection, after which nothing is known of the service. The flags are taken as
		''' callers pass them: the item has one connection, which closes whatever they say.
		''' </summary>
		Public Sub DropConnections(DropStatus As Boolean, DropCommands As Boolean, DropEvents As Boolean, TaskId As Integer)
			m_Client?.Close()
			m_Client = Nothing
			_StatusConnected = False
			_HasScheduler = False
			_StatusClientState = CommunicationState.Closed
			cMELRADEX.cMELRADEXLog.InsertMsg($"Task {TaskId}: connection to {DisplayName} closed", True)
		End Sub

		''' <summary>
		''' Sends one request line and returns the words of the reply. ERROR is thrown as a
		''' MELRADEXException; a connection that fails is closed and left Faulted.
		''' </summary>
		Private Function Request(Line As String) As String()
			Dim tReply As String

			Try
				If m_Client Is Nothing Then Connect()
				m_Writer.WriteLine(Line)
				tReply = m_Reader.ReadLine()
				If tReply Is Nothing Then Throw New IOException(DisplayName & " closed the connection.")
			Catch
				DropConnections(False, False, False, cMELRADEX.LogTaskId)
				_StatusClientState = CommunicationState.Faulted
				Throw
			End Try
			If tReply.StartsWith("ERROR ") Then Throw New MELRADEXException(cMELRADEX, tReply.Substring(6))
			Return tReply.Split(" "c)
		End Function

		''' <summary>
		''' Connects to the access name and port of ComputerConfig, waiting its timeout (0: no limit).
		''' </summary>
		Private Sub Connect()
			Dim tMilliseconds As Integer = If(ComputerConfig.TimeoutSeconds > 0, ComputerConfig.TimeoutSeconds * 1000, Threading.Timeout.Infinite)

			_StatusClientState = CommunicationState.Opening
			m_Client = New TcpClient With {.ReceiveTimeout = tMilliseconds, .SendTimeout = tMilliseconds}
			If Not m_Client.ConnectAsync(ComputerConfig.AccessName, ComputerConfig.Port).Wait(tMilliseconds) Then
				Throw New TimeoutException($"{DisplayName} did not answer in {ComputerConfig.TimeoutSeconds} seconds.")
			End If
			m_Reader = New StreamReader(m_Client.GetStream())
			m_Writer = New StreamWriter(m_Client.GetStream()) With {.AutoFlush = True, .NewLine = vbLf}
			_StatusClientState = CommunicationState.Opened
		End Sub
	End Class

End Namespace
