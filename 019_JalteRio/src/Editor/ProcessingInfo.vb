' Tracks one timing reading in milliseconds: each assignment to Processing updates the running
' minimum and maximum and stamps LastMeasure, ToString formats them, and Reset clears them.
Namespace Editor
Public Class ProcessingInfo
    Public LastMeasure As Date
    Public Min As Integer
    Public Max As Integer
    Public ProcessingIndex As Integer

    Public Property Processing As Integer
        Get
            Return _Processing
        End Get
        Set(value As Integer)
            _Processing = value
            ' Zero in Min or Max means no reading yet, so the first value seeds it; e.g. Min 0,
            ' value 12 gives Min 12, then value 5 gives Min 5.
            If Min = 0 Then
                Min = value
            End If

            Min = Math.Min(value, Min)

            If Max = 0 Then
                Max = value
            End If

            Max = Math.Max(value, Max)

            LastMeasure = Date.Now
        End Set
    End Property
    Private _Processing As Integer

    Public Overrides Function ToString() As String
        Dim s As String = String.Format("Current: {0:000}ms, Min: {1:000}ms, Max: {2:000}ms, Last update: {3:T}", Me.Processing, Me.Min, Me.Max, Me.LastMeasure)
        If Me.Min = 0 And Me.Max = 0 And Me.Processing = 0 Then s = "0ms"
        Return s
    End Function

    Public Sub Reset()
        Me.Min = 0
        Me.Max = 0
        Me.ProcessingIndex = 0
        ' Min and Max are zeroed first, so this setter call leaves them at 0 too.
        Me.Processing = 0
        Me.LastMeasure = Date.Now
    End Sub
End Class
End Namespace
