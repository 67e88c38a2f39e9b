' Applies translated texts from an ILanguage object to Windows Forms control trees and WPF visual
' trees. Each public SetLanguageToControls overload first recurses into the children. It then
' builds a lookup key from Keyword and the control name and, for each supported control type, asks
' GetWord for the text and overwrites the caption. A control is translated only when its text
' starts with "|" or its Tag already holds the "|" marker. SetTag adds that marker so the control
' is still found on later passes, after the pipe-prefixed text has been replaced. The WPF overload
' re-enters itself on the element's dispatcher, handles string tooltips with a separate "T"
' marker, and uses the shared column list in place of a Tag for DataGrid columns.
Imports TB_Language_Editor.TB.SystemMain.Language.clsUtility
Namespace TB.SystemMain.Language
  Public Class clsLanguageControlHelper
    ''' <summary>
    ''' Shared by all callers and never cleared in this class. A WPF DataGrid column is added once
    ''' its header qualified for translation, so the column keeps being translated after its header
    ''' no longer starts with "|".
    ''' </summary>
    Public Shared LControlsWithoutTagProperty As New List(Of System.Windows.DependencyObject)
    ''' <summary>
    ''' Has the same signature as the WPF overload, so that overload can be queued on an element's
    ''' dispatcher with its original arguments.
    ''' </summary>
    Private Delegate Sub SetLanguageToControlsDelegate(ByVal Keyword As String, ByVal cLanguage As Language.ILanguage, ByVal ctl As Windows.FrameworkElement, ByVal AutoGenerateIfNotAvailable As Boolean)

    ''' <summary>
    ''' Setzt die Sprachtexte für die Controls
    ''' </summary>
    ''' <param name="Keyword">Schlüsselwort</param>
    ''' <param name="cLanguage">Sprachklasse</param>
    ''' <param name="ctl">Control</param>
    ''' <param name="AutoGenerateIfNotAvailable">wird automatisch erzeugt, wenn noch nicht vorhanden?</param>
    Public Shared Sub SetLanguageToControls(ByVal Keyword As String, ByVal cLanguage As Language.ILanguage, ByVal ctl As Windows.Forms.Control, ByVal AutoGenerateIfNotAvailable As Boolean)
      If ctl Is Nothing Then Exit Sub
      ' Recursion runs before the control's own text is handled, so nested controls are translated
      ' before their container's caption.
      If ctl.HasChildren Then
        For Each Ctrl As Windows.Forms.Control In ctl.Controls
          SetLanguageToControls(Keyword, cLanguage, Ctrl, AutoGenerateIfNotAvailable)
        Next
      End If

      ' For example, Keyword "frmMain" and a control named "lblName" give the key "frmMain Control
      ' lblName". The key is passed to GetWord together with AutoGenerateIfNotAvailable.
      Dim sLanguageTextKey As String = Keyword & " Control " & ctl.Name
      ' GetWord fills this ByRef buffer. A property is written only when GetWord returns True, so
      ' a missing entry leaves the original text in place.
      Dim sLanguageText As String = ""

      ' Without a language object the recursion above still runs, but no control is tagged or
      ' changed.
      If Not cLanguage Is Nothing Then

        'Es dürfen nur leere Tags überschrieben werden!
        If TypeOf ctl Is Windows.Forms.Label Then
          ' A designer text such as "|Name" marks a translatable label on the first pass. SetTag
          ' then stores "|" in Tag, so the next pass still recognises the label through IsTagged
          ' after its text has become the translation without a pipe. Labels with neither marker
          ' are left untouched.
          If IsTagged(ctl) OrElse CType(ctl, Windows.Forms.Label).Text.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
            ' Tagging happens before the lookup, so the control stays marked even when GetWord
            ' finds nothing.
            SetTag(ctl)
            If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
              CType(ctl, Windows.Forms.Label).Text = sLanguageText
            End If
          End If
        ElseIf TypeOf ctl Is Windows.Forms.TextBox Then
          If IsTagged(ctl) OrElse CType(ctl, Windows.Forms.TextBox).Text.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
            SetTag(ctl)
            If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
              CType(ctl, Windows.Forms.TextBox).Text = sLanguageText
            End If
          End If
        ElseIf TypeOf ctl Is Windows.Forms.GroupBox Then
          If IsTagged(ctl) OrElse CType(ctl, Windows.Forms.GroupBox).Text.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!     
            SetTag(ctl)
            If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
              CType(ctl, Windows.Forms.GroupBox).Text = sLanguageText
            End If
          End If
        ElseIf TypeOf ctl Is Windows.Forms.CheckBox Then
          If IsTagged(ctl) OrElse CType(ctl, Windows.Forms.CheckBox).Text.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
            SetTag(ctl)
            If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
              CType(ctl, Windows.Forms.CheckBox).Text = sLanguageText
            End If
          End If
        ElseIf TypeOf ctl Is Windows.Forms.Button Then
          If IsTagged(ctl) OrElse CType(ctl, Windows.Forms.Button).Text.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
            SetTag(ctl)
            If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
              CType(ctl, Windows.Forms.Button).Text = sLanguageText
            End If
          End If

          'DataGrid
        ElseIf TypeOf ctl Is Windows.Forms.DataGridView Then
          ' Grid columns need no pipe marker; every column is looked up under a key such as
          ' "frmMain DataGrid colName". The grid itself is tagged only after a successful lookup.
          For Each Col As Windows.Forms.DataGridViewColumn In CType(ctl, Windows.Forms.DataGridView).Columns
            sLanguageTextKey = Keyword & " DataGrid " & Col.Name
            If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
              SetTag(ctl)
              Col.HeaderText = sLanguageText
            End If
          Next

          'MenüStrip
        ElseIf TypeOf ctl Is Windows.Forms.MenuStrip Then
          ' Top-level items are keyed as "Keyword MenuItem ItemName". Their drop-down entries are
          ' visited only when the parent item's lookup succeeded, and only one drop-down level
          ' deep.
          For Each Item As Windows.Forms.ToolStripItem In CType(ctl, Windows.Forms.MenuStrip).Items
            sLanguageTextKey = Keyword & " MenuItem " & Item.Name
            If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
              Item.Text = sLanguageText
              If TypeOf Item Is Windows.Forms.ToolStripMenuItem Then
                'Einträge durchlaufen
                For Each Entrie In CType(Item, Windows.Forms.ToolStripMenuItem).DropDownItems
                  If TypeOf Entrie Is Windows.Forms.ToolStripMenuItem Then
                    Dim subItem As Windows.Forms.ToolStripMenuItem = CType(Entrie, Windows.Forms.ToolStripMenuItem)
                    sLanguageTextKey = Keyword & " MenuItem " & subItem.Name
                    If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
                      ' The marker is written to the MenuStrip itself, because ToolStrip items are
                      ' not Controls and cannot be passed to SetTag.
                      SetTag(ctl)
                      subItem.Text = sLanguageText
                    End If
                  End If
                Next
              End If
            End If
          Next
        End If
      End If

    End Sub


#Region "Tag Functions legacy"
    ''' <summary>
    ''' Defaults to the "|" text marker rather than the "T" tooltip marker.
    ''' </summary>
    Private Shared Sub SetTag(ByVal Ctl As Windows.Forms.Control)
      SetTag(Ctl, False)
    End Sub
    ''' <summary>
    ''' Appends the marker to the Tag string so both kinds can coexist. For example, an empty Tag
    ''' becomes "|" after a text call and "|T" after a later tooltip call. A repeated call with the
    ''' same marker changes nothing.
    ''' </summary>
    Private Shared Sub SetTag(ByVal Ctl As Windows.Forms.Control, ByVal AsToolTip As Boolean)
      Dim sTagString As String
      If AsToolTip Then
        sTagString = "T"
      Else
        sTagString = "|"
      End If

      If Not Ctl Is Nothing AndAlso (String.IsNullOrEmpty(Ctl.Tag) OrElse Not Ctl.Tag.ToString.Contains(sTagString)) Then
        ' A Nothing Tag is replaced by an empty string first, so the concatenation below starts
        ' from "".
        If String.IsNullOrEmpty(Ctl.Tag) Then Ctl.Tag = String.Empty
        If Not Ctl.Tag.ToString.Contains(sTagString) Then
          Ctl.Tag &= sTagString
        End If
      End If
    End Sub

    ''' <summary>
    ''' Uses the "|" text marker.
    ''' </summary>
    Private Shared Function IsTagged(ByVal ctl As Windows.Forms.Control) As Boolean
      Return IsTagged(ctl, False)
    End Function
    ''' <summary>
    ''' Counts a control as marked only when its Tag is a String that contains the marker. Any other
    ''' Tag object, or Nothing, yields False.
    ''' </summary>
    Private Shared Function IsTagged(ByVal ctl As Windows.Forms.Control, ByVal AsToolTip As Boolean) As Boolean
      Dim sTagString As String
      If AsToolTip Then
        sTagString = "T"
      Else
        sTagString = "|"
      End If

      If Not ctl Is Nothing Then
        If TypeOf (ctl.Tag) Is String AndAlso ctl.Tag.ToString.Contains(sTagString) Then
          Return True
        End If
      End If
      Return False
    End Function

    ''' <summary>
    ''' WPF counterpart of the Windows Forms overload, defaulting to the "|" text marker.
    ''' </summary>
    Private Shared Sub SetTag(ByVal Ctl As Windows.FrameworkElement)
      SetTag(Ctl, False)
    End Sub
    ''' <summary>
    ''' Same appending rule as the Windows Forms version: Nothing becomes "", and each marker is
    ''' added at most once.
    ''' </summary>
    Private Shared Sub SetTag(ByVal Ctl As Windows.FrameworkElement, ByVal AsToolTip As Boolean)
      Dim sTagString As String
      If AsToolTip Then
        sTagString = "T"
      Else
        sTagString = "|"
      End If

      If Not Ctl Is Nothing AndAlso (String.IsNullOrEmpty(Ctl.Tag) OrElse Not Ctl.Tag.ToString.Contains(sTagString)) Then
        If String.IsNullOrEmpty(Ctl.Tag) Then Ctl.Tag = String.Empty
        If Not Ctl.Tag.ToString.Contains(sTagString) Then
          Ctl.Tag &= sTagString
        End If
      End If
    End Sub
    ''' <summary>
    ''' Uses the "|" text marker.
    ''' </summary>
    Private Shared Function IsTagged(ByVal ctl As Windows.FrameworkElement) As Boolean
      Return IsTagged(ctl, False)
    End Function
    ''' <summary>
    ''' True only for a String Tag that contains the marker, as in the Windows Forms version.
    ''' </summary>
    Private Shared Function IsTagged(ByVal ctl As Windows.FrameworkElement, ByVal AsToolTip As Boolean) As Boolean
      Dim sTagString As String
      If AsToolTip Then
        sTagString = "T"
      Else
        sTagString = "|"
      End If

      If Not ctl Is Nothing Then
        If TypeOf (ctl.Tag) Is String AndAlso ctl.Tag.ToString.Contains(sTagString) Then
          Return True
        End If
      End If
      Return False
    End Function
#End Region

    ''' <summary>
    ''' Setzt die Sprachtexte für die Controls
    ''' </summary>
    ''' <param name="Keyword">Schlüsselwort</param>
    ''' <param name="cLanguage">Sprachklasse</param>
    ''' <param name="ctl">Control</param>
    ''' <param name="AutoGenerateIfNotAvailable">wird automatisch erzeugt, wenn noch nicht vorhanden?</param>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Style", "IDE0054:Verwenden Sie Zuordnungen zusammengesetzt", Justification:="<Ausstehend>")>
    Public Shared Sub SetLanguageToControls(ByVal Keyword As String, ByVal cLanguage As Language.ILanguage, ByVal ctl As Windows.FrameworkElement, ByVal AutoGenerateIfNotAvailable As Boolean)
      ' A Nothing element ends the call; child elements that are not FrameworkElements are never
      ' passed in.
      If ctl Is Nothing Then Exit Sub

      ' WPF elements may only be touched on their dispatcher's thread. From any other thread the
      ' method calls itself through Dispatcher.Invoke with the same arguments and waits for it to
      ' finish before returning.
      If ctl.Dispatcher.CheckAccess = False Then
        Dim d As New SetLanguageToControlsDelegate(AddressOf SetLanguageToControls)
        ctl.Dispatcher.Invoke(d, Keyword, cLanguage, ctl, AutoGenerateIfNotAvailable)

      Else

        ' Any exception while handling this element ends the work for this element only. Each
        ' recursive call has its own Try block, so a failure in a child does not stop its siblings
        ' or its parent.
        Try
          ' Children are counted through the visual tree, so only elements that are part of the
          ' rendered tree are visited, not logical children alone.
          Dim ic As Integer = Windows.Media.VisualTreeHelper.GetChildrenCount(ctl)
          Dim TagChildrenBeforProcessing As Boolean = True
          ' A DataGrid's visual children are not walked. Its headers are translated through its
          ' Columns collection below instead.
          If TypeOf ctl Is Windows.Controls.DataGrid Then TagChildrenBeforProcessing = False

          If TagChildrenBeforProcessing Then
            For i As Integer = 0 To ic - 1
              Dim child = Windows.Media.VisualTreeHelper.GetChild(ctl, i)
              If TypeOf (child) Is Windows.FrameworkElement Then
                Dim cChild As Windows.FrameworkElement = CType(child, Windows.FrameworkElement)
                SetLanguageToControls(Keyword, cLanguage, cChild, AutoGenerateIfNotAvailable)
              End If
            Next
          End If

          If TypeOf ctl Is Windows.Controls.ToolBarTray Then
          ElseIf TypeOf ctl Is Windows.Controls.DataGrid OrElse TypeOf ctl Is Windows.Controls.ToolBar Then
          End If

          ' WPF keys have no " Control " infix; for example "frmMain" and "btnOk" give "frmMain
          ' btnOk". Elements without a name all share the key "frmMain " with a trailing space.
          Dim sLanguageTextKey As String = Keyword & " " & ctl.Name
          Dim sLanguageText As String = ""

          If Not cLanguage Is Nothing Then
            'Schauen ob Tags verträglich
            'Kommen jetzt die Tool-Tips vor, umgeht sonst die nachfolgenden Abfragen
            If ctl.ToolTip IsNot Nothing AndAlso TypeOf ctl.ToolTip Is String Then
              ' Only string tooltips are handled. They use the separate "T" marker and the key
              ' suffix " ToolTip", for example "frmMain btnOk ToolTip", so they do not interfere
              ' with the "|" marker of the content text.
              Dim Tooltip As String = ctl.ToolTip

              If IsTagged(ctl, True) OrElse Tooltip.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
                SetTag(ctl, True)

                If cLanguage.GetWord(sLanguageTextKey & " ToolTip", sLanguageText, AutoGenerateIfNotAvailable) Then
                  ' Replaces the tooltip through the ToolTipService attached property, which is
                  ' the property read above.
                  Windows.Controls.ToolTipService.SetToolTip(ctl, sLanguageText)
                End If
              End If
            End If

            ' Grids carry no text. This branch stops a Grid from reaching the later checks; its
            ' children were already handled by the recursion.
            If TypeOf ctl Is Windows.Controls.Grid Then
            ElseIf TypeOf ctl Is Windows.Controls.Label Then
              ' Label content is compared as a string through late binding. Non-string content
              ' raises an exception, which the Catch below absorbs, so the label keeps its
              ' content.
              If IsTagged(ctl) OrElse CType(ctl, Windows.Controls.Label).Content.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
                SetTag(ctl)
                If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
                  CType(ctl, Windows.Controls.Label).Content = sLanguageText
                End If
              End If

            ElseIf TypeOf ctl Is Windows.Controls.TextBlock Then
              ' Unlike the other branches, a TextBlock is tagged only after a successful lookup.
              ' If no text is found, its Tag stays unchanged.
              If IsTagged(ctl) OrElse CType(ctl, Windows.Controls.TextBlock).Text.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
                If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
                  SetTag(ctl)
                  CType(ctl, Windows.Controls.TextBlock).Text = sLanguageText
                End If
              End If

            ElseIf TypeOf ctl Is Windows.Controls.TextBox Then
              If IsTagged(ctl) OrElse CType(ctl, Windows.Controls.TextBox).Text.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
                SetTag(ctl)
                If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
                  CType(ctl, Windows.Controls.TextBox).Text = sLanguageText
                End If
              End If

            ElseIf TypeOf ctl Is Windows.Controls.GroupBox Then
              If IsTagged(ctl) OrElse CType(ctl, Windows.Controls.GroupBox).Header.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
                SetTag(ctl)
                If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
                  CType(ctl, Windows.Controls.GroupBox).Header = sLanguageText
                End If
              End If

            ElseIf TypeOf ctl Is Windows.Controls.CheckBox Then 'Checkbox Abfrage vor ButtonAbfrage oder RadiobuttonAbfrage  !!
              ' When the content is an element instead of a string, the recursion below uses the
              ' current key as the new Keyword. A nested TextBlock "txt" inside check box "chkA"
              ' is then looked up as "frmMain chkA txt".
              Dim CheckBox As System.Windows.Controls.CheckBox = CType(ctl, System.Windows.Controls.CheckBox)
              If TypeOf CheckBox.Content Is String Then
                If IsTagged(ctl) OrElse CType(ctl, Windows.Controls.CheckBox).Content.ToString.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
                  SetTag(ctl)
                  If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
                    CType(ctl, Windows.Controls.CheckBox).Content = sLanguageText
                  End If
                End If
              ElseIf TypeOf CheckBox.Content Is System.Windows.FrameworkElement Then
                SetLanguageToControls(sLanguageTextKey, cLanguage, CheckBox.Content, AutoGenerateIfNotAvailable)
              End If

            ElseIf TypeOf ctl Is Windows.Controls.Button Then
              ' Button content follows the same rules as check boxes: string content is replaced,
              ' and element content is recursed into with the extended key.
              Dim Button As System.Windows.Controls.Button = CType(ctl, System.Windows.Controls.Button)
              If TypeOf Button.Content Is String Then
                If IsTagged(ctl) OrElse CType(ctl, Windows.Controls.Button).Content.ToString.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
                  SetTag(ctl)
                  If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
                    CType(ctl, Windows.Controls.Button).Content = sLanguageText
                  End If
                End If
              ElseIf TypeOf Button.Content Is System.Windows.FrameworkElement Then
                SetLanguageToControls(sLanguageTextKey, cLanguage, Button.Content, AutoGenerateIfNotAvailable)
              End If

            ElseIf TypeOf ctl Is Windows.Controls.RadioButton Then
              ' Both CheckBox and RadioButton derive from ToggleButton, so both branches must stay
              ' ahead of the ToggleButton branch below.
              Dim RadioButton As Windows.Controls.RadioButton = CType(ctl, Windows.Controls.RadioButton)

              If TypeOf RadioButton.Content Is String Then
                If IsTagged(ctl) OrElse CType(ctl, Windows.Controls.RadioButton).Content.ToString.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
                  SetTag(ctl)
                  If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
                    CType(ctl, Windows.Controls.RadioButton).Content = sLanguageText
                  End If
                End If
              ElseIf TypeOf RadioButton.Content Is Windows.FrameworkElement Then
                SetLanguageToControls(sLanguageTextKey, cLanguage, RadioButton.Content, AutoGenerateIfNotAvailable)
              End If

            ElseIf TypeOf ctl Is Windows.Controls.Primitives.ToggleButton Then
              ' This branch catches every ToggleButton that is not a CheckBox or RadioButton.
              Dim ToggleButton As Windows.Controls.Primitives.ToggleButton = CType(ctl, Windows.Controls.Primitives.ToggleButton)

              If TypeOf ToggleButton.Content Is String Then
                If IsTagged(ctl) OrElse CType(ctl, Windows.Controls.Primitives.ToggleButton).Content.ToString.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
                  SetTag(ctl)
                  If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
                    CType(ctl, Windows.Controls.Primitives.ToggleButton).Content = sLanguageText
                  End If
                End If
              ElseIf TypeOf ToggleButton.Content Is Windows.FrameworkElement Then
                SetLanguageToControls(sLanguageTextKey, cLanguage, ToggleButton.Content, AutoGenerateIfNotAvailable)
              End If

            ElseIf TypeOf ctl Is Windows.Controls.Expander Then
              ' Expander derives from HeaderedContentControl, so it must be tested before the
              ' general branch below. A Nothing header throws in ToString and is absorbed by the
              ' Catch.
              If IsTagged(ctl) OrElse CType(ctl, Windows.Controls.Expander).Header.ToString.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
                SetTag(ctl)
                If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
                  CType(ctl, Windows.Controls.Expander).Header = sLanguageText
                End If
              End If

            ElseIf TypeOf ctl Is Windows.Controls.HeaderedContentControl Then
              ' Handles the remaining headered controls, such as TabItem. GroupBox never gets
              ' here, because it was matched earlier.
              If IsTagged(ctl) OrElse CType(ctl, Windows.Controls.HeaderedContentControl).Header.ToString.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
                SetTag(ctl)
                If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
                  CType(ctl, Windows.Controls.HeaderedContentControl).Header = sLanguageText
                End If
              End If

            ElseIf TypeOf ctl Is Windows.Controls.ComboBoxItem Then
              ' ComboBoxItem content is checked through ToString, so only content whose text
              ' starts with "|" qualifies on the first pass.
              If IsTagged(ctl) OrElse CType(ctl, Windows.Controls.ComboBoxItem).Content.ToString.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
                SetTag(ctl)
                If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
                  CType(ctl, Windows.Controls.ComboBoxItem).Content = sLanguageText
                End If
              End If

            ElseIf TypeOf ctl Is Windows.Controls.DataGrid Then
              ' Columns are keyed by position, not by name. For a grid "dgList" under Keyword
              ' "frmMain" the keys are "frmMain dgList:0", "frmMain dgList:1" and so on.
              ' Reordering the columns therefore changes which text each one receives.
              Dim iColumn As Integer = 0
              For Each CtCol As Windows.Controls.DataGridColumn In CType(ctl, Windows.Controls.DataGrid).Columns
                'Text der Columns holen
                Dim Column As System.Windows.Controls.DataGridColumn = CtCol

                'Bei CheckBoxColumns gibt es keine Header
                If Column.Header IsNot Nothing AndAlso (Column.Header.ToString.StartsWith("|") Or LControlsWithoutTagProperty.Contains(Column)) Then
                  ' A column joins the shared list the first time its header starts with "|". From
                  ' then on it qualifies on every pass, even after its header has been replaced.
                  If LControlsWithoutTagProperty.Contains(Column) = False Then LControlsWithoutTagProperty.Add(Column)
                  Dim sColumnTextKey As String = sLanguageTextKey & ":" & iColumn.ToString
                  If cLanguage.GetWord(sColumnTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
                    ' The translated header gets a trailing space, so "Name" is shown as "Name ".
                    CtCol.Header = sLanguageText & " "
                  End If
                End If
                ' The index advances for every column, including skipped ones, so it always equals
                ' the column's position in Columns.
                iColumn += 1
              Next

            ElseIf TypeOf ctl Is Windows.Controls.MenuItem Then
              ' Menu items are reached one by one through the visual-tree recursion, so each one
              ' is keyed by its own name, for example "frmMain mnuFile".
              If IsTagged(ctl) OrElse CType(ctl, Windows.Controls.MenuItem).Header.ToString.StartsWith("|") Then 'nur wenn mit Tag versehen, soll das Control getaggt werden!
                SetTag(ctl)
                If cLanguage.GetWord(sLanguageTextKey, sLanguageText, AutoGenerateIfNotAvailable) Then
                  CType(ctl, Windows.Controls.MenuItem).Header = sLanguageText
                End If
              End If

            End If
          End If

        Catch ex As Exception
        End Try
      End If
    End Sub

  End Class
End Namespace
