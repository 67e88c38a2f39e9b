''' <summary>
''' Holds a selection as a start and end index and raises SelectionChanged with both current values
''' whenever either one actually changes, so setting both raises up to two events, the first with a
''' mixed pair. Length is never negative: start 5 and end 3 give 0, and ToString then yields "5
''' (0)".
''' </summary>
Public Class SelectionInfo

    Public Event SelectionChanged(sender As Object, StartIndex As Integer, EndIndex As Integer)

    Private _StartIndex As Integer
    Public Property StartIndex As Integer
        Get
            Return _StartIndex
        End Get
        Set(value As Integer)
            If value <> _StartIndex Then
                _StartIndex = value
                RaiseEvent SelectionChanged(Me, _StartIndex, _EndIndex)
            End If
        End Set
    End Property

    Private _EndIndex As Integer
    Public Property EndIndex As Integer
        Get
            Return _EndIndex
        End Get
        Set(value As Integer)
            If value <> _EndIndex Then
                _EndIndex = value
                RaiseEvent SelectionChanged(Me, _StartIndex, _EndIndex)
            End If
        End Set
    End Property

    Public ReadOnly Property Length As Integer
        Get
            If EndIndex < StartIndex Then Return 0
            Return EndIndex - StartIndex
        End Get
    End Property


    Public Overrides Function ToString() As String
        Return StartIndex.ToString & " (" & Length.ToString & ")"
    End Function

End Class
