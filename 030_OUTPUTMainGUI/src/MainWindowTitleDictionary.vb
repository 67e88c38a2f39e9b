' Builds the main window title by joining every non-empty value in the dictionary with " - ". The
' constructor seeds the "MainGUI" entry, and AddTitleItem inserts a key or replaces its value.
Imports TB.String.modString

Public Class MainWindowTitleDictionary
    Private di As Dictionary(Of String, String)

    Public Function GetTitle() As String

        Dim OriTitle As String = ""
        Dim Sperator As String = " - "
        For Each I In di.Keys
            Dim Item = di(I)
            If String.IsNullOrEmpty(Item) = False Then
                OriTitle &= Item & Sperator
            End If
        Next
        ' After the loop the string ends with one extra separator, for example "F-SCANT 3 - Proj -
        ' ", and TrimEnd receives it together with that separator.
        OriTitle = TrimEnd(OriTitle, Sperator, False)
        Return OriTitle
    End Function
    Public Sub AddTitleItem(Key As String, TitleText As String)
        If di.ContainsKey(Key) = False Then
            di.Add(Key, TitleText)
        Else
            di(Key) = TitleText
        End If
    End Sub

    Public Sub New()

        di = New Dictionary(Of String, String)
        di.Add("MainGUI", "F-SCANT 3")

    End Sub
End Class
