''' <summary>
''' Carries one piece of received text, fixed at construction and exposed read-only, to
''' DataAvailable handlers.
''' </summary>
Public Class TelnetDataAvailableEventArgs : Inherits EventArgs

    Public Sub New(ByVal output As String)
        m_data = output
    End Sub

#Region "Properties"

    Private m_data As String

    Public ReadOnly Property Data() As String
        Get
            Return m_data
        End Get
    End Property

#End Region

End Class
