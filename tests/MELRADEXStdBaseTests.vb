Imports System.IO
Imports System.Text.RegularExpressions
Imports MELRADEXStdBaseLib

Public Class MELRADEXStdBaseTests

	<Fact>
	Public Sub MessagesOfTheWindowsHaveTextsAndTakeValues()
		' This climbs four levels from the test output folder to src, so it depends on that folder
		' layout.
		Dim tSource As String = Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "src")
		For Each tFile As String In Directory.GetFiles(tSource, "*.vb")
			' Each number written directly after "_Msg(" in the source must have a non-empty
			' message.
			For Each tCall As Match In Regex.Matches(File.ReadAllText(tFile), "_Msg\((\d+)")
				Assert.NotEmpty(MELRADEX_Msg(CInt(tCall.Groups(1).Value)))
			Next
		Next
		Assert.Equal("_Test connection", MELRADEX_Msg(6939))
		' The argument fills the message's placeholder.
		Assert.Equal("The connection test for PC7 failed. ", MELRADEX_Msg(2196, "PC7"))
	End Sub

	<Fact>
	Public Sub ExceptionMessageOfATextAndOfAnotherException()
		Assert.Equal("No port", MELRADEXException.MELRADEX_ExceptionMessage(New MELRADEXException(cMELRADEX, "No port")))
		Dim tInner As New InvalidOperationException("Test failed", New IOException("Connection refused"))
		' The messages of the inner exceptions are joined with CrLf.
		Assert.Equal("Test failed" & vbCrLf & "Connection refused", MELRADEXException.MELRADEX_ExceptionMessage(New MELRADEXException(cMELRADEX, tInner)))
	End Sub

End Class
