' Keeps a command list per port number in dicCom and offers read, count, remove-at and clear
' operations on it.
Imports TB

Module modUserInterface

    Public dicCom As New Dictionary(Of Integer, String())


    Public dirServerRoot As IO.DirectoryInfo


#Region "Komando-Verarbeitung"

    ''' <summary>
    ''' A port with no entry yields Nothing, so ComCommandCounts and ComCommand fail for it; callers
    ''' need a port that has an entry.
    ''' </summary>
    Public ReadOnly Property ComPortCommands(PortNo As Integer) As String()
        Get
            Dim MyList(-1) As String
            If dicCom.ContainsKey(PortNo) Then
                MyList = dicCom(PortNo)
            Else
                MyList = Nothing
            End If
            Return MyList
        End Get
    End Property

    Public ReadOnly Property ComCommandCounts(PortNo As Integer) As Integer
        Get
            Return ComPortCommands(PortNo).Count
        End Get
    End Property

    Public ReadOnly Property ComCommand(PortNo As Integer, Index As Integer) As String
        Get
            Return ComPortCommands(PortNo)(Index)
        End Get
    End Property

    ''' <summary>
    ''' The array is copied to a list, shortened and stored back as a new array under the same key,
    ''' e.g. {"A","B","A"} with Index 2 becomes {"A","B"}.
    ''' </summary>
    Public Sub RemoveCommandFromList(PortNo As Integer, Index As Integer)
        Dim CommandAtIndex As String = ComCommand(PortNo, Index)
        Dim Commands As List(Of String) = ComPortCommands(PortNo).ToList
        ' RemoveAt drops the entry at Index, so with duplicates the requested copy goes.
        Commands.RemoveAt(Index)
        If dicCom.ContainsKey(PortNo) Then
            dicCom.Remove(PortNo)
        End If
        dicCom.Add(PortNo, Commands.ToArray)
    End Sub

    ''' <summary>
    ''' The port keeps an empty array instead of losing its key, so ComCommandCounts then returns 0
    ''' rather than failing.
    ''' </summary>
    Public Sub ClearComCommand(PortNo As Integer)
        If dicCom.ContainsKey(PortNo) Then
            dicCom.Remove(PortNo)
        End If
        dicCom.Add(PortNo, {})
    End Sub

#End Region

#Region "Internet"

#End Region

End Module
