' Maps a small integer index to a fixed, fully opaque WPF color, so callers share one palette by
' number instead of building colors themselves.
Imports System.Windows.Media

''' <summary>
''' This class is for observing a standartized color-representation intern in functions as well
''' </summary>
Public Class ColorTable
    ''' <summary>
    ''' Indexes 4 and 12 return the same value, and so do 6 and 14, so different indexes can give
    ''' identical colors.
    ''' </summary>
    Shared Function GetColor(Index As Integer) As Color

        Select Case Index
            Case 0
                Return Color.FromArgb(255, 0, 255, 255)
            Case 1
                Return Color.FromArgb(255, 0, 255, 180)
            Case 2
                Return Color.FromArgb(255, 255, 255, 0)
            Case 3
                Return Color.FromArgb(255, 0, 190, 255)
            Case 4
                Return Color.FromArgb(255, 120, 255, 0)
            Case 5
                Return Color.FromArgb(255, 0, 255, 0)
            Case 6
                Return Color.FromArgb(255, 180, 120, 0)
            Case 7
                Return Color.FromArgb(255, 220, 200, 0)
            Case 9
                Return Color.FromArgb(255, 0, 200, 220)
            Case 10
                Return Color.FromArgb(255, 0, 250, 0)
            Case 11
                Return Color.FromArgb(255, 220, 120, 0)
            Case 12
                Return Color.FromArgb(255, 120, 255, 0)
            Case 13
                Return Color.FromArgb(255, 60, 90, 0)
            Case 14
                Return Color.FromArgb(255, 180, 120, 0)
            Case 15
                Return Color.FromArgb(255, 255, 150, 0)
            ' Index 8 has no case of its own, so it lands here together with negative indexes and
            ' any index above 15, and all of them get opaque gray (180,180,180).
            Case Else
                Return Color.FromArgb(255, 180, 180, 180)
        End Select
    End Function

End Class
