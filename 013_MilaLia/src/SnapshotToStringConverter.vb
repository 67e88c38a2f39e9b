Imports System.Windows.Data

''' <summary>
''' Shows a string list or a snapshot list as multi-line text for editing, and turns edited text
''' back into a string list. With parameter "TRANSLATE", names are shown in readable form.
''' </summary>
Public Class SnapshotToStringConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        'This function translate from ObservableCollection(Of String) to String
        'a String must be the input (ObservableCollection(Of String))
        'and the output is the String, which is visible in the TextBox (for easy editing/adding)

        Dim Result As String = Nothing

        If (TypeOf (value) Is System.Collections.ObjectModel.ObservableCollection(Of String)) Then
            'translate from ObservableCollection(Of String) to String
            Dim LScript As System.Collections.ObjectModel.ObservableCollection(Of String) = CType(value, System.Collections.ObjectModel.ObservableCollection(Of String))

            If parameter = "TRANSLATE" Then
                'translate from script to human readable

                Try
                    For Each ss As String In LScript
                        ' A line without "=" is shown unchanged, so it comes back as it was.
                        If Not ss.Contains("=") Then
                            Result &= ss & vbNewLine
                            Continue For
                        End If
                        Dim SName As String = ss.Split("=")(0)
                        Dim SValue As String = ss.Substring(SName.Length + 1)
                        SValue = MAINInterface.TB.String.modString.TrimStart(SValue, " ", True)
                        SName = MyTranslation(SName)

                        Result &= SName & " = " & SValue & vbNewLine
                    Next
                Catch ex As Exception

                End Try
            Else
                'plain, don't touch anything
                Try
                    For Each ss As String In LScript
                        Result &= ss & vbNewLine
                    Next
                Catch ex As Exception

                End Try
            End If
        End If
        ' Snapshots are shown by title only, one per line.
        If (TypeOf (value) Is System.Collections.ObjectModel.ObservableCollection(Of Snapshot)) Then
            'translate from ObservableCollection(Of Snapshot) to String
            Try
                Dim LSnapshot As System.Collections.ObjectModel.ObservableCollection(Of Snapshot) = CType(value, System.Collections.ObjectModel.ObservableCollection(Of Snapshot))
                For Each sss As Snapshot In LSnapshot
                    Result &= sss.Title & vbNewLine
                Next
            Catch ex As Exception

            End Try
        End If

        'Delete double CR/LF
        If Result IsNot Nothing Then
            ' One Replace pass turns three line breaks into two, hence the loop: 3 becomes 2, then
            ' 1.
            Do While Result.Contains(vbNewLine & vbNewLine)
                Result = Result.Replace(vbNewLine & vbNewLine, vbNewLine)
            Loop
        End If

        Return Result
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        'calling binding
        'Modell -> View
        'calling routine Convert 
        '
        'calling Binding 
        'View -> Modell
        'calling routine ConvertBack
        If (targetType Is GetType(System.Collections.ObjectModel.ObservableCollection(Of String))) Then
            Dim LScript As New System.Collections.ObjectModel.ObservableCollection(Of String)
            ' The text is split on CR and LF is stripped from each piece, so text using LF alone
            ' comes back as a single line.
            For Each ss As String In value.ToString.Split(vbCr)
                ss = ss.Replace(vbCr, "").Replace(vbLf, "")
                If parameter = "TRANSLATE" Then
                    'translate from script to human readable
                    ss = MyTranslationReverse(ss)
                End If
                ' Blank lines are dropped.
                If Not String.IsNullOrEmpty(ss) Then
                    LScript.Add(ss)
                End If
            Next
            Return LScript
        Else
            Throw New NotImplementedException
        End If
    End Function


    ''' <summary>
    ''' Example: "MasterVolume" becomes "Master Volume". "|" becomes ": ". MyTranslationReverse
    ''' undoes both.
    ''' </summary>
    Public Shared Function MyTranslation(ByVal value As String) As String
        value = FirstLetterUpWithSpace(value)
        value = value.Replace("|", ": ")

        Return value
    End Function
    Private Shared Function FirstLetterUpWithSpace(ByVal value As String) As String
        Dim s As String = ""
        Dim st As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ-"
        Dim TakeSpace As Boolean = False

        For i As Integer = 0 To value.Length - 1
            ' A space goes only before the first of a run of capitals or "-", so consecutive
            ' capitals stay together. The first character never gets a space.
            If i > 0 And st.Contains(value.Substring(i, 1)) Then
                If TakeSpace = False Then
                    s &= " " & value.Substring(i, 1)
                Else
                    s &= value.Substring(i, 1)
                End If
                TakeSpace = True
            Else
                TakeSpace = False
                s &= value.Substring(i, 1)
            End If
        Next

        Return s
    End Function
    ''' <summary>
    ''' Nothing stays Nothing and "" stays "". A single character is uppercased as a whole.
    ''' </summary>
    Public Shared Function FirstLetterToUpper(ByVal str As String) As String
        If str Is Nothing Then Return Nothing
        If str.Length > 1 Then
            Return Char.ToUpper(str(0)) & str.Substring(1)
        End If
        Return str.ToUpper
    End Function

    Public Shared Function MyTranslationReverse(ByVal value As String) As String

        If value.Contains("=") Then
            Dim sName As String = value.Substring(0, value.IndexOf("="))
            Dim sRest As String = value.Substring(value.IndexOf("="))
            ' ":" becomes "|" and spaces are removed in the name part only, so a value such as
            ' "C:\x" or "12:30" keeps its ":". Example: "Master Volume = 5" becomes "MasterVolume= 5".
            value = sName.Replace(":", "|").Replace(" ", "") & sRest
        End If

        Return value
    End Function
End Class
