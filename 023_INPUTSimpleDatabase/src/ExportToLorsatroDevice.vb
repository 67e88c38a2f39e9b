' Builds a text block for an external device, one entry per item, in the form "(TITLE)freq,freq,".
' Each title is cleaned and shortened, and each frequency is written as a whole number.
Imports FrequencyInterfaceLibrary
Imports INPUT___SimpleDatabase.TB.String

Public Class ExportToLorsatroDevice

    Public Function GetLorsatroString(items As List(Of SimpleDataViewModel)) As String
        Dim AusgabeString As String
        Dim ListenStringBody As New Text.StringBuilder
        For Each item In items
            Dim ListenText = item.Title
            Dim ListenFrequencies = ""

            'bearbeiten des Titels
            ListenText = ListenText.Replace("-", " ").Replace("_", " ")
            'Character replacement
            ListenText = ListenText.Replace("ö", "OE").Replace("Ö", "OE").Replace("ä", "AE").Replace("Ä", "AE").Replace("ü", "ue").Replace("Ü", "UE").Replace("ß", "ss")
            ' Umlauts and ß are replaced beforehand, so they become letter pairs instead of being
            ' dropped by TrimToChars.
            Dim AllowedCharList = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ 0123456789:<>=?@"
            ListenText = TrimToChars(ListenText, AllowedCharList.ToCharArray)
            ' Titles are capped at 20 characters, with ">" marking the cut. For example, a
            ' 25-character title keeps its first 19 characters plus ">", while a title of exactly
            ' 20 characters stays unchanged.
            If ListenText.Length > 20 Then
                ListenText = ListenText.Substring(0, 19) & ">"
            End If


            If item.FrequencyItems IsNot Nothing Then
                'Daten aufbereiten Frequencies
                For Each FrequencyItem2 As FrequencySet In item.FrequencyItems
                    ' Format "0" drops the decimals, so 728.4 is written as "728,". Each frequency
                    ' is followed by a comma, including the last one.
                    ListenFrequencies += FrequencyItem2.Frequency.ToString("0") & ","
                Next

                ' Items whose cleaned title is empty, or that have no frequencies, are left out
                ' entirely.
                If Not String.IsNullOrEmpty(ListenText) And Not String.IsNullOrEmpty(ListenFrequencies) Then
                    ListenStringBody.AppendLine("(" & ListenText & ")" & ListenFrequencies)
                End If
            End If


        Next

        AusgabeString = ""

        AusgabeString = ListenStringBody.ToString

        'CleanUp
        AusgabeString = AusgabeString.Replace(vbLf, "")

        Return AusgabeString

    End Function
End Class
