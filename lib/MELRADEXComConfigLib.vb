Imports System.Collections.ObjectModel
Imports System.IO
Imports MELRADEXStdBaseLib
Imports MELRADEXStdEnumLib

Namespace MELRADEXComConfigLib

	''' <summary>
	''' The connection configuration as a DataSet: one ServiceConfigs row a machine and one
	''' AgentConfigs row a connection of it. Deleting a machine's row deletes its connections.
	''' </summary>
	Public Class DBAgentConfig
		Inherits DataSet

		Friend Const cMachineConnections As String = "MachineConnections"

		Public Sub New()
			DataSetName = "DBAgentConfig"
			Tables.Add(New ServiceConfigsDataTable)
			Tables.Add(New AgentConfigsDataTable)
			Relations.Add(cMachineConnections, ServiceConfigs.Columns("ServiceConfigId"), AgentConfigs.Columns("ServiceConfigId"))
		End Sub

		Public ReadOnly Property ServiceConfigs As ServiceConfigsDataTable
			Get
				Return Tables("ServiceConfigs")
			End Get
		End Property

		Public ReadOnly Property AgentConfigs As AgentConfigsDataTable
			Get
				Return Tables("AgentConfigs")
			End Get
		End Property

		Public Class ServiceConfigsDataTable
			Inherits TypedTableBase(Of ServiceConfigsRow)

			Public Sub New()
				TableName = "ServiceConfigs"
				PrimaryKey = {Columns.Add("ServiceConfigId", GetType(Guid))}
				Columns.Add("ComputerName", GetType(String))
				Columns.Add("SourceDBName", GetType(String))
				Columns.Add("Flags", GetType(Integer))
			End Sub

			Protected Overrides Function NewRowFromBuilder(Builder As DataRowBuilder) As DataRow
				Return New ServiceConfigsRow(Builder)
			End Function
		End Class

		Public Class AgentConfigsDataTable
			Inherits TypedTableBase(Of AgentConfigsRow)

			Public Sub New()
				TableName = "AgentConfigs"
				PrimaryKey = {Columns.Add("AgentConfigId", GetType(Guid))}
				Columns.Add("ServiceConfigId", GetType(Guid))
				Columns.Add("AccessName", GetType(String))
				For Each tName As String In {"Port", "TimeoutSeconds", "EncryptionType", "BindingType", "Flags"}
					Columns.Add(tName, GetType(Integer))
				Next
			End Sub

			Protected Overrides Function NewRowFromBuilder(Builder As DataRowBuilder) As DataRow
				Return New AgentConfigsRow(Builder)
			End Function
		End Class

		Public Class ServiceConfigsRow
			Inherits DataRow

			Friend Sub New(Builder As DataRowBuilder)
				MyBase.New(Builder)
			End Sub

			Public ReadOnly Property ServiceConfigId As Guid
				Get
					Return Me("ServiceConfigId")
				End Get
			End Property

			Public ReadOnly Property ComputerName As String
				Get
					Return Me("ComputerName")
				End Get
			End Property
		End Class

		Public Class AgentConfigsRow
			Inherits DataRow

			Friend Sub New(Builder As DataRowBuilder)
				MyBase.New(Builder)
			End Sub

			Public ReadOnly Property ServiceConfigId As Guid
				Get
					Return Me("ServiceConfigId")
				End Get
			End Property

			Public ReadOnly Property AccessName As String
				Get
					Return Me("AccessName")
				End Get
			End Property
		End Class
	End Class

	''' <summary>
	''' The connection configuration of this program, kept in one XML file.
	''' </summary>
	Public Class MELRADEXComConfig
		Private Const ModuleName As String = "MELRADEXComConfig"

		''' <summary>The port that a connection with port 0 uses.</summary>
		Public Const DefaultPort As Integer = 8733
		Friend Const DefaultTimeoutSeconds As Integer = 30

		''' <summary>How a machine's service runs, as the service reports it.</summary>
		<Flags>
		Public Enum ComputerService
			IsService = 1
			IsDesktopApplication = 2
			MELRADEXClientConfigApp = 4
		End Enum

		Private ReadOnly m_File As String
		Private ReadOnly m_DB As New DBAgentConfig

		Public Property ProductId As MELRADEXBase.ProductIds
		Public Property ProductCategory As MELRADEXBase.ProductCategories

		''' <summary>The machines, one object each for as long as the machine is configured.</summary>
		Public ReadOnly Property ServiceConfigs As New List(Of ServiceConfig)

		''' <summary>
		''' The configuration kept in XMLFile, read from it when it exists.
		''' </summary>
		Public Sub New(XMLFile As String)
			m_File = XMLFile
			If File.Exists(XMLFile) Then
				m_DB.ReadXml(XMLFile)
				m_DB.AcceptChanges()
			End If
			For Each tRow As DBAgentConfig.ServiceConfigsRow In m_DB.ServiceConfigs
				ServiceConfigs.Add(New ServiceConfig(tRow))
			Next
		End Sub

		Public ReadOnly Property PortDescription As String
			Get
				Return $"Port 0 connects to the default port, {DefaultPort}."
			End Get
		End Property

		Public ReadOnly Property DBHasChanges As Boolean
			Get
				Return m_DB.HasChanges()
			End Get
		End Property

		''' <summary>
		''' Finds the machine by its computer name, whatever the letter case, else adds it with one
		''' connection, to AccessName or, when that is empty, to the computer name. Port 0 stands for
		''' DefaultPort.
		''' </summary>
		Public Function FindOrCreateServiceConfig(ComputerName As String, AccessName As String, AgentFlags As MFTEnums.AgentConfig_Flags, BindingType As MFTEnums.BindingTypes, EncryptionType As MFTEnums.EncryptionTypes, Port As Integer, ServiceFlags As MFTEnums.Server_ServiceConfigsFlags) As ServiceConfig
			Const cFunctName As String = "FindOrCreateServiceConfig"
			Dim tFunctEntered As Integer
			Dim tConfig As ServiceConfig

			Try
				tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
				tConfig = FindServiceConfig(ComputerName)
				If tConfig Is Nothing Then
					tConfig = New ServiceConfig(m_DB.ServiceConfigs.Rows.Add(Guid.NewGuid, ComputerName, "", CInt(ServiceFlags)))
					tConfig.AddConnection(If(Len(AccessName) = 0, ComputerName, AccessName), AgentFlags, BindingType, EncryptionType, Port)
					ServiceConfigs.Add(tConfig)
				End If
				Return tConfig
			Finally
				cMELRADEX.MELRADEXExit(tFunctEntered)
			End Try
		End Function

		Private Function FindServiceConfig(ComputerName As String) As ServiceConfig
			Return ServiceConfigs.Find(Function(tConfig) tConfig.ComputerName.Equals(ComputerName, StringComparison.OrdinalIgnoreCase))
		End Function

		''' <summary>
		''' Saves the configuration to its file and accepts its changes.
		''' </summary>
		Public Sub WriteXMLDatabase()
			Const cFunctName As String = "WriteXMLDatabase"
			Dim tFunctEntered As Integer

			Try
				tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
				m_DB.WriteXml(m_File)
				m_DB.AcceptChanges()
			Finally
				cMELRADEX.MELRADEXExit(tFunctEntered)
			End Try
		End Sub

		''' <summary>
		''' Goes back to the configuration as it was last saved.
		''' </summary>
		Public Sub DiscardChanges()
			Const cFunctName As String = "DiscardChanges"
			Dim tFunctEntered As Integer

			Try
				tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
				m_DB.RejectChanges()
				ServiceConfigs.RemoveAll(Function(tConfig) tConfig.m_Row.RowState = DataRowState.Detached)
				ServiceConfigs.ForEach(Sub(tConfig) tConfig.LoadConnections())
			Finally
				cMELRADEX.MELRADEXExit(tFunctEntered)
			End Try
		End Sub

		''' <summary>
		''' Removes the machine with its connections and saves, as nothing stays selected to save it later.
		''' </summary>
		Public Sub DeleteServiceConfig(ServiceConfigId As Guid)
			Const cFunctName As String = "DeleteServiceConfig"
			Dim tFunctEntered As Integer
			Dim tConfig As ServiceConfig

			Try
				tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
				tConfig = ServiceConfigs.Find(Function(tFound) tFound.ServiceConfigId = ServiceConfigId)
				tConfig.m_Row.Delete()
				ServiceConfigs.Remove(tConfig)
				WriteXMLDatabase()
			Finally
				cMELRADEX.MELRADEXExit(tFunctEntered)
			End Try
		End Sub

		''' <summary>
		''' What a ComServiceItem needs of the machine ComServerName: its current connection, with
		''' port 0 read as DefaultPort. A machine with no connection gets no access name.
		''' </summary>
		Public Function ReloadComputerConfig(ComServerName As String) As ComputerConfig
			Dim tConfig As ServiceConfig = FindServiceConfig(ComServerName)
			Dim tResult As New ComputerConfig

			If tConfig IsNot Nothing AndAlso tConfig.Connections.Count > 0 Then
				With tConfig.Connections(0)
					tResult.AccessName = .AccessName
					tResult.Port = If(.Port = 0, DefaultPort, .Port)
					tResult.TimeoutSeconds = .TimeoutSeconds
				End With
			End If
			Return tResult
		End Function

		''' <summary>
		''' A copy of the configuration as it stands, without the rows deleted since the last save.
		''' </summary>
		Public Function CloneConfigDataset() As DBAgentConfig
			Dim tCopy As DBAgentConfig = m_DB.Copy()

			tCopy.AcceptChanges()
			Return tCopy
		End Function
	End Class

	''' <summary>
	''' One machine of the configuration and its connections.
	''' </summary>
	Public Class ServiceConfig
		Friend ReadOnly m_Row As DBAgentConfig.ServiceConfigsRow

		''' <summary>The machine's connections: the same collection for the object's life.</summary>
		Public ReadOnly Property Connections As New ObservableCollection(Of ConnectionConfig)

		Friend Sub New(Row As DBAgentConfig.ServiceConfigsRow)
			m_Row = Row
			LoadConnections()
		End Sub

		Public ReadOnly Property ServiceConfigId As Guid
			Get
				Return m_Row.ServiceConfigId
			End Get
		End Property

		Public ReadOnly Property ComputerName As String
			Get
				Return m_Row.ComputerName
			End Get
		End Property

		Public ReadOnly Property SourceDBName As String
			Get
				Return m_Row("SourceDBName")
			End Get
		End Property

		Public Property Flags As MFTEnums.Server_ServiceConfigsFlags
			Get
				Return m_Row("Flags")
			End Get
			Set(value As MFTEnums.Server_ServiceConfigsFlags)
				m_Row("Flags") = CInt(value)
			End Set
		End Property

		''' <summary>The connection used to reach the machine: its first.</summary>
		Public ReadOnly Property CurConnAgentConfigId As Guid
			Get
				Return If(Connections.Count > 0, Connections(0).AgentConfigId, Guid.Empty)
			End Get
		End Property

		''' <summary>
		''' Adds a connection to the machine's own name at the default port.
		''' </summary>
		Public Function AddConnection() As ConnectionConfig
			Return AddConnection(ComputerName, MFTEnums.AgentConfig_Flags.ProbeForNewScheduler, MFTEnums.BindingTypes.NetTcp, MFTEnums.EncryptionTypes.RC4, 0)
		End Function

		Friend Function AddConnection(AccessName As String, Flags As MFTEnums.AgentConfig_Flags, BindingType As MFTEnums.BindingTypes, EncryptionType As MFTEnums.EncryptionTypes, Port As Integer) As ConnectionConfig
			Dim tAgents As DBAgentConfig.AgentConfigsDataTable = CType(m_Row.Table.DataSet, DBAgentConfig).AgentConfigs
			Dim tConnection As New ConnectionConfig(tAgents.Rows.Add(Guid.NewGuid, ServiceConfigId, AccessName, Port, MELRADEXComConfig.DefaultTimeoutSeconds, CInt(EncryptionType), CInt(BindingType), CInt(Flags)))

			Connections.Add(tConnection)
			Return tConnection
		End Function

		Public Sub DeleteConnection(AgentConfigId As Guid)
			Dim tConnection As ConnectionConfig = Connections.First(Function(tFound) tFound.AgentConfigId = AgentConfigId)

			tConnection.m_Row.Delete()
			Connections.Remove(tConnection)
		End Sub

		''' <summary>
		''' The computer name of another machine that has a connection with this access name, whatever
		''' the letter case, else "".
		''' </summary>
		Public Function DuplicateAccessNameUse(AccessName As String) As String
			For Each tAgent As DBAgentConfig.AgentConfigsRow In m_Row.Table.DataSet.Tables("AgentConfigs").Select()
				If tAgent.ServiceConfigId <> ServiceConfigId AndAlso tAgent.AccessName.Equals(AccessName, StringComparison.OrdinalIgnoreCase) Then
					Return tAgent.GetParentRow(DBAgentConfig.cMachineConnections)("ComputerName")
				End If
			Next
			Return ""
		End Function

		''' <summary>
		''' Fills Connections anew from the machine's connection rows.
		''' </summary>
		Friend Sub LoadConnections()
			Connections.Clear()
			For Each tRow As DBAgentConfig.AgentConfigsRow In m_Row.GetChildRows(DBAgentConfig.cMachineConnections)
				Connections.Add(New ConnectionConfig(tRow))
			Next
		End Sub
	End Class

	''' <summary>
	''' One connection of a machine. It reads and writes its row, so an edit shows in DBHasChanges.
	''' </summary>
	Public Class ConnectionConfig
		Private Shared ReadOnly m_Schemes() As String = {"net.tcp", "net.pipe", "http"}
		Friend ReadOnly m_Row As DBAgentConfig.AgentConfigsRow

		''' <summary>The encryption types that a connection can take.</summary>
		Public Shared ReadOnly Property DisplayEncryptionTypes As Array = [Enum].GetValues(GetType(MFTEnums.EncryptionTypes))

		Friend Sub New(Row As DBAgentConfig.AgentConfigsRow)
			m_Row = Row
		End Sub

		Public ReadOnly Property AgentConfigId As Guid
			Get
				Return m_Row("AgentConfigId")
			End Get
		End Property

		Public ReadOnly Property ServiceConfigId As Guid
			Get
				Return m_Row.ServiceConfigId
			End Get
		End Property

		Public Property AccessName As String
			Get
				Return m_Row.AccessName
			End Get
			Set(value As String)
				m_Row("AccessName") = value
			End Set
		End Property

		Public Property Port As Integer
			Get
				Return m_Row("Port")
			End Get
			Set(value As Integer)
				m_Row("Port") = value
			End Set
		End Property

		Public Property TimeoutSeconds As Integer
			Get
				Return m_Row("TimeoutSeconds")
			End Get
			Set(value As Integer)
				m_Row("TimeoutSeconds") = value
			End Set
		End Property

		Public Property EncryptionType As MFTEnums.EncryptionTypes
			Get
				Return m_Row("EncryptionType")
			End Get
			Set(value As MFTEnums.EncryptionTypes)
				m_Row("EncryptionType") = CInt(value)
			End Set
		End Property

		Public Property BindingType As MFTEnums.BindingTypes
			Get
				Return m_Row("BindingType")
			End Get
			Set(value As MFTEnums.BindingTypes)
				m_Row("BindingType") = CInt(value)
			End Set
		End Property

		Public Property Flags As MFTEnums.AgentConfig_Flags
			Get
				Return m_Row("Flags")
			End Get
			Set(value As MFTEnums.AgentConfig_Flags)
				m_Row("Flags") = CInt(value)
			End Set
		End Property

		Public ReadOnly Property IsNetTcp As Boolean
			Get
				Return BindingType = MFTEnums.BindingTypes.NetTcp
			End Get
		End Property

		Public ReadOnly Property IsWSDualHttp As Boolean
			Get
				Return BindingType = MFTEnums.BindingTypes.WSDualHttp
			End Get
		End Property

		''' <summary>The connection's address.</summary>
		Public Overrides Function ToString() As String
			Return $"{m_Schemes(BindingType)}://{AccessName}:{Port}"
		End Function
	End Class

	''' <summary>
	''' What a ComServiceItem needs of its machine: the current connection, and how the service last
	''' reported itself.
	''' </summary>
	Public Class ComputerConfig
		Public Property ServiceConfigsFlags As MELRADEXComConfig.ComputerService
		Public Property AccessName As String
		Public Property Port As Integer
		Public Property TimeoutSeconds As Integer
	End Class

End Namespace
