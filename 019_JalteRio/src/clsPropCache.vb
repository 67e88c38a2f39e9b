' Keeps a bounded cache that maps string keys to an object, its type and a reflected property.
' Eviction is first-in first-out. The dictionary gives lookups, and the parallel key list records
' insertion order so the oldest entry is dropped first. The constructor reads the size limit from
' application.ini. A zero or negative limit switches the cache off, so Add stores nothing and
' GetItem returns Nothing.
Option Explicit On
Option Strict On
Option Infer Off
Public Class clsPropCache
    Private PCache1 As New Dictionary(Of String, CacheItem)
    Private PCache2 As New List(Of String)
    Private _MaxSize As Integer = 200
    Public Property Active As Boolean = True

    ''' <summary>
    ''' Without an object the key is just the property name. Otherwise it is the object's ToString
    ''' text, a dot and the name, so objects whose ToString match share keys.
    ''' </summary>
    Public Function GetKey(PToObject As Object, PtToProperty As Reflection.PropertyInfo) As String
        If PToObject Is Nothing Then
            Return PtToProperty.Name
        Else
            Return PToObject.ToString & "." & PtToProperty.Name
        End If
    End Function

    Public Sub Add(Key As String, PToObject As Object, PToType As Type, PtToProperty As Reflection.PropertyInfo)
        If Me.Active = False Then Exit Sub
        ' Evicts oldest keys until there is room. With the limit at 200 and 200 keys held, adding
        ' one more removes the first key added. A key already present makes Dictionary.Add throw.
        Do Until PCache2.Count < _MaxSize
            PCache1.Remove(PCache2.Item(0))
            PCache2.RemoveAt(0)
        Loop
        PCache1.Add(Key, New CacheItem With {.PToObject = PToObject, .PToType = PToType, .PtToProperty = PtToProperty})
        PCache2.Add(Key)
    End Sub

    Public Function GetItem(Key As String) As CacheItem
        If Not Me.Active Then Return Nothing
        If PCache1.ContainsKey(Key) Then Return PCache1.Item(Key)
        Return Nothing
    End Function


    Sub New()
        Try
            Dim I As New IO.FileInfo(MAINInterface.TB.SystemMain.modSystem.AppPath & "application.ini")
            Dim CountValue As String = Me._MaxSize.ToString()
            ' The current limit is passed as the default, so a missing entry keeps 200.
            CountValue = MAINInterface.TB.FileSystem.modFileSystem.IniFileReadSingleValue(I.FullName, "Performance", "PropertyCacheCount", CountValue)
            If String.IsNullOrEmpty(CountValue) = False Then
                Dim iVal As Integer
                ' Non-numeric text leaves the defaults unchanged.
                If Integer.TryParse(CountValue, iVal) Then
                    If iVal > 0 Then
                        Me._MaxSize = iVal
                        Me.Active = True
                    Else
                        Me.Active = False
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class

Public Class CacheItem
    Public PToObject As Object
    Public PToType As Type
    Public PtToProperty As Reflection.PropertyInfo
End Class
