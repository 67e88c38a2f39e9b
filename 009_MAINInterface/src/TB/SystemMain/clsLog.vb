' Writes debug-output lines stamped with the time and the name of the method that called Log,
' found by walking the call stack. Log gets the caller name from the parameterless
' GetCallingMethodeString, which takes a fresh StackTrace and passes it through the indexed
' overload to GetCallingMethod. GetCallingMethod skips two frames before applying the index. Every
' stack helper checks IsExit first, so once Dispose has set it they return 0, Nothing or an empty
' string without touching the stack.
Namespace TB.SystemMain
    Public Class clsLog
        Implements IDisposable
        Public LogLevel As Integer = 0


        Public Sub Log(ByVal MessageText As String, ByVal LogLevel As Integer)
            Dim CallerStr As String = GetCallingMethodeString()
            ' Now.Ticks Mod 999 gives a number from 0 to 998 that is printed after the seconds.
            Debug.WriteLine(Now.ToLongTimeString + "." + (Now.Ticks Mod 999).ToString + ": Caller: " + CallerStr + ": " + MessageText)
        End Sub
        Public Sub Log(ByVal Ex As Exception, ByVal LogLevel As Integer)
            Dim CallerStr As String = GetCallingMethodeString()
            Debug.WriteLine(Now.ToLongTimeString + "." + (Now.Ticks Mod 999).ToString + ": Caller: " + CallerStr + ": " + Ex.Message)
        End Sub

        Sub New()
        End Sub

        Public Property IsExit As Boolean
        Sub New(LogLevel As Integer)
            Me.LogLevel = LogLevel
        End Sub


        ''' <summary>
        ''' The attribute asks the JIT not to optimize these methods, which helps the fixed frame
        ''' offsets below keep pointing at the same callers.
        ''' </summary>
        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
        Public Function GetCalligMethodeCount(ByRef ReturnStack As StackTrace) As Integer
            If _IsExit = True Then
                Return 0
            End If

            Try
                ' ReturnStack is ByRef, so a trace created here is handed back and can be passed
                ' to GetCallingMethod with matching frame positions. For example, 5 frames give a
                ' count of 3.
                If (ReturnStack Is Nothing) Then ReturnStack = New StackTrace()
                Return ReturnStack.GetFrames().Length - 2
            Catch ex As Exception
                Return 0
            End Try

        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
        Public Function GetCallingMethod(ByVal index As Integer, UsingStackTrace As StackTrace) As System.Reflection.MethodBase
            If _IsExit = True Then
                Return Nothing
            End If

            Try
                If (UsingStackTrace Is Nothing) Then UsingStackTrace = New StackTrace()
                If (index < 0) Then Throw New ArgumentException("Index must not be a negative number.", "index")
                ' Both the negative-index case and this one throw inside the Try and end up
                ' returning Nothing. For example, with 4 frames, index 1 reads frame 3, while
                ' index 2 fails because 4 <= 4.
                If (UsingStackTrace.GetFrames().Length <= (2 + index)) Then Throw New Exception("There aren't that many methode calls.")

                ' On the trace created in the parameterless GetCallingMethodeString, frame 0 is
                ' that method, frame 1 is Log, and frame 2 is Log's caller, so index 0 names the
                ' code that logged.
                Return UsingStackTrace.GetFrame(2 + index).GetMethod()
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
        Public Function GetCallingMethodeString(ByVal UsingStackTrace As StackTrace) As String
            If _IsExit = True Then
                Return String.Empty
            End If

            Return GetCallingMethodeString(0, UsingStackTrace)
        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
        Public Function GetCallingMethodeString() As String
            Dim st As New StackTrace()
            Return GetCallingMethodeString(st)
        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
        Public Function GetCallingMethodeString(ByVal Index As Integer, UsingStackTrace As StackTrace) As String
            Dim Methode As System.Reflection.MethodBase = GetCallingMethod(Index, UsingStackTrace)
            Dim CallerStr As String = String.Empty

            If Methode IsNot Nothing Then
                If Methode.DeclaringType IsNot Nothing Then
                    ' The result has the form "Namespace.Type:Method". It stays empty when no
                    ' method is found or the method has no declaring type.
                    CallerStr = Methode.DeclaringType.UnderlyingSystemType.FullName + ":" + Methode.Name
                End If
            End If

            Return CallerStr
        End Function

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' Setting IsExit turns every stack helper into a no-op. Only the first call
                    ' with disposing True does this.
                    _IsExit = True
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
