''' <summary>
''' Casts a control held as Object (a plugin panel's FrameWorkElementSource, an element's Parent) to
''' the control type wanted; Nothing when it is not of that type or is Nothing.
''' </summary>
Friend Module modCastWindowsControl
    Friend Function CastWindowsControl(Of T As Class)(ByVal Control As Object) As T
        Return TryCast(Control, T)
    End Function
End Module
