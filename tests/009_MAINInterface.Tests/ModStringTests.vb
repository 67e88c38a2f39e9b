' Walks "<INDEX=…>" markers with ExtractStringFromString, whose position argument carries on
' between calls.
Imports MAINInterface.TB.String

Public Class ModStringTests
    <Fact>
    Public Sub ExtractStringFromString_AdvancesThroughEveryItem()
        Dim src As String = "<INDEX=1>a<INDEX=22>b"
        Dim pos As Integer = 0
        Dim found As New List(Of String)
        Do
            Dim s As String = modString.ExtractStringFromString(src, pos, "<INDEX=", ">")
            If String.IsNullOrEmpty(s) Then Exit Do
            found.Add(s)
        Loop
        Assert.Equal({"1", "22"}, found.ToArray)
        ' After the last marker the call returns no text and sets the position to -1.
        Assert.Equal(-1, pos)
    End Sub
End Class
