''' <summary>
''' The main connector of the plugin editor. With MainConnect on, the editor links its Connect to
''' Connect and Run of every other node, so switching this plugin's Connect on or off starts or
''' stops the whole model. It holds no other state.
''' </summary>
Public Class clsMainConnector
    Inherits clsDspTemplate

    Public Sub New()
        MyBase.New()
        Title = "Main connector"
        ClassDescription = "Starts and stops every plugin of the model (Connect and Run) through its Connect."
    End Sub

    ' Set here, so the editor finds this plugin's Connect as the changed property and forwards it
    ' over the Connect and Run links.
    Overrides Property Connect As Boolean
        Get
            Return MyBase.Connect
        End Get
        Set(ByVal value As Boolean)
            MyBase.Connect = value
        End Set
    End Property

End Class
