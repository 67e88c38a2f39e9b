' Abstract base for a typed value setting. It stores the default, interval, bounds, last value,
' option list and settings string, and leaves parsing, range and trimming to subclasses. Every
' stored setting except LastValue re-runs ParseSettingsString when assigned, so derived state is
' rebuilt after each change.
Namespace TB.Projects.PluginManager


	Public MustInherit Class ValueInfoGeneric(Of T)
		Implements IValueInfo(Of T)

		Protected _IsParsing As Boolean

		''' <summary>
		''' A derived ParseSettingsString that assigns any of these reparsing properties calls
		''' itself again.
		''' </summary>
		Public Property [Default] As T
			Get
				Return _Default
			End Get
			Set(value As T)
				_Default = value
				ParseSettingsString()
			End Set
		End Property
		Public Property Interval As T
			Get
				Return _Interval
			End Get
			Set(value As T)
				_Interval = value
				ParseSettingsString()
			End Set
		End Property
		''' <summary>
		''' LastValue is the one setter that does not trigger a reparse.
		''' </summary>
		Public Property LastValue As T
			Get
				Return _LastValue
			End Get
			Set(value As T)
				_LastValue = value
			End Set
		End Property
		Public Property Maximum As T
			Get
				Return _Maximum
			End Get
			Set(value As T)
				_Maximum = value
				ParseSettingsString()
			End Set
		End Property
		Public Property Minimum As T
			Get
				Return _Minimum
			End Get
			Set(value As T)
				_Minimum = value
				ParseSettingsString()
			End Set
		End Property
		Public Property OptionList As String Implements IValueInfo.OptionList
			Get
				Return _OptionList
			End Get
			Set(value As String)
				_OptionList = value
				ParseSettingsString()
			End Set
		End Property


		Public MustOverride Sub ParseSettingsString() Implements IValueInfo.ParseSettingsString
		Public MustOverride Function Range() As T Implements IValueInfo(Of T).Range
		Public MustOverride Function TrimValue(Value As T) As T Implements IValueInfo(Of T).TrimValue

		Public Overridable ReadOnly Property SettingsAvailable As Boolean Implements IValueInfo.SettingsAvailable
			Get
				Dim Result As Boolean
				' A Nothing settings string makes Regex.Match throw, and the Catch turns that into
				' False.
				Try
					' Any digit anywhere counts as settings, so "0;100" or even "x1" gives True.
					Result = Text.RegularExpressions.Regex.Match(_ValueSettingsString, "[0-9]").Success
					If Not Result Then
						' Without digits only an option list counts. For example, "a|b" gives True,
						' while "" and the field list "MINIMUM;MAXIMUM;..." give False.
						Result = Not String.IsNullOrEmpty(_ValueSettingsString) AndAlso _ValueSettingsString.Split(CChar("|")).Length > 1
					End If
				Catch ex As Exception
					Result = False
				End Try
				Return Result

			End Get
		End Property
		Public Property ValueSettingsString As String Implements IValueInfo.ValueSettingsString
			Get
				Return _ValueSettingsString
			End Get
			Set(value As String)
				_ValueSettingsString = value
				' Assigning the same string again still reparses, because there is no equality
				' check.
				ParseSettingsString()
			End Set
		End Property

		Private _Default As T
		Private _Interval As T
		Private _LastValue As T
		Private _Maximum As T
		Private _Minimum As T
		Private _OptionList As String
		Private _ValueSettingsString As String

	End Class



End Namespace
