Imports MAINInterface.TB.Controls

Public Class ModControlsTests
    ' Settings are stored with TypeToString and read back with StringToType into a value of the
    ' same type; the value read back must equal the one stored.
    <Fact>
    Public Sub StringToType_ReadsBackWhatTypeToStringWrote()
        Dim Back As Object = New List(Of Integer)
        modControls.StringToType(modControls.TypeToString(New List(Of Integer) From {1, 2, 3}), Back)
        Assert.Equal({1, 2, 3}, CType(Back, List(Of Integer)).ToArray)

        Back = New List(Of Point)
        modControls.StringToType(modControls.TypeToString(New List(Of Point) From {New Point(1, 2), New Point(3, 4)}), Back)
        Assert.Equal({New Point(1, 2), New Point(3, 4)}, CType(Back, List(Of Point)).ToArray)

        Back = New Pen(Color.Black)
        modControls.StringToType(modControls.TypeToString(New Pen(Color.Red, 1.5F)), Back)
        Assert.Equal(1.5F, CType(Back, Pen).Width)
        Assert.Equal(Color.Red.ToArgb, CType(Back, Pen).Color.ToArgb)

        Back = New SolidBrush(Color.Black)
        modControls.StringToType(modControls.TypeToString(New SolidBrush(Color.Red)), Back)
        Assert.Equal(Color.Red.ToArgb, CType(Back, SolidBrush).Color.ToArgb)

        Back = IntPtr.Zero
        modControls.StringToType(modControls.TypeToString(New IntPtr(5000000000L)), Back)
        Assert.Equal(5000000000L, CType(Back, IntPtr).ToInt64)
    End Sub
End Class
