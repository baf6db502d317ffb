Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib
Imports MELRADEXFileIOShared
Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib

''' <summary>
''' Each test gets its own listener and file, because the test runner makes a new instance per test.
''' </summary>
Public Class MELRADEXComServiceSetTests
	Implements IDisposable

	Private ReadOnly m_File As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
	''' <summary>
	''' Port 0 lets the system pick a free port once the listener starts.
	''' </summary>
	Private ReadOnly m_Listener As New TcpListener(IPAddress.Loopback, 0)

	Public Sub Dispose() Implements IDisposable.Dispose
		' Stopping the listener makes a pending AcceptTcpClient in Serve throw, which ends that
		' background task.
		m_Listener.Stop()
		File.Delete(m_File)
	End Sub

	''' <summary>
	''' The item of a machine configured at 127.0.0.1 and Port, as the program makes it.
	''' </summary>
	Private Function ServiceItemAt(Port As Integer) As ComServiceItem
		Dim tConfig As New MELRADEXComConfig(m_File)

		tConfig.FindOrCreateServiceConfig("TestMachine", "127.0.0.1", MFTEnums.AgentConfig_Flags.ProbeForNewScheduler, MFTEnums.BindingTypes.NetTcp, MFTEnums.EncryptionTypes.RC4, Port, MFTEnums.Server_ServiceConfigsFlags.ContainsChanges)
		' The service set is built on the configuration that was just given the machine, so the
		' item uses that port.
		Return New ComServiceSet(tConfig).FindOrCreateServiceItem("TestMachine", "127.0.0.1", MFTEnums.AgentConfig_Flags.ProbeForNewScheduler)
	End Function

	''' <summary>
	''' A free port of 127.0.0.1, with the stand-in service on it when Serve is set.
	''' </summary>
	Private Function ServicePort(Serve As Boolean) As Integer
		m_Listener.Start()
		' When not serving, the listener is stopped at once, so nothing accepts connections at the
		' address the item uses.
		If Serve Then Task.Run(Sub() SchedulerService.Program.Serve(m_Listener)) Else m_Listener.Stop()
		Return CType(m_Listener.LocalEndpoint, IPEndPoint).Port
	End Function

	<Fact>
	Public Sub StatusCommandAndDropReachTheService()
		Dim tItem As ComServiceItem = ServiceItemAt(ServicePort(True))

		tItem.StatusGetServiceStatus()
		Assert.True(tItem.StatusConnected)
		Assert.Equal(CommunicationState.Opened, tItem.StatusClientState)
		Assert.True(tItem.HasScheduler)
		Assert.Equal(MELRADEXComConfig.ComputerService.IsService, tItem.ComputerConfig.ServiceConfigsFlags)
		tItem.StatusSendCommand(New CommandRequest With {.CommandType = CommandRequest.CommandTypes.ReloadSetup})
		tItem.DropConnections(False, False, False, 0)
		Assert.Equal(CommunicationState.Closed, tItem.StatusClientState)
	End Sub

	<Fact>
	Public Sub ErrorReplyIsThrown()
		Dim tItem As ComServiceItem = ServiceItemAt(ServicePort(True))

		Dim tError = Assert.Throws(Of MELRADEXException)(Sub() tItem.StatusSendCommand(New CommandRequest With {.CommandType = 99}))
		Assert.Equal("Unknown request: COMMAND 99", tError.Message)
	End Sub

	<Fact>
	Public Sub PortWhereNothingListensFaults()
		Dim tItem As ComServiceItem = ServiceItemAt(ServicePort(False))

		Assert.ThrowsAny(Of Exception)(Sub() tItem.StatusGetServiceStatus())
		' A failed status call must leave the client Faulted and the item marked as not connected.
		Assert.Equal(CommunicationState.Faulted, tItem.StatusClientState)
		Assert.False(tItem.StatusConnected)
	End Sub

End Class
