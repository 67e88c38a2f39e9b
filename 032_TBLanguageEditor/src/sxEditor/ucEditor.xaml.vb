' Hosts a WPF rich-text editor whose two combo boxes set the font family and size of the current
' selection. The document can be saved to and loaded from an RTF file, or read and replaced as
' plain text. The constructor fills both combo boxes only after InitializeComponent, because the
' controls exist only from then on. EditMode shows or collapses the formatting toolbar. Save, Load
' and PlainText each build a new TextRange over the whole document.
Imports System.IO
Imports System.Windows.Media.Animation

Imports System.Windows.Media
Imports System.Windows.Documents

Namespace sxEditor
Partial Public Class ucsxEditor

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        LoadFontSize()
        LoadSystemFonts()
    End Sub

    ''' <summary>
    ''' Sizes are stored as strings and parsed back with Double.Parse when chosen, so each entry
    ''' must be a plain number, e.g. "14" becomes 14.0.
    ''' </summary>
    Private Sub LoadFontSize()
        ' change font size during runtime
        cbFontSize.Items.Add("8")
        cbFontSize.Items.Add("10")
        cbFontSize.Items.Add("11")
        cbFontSize.Items.Add("12")
        cbFontSize.Items.Add("13")
        cbFontSize.Items.Add("14")
        cbFontSize.Items.Add("16")
        cbFontSize.Items.Add("18")
        cbFontSize.Items.Add("20")
        cbFontSize.Items.Add("22")
        cbFontSize.Items.Add("26")
        cbFontSize.Items.Add("30")
        cbFontSize.Items.Add("40")
        cbFontSize.Items.Add("72")
        cbFontSize.Items.Add("105")
    End Sub

    Private Sub LoadSystemFonts()
        ' WPF version of your system fonts collection, list of available typefaces
        Me.cbFontStyle.ItemsSource = System.Windows.Media.Fonts.SystemFontFamilies
    End Sub

    Private Sub ComboBox_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' font family changed then apply it to textbox
        If (Not e.OriginalSource Is Nothing) Then
            ' The chosen item comes from SystemFontFamilies, and its string form is turned back
            ' into a new FontFamily before it is applied to the selection.
            Me.NoteDocument.Selection.ApplyPropertyValue(TextElement.FontFamilyProperty, New System.Windows.Media.FontFamily(TryCast(e.OriginalSource, System.Windows.Controls.ComboBox).SelectedValue.ToString()))
        End If
    End Sub

    Private Sub cbFontSize_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' font size changed then apply it to textbox
        If (Not e.OriginalSource Is Nothing) Then
            Me.NoteDocument.Selection.ApplyPropertyValue(TextElement.FontSizeProperty, Double.Parse(TryCast(e.OriginalSource, System.Windows.Controls.ComboBox).SelectedValue.ToString))
        End If
    End Sub

    Public Sub Save(fi As IO.FileInfo)
        Dim range As New TextRange(Me.NoteDocument.Document.ContentStart, Me.NoteDocument.Document.ContentEnd)
        ' FileMode.Create makes a new file or overwrites an existing one.
        Dim fstream As New FileStream(fi.FullName, FileMode.Create)
        range.Save(fstream, System.Windows.DataFormats.Rtf)
        fstream.Close()
    End Sub

    Public Sub Load(fi As IO.FileInfo)
        ' Refresh re-reads the file's state, so Exists matches the disk now; a missing file leaves
        ' the current content as it is.
        fi.Refresh()
        If fi.Exists = False Then Exit Sub

        Dim range As New TextRange(Me.NoteDocument.Document.ContentStart, Me.NoteDocument.Document.ContentEnd)
        Try
            Using fstream As New FileStream(fi.FullName, FileMode.Open, FileAccess.Read)
            ' Loading replaces the whole document; on an error the exception is swallowed and the
            ' caller gets no signal.
            range.Load(fstream, System.Windows.DataFormats.Rtf)
            fstream.Close()
            End Using
        Catch ex As Exception
            ' No valid Rtf
        End Try
    End Sub

    Private _EditMode As Boolean
    Public Property EditMode As Boolean
        Get
            Return _EditMode
        End Get
        Set(value As Boolean)
            _EditMode = value
            If _EditMode = True Then
                Me.Toolbar1.Visibility = Windows.Visibility.Visible
            Else
                ' Collapsed also removes the toolbar from the layout, not just from view.
                Me.Toolbar1.Visibility = Windows.Visibility.Collapsed
            End If
        End Set
    End Property

    Public Property PlainText As String
        Get
            Dim range As New TextRange(Me.NoteDocument.Document.ContentStart, Me.NoteDocument.Document.ContentEnd)
            Return range.Text
        End Get
        Set(value As String)
            Dim range As New TextRange(Me.NoteDocument.Document.ContentStart, Me.NoteDocument.Document.ContentEnd)
            ' Replaces all content and its formatting with unformatted text.
            range.Text = value
        End Set
    End Property

End Class
End Namespace
