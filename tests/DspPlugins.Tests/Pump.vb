Imports System.Windows.Threading

''' <summary>
''' Runs this thread's Dispatcher for a while, so the plugins' DispatcherTimer ticks are handled.
''' </summary>
Module Pump
    Sub RunDispatcher(ms As Integer)
        Dim frame As New DispatcherFrame
        Dim stopper As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(ms)}
        AddHandler stopper.Tick, Sub()
                                     stopper.Stop()
                                     frame.Continue = False
                                 End Sub
        stopper.Start()
        Dispatcher.PushFrame(frame)
    End Sub

    ''' <summary>Calls a private member of the plugin (its step, free of the timer threads).</summary>
    Sub CallPrivate(obj As Object, name As String, ParamArray args As Object())
        obj.GetType.GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(obj, args)
    End Sub
End Module
