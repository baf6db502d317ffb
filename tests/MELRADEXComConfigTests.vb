Imports System.IO
Imports MELRADEXComConfigLib
Imports MELRADEXStdEnumLib

''' <summary>
''' Each test runs on a new instance, so every test gets its own temporary file and configuration,
''' and Dispose removes that file afterwards.
''' </summary>
Public Class MELRADEXComConfigTests
	Implements IDisposable

	''' <summary>
	''' A new GUID per instance keeps tests from reading or overwriting each other's files.
	''' </summary>
	Private ReadOnly m_File As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
	Private ReadOnly m_Config As New MELRADEXComConfig(m_File)

	Public Sub Dispose() Implements IDisposable.Dispose
		' File.Delete does nothing when the file is missing, so tests that never save still clean
		' up without error.
		File.Delete(m_File)
	End Sub

	''' <summary>
	''' Adds a machine as ServerEdit's "add machine" does.
	''' </summary>
	Private Function AddMachine(ComputerName As String, AccessName As String) As ServiceConfig
		Return m_Config.FindOrCreateServiceConfig(ComputerName, AccessName, MFTEnums.AgentConfig_Flags.ProbeForNewScheduler, MFTEnums.BindingTypes.NetTcp, MFTEnums.EncryptionTypes.RC4, 0, MFTEnums.Server_ServiceConfigsFlags.ContainsChanges)
	End Function

	<Fact>
	Public Sub MachineIsFoundInAnyCaseAndAfterSaving()
		Dim tMachine As ServiceConfig = AddMachine("Alpha", "")

		' A second call that differs only in case returns the same object, and its new access name
		' does not replace the first one.
		Assert.Same(tMachine, AddMachine("ALPHA", "other.example"))
		' The machine was added with an empty access name, and the test expects the connection to
		' take the computer name instead.
		Assert.Equal("Alpha", tMachine.Connections.Single().AccessName)
		m_Config.WriteXMLDatabase()
		Assert.False(m_Config.DBHasChanges)
		Dim tReread As New MELRADEXComConfig(m_File)
		' After the file is reread, a lower-case lookup with all-zero settings finds the same id
		' rather than creating a machine.
		Assert.Equal(tMachine.ServiceConfigId, tReread.FindOrCreateServiceConfig("alpha", "", 0, 0, 0, 0, 0).ServiceConfigId)
		' The machine was added with port 0, yet the reread value must equal DefaultPort.
		Assert.Equal(MELRADEXComConfig.DefaultPort, tReread.ReloadComputerConfig("alpha").Port)
	End Sub

	<Fact>
	Public Sub DiscardChangesDropsAnUnsavedMachine()
		AddMachine("Alpha", "")
		m_Config.DiscardChanges()

		Assert.False(m_Config.DBHasChanges)
		' Discarding removes a machine that was never written and clears the change flag.
		Assert.Empty(m_Config.ServiceConfigs)
	End Sub

	<Fact>
	Public Sub ConnectionsAddedAndDeletedShowInTheListAndTheFile()
		Dim tMachine As ServiceConfig = AddMachine("Alpha", "")
		Dim tConnections = tMachine.Connections
		Dim tAdded As ConnectionConfig = tMachine.AddConnection()

		tAdded.Port = 9000
		tMachine.DeleteConnection(tConnections(0).AgentConfigId)
		' The list taken before the add and the delete must still be the live list, so holders of
		' it see both changes.
		Assert.Same(tConnections, tMachine.Connections)
		Assert.Equal({tAdded}, tMachine.Connections)
		m_Config.WriteXMLDatabase()
		Assert.Equal(9000, New MELRADEXComConfig(m_File).ServiceConfigs.Single().Connections.Single().Port)
	End Sub

	<Fact>
	Public Sub AccessNameOfAnotherMachineIsFound()
		Dim tAlpha As ServiceConfig = AddMachine("Alpha", "alpha.example")
		AddMachine("Beta", "beta.example")

		' The search ignores case and returns the other machine's name; the machine's own access
		' name yields "".
		Assert.Equal("Beta", tAlpha.DuplicateAccessNameUse("BETA.example"))
		Assert.Equal("", tAlpha.DuplicateAccessNameUse("alpha.example"))
		' ServerAddForm's check of a new machine's access name
		Dim DBC As DBAgentConfig = m_Config.CloneConfigDataset()
		' Both sides are upper-cased so the match ignores case, and GAMMA, the machine being
		' added, is left out.
		Dim qry = From services In DBC.ServiceConfigs
				  Join agents In DBC.AgentConfigs On services.ServiceConfigId Equals agents.ServiceConfigId
				  Where services.ComputerName.ToUpper() <> "GAMMA" AndAlso agents.AccessName.ToUpper() = "BETA.EXAMPLE"
				  Select services.ComputerName
		Assert.Equal("Beta", qry.FirstOrDefault)
	End Sub

	<Fact>
	Public Sub DeletedMachineLeavesTheFileWithItsConnections()
		Dim tAlpha As ServiceConfig = AddMachine("Alpha", "")
		AddMachine("Beta", "")
		m_Config.WriteXMLDatabase()

		m_Config.DeleteServiceConfig(tAlpha.ServiceConfigId)
		' No second WriteXMLDatabase runs, so the test expects DeleteServiceConfig to update the
		' file itself.
		Dim tReread As New MELRADEXComConfig(m_File)
		Assert.Equal("Beta", tReread.ServiceConfigs.Single().ComputerName)
		' A single agent row left means Alpha's connection went with it.
		Assert.Single(tReread.CloneConfigDataset().AgentConfigs)
	End Sub

End Class
