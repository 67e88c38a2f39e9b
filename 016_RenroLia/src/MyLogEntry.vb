' Holds one row of an install step list as a bindable object for a WPF DataGrid. Each property
' setter stores its value and raises PropertyChanged under the property's name, so bound cells
' update. Successfully chooses the state icon through StateImageUrl. SetLog appends lines to Log
' and passes them to Application.Log. The shorter constructors all chain to the five-argument one.
Imports System.ComponentModel
Imports System.Windows.Controls

Public Class MyLogEntry
    Implements INotifyPropertyChanged

    Private Delegate Sub NoArgDelegate()
    ''' <summary>
    ''' This wraps RefreshDgvAsync as a parameterless delegate so it can be handed on where a
    ''' no-argument callback is expected.
    ''' </summary>
    Private AsyncRefresh As New NoArgDelegate(AddressOf RefreshDgvAsync)

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name passed must match the property name exactly, or bindings on that property will not
    ''' update.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Public _Index As Integer
    Public Property Index As Integer
        Get
            Return _Index
        End Get
        Set(value As Integer)
            _Index = value
            RaisePropertyChanged("Index")
        End Set
    End Property

    Public _Necessary As Boolean = False
    Public Property Necessary As Boolean
        Get
            Return _Necessary
        End Get
        Set(value As Boolean)
            _Necessary = value
            RaisePropertyChanged("Necessary")
        End Set
    End Property

    Public _Successfully As TB.Enumerations.ProcessEnum
    Public Property Successfully As TB.Enumerations.ProcessEnum
        Get
            Return _Successfully
        End Get
        Set(ByVal value As TB.Enumerations.ProcessEnum)
            _Successfully = value
            UpdateDgv()
            RaisePropertyChanged("Successfully")
        End Set
    End Property

    Public ReadOnly Property StateImageUrl As Uri
        Get
            Dim PathImage As String = "pack://application:,,,/images/State/"
            Dim Filename As String = ""
            Select Case _Successfully
                Case TB.Enumerations.ProcessEnum.None
                    Filename = "Question.png"
                Case TB.Enumerations.ProcessEnum.Successfully
                    Filename = "Ok.png"
                Case TB.Enumerations.ProcessEnum.Aborted
                    Filename = "Aborted.png"
                Case TB.Enumerations.ProcessEnum.Failed
                    Filename = "False.png"
                Case TB.Enumerations.ProcessEnum.Processing
                    Filename = "Arrow.png"
                Case TB.Enumerations.ProcessEnum.Exclamation
                    Filename = "Warning2.png"
                Case Else
                    Return Nothing
            End Select

            Return New Uri(PathImage & Filename, UriKind.RelativeOrAbsolute)
        End Get
    End Property

    Public _Title As String = ""
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
            RaisePropertyChanged("Title")
        End Set
    End Property

    Public _Description As String = ""
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
            RaisePropertyChanged("Description")
        End Set
    End Property

    Public _Log As String = ""
    Public Property Log As String
        Get
            Return _Log
        End Get
        Set(value As String)
            _Log = value
            RaisePropertyChanged("Log")
        End Set
    End Property

    Public Sub SetLog(ByVal Key As String, ActionValue As String)
        ' Adds "Key:ActionValue" and a CRLF to the end of Log. SetLog("Copy","Done") on an empty
        ' Log gives "Copy:Done" plus a line break. Going through the property raises
        ' PropertyChanged for Log.
        Log = Log & Key & ":" & ActionValue & vbCrLf

        ' The same pair also goes to the application log, with the key prefixed by "MyLogEntry:".
        Application.Log("MyLogEntry:" & Key, ActionValue)
        UpdateDgv()
    End Sub

    Public Sub New(ByVal Index As Integer, Title As String, Description As String)
        ' Without Necessary the entry is optional.
        Me.New(Index, Title, Description, False, "")
    End Sub

    Public Sub New(ByVal Index As Integer, Title As String, Description As String, ByVal Necessary As Boolean)
        Me.New(Index, Title, Description, Necessary, "")

    End Sub


    ''' <summary>
    ''' Values are assigned through the properties, so each one raises PropertyChanged during
    ''' construction.
    ''' </summary>
    Public Sub New(ByVal Index As Integer, Title As String, Description As String, ByVal Necessary As Boolean, ByVal Log As String)

        Me.Index = Index
        Me.Title = Title
        Me.Description = Description
        Me.Log = Log
        Me.Necessary = Necessary
    End Sub


    ''' <summary>
    ''' Dgv is assigned from outside. It may stay Nothing, and the refresh then skips it.
    ''' </summary>
    Public Dgv As DataGrid

    Private Sub RefreshDgvAsync()

        If Dgv Is Nothing Then Return
        ' Items.Refresh makes the grid read its rows again so changed values show. As a WPF
        ' control, the grid must be touched on its UI thread.
        Dgv.Items.Refresh()
    End Sub
    Private Sub UpdateDgv()
    End Sub
End Class
