' Provides a wizard plugin that gives scripts three controls: a timed pause, a popup message and a
' jump to a stored snapshot. Each control is a bindable property that raises PropertyChanged when
' set. DelayMs starts the pause clock, and PauseActive and GetPausePercent read it against that
' clock. Message owns the one popup form, which IsMessageActive and the OK handler both check. The
' IBase members are fixed values or stubs that return zero.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports MilaLia.TB.Math.modMath
Imports MAINInterface.TB.Projects.PluginManager
Imports TB_Language_Editor

Public Class SystemPlugin
    Implements INotifyPropertyChanged, IBase, IDisposable

    ''' <summary>
    ''' Holds at most one popup at a time; it is replaced on each non-blank Message and closed on
    ''' blank or on Dispose.
    ''' </summary>
    Private WithEvents fMessageBox As frmMessageBox

    ''' <summary>
    ''' Time the current pause began; DelayMs is the only setter.
    ''' </summary>
    Private _PauseStart As Date

    'Region "INotifyPropertyChanged - Event"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private _PauseActive As Boolean = False
    Public Overloads Property PauseActive As Boolean
        Get
            ' The state is recomputed on every read, so the end of a pause is noticed, and
            ' PropertyChanged raised, only when something reads this property.
            If GetPauseActive() <> _PauseActive Then
                _PauseActive = GetPauseActive()
                RaisePropertyChanged("PauseActive")
            End If

            Return _PauseActive
        End Get
        Set(value As Boolean)
            ' The assigned value is ignored; the state always follows the pause clock.
            If _PauseActive <> GetPauseActive() Then
                _PauseActive = GetPauseActive()
                RaisePropertyChanged("PauseActive")
            End If
        End Set
    End Property
    Private Function GetPauseActive() As Boolean
        ' Subtracting one ends the pause a millisecond early, so with DelayMs 1000 the pause is
        ' active at 998 ms and over at 999 ms. With DelayMs 0 the limit is -1, and no elapsed time
        ' is below that.
        If Date.Now.Subtract(_PauseStart).TotalMilliseconds < _DelayMs - 1 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function GetPausePercent() As Double
        ' The raw figure is elapsed time over DelayMs times 100: 500 ms into a 2000 ms pause gives
        ' 25. It is then bounded to 0 through 100 by myTrim.
        Return myTrim(Date.Now.Subtract(_PauseStart).TotalMilliseconds / _DelayMs * 100, 0, 100)
    End Function

    Private _Message As String = ""
    Public Property Message As String
        Get
            Return _Message
        End Get
        Set(value As String)
            _Message = value
            ' Whitespace-only text counts as blank and only closes any open popup.
            If Not String.IsNullOrEmpty(value) AndAlso value.Trim.Length > 0 Then
                If Me.fMessageBox IsNot Nothing Then
                    Me.fMessageBox.Close()
                    Me.fMessageBox = Nothing
                End If
                ' The old form is closed first so a new message never stacks on an earlier one.
                Me.fMessageBox = New frmMessageBox
                Me.fMessageBox.ShowMessage(value)
                Me.fMessageBox.TopMost = True
            Else
                If Me.fMessageBox IsNot Nothing Then
                    Me.fMessageBox.Close()
                    Me.fMessageBox = Nothing
                End If
            End If
            RaisePropertyChanged("Message")
        End Set
    End Property

    Private _DelayMs As Integer = 0
    Public Property DelayMs As Integer
        Get
            Return _DelayMs
        End Get
        Set(value As Integer)
            ' A non-positive delay moves the start 99 days back, so the elapsed time far exceeds
            ' any limit and the pause is over at once.
            If value > 0 Then
                _DelayMs = value
                _PauseStart = Date.Now
            Else
                _DelayMs = value
                _PauseStart = Date.Now.Subtract(TimeSpan.FromDays(99))
            End If

            ' Recomputes the pause state so listeners are told at once when a pause begins or is
            ' cancelled.
            PauseActive = GetPauseActive()
            RaisePropertyChanged("DelayMs")
        End Set
    End Property

    Private _GotoKey As String = ""
    Public Property GotoKey As String
        Get
            Return _GotoKey
        End Get
        Set(value As String)
            _GotoKey = value
            If Not String.IsNullOrEmpty(value) AndAlso value.Trim.Length > 0 Then
                Try
                    ' The key counts from one and the index from zero, so a key that myVal turns
                    ' into 3 selects snapshot index 2. Any error here is dropped, and the event is
                    ' still raised.
                    Application.cStatic.LScripts(Application.cStatic.SelectedScriptIndex).SnapshotIndex = CInt(myVal(value, True) - 1)
                Catch ex As Exception
                End Try
            End If

            RaisePropertyChanged("GotoKey")
        End Set
    End Property
    ''' <summary>
    ''' The form is only hidden, so Message keeps its text, but IsMessageActive now returns false.
    ''' </summary>
    Private Sub fMessageBox_OkPressed(sender As Object) Handles fMessageBox.OkPressed
        Me.fMessageBox.Visible = False
    End Sub
    Public Function IsMessageActive() As Boolean
        If String.IsNullOrEmpty(Message) Then
            Return False
        ElseIf Not Me.fMessageBox.Visible Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Overloads Property ClassDescription As String = "Basics for Wizard" Implements IBase.ClassDescription
    Public Overloads Property ClassName As String = "Wizard_System" Implements IBase.ClassName
    Public Overloads Property Connect As Boolean = True Implements IBase.Connect
    Public Overloads Property DatabaseFolder As String Implements IBase.DatabaseFolder
    Public Overloads Property GroupName As String Implements IBase.GroupName
    Public Overloads Property Guid As String = "{SYSTEM}" Implements IBase.Guid
    Public Overloads Property Icon64x64 As Bitmap Implements IBase.Icon64x64
    Private Event PropertyChanged1 As IBase.PropertyChangedEventHandler Implements IBase.PropertyChanged

    Public Overloads Function LoadSetting(ByRef fi As FileInfo, ByRef OptionalMessage As String) As Integer Implements IBase.LoadSetting
        ' Nothing converts to 0 for an Integer result; the save and message stubs return 0 the
        ' same way.
        Return Nothing
    End Function
    Public Overloads Function ReceivingMessage(sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object) As Integer _
            Implements IBase.ReceivingMessage
        Return Nothing
    End Function
    Public Overloads Property Run As Boolean = True Implements IBase.Run
    Public Overloads Function SaveSetting(ByRef fi As FileInfo, ByRef OptionalMessage As String) As Integer Implements IBase.SaveSetting
        Return Nothing
    End Function
    Public Event SendMessage As IBase.SendMessageEventHandler Implements IBase.SendMessage

    Public Overloads Property Title As String = "#SYSTEM#" Implements IBase.Title
    Public Overloads Property VendorInfo As String Implements IBase.VendorInfo

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing AndAlso Me.fMessageBox IsNot Nothing Then
                Me.fMessageBox.Close()
                Me.fMessageBox.Dispose()
                Me.fMessageBox = Nothing
            End If
        End If
        ' The flag is set even on a non-disposing call, so later calls do nothing.
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
