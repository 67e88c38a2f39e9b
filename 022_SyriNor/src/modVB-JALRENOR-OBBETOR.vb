' Maps camera setting labels (exposure steps, iris values and shutter times) to their list index
' and back, using fixed lists held as delimited strings. Each ValueToString returns "" for an
' index outside its list. Each StringToValue drops one leading character, looks for an exact text
' match and returns that index or -1. DeviceManagerFileIO keeps the settings XML path for the
' current device, derived from its title or port.
Imports System.IO
Imports SyriNor.TB.String
Imports SyriNor.TB.SystemMain
Imports SyriNor.TB.FileSystem

Public Class ExposureStringIndexConverter

    Public Shared Function ExposureValueToString(Index As Integer) As String
        Dim Return_Value As String = ""
        Dim strAllWorts As New List(Of String)
        ' There are fifteen entries, indexed 0 to 14. Index 7 is "0", and index 9 is "+3".
        strAllWorts.AddRange("-10.5|-9|-7.5|-6|-4.5|-3|-1.5|0|+1.5|+3|+4.5|+6|+7.5|+9|+10.5".Split("|"))
        If Index >= 0 And Index <= strAllWorts.Count - 1 Then
            Dim Wort As String = strAllWorts(Index)
            Wort = Wort.Replace(" ", "")
            Return_Value = Wort

        End If
        Return Return_Value
    End Function
    Public Shared Function ExposureStringToValue(Wort As String) As Integer
        Dim Return_Value As Integer = -1
        ' The input is expected to carry one leading character before the number, plus an optional
        ' "dB" suffix. For example, "E+3 dB" becomes "+3" and returns 9. A bare "+3" becomes "3",
        ' which matches nothing and returns -1.
        If Wort.Length > 1 Then Wort = Wort.Substring(1).Trim
        Wort = Wort.Replace(" ", "").Replace("dB", "")
        Dim strAllWorts As New List(Of String)
        strAllWorts.AddRange("-10.5|-9|-7.5|-6|-4.5|-3|-1.5|0|+1.5|+3|+4.5|+6|+7.5|+9|+10.5".Split("|"))
        For A As Integer = 0 To strAllWorts.Count - 1
            If strAllWorts(A) = Wort Then
                Return_Value = A
            End If
        Next

        Return Return_Value
    End Function

End Class
Public Class IrisStringIndexConverter
    Public Shared Function IrisValueToString(Index As Integer) As String
        Dim Return_Value As String = ""
        Dim strAllWorts As New List(Of String)
        ' There are eighteen entries. Index 12 is "11", and index 17 is "---".
        strAllWorts.AddRange("1.4,1.6,2.0,2.4,2.8,3.4,4.0,4.8,5.6,6.8,8.0,9.6,11,14,16,19,22,---".Split(","))
        If Index >= 0 And Index <= strAllWorts.Count - 1 Then
            Dim Wort As String = strAllWorts(Index)
            Wort = Wort.Replace(" ", "")
            Return_Value = Wort

        End If
        Return Return_Value
    End Function
    Public Shared Function IrisStringToValue(Wort As String) As Integer
        Dim Return_Value As Integer = -1
        ' One leading character is dropped when the input is longer than one character, without
        ' trimming. For example, "F16" becomes "16" and matches index 14.
        If Wort.Length > 1 Then Wort = Wort.Substring(1)
        Wort = Wort.Replace(" ", "")
        Dim strAllWorts As New List(Of String)
        strAllWorts.AddRange("1.4,1.6,2.0,2.4,2.8,3.4,4.0,4.8,5.6,6.8,8.0,9.6,11,14,16,19,22,---".Split(","))
        For A As Integer = 0 To strAllWorts.Count - 1
            If strAllWorts(A) = Wort Then
                Return_Value = A
            End If
        Next

        ' Any match above 13 is capped, so "F16", "F22" and "F---" all return 13. A -1 result for
        ' no match passes through unchanged.
        Return_Value = Math.Min(13, Return_Value)
        Return Return_Value
    End Function
End Class
Public Class ShutterStringIndexConverter
    Public Shared Function ShutterValueToString(Index As Integer) As String
        Dim Return_Value As String = ""
        Dim strAllWorts As New List(Of String)
        ' The trailing "|" adds an empty last entry. That gives 22 times (indexes 0 to 21) plus ""
        ' at index 22.
        strAllWorts.AddRange("1/1|1/2|1/3|1/6|1/12|1/25|1/50|1/75|1/100|1/120|1/150|1/215|1/300|1/425|1/600|1/1000|1/1250|1/1750|1/2500|1/3500|1/6000|1/10000|".Split("|"))
        If Index >= 0 And Index <= strAllWorts.Count - 1 Then
            Dim Wort As String = strAllWorts(Index)
            Wort = Wort.Replace(" ", "")
            Return_Value = Wort

        End If
        Return Return_Value
    End Function
    Public Shared Function ShutterStringToValue(Wort As String) As Integer
        Dim Return_Value As Integer = -1
        ' For example, "S1/100" becomes "1/100" and returns 8. An input such as "S " trims to "",
        ' which matches the empty entry at index 22.
        If Wort.Length > 1 Then Wort = Wort.Substring(1).Trim
        Wort = Wort.Replace(" ", "")
        Dim strAllWorts As New List(Of String)
        strAllWorts.AddRange("1/1|1/2|1/3|1/6|1/12|1/25|1/50|1/75|1/100|1/120|1/150|1/215|1/300|1/425|1/600|1/1000|1/1250|1/1750|1/2500|1/3500|1/6000|1/10000|".Split("|"))
        For A As Integer = 0 To strAllWorts.Count - 1
            If strAllWorts(A) = Wort Then
                Return_Value = A
            End If
        Next

        Return Return_Value
    End Function
End Class
Public Class DeviceManagerFileIO

    ''' <summary>
    ''' This initializer runs before the constructor, which then replaces this path with
    ''' unknown.xml.
    ''' </summary>
    Public fiSelectedDevice As New FileInfo(modSystem.DocumentPath & "settings\" & "OBBETOR.xml")
    ''' <summary>
    ''' This runs only when connected. It points fiSelectedDevice at a file named after the trimmed
    ''' device title, or "DEV_" plus the port name when the trimmed title is empty, and makes sure
    ''' the settings folder exists. No file is written here.
    ''' </summary>
    Public Sub CreateFile(sender As AlteTro.ucDeviceComProperties, PortName As String, IsConnected As Boolean)
        If IsConnected Then
            Dim DeviceTitleA As String = modString.TrimToChars(sender.DeviceTitle)
            If String.IsNullOrEmpty(DeviceTitleA) Then DeviceTitleA = "DEV_" & PortName
            fiSelectedDevice = New FileInfo(modSystem.DocumentPath & "settings\" & DeviceTitleA & ".xml")
            modFileSystem.CreateDirectories(fiSelectedDevice.Directory)
        End If
    End Sub
    Public Sub New()

        Dim strDeviceTitle As String = "unknown"
        fiSelectedDevice = New FileInfo(modSystem.DocumentPath & "settings\" & strDeviceTitle & ".xml")

    End Sub
End Class
