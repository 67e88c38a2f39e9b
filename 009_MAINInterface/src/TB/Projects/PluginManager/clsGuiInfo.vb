' Holds one on-screen value: position, font, brush, title and value text, plus links to source and
' target elements and its IValueInfo. Changes to Title and ValueText raise TitleChanged and
' ValueChanged, and Dispose frees the font and brush.
Namespace TB.Projects.PluginManager


	<System.Serializable>
	Public Class clsGuiInfo
		Implements IDisposable

		Public Event ValueChanged(Gi As clsGuiInfo, NewValue As String)
		Public Event TitleChanged(Gi As clsGuiInfo, NewTitle As String)

		Public Property FrameWorkElementTarget As Object
		Public Property FrameWorkElementSource As Object
		Public Property Parent As Object
		Public Property ValueInfo As IValueInfo
		Public Property Brush As Drawing.SolidBrush
		Public Property Font As Drawing.Font
		Public Property Location As Drawing.PointF
		Public Property Title As String
			Get
				Return _Title
			End Get
			Set(value As String)
				' The change is skipped only when the old and new values are both non-null and
				' equal. Setting Nothing always raises TitleChanged, even if the title was already
				' Nothing.
				If value IsNot Nothing AndAlso _Title IsNot Nothing AndAlso _Title = value Then Exit Property
				_Title = value
				RaiseEvent TitleChanged(Me, _Title)

			End Set
		End Property
		Public Property ValueText As String
			Get
				Return _ValueText
			End Get
			Set(value As String)
				' Same rule as Title: assigning Nothing always raises ValueChanged.
				If value IsNot Nothing AndAlso _ValueText IsNot Nothing AndAlso _ValueText = value Then Exit Property
				_ValueText = value
				RaiseEvent ValueChanged(Me, _ValueText)

			End Set
		End Property

		Private _Title As String
		Private _ValueText As String
		Private disposedValue As Boolean = False        ' Dient zur Erkennung redundanter Aufrufe.

		''' <summary>
		''' _Font and _Brush are the backing fields of the Font and Brush properties, so whatever
		''' they hold at this point is disposed, including objects assigned from outside.
		''' </summary>
		Protected Overridable Sub Dispose(disposing As Boolean)
			If Not Me.disposedValue Then
				If disposing Then
					If _Font IsNot Nothing Then
						_Font.Dispose()
						_Font = Nothing
					End If
					If _Brush IsNot Nothing Then
						_Brush.Dispose()
						_Brush = Nothing
					End If

				End If

			End If
			Me.disposedValue = True
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(disposing As Boolean) oben ein.
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub

		Public Sub New()
			' Defaults are 12-pixel Arial and a white brush.
			_Font = New Drawing.Font("Arial", 12, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
			_Brush = New Drawing.SolidBrush(Drawing.Color.White)
		End Sub

	End Class

End Namespace
