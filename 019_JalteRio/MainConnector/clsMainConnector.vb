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

End Class
