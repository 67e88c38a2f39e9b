' Holds one snapshot's id, timestamp, title, description, script running state, selection flag and
' a list of Caption=Value strings, and notifies bound listeners through INotifyPropertyChanged.
' Property setters return early on an unchanged value, otherwise store it and raise
' PropertyChanged with the property's name. Assigning a new list to PropList merges it into the
' existing collection when any caption matches, so that instance survives. PropListToString and
' PropListFromString convert the list to one semicolon-separated string and back.
Imports System.ComponentModel

Public Class Snapshot
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every setter below goes through this, so the name passed must equal the property name for
    ''' bindings to refresh the right value.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private _Id As Integer = 0
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            If _Id = value Then
                Return
            End If
            _Id = value
            RaisePropertyChanged("Id")
        End Set
    End Property

    Private _DateTime As DateTime = DateTime.Now
    Public Property DateTime() As DateTime
        Get
            Return _DateTime
        End Get
        Set(ByVal value As DateTime)
            If _DateTime = value Then
                Return
            End If
            _DateTime = value
            RaisePropertyChanged("DateTime")
        End Set
    End Property

    Private _Title As String = ""
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            If _Title = value Then
                Return
            End If
            _Title = value
            RaisePropertyChanged("Title")
        End Set
    End Property

    Private _Description As String = ""
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            If _Description = value Then
                Return
            End If
            _Description = value
            RaisePropertyChanged("Description")
        End Set
    End Property


    Private _ScriptRunningState As ScriptRunningStateEnum = ScriptRunningStateEnum.Default
    Public Property ScriptRunningState As ScriptRunningStateEnum
        Get
            Return _ScriptRunningState
        End Get
        Set(value As ScriptRunningStateEnum)
            If (_ScriptRunningState = value) Then
                Return
            End If
            _ScriptRunningState = value
            RaisePropertyChanged("ScriptRunningState")
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty collection, so PropList is only Nothing if a caller assigns Nothing.
    ''' </summary>
    Private _PropList As New ObjectModel.ObservableCollection(Of String)
    Public Property PropList As ObjectModel.ObservableCollection(Of String)
        Get
            Return _PropList
        End Get
        Set(value As ObjectModel.ObservableCollection(Of String))
            ' Only a reference check, so a different collection with equal content still goes
            ' through the merge and raises PropertyChanged.
            If _PropList Is value Then
                Return
            End If
            ' If a caption matched, the existing instance was updated in place and is kept;
            ' otherwise the new collection replaces it. PropertyChanged is raised either way.
            If TryMerge(_PropList, value) = False Then
                _PropList = value
            End If
            RaisePropertyChanged("PropList")
        End Set
    End Property

    ''' <summary>
    ''' Entries are expected as Caption=Value, the value being everything after the first '='.
    ''' Captions match case-insensitively when the original caption ends with the new one. Example:
    ''' original [a.Speed=1, Mode=x] and new [Speed=2, Gain=5] give [a.Speed=2, Gain=5] and return
    ''' True, because a.Speed keeps its caption but takes 2, Mode is removed and Gain is appended.
    ''' </summary>
    Private Function TryMerge(ByRef Original As ObjectModel.ObservableCollection(Of String), NewList As ObjectModel.ObservableCollection(Of String)) As Boolean 'Try To merge Old value to New ObservableCollection

        Dim ret As Boolean = False 'Merged?

        If NewList IsNot Nothing And Original IsNot Nothing Then
            'Always replace the original value by new, still the same format, id just changed
            For i As Integer = 0 To Original.Count - 1
                ' The For upper bound is fixed when the loop starts, so after removals this stops
                ' it reading past the shortened list.
                If i > Original.Count - 1 Then Exit For 'items may have been removed

                Dim Caption As String = Original.Item(i).Split("=")(0)
                Dim Value As String = Original.Item(i).Substring(Caption.Length + 1)

                Dim founditem As Boolean = False
                For j As Integer = 0 To NewList.Count - 1 'Loops over values that need to be replaced

                    Dim Caption_N As String = NewList.Item(j).Split("=")(0)
                    Dim Value_N As String = NewList.Item(j).Substring(Caption_N.Length + 1)

                    If Caption.ToLower.EndsWith(Caption_N.ToLower) Then ' Replace the same value (same caption => item exists)
                        Value = Value_N
                        founditem = True
                        ret = True
                        Exit For
                    End If
                Next
                If founditem = True Then
                    Original.Item(i) = Caption & "=" & Value
                Else
                    Original.RemoveAt(i) 'doesn't exist any more, delete the item
                    ' Stepping back makes the next pass examine the item that slid into this
                    ' index.
                    i -= 1
                End If
            Next

            ' An entry is appended only if no original caption, after the updates above, ends with
            ' its caption.
            For i As Integer = 0 To NewList.Count - 1 'If new items have been added, they will be added here
                Dim Caption_N As String = NewList.Item(i).Split("=")(0)
                Dim Value_N As String = NewList.Item(i).Substring(Caption_N.Length + 1)

                Dim founditem As Boolean = False
                For j As Integer = 0 To Original.Count - 1
                    If Original.Item(j).Split("=")(0).ToLower.EndsWith(Caption_N.ToLower) Then
                        founditem = True
                    End If
                Next
                If founditem = False Then Original.Add(NewList.Item(i))
            Next
        End If

        Return ret
    End Function

    Private _IsItemSelected As Boolean
    Public Property IsItemSelected As Boolean
        Get
            Return _IsItemSelected
        End Get
        Set(value As Boolean)
            If _IsItemSelected <> value Then
                _IsItemSelected = value
                RaisePropertyChanged("IsItemSelected")
            End If
        End Set
    End Property

    Sub New()

    End Sub

    ''' <summary>
    ''' Semicolons inside entries become %3B and each entry is followed by ';', e.g. [x=a;b, y=1]
    ''' gives "x=a%3Bb;y=1;".
    ''' </summary>
    Public Function PropListToString() As String
        Dim ret As String = ""

        For Each key In PropList
            ret &= key.Replace(";", "%3B") & ";"
        Next

        Return ret
    End Function

    Public Sub PropListFromString(value As String)
        ' Clears in place rather than assigning, so the collection instance and anything bound to
        ' it stay the same.
        PropList.Clear()

        ' Collapses runs of separators; a null value skips this and is split as an empty string.
        Do While Not String.IsNullOrEmpty(value) AndAlso value.Contains(";;")
            value = value.Replace(";;", ";")
        Loop

        Dim line() As String = If(value, "").Split(";")
        For i As Integer = 0 To line.Length - 1
            ' Reverses the escaping done by PropListToString.
            Dim l As String = line(i).Replace("%3B", ";")
            If Not String.IsNullOrEmpty(l.Trim) Then PropList.Add(l) 'avoid empty keys due to split 
        Next
    End Sub
End Class
