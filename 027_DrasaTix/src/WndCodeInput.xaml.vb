' Handles entry of an unlock code and stores it in an XML license file in the user's temp folder.
' OK writes a ticket with the computer name and a timestamp. It then stores the computer name
' joined with the code, reversed, under a key built from the device text. TryToRestore reverses
' the stored value and strips the computer-name prefix to recover the code. OKAll instead opens a
' prepared mail message holding the device and code. Pressing Enter in the code box triggers OK.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports TB.ComponentModel
Imports DrasaTix.TB.Web.modWeb

Partial Class WndCodeInput
    Public Event CodeValue(W As String)

    Private _fiDatabase As FileInfo
    ''' <summary>
    ''' The folder is taken from a fresh file made by GetTempFileName, and the resulting path is
    ''' cached after the first access.
    ''' </summary>
    Private ReadOnly Property fiDatabaseInstance As FileInfo
        Get
            If _fiDatabase Is Nothing Then
                Dim fi As New FileInfo(My.Computer.FileSystem.GetTempFileName)
                _fiDatabase = New FileInfo(Path.Combine(fi.Directory.FullName, "f-scant3.lic"))
            End If
            Return _fiDatabase
        End Get
    End Property

    ''' <summary>
    ''' Both writes go under the UNLOCK/TICKET entry; DT holds the current time as ticks.
    ''' </summary>
    Sub CreateDatabaseForAll()
        Dim xml As New clsXmlBuilder
        xml.Modify(fiDatabaseInstance.FullName, "UNLOCK", "TICKET", "CMP", My.Computer.Name)
        xml.Modify(fiDatabaseInstance.FullName, "UNLOCK", "TICKET", "DT", DateTime.Now.Ticks.ToString)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        Try
            CreateDatabaseForAll()

            If fiDatabaseInstance.Exists Then
                Dim xml As New clsXmlBuilder

                ' Example: computer "PC1" and code "ABC" give "PC1ABC", which is stored reversed
                ' as "CBA1CP".
                Dim SN As String = My.Computer.Name
                SN = SN & txtCode.Text
                SN = StrReverse(SN)

                ' The same colon-to-underscore key is used in TryToRestore, so both methods
                ' address the same entry.
                xml.Modify(fiDatabaseInstance.FullName, "Device", txtDevice.Text.Replace(":", "_"), "FCODEX", SN)
            End If


        Catch ex As Exception

        End Try


        ' The event fires after the Try block, so the entered code is reported even if writing the
        ' file threw.
        RaiseEvent CodeValue(txtCode.Text)
        Me.Hide()
    End Sub

    Private Sub WndCodeInput_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Me.Visibility = Visibility.Visible Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' The OK handler is passed Nothing for both arguments; it does not use them.
    ''' </summary>
    Private Sub txtCode_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtCode.KeyDown
        If e.Key = Input.Key.Return Then
            e.Handled = True
            btnOK_Click(Nothing, Nothing)
        End If
    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Public Sub TryToRestore()
        Try
            Dim xml As New clsXmlBuilder
            Dim ct As String = ""
            Dim stored As String = ""

            ' Reading the stored value back as in the example: "CBA1CP" reversed is "PC1ABC", and
            ' dropping the 3 characters of "PC1" leaves "ABC".
            If xml.ReadSingleValue(fiDatabaseInstance.FullName, "Device", txtDevice.Text.Replace(":", "_"), "FCODEX", stored) Then
                If Not String.IsNullOrEmpty(stored) Then
                    If stored.Length > 2 Then

                        ct = StrReverse(stored)
                        ' If the stored value is shorter than the computer name, Substring throws
                        ' and the Catch leaves the text box unchanged.
                        ct = ct.Substring(My.Computer.Name.Length)

                        ' BeginInvoke lets this method be called from a thread other than the UI
                        ' thread.
                        txtCode.Dispatcher.BeginInvoke(Sub()
                                                           txtCode.Text = ct
                                                       End Sub)

                    End If
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnOKAll_Click(sender As Object, e As RoutedEventArgs) Handles btnOKAll.Click

        Try
            CreateDatabaseForAll()


            Dim mailadress As String
            Dim MessageSubject, MessageBody, mailBody As String


            mailadress = "licensing@vendor.example"
            MessageSubject = "F-SCANT3 - FCODE %5B201%5D"

            MessageBody = "Dear Example Vendor GmbH," & Environment.NewLine & "My name is: "

            ' The 21 blank lines leave room in the mail body for the user to write their name.
            For x As Integer = 0 To 20
                MessageBody = MessageBody & Environment.NewLine
            Next

            MessageBody = MessageBody & "DEV%3A " & txtDevice.Text & Environment.NewLine
            MessageBody = MessageBody & "FCODE%3A " & txtCode.Text & Environment.NewLine

            ' Subject and body are encoded before being joined into the mailto URI.
            MessageSubject = HtmlUrlEncode(MessageSubject)
            MessageBody = HtmlUrlEncode(MessageBody)


            mailBody = "mailto:" & mailadress & "?" & "subject=" & MessageSubject & "&body=" & MessageBody
            mailBody = mailBody.Replace(Environment.NewLine, "%0A").Replace(Environment.NewLine, "%20")

            ' Starting a mailto URI opens the system's default mail handler with the message
            ' prefilled.
            Process.Start(mailBody)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Opens the hyperlink's target through the shell; any failure is ignored.
            Process.Start(CType(sender, System.Windows.Documents.Hyperlink).NavigateUri.ToString)
        Catch ex As Exception
        End Try
    End Sub
End Class
