' Delegate signatures for successful navigation, failed navigation with its exception, and
' selection changes that report an index, strong name and title.
Namespace OUTPUT___MainGUI.Controls
    Public Delegate Sub NavigatedDelegate(sender As Object, source As System.Uri)
    Public Delegate Sub NavigationFailedDelegate(sender As Object, source As System.Uri, [error] As System.Exception)
    Public Delegate Sub SelectionChangedDelegate(sender As Object, index As Integer, strongName As String, title As String)
End Namespace
