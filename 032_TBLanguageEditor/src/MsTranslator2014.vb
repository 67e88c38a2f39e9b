' Fetches the list of language codes a translation service offers and keeps it in a list shared by
' all instances. Reading WebItems while that list is empty starts an asynchronous download and
' returns at once. The completion handler then parses the response and fills the list, so a later
' read sees the codes.
Imports System.Windows.Interop
Imports System.Net

Public Class MsTranslator2014

    Public Shared _WebItems As New List(Of String)

    Private WithEvents WC As WebClient

    Public ReadOnly Property WebItems As Generic.List(Of String)
        Get
            If _WebItems Is Nothing OrElse _WebItems.Count = 0 Then
                Try
                    If Not WC.IsBusy Then WC.DownloadStringAsync(
                                     New Uri(My.Settings.TranslatorServiceUrl & "GetLanguagesForTranslation", UriKind.Absolute))
                Catch ex As Exception

                End Try
            End If
            Return _WebItems
        End Get
    End Property

    Sub New(MsKey As String)
        WC = New WebClient
        WC.Encoding = System.Text.Encoding.UTF8
        ' The same key serves as both user name and password.
        WC.Credentials = New NetworkCredential(MsKey, MsKey)
    End Sub

    Private Sub WC_DownloadStringCompleted(sender As Object, e As System.Net.DownloadStringCompletedEventArgs) Handles WC.DownloadStringCompleted
        Try
            ' Result throws when the download failed or was cancelled; the catch then leaves the
            ' list unchanged.
            UpdateItemsNow(e.Result)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub UpdateItemsNow(Res As String)
        Try
            _WebItems.Clear()
            Dim Start As Integer = 0
            Do
                Dim Str = MAINInterface.TB.String.modString.ExtractStringFromString(Res, Start, "<d:Code m:type=""Edm.String"">", "</d:Code>")
                ' The loop ends once Start is 0 or less after a call. Empty codes and repeated
                ' codes are not added.
                If Start <= 0 Then Exit Do
                If Not String.IsNullOrEmpty(Str) Then
                    If Not _WebItems.Contains(Str) Then _WebItems.Add(Str)
                End If
                Start += 1
            Loop
        Catch ex As Exception

        End Try

    End Sub
End Class
