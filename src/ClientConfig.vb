Imports MELRADEXComConfigLib
Imports MELRADEXStdBaseLib

''' <summary>
''' The client configuration program: its help and its list of machines.
''' </summary>
Public Class ClientConfig
	Private Const ModuleName As String = "ClientConfig"

	''' <summary>The help file, beside the program.</summary>
	Public ReadOnly Property HelpNameSpace As String

	Public Sub New(HelpNameSpace As String)
		_HelpNameSpace = HelpNameSpace
	End Sub

	''' <summary>
	''' Fills g_Servers anew, in order: one item for each configured machine, with its service item.
	''' </summary>
	Public Sub LoadServersList()
		Const cFunctName As String = "LoadServersList"
		Dim tFunctEntered As Integer
		Dim tServers As New List(Of SchedulerServiceItem)

		Try
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			For Each tConfig As ServiceConfig In ServiceSet.clsMELRADEXComConfig.ServiceConfigs
				tServers.Add(New SchedulerServiceItem(tConfig, ServiceSet.FindOrCreateServiceItem(tConfig.ComputerName, "", 0)))
			Next
			tServers.Sort()
			g_Servers.Clear()
			tServers.ForEach(AddressOf g_Servers.Add)
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try
	End Sub
End Class
