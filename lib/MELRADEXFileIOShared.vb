Namespace MELRADEXFileIOShared

	''' <summary>
	''' A command sent to a machine's scheduler service.
	''' </summary>
	Public Class CommandRequest
		Public Enum CommandTypes
			ReloadSetup
		End Enum

		Public Property CommandType As CommandTypes
	End Class

End Namespace
