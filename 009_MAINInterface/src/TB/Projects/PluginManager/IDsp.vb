' Declares the plugin contracts. IBase carries identity, settings load and save, and a message
' channel. IDsp, IInput and IOut each add an ImageInfo, and IOut also adds a client region.
' IValueInfo describes a value configured by a settings string, and its generic form adds typed
' trimming and range.
Namespace TB.Projects.PluginManager

Public Enum DongleEnum
	None
	Timed
	Simple
	Normal
	Full
	[Special]
End Enum


Public Interface IBase
	Inherits IDisposable
	Event PropertyChanged(ClassGuid As String)
	''' <summary>
	''' Result is ByRef so a handler can hand a value back to the raiser.
	''' </summary>
	Event SendMessage(sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object)
	Property Icon64x64 As Drawing.Bitmap
	Property ClassName As String
	Property VendorInfo As String
	Property ClassDescription As String
	Property Guid As String
	Property GroupName As String
	Property DatabaseFolder As String


	Property Title As String
	Property Connect As Boolean
	Property Run As Boolean
	Function SaveSetting(ByRef fi As IO.FileInfo, ByRef OptionalMessage As String) As Integer
	Function LoadSetting(ByRef fi As IO.FileInfo, ByRef OptionalMessage As String) As Integer


	''' <summary>
	''' Takes the same arguments as the SendMessage event, including the ByRef Result, so a raised
	''' message can be passed on unchanged.
	''' </summary>
	Function ReceivingMessage(sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object) As Integer


End Interface

Public Interface IDsp
	Inherits IBase

	Property ImageInfo As TB.Projects.PluginManager.clsImageInfo

End Interface


Public Interface IInput
	Inherits IBase

	Property ImageInfo As TB.Projects.PluginManager.clsImageInfo

End Interface


Public Interface IOut
	Inherits IBase


	Property ImageInfo As TB.Projects.PluginManager.clsImageInfo
	''' <summary>
	''' Physical Measurement area
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Property ClientRegion As System.Drawing.RectangleF


End Interface


Public Interface IValueInfo
	Property OptionList As String
	Sub ParseSettingsString()
	ReadOnly Property SettingsAvailable As Boolean
	Property ValueSettingsString As String

End Interface


Public Interface IValueInfo(Of T)
	Inherits IValueInfo

	Function TrimValue(Value As T) As T
	Function Range() As T

End Interface

End Namespace
