Namespace MELRADEXStdBaseWLib

	''' <summary>
	''' A computer's name.
	''' </summary>
	Public Class MachineName
		Public ReadOnly Property ComputerName As String

		''' <summary>
		''' This computer.
		''' </summary>
		Public Shared ReadOnly Property LocalMachine As New MachineName(Environment.MachineName)

		Public Sub New(ComputerName As String)
			_ComputerName = ComputerName
		End Sub
	End Class

End Namespace
