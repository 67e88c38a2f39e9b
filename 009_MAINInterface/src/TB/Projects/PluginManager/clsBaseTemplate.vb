' Provides the shared base for plugins: descriptive, run-state and storage properties behind the
' IBase interface, a message channel, and a default 64×64 icon. Each property setter returns early
' when the value is unchanged and otherwise raises PropertyChanged carrying the current Guid, so
' listeners should set Guid first to tell plugins apart. The constructor fills Title and loads an
' icon from the plugin's own assembly file through GetIcon and ImageFromAssociatedFile. Settings,
' message handling and disposal are no-ops returning 0 that derived plugins override.
Option Strict On
Option Explicit On
Option Infer Off

Namespace TB.Projects.PluginManager

    Public Class clsBaseTemplate : Implements IBase : Implements IDisposable

        Public Event PropertyChanged(ClassGuid As String) Implements IBase.PropertyChanged
        Protected Shadows Sub OnPropertyChanged(ClassGuid As String)
            RaiseEvent PropertyChanged(ClassGuid)
        End Sub
        ''' <summary>
        ''' Appends the member name after a colon, so Guid "abc" and "ImageInfo" raise
        ''' "abc:ImageInfo".
        ''' </summary>
        Protected Shadows Sub OnPropertyChanged(ClassGuid As String, FunctionName As String)
            RaiseEvent PropertyChanged(ClassGuid & ":" & FunctionName)
        End Sub
        ''' <summary>
        ''' Result is ByRef, so a handler can assign it and the value reaches the caller of
        ''' OnSendMessage.
        ''' </summary>
        Public Event SendMessage(sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object) Implements IBase.SendMessage
        Public Overridable Sub OnSendMessage(sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object)
            RaiseEvent SendMessage(sender, Command, Param1, Param2, Result)
        End Sub

        ''' <summary>
        ''' Default reply of 0 for every command; derived plugins override this to act on commands.
        ''' </summary>
        Public Overridable Function ReceivingMessage(sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object) As Integer Implements IBase.ReceivingMessage
            Return 0
        End Function


        Protected _Run As Boolean
        Public Overridable Property Run As Boolean Implements IBase.Run
            Get
                Return _Run
            End Get
            Set(value As Boolean)
                If _Run = value Then Exit Property
                _Run = value
                ' Guid is Nothing until it has been assigned, so changes made before then raise
                ' the event with Nothing.
                RaiseEvent PropertyChanged(Guid)
            End Set
        End Property

        Protected _ClassDescription As String = "Empty plugin"
        ''' <summary>
        ''' Eine erläuternde Beschreibung des PlugIns
        ''' </summary>
        Public Overridable Property ClassDescription As String Implements IBase.ClassDescription
            Get
                Return _ClassDescription
            End Get
            Set(value As String)
                If _ClassDescription = value Then Exit Property
                _ClassDescription = value
                RaiseEvent PropertyChanged(Guid)
            End Set
        End Property

        Protected _DataBaseFolder As String
        ''' <summary>
        ''' Missing folder is filled lazily from clsHelper.DataFolder on first read, without raising
        ''' PropertyChanged; setting it to Nothing or "" makes the next read fall back again.
        ''' </summary>
        Public Overridable Property DatabaseFolder As String Implements IBase.DatabaseFolder
            Get
                If String.IsNullOrEmpty(_DataBaseFolder) Then
                    _DataBaseFolder = clsHelper.DataFolder()
                End If
                Return _DataBaseFolder
            End Get
            Set(value As String)
                If _DataBaseFolder = value Then Exit Property
                _DataBaseFolder = value
                RaiseEvent PropertyChanged(Guid)
            End Set
        End Property

        Protected _Guid As String
        Public Overridable Property Guid As String Implements IBase.Guid
            Get
                Return _Guid
            End Get
            Set(value As String)
                If _Guid = value Then Exit Property
                _Guid = value
                ' Raised after the assignment, so the event carries the new Guid, not the old one.
                RaiseEvent PropertyChanged(Guid)
            End Set
        End Property
        Protected _Connect As Boolean
        Public Overridable Property Connect As Boolean Implements IBase.Connect
            Get
                Return _Connect
            End Get
            Set(value As Boolean)
                If _Connect = value Then Exit Property
                _Connect = value
                RaiseEvent PropertyChanged(Guid)
            End Set
        End Property

        ''' <summary>
        ''' Matches the value the constructor assigns to Title, so that assignment exits early and
        ''' raises no event.
        ''' </summary>
        Protected _Title As String = Me.GetType.Name
        ''' <summary>
        ''' Der Bezeichnung des Plugins
        ''' </summary>
        Public Overridable Property Title As String Implements IBase.Title
            Get
                Return _Title
            End Get
            Set(value As String)
                If _Title = value Then Exit Property
                _Title = value
                RaiseEvent PropertyChanged(Guid)
            End Set
        End Property

        Protected _ClassName As String = Me.GetType.ToString
        ''' <summary>
        ''' Pluginname ganz interner Name
        ''' </summary>
        Public Overridable Property ClassName As String Implements IBase.ClassName
            Get
                Return _ClassName
            End Get
            Set(value As String)
                If _ClassName = value Then Exit Property
                _ClassName = value
                RaiseEvent PropertyChanged(Guid)
            End Set
        End Property

        Protected _Icon64x64 As Bitmap = Nothing
        Public Overridable Property Icon64x64 As Bitmap Implements IBase.Icon64x64
            Get
                Return _Icon64x64
            End Get
            Set(value As Bitmap)
                ' Only skips when both old and new are Nothing; assigning the same bitmap again
                ' still raises the event.
                If _Icon64x64 Is Nothing AndAlso value Is Nothing Then Exit Property
                _Icon64x64 = value
                RaiseEvent PropertyChanged(Guid)
            End Set
        End Property

        Protected _VendorInfo As String = "Contoso Ltd / Fabrikam GmbH, Switzerland, Jane Doe"
        Public Overridable Property VendorInfo As String Implements IBase.VendorInfo
            Get
                Return _VendorInfo
            End Get
            Set(value As String)
                If _VendorInfo = value Then Exit Property
                _VendorInfo = value
                RaiseEvent PropertyChanged(Guid)
            End Set
        End Property
        ''' <summary>
        ''' Private field with a non-Overridable property, so derived classes can only reach it
        ''' through GroupName.
        ''' </summary>
        Dim _GroupName As String = String.Empty
        Public Property GroupName As String Implements IBase.GroupName
            Get
                Return _GroupName
            End Get
            Set(value As String)
                If _GroupName = value Then Exit Property
                _GroupName = value
                RaiseEvent PropertyChanged(Guid)
            End Set
        End Property

        ''' <summary>
        ''' Default returns 0 and leaves fi and OptionalMessage untouched; derived plugins override
        ''' both LoadSetting and SaveSetting.
        ''' </summary>
        Public Overridable Function LoadSetting(ByRef fi As IO.FileInfo, ByRef OptionalMessage As String) As Integer Implements IBase.LoadSetting
            Return 0
        End Function

        Public Overridable Function SaveSetting(ByRef fi As IO.FileInfo, ByRef OptionalMessage As String) As Integer Implements IBase.SaveSetting
            Return 0
        End Function


#Region "IDisposable Support"
        Protected disposedValue As Boolean = False ' Dient zur Erkennung überflüssiger Aufrufe.

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Derived classes override this and release their own resources inside the disposing
            ' branch; disposedValue is set either way.
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
        Public Sub New()
            Title = Me.GetType.Name
            ' Icon64x64 is overridable, so a derived override already supplying an icon is kept by
            ' GetIcon.
            Icon64x64 = GetIcon()
        End Sub
        Private Function GetIcon() As Bitmap
            Dim ret As Bitmap = Icon64x64
            Try
                ' Only when no icon exists is the Windows-associated icon of the assembly file
                ' loaded; CodeBase is converted through Uri to a local path.
                If ret Is Nothing Then
                    Dim assy As Reflection.Assembly = Me.GetType.Assembly
                    ret = ImageFromAssociatedFile(New IO.FileInfo(New Uri(assy.CodeBase).LocalPath), New Drawing.Size(64, 64))
                End If
            Catch ex As Exception
            End Try
            Return ret
        End Function
        Public Function ImageFromAssociatedFile(fi As IO.FileInfo, ImageSize As Drawing.Size) As Bitmap
            ' Placeholder of the requested size; it becomes the fallback canvas if extraction
            ' fails.
            Dim ret As Bitmap = New Drawing.Bitmap(ImageSize.Width, ImageSize.Height)

            Try
                Using ico As Drawing.Icon = Drawing.Icon.ExtractAssociatedIcon(fi.FullName), bmp As Drawing.Bitmap = ico.ToBitmap
                    ' Scales the extracted icon to ImageSize, e.g. 64×64; the thumbnail is a new
                    ' bitmap that outlives the disposed ico and bmp.
                    Dim thumb As Bitmap = CType(bmp.GetThumbnailImage(ImageSize.Width, ImageSize.Height, Nothing, IntPtr.Zero), Drawing.Bitmap)
                    ' The placeholder is released only once a thumbnail exists, so the catch
                    ' branch still has a valid canvas.
                    ret.Dispose()
                    ret = thumb
                End Using
            Catch ex As Exception
                ' Fallback draws the file name in 6-pixel Arial at y=5 on gray, giving a readable
                ' tile instead of an empty image.
                Using g As Drawing.Graphics = Drawing.Graphics.FromImage(ret)
                    g.Clear(Color.Gray)
                    Using f As Drawing.Font = New Drawing.Font("Arial", 6, FontStyle.Regular, GraphicsUnit.Pixel)
                        g.DrawString(fi.Name, f, Brushes.Black, 0, 5)
                    End Using
                End Using
            End Try
            Return ret
        End Function
    End Class
End Namespace
