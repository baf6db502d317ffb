Namespace MELRADEXStdEnumLib

	''' <summary>
	''' The kinds and flags of machines and their connections, as the configuration stores them.
	''' </summary>
	Public Class MFTEnums
		<Flags>
		Public Enum AgentConfig_Flags
			ProbeForNewScheduler = 1
			ProbePending = 2
		End Enum

		<Flags>
		Public Enum Server_ServiceConfigsFlags
			ContainsChanges = 1
			NeedsRefresh = 2
			DisableAutoDiscover = 4
			ClientMFTUserDefaulted = 8
		End Enum

		Public Enum BindingTypes
			NetTcp
			PipeName
			WSDualHttp
		End Enum

		Public Enum EncryptionTypes
			None
			RC4
		End Enum
	End Class

End Namespace
