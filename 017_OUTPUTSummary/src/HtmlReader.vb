''' <summary>
''' Builds a printable HTML summary. GetHtml loads an HTML template embedded as a manifest resource
''' and passes it to FillHtmlContentKeywords. That method replaces &lt;%...%&gt; placeholders
''' section by section: translations, icons, company data and user fields first, then list markup
''' built from the three frequency collections on clsOutputSummary, then the graph path and the EAP
''' block. Images are written as PNG files below DocumentPath and the HTML refers to them by path.
''' Shared clsOutputSummary fields found to be Nothing are replaced with default instances, and that
''' change persists in the shared class.
''' </summary>
Public Class HtmlReader

    Public Shared Function GetHtml(HugeList As Boolean) As String
        ' GetCallingAssembly returns the assembly whose code called GetHtml, so the template is
        ' looked up in that caller's resources.
        Dim asm = Reflection.Assembly.GetCallingAssembly
        Dim strm = asm.GetManifestResourceStream("OUTPUT___Summary.PrintTemplate1.html")
        Dim r As String = ""
        ' When the resource is missing, r stays empty; FillHtmlContentKeywords still runs and
        ' writes its image files, and the result is an empty string.
        If Not strm Is Nothing Then
            ' The buffer is sized to the whole stream length and filled by one Read call, then
            ' decoded as UTF-8.
            Dim bf(strm.Length - 1) As Byte
            strm.Read(bf, 0, bf.Length)
            r = Text.Encoding.UTF8.GetString(bf)
            strm.Close()
        End If
        r = FillHtmlContentKeywords(r, HugeList)
        Return r
    End Function

    ''' <summary>
    ''' Format or translates key
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="Key"></param>
    ''' <remarks></remarks>
    Private Shared Sub LanguageReplacer(ByRef value As String, ByVal Key As String)
        ' word starts as the key itself; <%Language.Key%> is replaced only when LanguageItem
        ' exists and GetWord returns True, otherwise the placeholder stays in the HTML; value is
        ' ByRef, so the caller's string is updated.
        Dim word As String = Key
        If clsOutputSummary.LanguageItem IsNot Nothing Then
            If clsOutputSummary.LanguageItem.GetWord(Key, word, True) Then
                value = value.Replace("<%Language." & Key & "%>", word)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Every replacement runs on the one string in a fixed order; each Replace swaps all
    ''' occurrences of its placeholder, and placeholders that no section handles remain in the
    ''' returned HTML.
    ''' </summary>
    Public Shared Function FillHtmlContentKeywords(value As String, HugeList As Boolean) As String

        ' wenn nichts drin steht dann kommt ein leerer String zurück
        If String.IsNullOrEmpty(value) Then
            ' Nothing becomes an empty string so the Replace calls below can run on it.
            value = ""
        End If

        Dim K_B As String = "<%"
        Dim K_E As String = "%>"

        ' hier soll der Key - Replacer platz finden
#Region "translations"

        ' Templates saved through an HTML editor can contain escaped markers such as
        ' &lt;%Date.Now%&gt;; restoring them first lets every later Replace match.
        value = value.Replace("&lt;%", K_B)
        value = value.Replace("%&gt;", K_E)

        ' Date.Now.ToString uses the current culture's general format, short date plus long time.
        value = value.Replace("<%Date.Now%>", Date.Now.ToString)
        LanguageReplacer(value, "Date")
        LanguageReplacer(value, "UserId")
        LanguageReplacer(value, "Birthday")
        LanguageReplacer(value, "Street")
        LanguageReplacer(value, "Country")
        LanguageReplacer(value, "City")
        LanguageReplacer(value, "Phone")
        LanguageReplacer(value, "Note")

        LanguageReplacer(value, "Program")
        LanguageReplacer(value, "Database")
        LanguageReplacer(value, "Solratix")
        LanguageReplacer(value, "Eap")

        ' The five icon files are rewritten from embedded resources on every call, overwriting
        ' earlier copies; CreateDirectories runs once because all of them share the Temp folder.
        Dim fiUserIcon As New IO.FileInfo(TB.SystemMain.modSystem.DocumentPath & "Temp\UserIcon.png")
        Dim fiProgramIcon As New IO.FileInfo(TB.SystemMain.modSystem.DocumentPath & "Temp\ProgramIcon.png")
        Dim fiDatabaseIcon As New IO.FileInfo(TB.SystemMain.modSystem.DocumentPath & "Temp\DatabaseIcon.png")
        Dim fiSolratixIcon As New IO.FileInfo(TB.SystemMain.modSystem.DocumentPath & "Temp\SolratixIcon.png")
        Dim fiEapIcon As New IO.FileInfo(TB.SystemMain.modSystem.DocumentPath & "Temp\EapIcon.png")
        TB.FileSystem.modFileSystem.CreateDirectories(fiUserIcon.Directory)
        My.Resources.User.Save(fiUserIcon.FullName, Imaging.ImageFormat.Png)
        My.Resources.Frequency.Save(fiProgramIcon.FullName, Imaging.ImageFormat.Png)
        My.Resources.Database2014.Save(fiDatabaseIcon.FullName, Imaging.ImageFormat.Png)
        My.Resources.Solratix.Save(fiSolratixIcon.FullName, Imaging.ImageFormat.Png)

        My.Resources.Eap.Save(fiEapIcon.FullName, Imaging.ImageFormat.Png)

        value = value.Replace("<%UserIcon%>", "file:///" & fiUserIcon.FullName)
        value = value.Replace("<%ProgramIcon%>", "file:///" & fiProgramIcon.FullName)
        value = value.Replace("<%DatabaseIcon%>", "file:///" & fiDatabaseIcon.FullName)
        value = value.Replace("<%SolratixIcon%>", "file:///" & fiSolratixIcon.FullName)
        value = value.Replace("<%EapIcon%>", "file:///" & fiEapIcon.FullName)

        ' ---------------------------------------
        ' Firmenlogos einfügen
        ' ---------------------------------------
        Dim fiCompanyLogo1 As New IO.FileInfo(TB.SystemMain.modSystem.DocumentPath & "CompanyLogo1.png")
        Dim fiCompanyLogo2 As New IO.FileInfo(TB.SystemMain.modSystem.DocumentPath & "CompanyLogo2.png")

        ' Company logos are written only when missing, so a PNG already placed at that path is
        ' kept and shown instead of the built-in logo.
        If Not fiCompanyLogo1.Exists Then
            My.Resources.CompanyLogo.Save(fiCompanyLogo1.FullName, Imaging.ImageFormat.Png)
        End If
        If Not fiCompanyLogo2.Exists Then
            My.Resources.CompanyLogo.Save(fiCompanyLogo2.FullName, Imaging.ImageFormat.Png)
        End If

        value = value.Replace("<%CompanyLogo1%>", "file:///" & fiCompanyLogo1.FullName)
        value = value.Replace("<%CompanyLogo2%>", "file:///" & fiCompanyLogo2.FullName)


        Dim CompanyTitle As String = ""
        Dim CompanyDescription As String = ""
        AppSettings.TryToRestoreSetting("CompanyTitle", CompanyTitle, True)
        AppSettings.TryToRestoreSetting("CompanyDescription", CompanyDescription, True)

        ' die Werte Namen und Adresse, so wie auch firmenname und dergleichen kommt aus einer anderen Datenbank!!!!!
        value = value.Replace("<%CompanyTitle%>", CompanyTitle)
        value = value.Replace("<%CompanyDescription%>", CompanyDescription)


        ' A default UserInfo2014ViewModelItem is stored in the shared field when none is set, so
        ' the user fields below always have an object to read.
        If clsOutputSummary._UserInfo Is Nothing Then
            clsOutputSummary._UserInfo = New TormeFen.UserInfo2014ViewModelItem
        End If


        value = value.Replace("<%User.Name%>", clsOutputSummary._UserInfo.GetName)

        ' Each readable public property fills a matching <%User.PropertyName%> placeholder with
        ' its TypeToString text; FrequencyModels and Birthday are skipped, and Birthday is
        ' formatted separately below.
        For Each pInfo In clsOutputSummary._UserInfo.GetType.GetProperties
            If pInfo.CanRead = True Then
                If pInfo.Name = "FrequencyModels" Then Continue For
                ' das BIRTHDAY muss extra behandelt werden!!!
                If pInfo.Name = "Birthday" Then Continue For
                Dim v As String = TB.Controls.modControls.TypeToString(pInfo.GetValue(clsOutputSummary._UserInfo, Nothing))
                value = value.Replace(K_B & "User." & pInfo.Name & K_E, v)
            End If
        Next

        ' Age is whole days divided by 365, truncated: 10,000 days gives 27.39 and prints "27".
        Dim AgeDT As TimeSpan = Date.Now.Subtract(clsOutputSummary._UserInfo.Birthday)
        value = value.Replace("<%User.Birthday%>", clsOutputSummary._UserInfo.Birthday.ToLongDateString)
        value = value.Replace("<%User.Age%>", Math.Truncate(AgeDT.Days / 365).ToString("0"))

        CreateUserPhoto(value, clsOutputSummary._UserInfo)
#End Region

#Region "generate HTML-List for programs"
        Dim sb As New Text.StringBuilder

        ' A Nothing collection is replaced by an empty one, so the loop below yields an empty list
        ' instead of failing.
        If clsOutputSummary._ApplicationFrequencyItems Is Nothing Then
            clsOutputSummary._ApplicationFrequencyItems = New ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)()
        End If

        ' --------------------------------------------
        ' Liste den grid eintragen
        ' --------------------------------------------
        Dim iLangi As Integer = 1
        ' iLangi counts only rendered entries, so numbering has no gaps where hidden or unselected
        ' items are skipped.
        For Each it In clsOutputSummary._ApplicationFrequencyItems
            If it.IsSelected And it.IsVisible Then
                ' Outside HugeList the list stops after 10 entries; the "..." shows that more
                ' would follow.
                If iLangi > 10 And Not HugeList Then
                    sb.AppendLine("<li>...</li>")
                    Exit For
                End If
                sb.Append("<li>")
                sb.Append(iLangi.ToString & ": ")
                If Not it.IsProtected Then
                    ' Above 0.01 as reported by GetDecimals, the frequency gets three decimals
                    ' ("0.000" turns 7.83 into "7.830Hz"); otherwise it is rounded to a whole
                    ' number.
                    If TB.Math.modMath.GetDecimals(it.Frequency) > 0.01 Then
                        sb.Append(it.Frequency.ToString("0.000") & "Hz")
                    Else
                        sb.Append(it.Frequency.ToString("0") & "Hz")
                    End If
                Else
                    ' Protected sets show PROTECTED in place of their frequency.
                    sb.Append("PROTECTED")
                End If
                ' Time holds ticks; minutes are not wrapped at 60, so 75 minutes 5 seconds prints
                ' ", 75:05".
                Dim ts As TimeSpan = TimeSpan.FromTicks(it.Time)
                sb.Append(String.Format(", {0:00}:{1:00}", Int(ts.TotalMinutes), ts.Seconds))
                ' W marks a wobble above 1 percent and E an active envelope; the waveform name is
                ' added only when the envelope is active and the waveform is not Mp3.
                If it.WobblePercent > 1 Then
                    sb.Append(" W ")
                End If
                If it.EnvelopeActive Then
                    sb.Append(" E ")
                End If
                If it.WaveForm <> FrequencyInterfaceLibrary.WaveFormEnum.Mp3 AndAlso it.EnvelopeActive Then
                    sb.Append(" " & it.WaveForm.ToString & " ")
                End If

                ' Appends the bar for the measure value built by MvColorSpan.
                sb.Append(MvColorSpan(it.MeasureValuePercent))

                sb.Append("</li>")
                sb.AppendLine()
                iLangi += 1
            End If
        Next
        ' Einfügen in das Template
        value = value.Replace("<%ProgramList%>", sb.ToString)
#End Region


#Region "generate HTML-List for solratix"
        ' Each list gets a fresh builder, so markup from the previous list does not leak into this
        ' placeholder.
        sb = New Text.StringBuilder
        ' Solratix entries appear only in HugeList mode, and then without a selection filter.
        ' Otherwise the placeholder becomes empty.
        If HugeList Then
            If clsOutputSummary._SolratixFrequencyItems Is Nothing Then
                clsOutputSummary._SolratixFrequencyItems = New ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)()
            End If
            ' --------------------------------------------
            ' Solratix-Liste den grid eintragen
            ' --------------------------------------------
            iLangi = 1
            For Each it In clsOutputSummary._SolratixFrequencyItems
                sb.Append("<li>")
                sb.Append(iLangi.ToString & ": ")
                sb.Append(MvColorSpan(it.MeasureValuePercent))
                ' The percent is padded to three digits, e.g. 7 prints "007% ".
                sb.Append(it.MeasureValuePercent.ToString("000") & "% ")
                sb.Append(it.Frequency.ToString("0") & "Hz ")
                sb.Append("</li>")
                sb.AppendLine()
                iLangi += 1
            Next
        End If
        ' Einfügen in das Template
        value = value.Replace("<%SolratixList%>", sb.ToString)
#End Region

#Region "generate HTML-List for datbases"
        sb = New Text.StringBuilder
        If clsOutputSummary._DatabaseFrequencyItems Is Nothing Then
            clsOutputSummary._DatabaseFrequencyItems = New ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet)()
        End If
        ' --------------------------------------------
        ' DatabaseList-Liste den grid eintragen
        ' --------------------------------------------
        iLangi = 1
        ' When no database item is selected, SelectNotExists makes every visible item eligible;
        ' otherwise only selected visible items are listed.
        Dim SelectNotExists As Boolean
        If clsOutputSummary._DatabaseFrequencyItems.Where(Function(isItem) (isItem.IsSelected)).Count = 0 Then
            SelectNotExists = True
        End If
        For Each it In clsOutputSummary._DatabaseFrequencyItems
            If (SelectNotExists = True Or it.IsSelected) And it.IsVisible Then
                ' The database list stops at 20 entries, not 10 as for programs: the 21st eligible
                ' item emits "..." and ends the loop.
                If iLangi > 20 And Not HugeList Then
                    sb.AppendLine("<li>...</li>")
                    Exit For
                End If
                sb.Append("<li>")
                sb.Append(iLangi.ToString & ": ")
                Dim txt As String
                ' --------------------------------------------------------------------------------------------------
                ' Dateibeschreibung übername oder Frequenzbeschreibung
                ' --------------------------------------------------------------------------------------------------
                If it.Notes.ContainsKey("Title") Then
                    txt = it.Notes("Title")
                    ' Titles longer than 50 characters are cut to 47 plus "...", so the shown text
                    ' is at most 50 characters.
                    If txt.Length > 50 Then
                        txt = txt.Substring(0, 47) & "..."
                    End If
                    sb.Append(txt & ", ")
                End If
                ' --------------------------------------------------------------------------------------------------
                ' Match - Resultate übernehmen
                ' --------------------------------------------------------------------------------------------------
                If it.Notes.ContainsKey("MatchDelta") Then
                    ' farbig einfügen die Differenz zweier Frequenzen hinzufügen
                    Dim F As Double = it.Notes("MatchDelta")
                    ' F0 rounds the delta to whole hertz, e.g. 12.6 prints "Δ 13Hz, ", followed by
                    ' a swatch coloured by FrequencyMatchSpan.
                    Dim sp As String = String.Format("Δ {0:F0}Hz, ", F)
                    sb.Append(sp)
                    sb.Append(FrequencyMatchSpan(F))

                End If
                ' Protected items get no frequency text here at all, unlike the program list,
                ' which prints PROTECTED.
                If Not it.IsProtected Then
                    If TB.Math.modMath.GetDecimals(it.Frequency) > 0.01 Then
                        sb.Append(it.Frequency.ToString("0.000") & "Hz ")
                    Else
                        sb.Append(it.Frequency.ToString("0") & "Hz ")
                    End If
                End If

                sb.Append("</li>")
                sb.AppendLine()
                iLangi += 1
            End If
        Next

        ' Einfügen in das Template
        value = value.Replace("<%DatabaseList%>", sb.ToString)
#End Region

#Region "put Graph-Path to layout- for SOLRATIX"
        sb = New Text.StringBuilder
        ' Without a graph file the placeholder is replaced with an empty string.
        If Not clsOutputSummary.fiSolratixGraph Is Nothing Then
            sb.Append(clsOutputSummary.fiSolratixGraph.FullName)
        End If
        value = value.Replace("<%SolratixGraph%>", sb.ToString)
#End Region

#Region "put EAP to layout"
        Dim Resultat As String = clsOutputSummary._EapResultValues

        ' einbauen in die HTML-Expression die Messwerte
        sb = New Text.StringBuilder
        ' Only a comma-separated value with exactly 41 fields renders the list; any other field
        ' count leaves <%EapList%> empty.
        If Not String.IsNullOrEmpty(Resultat) AndAlso Resultat.Contains(",") Then
            If Resultat.Split(",").Length = 41 Then
                Dim keys As String = "Hand L | LY,Hand L | LU,Hand L | DI,Hand L | NS,Hand L | KR," &
                        "Hand L | ALL,Hand L | DEG,Hand L | 3E,Hand L | HE,Hand L | DU," &
                        "Hand R | LY,Hand R | LU,Hand R | DI,Hand R | NS,Hand R | KR," &
                        "Hand R | ALL,Hand R | DEG,Hand R | 3E,Hand R | HE,Hand R | DU,"

                ' Appending the Foot copy yields 40 labels plus a trailing comma, so for i from 0
                ' to 39 label i pairs with result field i, and field 40 is not shown.
                keys &= keys.Replace("Hand", "Foot")
                ' Jetzt haben wir 2 Hände und 2 Füße, jeweils links und rechts
                For i = 0 To 39
                    ' Substring(2) drops the first two characters of each result field before it
                    ' is printed.
                    sb.Append("<li>" & keys.Split(",")(i) & " = " & Resultat.Split(",")(i).Substring(2) & "</li>")
                Next
            End If
            value = value.Replace("<%EapList%>", sb.ToString)
        Else
            ' keine Eap messung
            Dim idx As Integer = value.IndexOf("<!-- EAP START -->")
            Dim edx As Integer = value.IndexOf("<!-- EAP END -->")
            If edx > idx Then
                value = value.Substring(0, idx) & value.Substring(edx + "<!-- EAP END -->".Length)
            End If

        End If
#End Region
        Return value

    End Function

    ''' <summary>
    ''' Übersetzt in den Style XXX YYY den measurevaluepercent
    ''' </summary>
    ''' <param name="MvValuePercent"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function MvColorSpan(ByVal MvValuePercent As Double) As String

        ' In each span the text colour equals the background, so the characters are invisible and
        ' only their width draws a green or grey bar segment.
        Const Template As String = " <span style=""background:#00cd00;color:#00cd00"">XXX</span>" &
            "<span style=""background:#dedede;color:#dedede"">YYY</span> "

        ' The percent is divided by 10, truncated, incremented and passed to myTrim with bounds 1
        ' and 10; 47 gives 5, so XXX gets StringDub(5, "I") and YYY gets StringDub(10 - 5, "I").
        Dim iMv As Integer = TB.Math.modMath.myTrim(Math.Truncate(MvValuePercent / 10) + 1, 1, 10)

        Dim r As String = Template.Replace("XXX", TB.String.modString.StringDub(iMv, "I"))
        Return r.Replace("YYY", TB.String.modString.StringDub(10 - iMv, "I"))

    End Function

    Private Shared Function FrequencyMatchSpan(ByVal Frequency As Double) As String

        ' Two block characters drawn in the same colour as their background form a solid colour
        ' swatch.
        Const Template As String = " <span style=""background:#%c%;color:#%c%"">██</span> "

        Dim m As New MatchColorConverter()
        Dim Color As Drawing.Color
        ' Color.GetType is System.Drawing.Color, so Convert takes its Drawing.Color branch and the
        ' cast succeeds.
        Color = CType(m.Convert(Frequency, Color.GetType, Nothing, Nothing), Drawing.Color)
        Dim hexcoloer = TB.Imaging.modImaging.ColorToHexConverter(Color)

        ' The hex string goes into both %c% slots, background and text colour.
        Return Template.Replace("%c%", hexcoloer)

    End Function

    Private Shared Sub CreateUserPhoto(ByRef value As String, Usr As TormeFen.UserInfo2014ViewModelItem)
        Dim fi As New IO.FileInfo(TB.SystemMain.modSystem.DocumentPath & "temp\user.png")
        ' An old user.png is deleted first; if deletion fails, the error is ignored.
        If fi.Exists Then
            Try
                fi.Delete()
            Catch ex As Exception

            End Try
        End If

        TB.FileSystem.modFileSystem.CreateDirectories(fi.Directory)
        Dim c As New PhotoKeyConverter
        ' The converter gets clsOutputSummary._UserInfo and returns the stored photo or a default
        ' picture as a BitmapImage.
        Dim b = c.Convert(clsOutputSummary._UserInfo, GetType(Windows.Media.Imaging.BitmapImage), Nothing, Nothing)

        ' Any failure while encoding or writing is swallowed, and the placeholder below is still
        ' filled with the path.
        Try
            If b IsNot Nothing AndAlso TypeOf b Is Windows.Media.Imaging.BitmapImage Then
                Dim bb As Windows.Media.Imaging.BitmapImage = CType(b, Windows.Media.Imaging.BitmapImage)
                Dim bf As New Windows.Media.Imaging.PngBitmapEncoder
                bf.Frames.Add(Windows.Media.Imaging.BitmapFrame.Create(bb))
                Dim strm As IO.Stream = System.IO.File.Create(fi.FullName)
                bf.Save(strm)
                strm.Close()
            End If
        Catch ex As Exception

        End Try

        value = value.Replace("<%User.Photo%>", fi.FullName)
    End Sub

End Class
