' Caches string settings that are stored as "Settings" entries in options\ButtonLayout.xml under
' the system folder, and writes changes back to that file. Load sets the file path and fills the
' dictionary. GetItem reads only from the dictionary. SetItem writes through clsXmlBuilder to the
' file first and then updates the dictionary. Load must run before SetItem, because _fi stays
' Nothing until Load assigns it.
Imports MAINInterface
Imports System.IO
Imports TB.String.modString
Imports TB.ComponentModel.Attributes

Public Class ButtonLayoutHelper
    Public dic As New Dictionary(Of String, String)
    Private _fi As System.IO.FileInfo
    Sub Load()

        Dim iResult As Integer = -1
        _fi = New FileInfo(clsHelper.SysFolder & "options\ButtonLayout.xml")

        dic.Clear()
        If _fi.Exists Then
            Dim cx As New clsXmlBuilder
            Dim Lst = cx.GetFullFile(_fi.FullName)
            For Each I In Lst
                If I.StartsWith("Settings;") Then
                    ' Each line is split on ";" so that fields 1 and 2 form the key and field 3 is
                    ' the value; for example, "Settings;Main;Btn_1;Red" gives the key "Main;Btn_1"
                    ' and the value "Red".
                    TB.Controls.modControls.AddToDic(dic, I.Split(";")(1) & ";" & I.Split(";")(2), I.Split(";")(3))
                End If
            Next
        End If
    End Sub

    Function GetItem(MainKey As String, SubKey As String) As String
        Return GetItem(MainKey, SubKey, False)
    End Function
    Function GetItem(MainKey As String, SubKey As String, CreateIfNotAvailable As Boolean) As String

        Dim K As String
        ' Both parts are normalised the same way SetItem does, so keys match; for example, MainKey
        ' "Tool Bar" and SubKey "a;b" become "Tool_Bar;ab".
        K = MainKey.Replace(";", "").Replace(" ", "_") & ";" & SubKey.Replace(";", "").Replace(" ", "_")
        If dic.ContainsKey(K) Then
            Return dic(K)
        Else
            ' When CreateIfNotAvailable is set, a missing key is written to the file and the cache
            ' as an empty value, so the next read finds it.
            If CreateIfNotAvailable Then SetItem(MainKey, SubKey, "")
            Return ""
        End If
    End Function
    Sub SetItem(MainKey As String, SubKey As String, Value As String)

        Dim cx As New clsXmlBuilder
        MainKey = MainKey.Replace(";", "").Replace(" ", "_")
        SubKey = SubKey.Replace(";", "").Replace(" ", "_")
        cx.Modify(_fi.FullName, "Settings", MainKey, SubKey, Value)
        If dic.ContainsKey(MainKey & ";" & SubKey) Then
            dic(MainKey & ";" & SubKey) = Value
        Else
            dic.Add(MainKey & ";" & SubKey, Value)
        End If
    End Sub
End Class
