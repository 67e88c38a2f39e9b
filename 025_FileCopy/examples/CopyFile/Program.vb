''' <summary>
''' Copies the file named by the first argument to the path named by the second, then waits on an
''' event until the copier reports success or failure, prints the outcome and returns 0 or 1.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Dim done As New Threading.ManualResetEvent(False)
        Dim ok As Boolean = False
        Dim c As New FileCopy.Copy(New IO.FileInfo(args(0)), New IO.FileInfo(args(1)), False)
        AddHandler c.Completed, Sub(s, src, dst)
                                    ' ok is set before the event is signalled, so Main reads True
                                    ' once WaitOne returns.
                                    ok = True
                                    done.Set()
                                End Sub
        AddHandler c.Failed, Sub(s, src, dst) done.Set()
        c.StartNow()
        ' Only the two handlers signal the event, so this waits until one of them runs.
        done.WaitOne()
        Console.WriteLine(If(ok, "Completed: ", "Failed: ") & args(1))
        Return If(ok, 0, 1)
    End Function
End Module
