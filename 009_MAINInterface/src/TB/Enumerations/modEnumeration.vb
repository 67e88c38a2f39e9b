Namespace TB.Enumerations

Public Module modEnumeration

	''' <summary>
	''' Backed by Byte, so members must stay within 0 to 255.
	''' </summary>
	Public Enum InitializeEnum As Byte
		NotInitialized = 0
		Initialized = 1
		IsInitializing = 2
	End Enum


	''' <summary>
	''' State of a step or page: not started, running, done, done with a warning, failed, aborted.
	''' </summary>
	Public Enum ProcessEnum
		None = 0
		Processing = 1
		Successfully = 2
		Exclamation = 3
		Failed = 4
		Aborted = 5
	End Enum

	''' <summary>
	''' Integer flags of the setting files (0 = No, 1 = Yes).
	''' </summary>
	Public Enum YesNoEnum
		No = 0
		Yes = 1
	End Enum

End Module

End Namespace
