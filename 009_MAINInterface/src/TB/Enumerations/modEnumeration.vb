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


End Module

End Namespace
