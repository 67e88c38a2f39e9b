Imports System.IO

Namespace vXCopy
''' <summary>
''' File-system helpers of the copier.
''' </summary>
Friend Module UtilLibrary
    ''' <summary>
    ''' Creates the folder (and its parents) when it is missing. Returns True when the folder exists
    ''' afterwards. With ThrowOnError False an error is swallowed and False is returned.
    ''' </summary>
    Friend Function CheckCreateFolder(ByVal Folder As String, ByVal ThrowOnError As Boolean) As Boolean
        Try
            If Not Directory.Exists(Folder) Then Directory.CreateDirectory(Folder)
            Return True
        Catch ex As Exception
            If ThrowOnError Then Throw
            Return False
        End Try
    End Function
End Module
End Namespace
