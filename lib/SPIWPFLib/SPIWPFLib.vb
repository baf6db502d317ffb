Imports System.Windows
Imports System.Windows.Controls
Imports MELRADEXStdBaseLib

''' <summary>
''' What the windows share: their theme, and how they tell the user of an error.
''' </summary>
Public Module WPFGlobals
	Public g_WPFThemes As New WPFThemes

	''' <summary>
	''' Records ex as MELRADEX_AssertErrAttach does and shows it in an alert, between Before and After.
	''' </summary>
	Public Sub MELRADEX_AssertNotify(ex As Exception, Optional Before As String = "", Optional After As String = "")
		MELRADEX_AssertErrAttach(ex)
		g_WPFThemes.DisplayAlert(Before & MELRADEXException.MELRADEX_ExceptionMessage(ex) & After)
	End Sub
End Module

''' <summary>
''' One plain theme for the windows, and their alerts and confirmations, as message boxes.
''' </summary>
Public Class WPFThemes

	Public Sub SetWindowToTheme(Window As Window)
		Window.Background = SystemColors.WindowBrush
		Window.Foreground = SystemColors.WindowTextBrush
	End Sub

	Public Sub SetPanelToTheme(Panel As Panel)
		Panel.Background = SystemColors.WindowBrush
	End Sub

	Public Sub SetNonRadControlToTheme(Control As Control)
		Control.Foreground = SystemColors.WindowTextBrush
	End Sub

	Public Sub DisplayAlert(Message As String, Optional Owner As Window = Nothing)
		If Owner Is Nothing Then
			MessageBox.Show(Message)
		Else
			MessageBox.Show(Owner, Message, Owner.Title)
		End If
	End Sub

	''' <summary>
	''' Asks Message with Yes and No: True for Yes. A message box is centred on its owner and sized to
	''' its text, so Location and Width ask for nothing more.
	''' </summary>
	Public Function DisplayConfirm(Message As String, Owner As Window, Optional Caption As String = Nothing, Optional Location As WindowStartupLocation = WindowStartupLocation.CenterOwner, Optional Image As MessageBoxImage? = Nothing, Optional Width As Double = 0, Optional DefaultYes As Boolean = True) As Boolean
		Return MessageBox.Show(Owner, Message, If(Caption, Owner.Title), MessageBoxButton.YesNo, If(Image, MessageBoxImage.Question), If(DefaultYes, MessageBoxResult.Yes, MessageBoxResult.No)) = MessageBoxResult.Yes
	End Function

	''' <summary>
	''' Records ex, and shows it while a debugger is attached.
	''' </summary>
	Public Sub DebugNotify(ex As Exception, Optional Owner As Window = Nothing)
		MELRADEX_AssertErrAttach(ex)
		If Debugger.IsAttached Then DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex), Owner)
	End Sub
End Class

Public Class WPFScreen

	''' <summary>
	''' Moves Window back inside the screen's work area when its new size reaches past it.
	''' </summary>
	Public Shared Sub FitOntoScreen(Window As Window, e As SizeChangedEventArgs)
		Dim tArea As Rect = SystemParameters.WorkArea

		Window.Left = Math.Max(tArea.Left, Math.Min(Window.Left, tArea.Right - e.NewSize.Width))
		Window.Top = Math.Max(tArea.Top, Math.Min(Window.Top, tArea.Bottom - e.NewSize.Height))
	End Sub
End Class
