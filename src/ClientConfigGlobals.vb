Imports System.Collections.ObjectModel
Imports System.Configuration
Imports System.IO
Imports System.Windows
Imports MELRADEXComConfigLib
Imports MELRADEXComServiceSetLib
Imports MELRADEXStdBaseLib
Imports SPIWPFLib

''' <summary>
''' The program's shared objects, and its start.
''' </summary>
Public Module ClientConfigGlobals
	Private Const ModuleName As String = "ClientConfigGlobals"

	''' <summary>
	''' Must be assigned before LoadServersList runs, as that method reads its configuration through
	''' ServiceSet.
	''' </summary>
	Public ServiceSet As ComServiceSet
	''' <summary>
	''' LoadServersList clears and refills this one collection rather than replacing it, so anything
	''' bound to it sees the new list.
	''' </summary>
	Public g_Servers As New ObservableCollection(Of SchedulerServiceItem)
	Public g_ClientConfig As ClientConfig

	''' <summary>
	''' Reads App.config (a relative file name is beside the program), loads the configuration and
	''' the list of machines, and runs ServerEdit.
	''' </summary>
	<STAThread>
	Public Sub Main()
		Const cFunctName As String = "Main"
		Dim tFunctEntered As Integer
		Dim tSettings As Specialized.NameValueCollection = ConfigurationManager.AppSettings
		Dim tDirectory As String = AppDomain.CurrentDomain.BaseDirectory
		Dim tComConfig As MELRADEXComConfig

		Try
			' Set before MELRADEXEnter so that Main's own entry is logged; a missing or empty
			' setting leaves the log inactive.
			If Len(tSettings("LogFile")) > 0 Then cMELRADEX.cMELRADEXLog.LogFile = Path.Combine(tDirectory, tSettings("LogFile"))
			tFunctEntered = cMELRADEX.MELRADEXEnter(ModuleName & "." & cFunctName)
			cMELRADEX.MELRADEXProgramId = MELRADEXBase.MELRADEXProgramIds.MELRADEXClientConfig
			tComConfig = New MELRADEXComConfig(Path.Combine(tDirectory, tSettings("ConfigFile")))
			' Enum.Parse throws on a name that is not a member, and the Catch below shows that
			' error in an alert.
			tComConfig.ProductId = [Enum].Parse(GetType(MELRADEXBase.ProductIds), tSettings("ProductId"))
			tComConfig.ProductCategory = [Enum].Parse(GetType(MELRADEXBase.ProductCategories), tSettings("ProductCategory"))
			cMELRADEX.IsMFT = tComConfig.ProductId = MELRADEXBase.ProductIds.MFT
			ServiceSet = New ComServiceSet(tComConfig)
			g_ClientConfig = New ClientConfig(Path.Combine(tDirectory, tSettings("HelpFile")))
			g_ClientConfig.LoadServersList()
			' Run returns only when the application ends.
			Call New Application().Run(New ServerEdit)
		Catch tEx As Exception
			MELRADEX_AssertNotify(tEx)
		Finally
			cMELRADEX.MELRADEXExit(tFunctEntered)
		End Try
	End Sub
End Module
