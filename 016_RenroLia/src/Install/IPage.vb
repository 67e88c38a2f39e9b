Namespace Install
    ''' <summary>
    ''' Contract of a wizard page: MainWindow sets Index, calls Start (or Cancel) and waits for
    ''' Finished; Successfully holds the page's result.
    ''' </summary>
    Public Interface IPage
        Event Finished(sender As Object, Successfully As TB.Enumerations.ProcessEnum)
        Property Index As Integer
        Sub Start()
        Sub Cancel()
        ReadOnly Property Successfully As TB.Enumerations.ProcessEnum
    End Interface
End Namespace
