Imports System.Diagnostics
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace TB.SystemMain
''' <summary>
''' Reads the call stack to name calling methods. Once IsExit is set, every lookup returns 0,
''' Nothing or an empty string without building a stack trace.
''' </summary>
Public Class clsLog
    Implements IDisposable
    Sub Log(ByVal MessageText As String, ByVal LogLevel As Integer)
        Dim MethodeString As String = GetCallingMethodeString()
    End Sub
    Sub Log(ByVal Ex As Exception, ByVal LogLevel As Integer)
        Dim MethodeString As String = GetCallingMethodeString()
        Log(Ex.Message, LogLevel)
    End Sub

    Public LogLevel As Integer = 0
    Public Sub New()
    End Sub
    Dim _IsExit As Boolean
    Property IsExit As Boolean
        Get
            Return _IsExit
        End Get
        Set(value As Boolean)
            _IsExit = value
        End Set
    End Property
    Sub New(LogLevel As Integer)
        Me.LogLevel = LogLevel
    End Sub
    ''' <summary>
    ''' Liefert die Aufrufrangfolge der Aufrufmethoden zurück.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoOptimization)>
    Public Function GetCalligMethodeCount(ByRef ReturnStack As StackTrace) As Integer
        If _IsExit Then Return 0

        Try
            ' ReturnStack is ByRef, so a trace built here goes back to the caller and can be
            ' reused with GetCallingMethod.
            If ReturnStack Is Nothing Then
                ReturnStack = New StackTrace()
            End If
            ' this method (1) and above (1) are always present, even with optimizations & in release mode
            Return ReturnStack.GetFrames.Length - 2
        Catch ex As Exception
            ' Any failure counts as zero calls.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Greift auf den Stacktrace zu, um die aufrufende Methode auslesen zu können.
    ''' </summary>
    ''' <param name="Index"></param>
    <MethodImpl(MethodImplOptions.NoOptimization)>
    Public Function GetCallingMethod(ByVal index As Integer, ByVal UsingStackTrace As StackTrace) As MethodBase
        If _IsExit Then Return Nothing
        Try
            ' A trace built here has this method as frame 0. Index 0 then selects frame 2, which
            ' is the caller of whoever called this method.
            If UsingStackTrace Is Nothing Then
                UsingStackTrace = New StackTrace()
            End If
            ' This throw is caught below, so a negative index returns Nothing instead of raising.
            If index < 0 Then
                Throw New ArgumentException("Index must not be a negative number.", "index")
            End If

            ' this method (1), plus the new calling method (1)
            If UsingStackTrace.GetFrames.Length <= 2 + index Then
                Throw New Exception("There aren't that many methode calls.")
            End If
            Return UsingStackTrace.GetFrame(2 + index).GetMethod()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    '''<summary>
    ''' Hier geben wir den Namen der letzten Funktion zurück. Hierzu wird der Index auf die 0 gesetzt, also immer die letzte Funktion angesprungen.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoOptimization)>
    Public Function GetCallingMethodeString(ByVal UsingStackTrace As StackTrace) As String
        If _IsExit Then Return String.Empty
        Return GetCallingMethodeString(0, UsingStackTrace)
    End Function

    '''<summary>
    ''' Hier geben wir den Namen der letzten Funktion zurück. Hierzu wird der Index auf die 0 gesetzt, also immer die letzte Funktion angesprungen.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoOptimization)>
    Public Function GetCallingMethodeString() As String
        ' The trace starts here, so frame 1 is the caller and index 0 picks frame 2. Called from
        ' Log, this gives the method that called Log.
        Dim UsingStackTrace As New StackTrace()
        Return GetCallingMethodeString(UsingStackTrace)
    End Function


    <MethodImpl(MethodImplOptions.NoOptimization)>
    Public Function GetCallingMethodeString(ByVal Index As Integer, ByVal UsingStackTrace As StackTrace) As String
        Dim MethodeString As String = String.Empty

        Dim rm As MethodBase = GetCallingMethod(Index, UsingStackTrace)
        ' Failed lookups and methods without a declaring type yield an empty string. The format is
        ' "Namespace.Type:Method".
        If Not (rm Is Nothing) AndAlso (Not rm.DeclaringType Is Nothing) Then
            MethodeString = rm.DeclaringType.UnderlyingSystemType.FullName & ":" & rm.Name
        End If

        Return MethodeString
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' So ermitteln Sie überflüssige Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' IsExit is set only through Dispose(), which is the path that turns the lookups off.
        If Not Me.disposedValue Then
            If disposing Then
                _IsExit = True
            End If
        End If
        ' The flag is set on every call, so a second Dispose does nothing.
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(disposing As Boolean) weiter oben ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

End Namespace
