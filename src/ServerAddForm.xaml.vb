' A modal WPF dialog collects the computer name and access name of a server to add. The caller
' uses AddNewServer, which shows the window and then reads back two fields. Only the Save handler
' fills those fields, after its checks pass, so closing the window any other way returns empty
' strings. Every handler pairs MELRADEXEnter with MELRADEXExit in a Finally block, so the exit
' call runs even when an exception is caught.
Imports System.Threading
Imports System.Windows
Imports MELRADEXComConfigLib
Imports MELRADEXStdBaseWLib
Imports MELRADEXStdBaseLib
Imports SPIWPFLib

Friend Class ServerAddForm

	Private Const ModuleName As String = "ServerAddForm"
	''' <summary>
	''' These fields stay empty unless btnSaveAdd_Click passes every check, so Cancel or closing the
	''' window makes AddNewServer return "".
	''' </summary>
	Private m_ServerName As String = ""
	Private m_AccessName As String = ""

	Public Sub New()
		' This call is required by Visual Studio designer
		InitializeComponent()

	End Sub

	''' <summary>
	''' The XAML reads these label properties through the binding set up in the Loaded handler,
	''' where DataContext is set to the window itself.
	''' </summary>
	Public ReadOnly Property LabelComputerName() As String
		Get
			Return MELRADEX_Msg(6901)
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
	Public ReadOnly Property LabelDNSTooltip() As String
		Get
			Return MELRADEX_Msg(6904)
		End Get
	End Property
	Public ReadOnly Property LabelCancel() As String
		Get
			Return MELRADEX_Msg(3)
		End Get
	End Property
	Public ReadOnly Property LabelSave() As String
		Get
			Return MELRADEX_Msg(6905)
		End Get
	End Property

	Private Sub ServerAddForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		Dim SPIEntry As Integer

		Try
			SPIEntry = cMELRADEX.MELRADEXEnter("ServerAddForm.ServerAddForm_Loaded")

			'Setup theme information
			g_WPFThemes.SetWindowToTheme(Me)
			g_WPFThemes.SetPanelToTheme(Me.panelPage)

			' The window itself becomes the binding source, so the Label properties above resolve.
			Me.DataContext = Me

			Dim isEnglish = System.Threading.Thread.CurrentThread.CurrentUICulture.Name.StartsWith("en")
			Me.Title = MELRADEX_Msg(6906)

			' The intro text depends on the product id and category of the shared configuration.
			' In the non-server branch, lblIntro1 is set only when isEnglish is False.
			If ServiceSet.clsMELRADEXComConfig.ProductId = MELRADEXBase.ProductIds.ContegoServer OrElse
					  ServiceSet.clsMELRADEXComConfig.ProductId = MELRADEXBase.ProductIds.GPAutoSaveServer Then

				If ServiceSet.clsMELRADEXComConfig.ProductCategory = MELRADEXBase.ProductCategories.SureSyncMFT Then
					lblIntro1.Text = $"Add a SureSync MFT Hub that defines jobs that synchronize with this machine. "
				Else
					lblIntro1.Text = MELRADEX_Msg(6907) & MELRADEX_Msg(6908)
				End If
			Else
				If isEnglish = False Then
					If cMELRADEX.IsMFT Then
						lblIntro1.Text = $"Add only machines that are running a MFT Hub Service. " &
										 $"These are the machines that are running your jobs and, hence, have job status available. "
					Else
						lblIntro1.Text = $"Add only machines running a SureSync Scheduler Service. " &
										 $"These are the machines that are running your jobs and, hence, have job status available. "
					End If
				End If
			End If

			lblIntro2.Text = MELRADEX_Msg(6910) & MELRADEX_Msg(6911) & MELRADEX_Msg(6912)
			lblIntro3.Text = MELRADEX_Msg(6913) + MELRADEX_Msg(6914)

			txtComputerName.Focus()

		Catch ex As Exception
			MELRADEX_AssertNotify(ex)
		Finally
			cMELRADEX.MELRADEXExit(SPIEntry)
		End Try
	End Sub

	''' <summary>
	''' ShowDialog blocks until the window closes. The Finally block then copies out whatever Save
	''' stored, and it does so even if showing the dialog throws.
	''' </summary>
	Public Overloads Function AddNewServer(ByRef AccessName As String) As String
		Dim SPIEntry As Integer

		' The ByRef argument is cleared first, so the caller never sees a stale value.
		AccessName = ""
		Try
			SPIEntry = cMELRADEX.MELRADEXEnter("ServerAddForm.AddNewServer")

			Me.ShowDialog()
		Catch ex As Exception
			MELRADEX_AssertNotify(ex)
		Finally
			' Return Value
			AddNewServer = m_ServerName
			AccessName = m_AccessName
			cMELRADEX.MELRADEXExit(SPIEntry)
		End Try
	End Function

	Private Sub btnSaveAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveAdd.Click
		Dim bFound As Boolean
		Dim SPIEntry As Integer

		Try
			SPIEntry = cMELRADEX.MELRADEXEnter("ServerAddForm.btnSaveAdd_Click")

			' The name is normalized before checking, for example " \\srv01 " becomes "srv01". The
			' cleaned text is written back into the box.
			txtComputerName.Text = txtComputerName.Text.Trim
			If txtComputerName.Text.StartsWith("\\") Then txtComputerName.Text = txtComputerName.Text.Substring(2)
			If Len(txtComputerName.Text) = 0 Then
				g_WPFThemes.DisplayAlert(MELRADEX_Msg(4672), Me)
				Exit Sub
			End If

			txtAccessName.Text = txtAccessName.Text.Trim

			' Computer names are compared with g_Servers ignoring case, so "SRV01" matches an
			' existing "srv01".
			Using enumSvc As IEnumerator(Of SchedulerServiceItem) = g_Servers.GetEnumerator
				While enumSvc.MoveNext
					If enumSvc.Current.ComService.MachineName.ComputerName.Equals(txtComputerName.Text, StringComparison.InvariantCultureIgnoreCase) Then
						bFound = True
						Exit While
					End If
				End While
			End Using

			If bFound Then
				g_WPFThemes.DisplayAlert(MELRADEX_Msg(6272) + MELRADEX_Msg(6273))
				Exit Sub
			End If

			' A dotted name, such as a fully qualified DNS name, needs the user's confirmation;
			' declining leaves the dialog open.
			If txtComputerName.Text.Contains(".") Then
				If g_WPFThemes.DisplayConfirm(MELRADEX_Msg(6274) + MELRADEX_Msg(6275) + MELRADEX_Msg(6276), Me) = False Then Exit Sub
			End If

			' An empty access name falls back to the computer name. Then "." or "localhost", in
			' any case, is replaced with this machine's name.
			If Len(txtAccessName.Text) = 0 Then txtAccessName.Text = txtComputerName.Text
			If txtAccessName.Text = "." OrElse txtAccessName.Text.ToUpperInvariant = "LOCALHOST" Then txtAccessName.Text = MELRADEXStdBaseWLib.MachineName.LocalMachine.ComputerName

			Dim bAccessNameIsValid As Boolean = False
			Try
				' The Uri is built only to test that the access name forms a valid host. A name
				' with a space, such as "my host", throws, and the error is attached and then
				' reported.
				Dim u As New Uri($"net.tcp://{txtAccessName.Text}:80")
				bAccessNameIsValid = True
			Catch ex As Exception
				cMELRADEX.MELRADEX_ErrAttach(0, "", False, -1, False, 0, 0, ex, "")
			End Try
			If bAccessNameIsValid = False Then
				g_WPFThemes.DisplayAlert(String.Format(MELRADEX_Msg(6915), txtAccessName.Text))
				Exit Sub
			End If

			' The query runs on a cloned dataset, so reading it leaves the live configuration
			' untouched.
			Dim DBC As DBAgentConfig = ServiceSet.clsMELRADEXComConfig.CloneConfigDataset()
			Dim servicesTable As DBAgentConfig.ServiceConfigsDataTable = DBC.ServiceConfigs
			Dim agentsTable As DBAgentConfig.AgentConfigsDataTable = DBC.AgentConfigs

			' This finds another computer whose agent already uses this access name, comparing
			' both names in upper case. The computer being added is excluded.
			Dim qry = From services In servicesTable
					  Join agents In agentsTable On services.ServiceConfigId Equals agents.ServiceConfigId
					  Where services.ComputerName.ToUpper() <> txtComputerName.Text.ToUpper() AndAlso agents.AccessName.ToUpper() = txtAccessName.Text.ToUpper()
					  Select services.ComputerName
			Dim existingComputerName As String = qry.FirstOrDefault
			' FirstOrDefault gives Nothing when there is no match, and Len(Nothing) is 0, so an
			' unused access name passes.
			If Len(existingComputerName) > 0 Then
				g_WPFThemes.DisplayAlert(String.Format(MELRADEX_Msg(6916), txtAccessName.Text, existingComputerName))
				Exit Sub
			End If

			' The results are stored only after every check passes. Each failed check exits
			' earlier with the dialog still open.
			m_ServerName = txtComputerName.Text
			m_AccessName = txtAccessName.Text
			Me.Close()
		Catch ex As Exception
			MELRADEX_AssertNotify(ex, String.Empty, String.Empty)
		Finally
			cMELRADEX.MELRADEXExit(SPIEntry)
		End Try
	End Sub

	Private Sub btnCancelAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelAdd.Click
		Dim SPIEntry As Integer

		Try
			SPIEntry = cMELRADEX.MELRADEXEnter("ServerAddForm.btnCancelAdd_Click")

			Me.Close()
		Catch ex As Exception
			MELRADEX_AssertNotify(ex)
		Finally
			cMELRADEX.MELRADEXExit(SPIEntry)
		End Try
	End Sub

	''' <summary>
	''' On each resize, the window is kept within the screen bounds.
	''' </summary>
	Private Sub ServerAddForm_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
		SPIWPFLib.WPFScreen.FitOntoScreen(Me, e)
	End Sub

	''' <summary>
	''' The access name is pre-filled from the computer name only while it is empty, so a value the
	''' user typed is kept.
	''' </summary>
	Private Sub txtComputerName_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtComputerName.LostFocus
		Dim SPIEntry As Integer

		Try
			SPIEntry = cMELRADEX.MELRADEXEnter("ServerAddForm.txtComputerName_LostFocus")
			If Len(txtAccessName.Text) = 0 Then txtAccessName.Text = txtComputerName.Text
		Catch ex As Exception
			g_WPFThemes.DebugNotify(ex, Me)
		Finally
			cMELRADEX.MELRADEXExit(SPIEntry)
		End Try
	End Sub

End Class
