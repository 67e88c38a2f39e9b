' Value-change delegates for Boolean, Double, Single and Integer, each passing the sender and a
' cState value.
Namespace OUTPUT___MainGUI.Helper
    Public Delegate Sub BooleanDelegate(sender As Object, cState As Boolean)
    Public Delegate Sub DoubleDelegate(sender As Object, cState As Double)
    Public Delegate Sub FloatDelegate(sender As Object, cState As Single)
    Public Delegate Sub IntegerDelegate(sender As Object, cState As Integer)
End Namespace
