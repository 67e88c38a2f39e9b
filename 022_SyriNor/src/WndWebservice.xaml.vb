' Declares a window with two event-enabled WebClient fields and a base URL string.
Imports System.Net

Public Class WndWebservice
    Private WithEvents ClientSend As WebClient
    Private WithEvents ClientReceive As WebClient

    Private UrlBase As String = "http://www.device-portal.example"

End Class
