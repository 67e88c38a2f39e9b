' Posts a form-encoded request with an empty body to the sandbox address, reads the whole reply as
' text and compares it with VERIFIED and INVALID.
Imports System.Net
Imports System.Text
Imports System.IO

Public Class clsPayPal

    Sub Load(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim strSandBox As String = "https://www.sandbox.paypal.com/cgi-bin/webscr"
        Dim strPayPal As String = "https://www.paypal.com/cgi-bin/webscr"
        Dim req As HttpWebRequest

        req = WebRequest.Create(strSandBox)
        req.Method = "POST"
        req.ContentType = "application/x-www-form-urlencoded"

        ' Closing the writer without writing sends an empty body, and the request stream is closed
        ' before GetResponse is called.
        Dim param As New StreamWriter(req.GetRequestStream, System.Text.Encoding.ASCII)
        param.Close()

        Dim strResult As New StreamReader(req.GetResponse.GetResponseStream)
        Dim strTransaction As String = strResult.ReadToEnd()
        strResult.Close()

        If strTransaction = "VERIFIED" Then
        ElseIf strTransaction = "INVALID" Then
            Exit Sub
        End If

    End Sub

End Class
