' Exports the shared FrequencySet collection to a user-chosen file in one of three text formats.
' Setting Run to True checks that the collection has entries, shows a save dialog and calls the
' CSV, plasma or Quantum Harmony writer that matches the chosen filter index. The dialog is
' created once and reused, and its last filter index is kept in settings. Every writer takes its
' target path from that dialog, so Run must have created it before any writer is called. After
' each Run = True, a background thread resets Run to False about 3.5 seconds later.
Imports MAINInterface.TB.Projects.PluginManager
Imports System.Text
Imports MAINInterface.TB.Controls
Imports System.Windows.Forms
Imports FrequencyInterfaceLibrary

Public Class clsFileIo
    Inherits clsOutputTemplate
    ''' <summary>
    ''' Created lazily in Run and then kept, so the folder and filter stay the same between exports;
    ''' all three writers read FileName from it.
    ''' </summary>
    Private dlg As SaveFileDialog
    Public Sub SaveQuantumHarmony()
        Dim s As New StringBuilder
        s.AppendLine(String.Format("[Scan {0}_{1}_{2}]", DateTime.Now.Year, DateTime.Now.Month.ToString("00"), DateTime.Now.Day.ToString("00")))
        ' The Time of a newly constructed FrequencySet serves as the "no time set" marker; it is
        ' never updated in the loop.
        Dim lastTime As Long = New FrequencySet().Time
        ' Fallback duration of five minutes; an entry with the marker time or a Time below 1
        ' reuses the last explicit time instead, so times [unset, 2 min, unset] give 5:00, 2:00,
        ' 2:00.
        Dim totalDT As Long = TimeSpan.FromMinutes(5).Ticks

        For Each fs As FrequencySet In FrequencySet
            Dim curTime As TimeSpan
            Dim Name As String = String.Format("Scan{0:yyyyMMddHHmm}", Date.Now) 'Computer naming of scan to distinguish measurement series
            If fs.Time = lastTime Or fs.Time < 1 Then
                curTime = TimeSpan.FromTicks(totalDT)
            Else
                curTime = TimeSpan.FromTicks(fs.Time)
                totalDT = fs.Time
            End If
            'convert to kHz
            Dim freq As String = String.Format("{0:0.000}", fs.Frequency / 1000).Replace(",", ".")
            ' Tab-separated row: "Scan", an empty field, the kHz value, "0", "kHz", "0", then the
            ' minutes and seconds parts of the duration, e.g. 12345 Hz with 2 minutes gives
            ' "12.345" … "2" "0"; replacing the comma forces a dot separator in any culture.
            s.AppendLine(String.Format("{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}{0}{7}{0}{8}", vbTab, "Scan", "", freq, "0", "kHz", "0", curTime.Minutes.ToString(), curTime.Seconds.ToString()))
        Next
        s.AppendLine("[STOP]")
        Try
            Dim fInfo As New IO.FileInfo(dlg.FileName)
            Dim filename As String = IO.Path.GetFileNameWithoutExtension(fInfo.Name)
            ' The name is cut to five characters and then given the _QH suffix, so the default
            ' "F1430_QH.txt" becomes "F1430" and is written back as "F1430_QH.txt" in the chosen
            ' folder.
            If filename.Length > 5 Then
                filename = filename.Substring(0, 5)
            End If
            filename = MAINInterface.TB.String.modString.TrimEnd(filename, "_QH", True)
            filename += "_QH"
            fInfo = New IO.FileInfo(IO.Path.Combine(fInfo.Directory.FullName, filename & ".txt"))
            ' Written as ASCII, overwriting any existing file.
            My.Computer.FileSystem.WriteAllText(fInfo.FullName, s.ToString, False, Encoding.ASCII)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("#Error: " & ex.Message)
        End Try
    End Sub
    Private _FrequencySet As System.Collections.ObjectModel.ObservableCollection(Of FrequencySet)
    Public Property FrequencySet As System.Collections.ObjectModel.ObservableCollection(Of FrequencySet)
        Get
            Return _FrequencySet
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of FrequencySet))
            ' Only the reference is swapped; no change notification is raised here.
            If _FrequencySet IsNot value Then
                _FrequencySet = value
            End If
        End Set
    End Property

    Public Overrides Property Run As Boolean
        Get
            Return MyBase.Run
        End Get
        Set(value As Boolean)
            MyBase.Run = value
            If MyBase.Run Then
                ' Nothing or an empty collection only shows a message, but the reset thread below
                ' still starts.
                If FrequencySet IsNot Nothing AndAlso FrequencySet.Count > 0 Then
                    Dim r As DialogResult
                    If dlg Is Nothing Then
                        dlg = New SaveFileDialog
                        dlg.Filter = "CSV|*.csv|Plasma tube|*.csv|Quantum Harmony|*.txt"
                        ' The filter index is restored from settings, so the default file name
                        ' below follows the format used last time.
                        dlg.FilterIndex = My.MySettings.Default.LastFileboxIndex
                    End If
                    dlg.FileName = "F-SCANT " & DateTime.Now.Year.ToString("0000") & " " & DateTime.Now.Month.ToString("00") & " " & DateTime.Now.Day.ToString("00") & " - " & DateTime.Now.Hour.ToString("00") & "-" & DateTime.Now.Minute.ToString("00") & ".csv"
                    ' Index 3 is Quantum Harmony, which gets a short name from hour and minute,
                    ' e.g. 14:30 gives "F1430_QH.txt".
                    If dlg.FilterIndex = 3 Then
                        dlg.FileName = "F" & DateTime.Now.Hour.ToString("00") & DateTime.Now.Minute.ToString("00") & "_QH.txt"
                    End If
                    r = dlg.ShowDialog()
                    If r = Windows.Forms.DialogResult.OK Then
                        Try
                            ' Failures while saving the setting are ignored so that the export
                            ' still runs.
                            My.MySettings.Default.LastFileboxIndex = dlg.FilterIndex
                            My.MySettings.Default.Save()
                        Catch ex As Exception

                        End Try
                        ' Filter indexes are 1-based and follow the order of the filter string.
                        Select Case dlg.FilterIndex
                            Case 1
                                SaveCsv()
                            Case 2
                                SavePlasma()
                            Case 3
                                SaveQuantumHarmony()
                            Case Else
                                System.Windows.Forms.MessageBox.Show("#ERROR: Selection wrong. File format unknown.")
                        End Select
                    End If
                Else
                    System.Windows.Forms.MessageBox.Show("Selection is Empty")
                End If
                ' Starts on every Run = True, whether or not the dialog was accepted, so Run
                ' returns to False on its own; that assignment goes through the setter with False
                ' and shows no dialog.
                Dim init As New System.Threading.ThreadStart(AddressOf RunOffThread)
                Dim runThread As New System.Threading.Thread(start:=init)
                runThread.Priority = Threading.ThreadPriority.BelowNormal
                runThread.IsBackground = True
                runThread.Name = "clsFileIoRunOffThread"
                runThread.Start()
            End If
        End Set
    End Property

    Private Sub RunOffThread()
        System.Threading.Thread.Sleep(3500)
        Run = False
    End Sub

    Public Sub SaveCsv()
        'write in Unicode!
        Dim sbHeader As New StringBuilder
        Dim sbData As New StringBuilder
        Dim headerWritten As Boolean = False
        ' The columns are every public property of FrequencySet sorted by name, so the column
        ' order does not depend on reflection order.
        Dim properties() As System.Reflection.PropertyInfo = GetType(FrequencyInterfaceLibrary.FrequencySet).GetProperties
        Dim orderedproperties As New System.Collections.Generic.List(Of System.Reflection.PropertyInfo)(properties.OrderBy(Function(pi) pi.Name))

        For Each fs As FrequencySet In FrequencySet
            For Each p As System.Reflection.PropertyInfo In orderedproperties
                Dim value As String = ""
                Try
                    If Not headerWritten Then
                        ' The header is appended before the value is read, so it stays complete
                        ' even when a getter throws and leaves that cell empty.
                        sbHeader.Append(p.Name & ";")
                    End If
                    value = MAINInterface.TB.Controls.modControls.TypeToString(p.GetValue(fs, Nothing))
                    ' Semicolons inside values become "|" so they cannot shift the columns.
                    value = value.Replace(";", "|")
                Catch ex As Exception

                End Try
                sbData.Append(value & ";")
            Next
            sbData.AppendLine()
            If Not headerWritten Then
                sbHeader.AppendLine()
                headerWritten = True
            End If
        Next
        Try
            Dim content As String = sbHeader.ToString & sbData.ToString
            ' Written as UTF-16 (Encoding.Unicode), header first, replacing any existing file.
            My.Computer.FileSystem.WriteAllText(dlg.FileName, content, False, Encoding.Unicode)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("#Error [162]: " & ex.Message)
        End Try
    End Sub
    Public Sub SavePlasma()
        Dim sbHeader As New StringBuilder

        ' One block name per export, built from the current year, month, day, hour and minute, is
        ' shared by all rows.
        Dim name As String = "0F3 " & DateTime.Now.Year.ToString("00") & DateTime.Now.Month.ToString("00") & DateTime.Now.Day.ToString("00") & DateTime.Now.Hour.ToString("00") & DateTime.Now.Minute.ToString("00")
        sbHeader.AppendLine(String.Join(";", "BlockName", "FreqName", "FreqType", "FreqValueFrom", "FreqValueTo", "FreqValueStep", "FreqValueTime"))

        For Each fs As FrequencySet In FrequencySet
            Try
                sbHeader.Append(name)
                sbHeader.Append(";")
                ' The FreqName column holds MeasureValuePercent as at least two digits.
                sbHeader.Append(fs.MeasureValuePercent.ToString("00"))
                sbHeader.Append(";")
                ' Values above 1000 Hz are written as kHz with three decimals, so 2500 gives
                ' "kHz;2.500;2.500;" and 440 gives "Hz;440;440;"; From and To are always equal,
                ' and Step and Time are fixed.
                If fs.Frequency > 1000 Then
                    sbHeader.Append("kHz;")
                    sbHeader.Append(String.Format("{0:0.000}", fs.Frequency / 1000).Replace(",", ".") & ";")
                    sbHeader.Append(String.Format("{0:0.000}", fs.Frequency / 1000).Replace(",", ".") & ";")
                Else
                    sbHeader.Append("Hz;")
                    sbHeader.Append(String.Format("{0:0}", fs.Frequency).Replace(",", ".") & ";")
                    sbHeader.Append(String.Format("{0:0}", fs.Frequency).Replace(",", ".") & ";")
                End If
                sbHeader.Append("0.000;")
                sbHeader.Append("300;")
            Catch ex As Exception
                'just skip
            End Try
            ' The line break comes after the Try, so a row that fails partway still ends its line.
            sbHeader.AppendLine()
        Next

        Try
            Dim fi As New IO.FileInfo(dlg.FileName)
            Dim f As String = IO.Path.GetFileNameWithoutExtension(fi.Name)
            ' "_plasma" is appended to the base name unless it is already there, and the extension
            ' is kept, so "scan.csv" becomes "scan_plasma.csv".
            If Not f.EndsWith("_plasma") Then
                f += "_plasma"
                fi = New IO.FileInfo(IO.Path.Combine(fi.Directory.FullName, f & fi.Extension))
            End If
            My.Computer.FileSystem.WriteAllText(fi.FullName, sbHeader.ToString, False, Encoding.ASCII)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("#Error: " & ex.Message)
        End Try
    End Sub

End Class
