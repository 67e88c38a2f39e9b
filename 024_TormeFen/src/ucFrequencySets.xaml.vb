''' <summary>
''' Control with no behaviour of its own beyond its XAML.
''' </summary>
Public Class ucFrequencySets
  Sub New()

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub
End Class
