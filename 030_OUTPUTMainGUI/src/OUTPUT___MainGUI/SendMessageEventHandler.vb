' Command delegate with two parameters; the handler answers by assigning the ByRef Result.
Namespace OUTPUT___MainGUI
    Public Delegate Sub SendMessageEventHandler(sender As Object, Command As String, Param1 As Object, Param2 As Object, ByRef Result As Object)
End Namespace
