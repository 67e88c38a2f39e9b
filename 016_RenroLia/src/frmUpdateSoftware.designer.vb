<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdateSoftware
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUpdateSoftware))
        Me.TableLayoutPanelMain = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanelLog = New System.Windows.Forms.TableLayoutPanel()
        Me.prgBarStep = New System.Windows.Forms.ProgressBar()
        Me.prgBarAll = New System.Windows.Forms.ProgressBar()
        Me.TabControlLog = New System.Windows.Forms.TabControl()
        Me.TabPageLog = New System.Windows.Forms.TabPage()
        Me.rtbLog = New System.Windows.Forms.RichTextBox()
        Me.TabPageBrowser = New System.Windows.Forms.TabPage()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.btnRestart = New System.Windows.Forms.Button()
        Me.chkDownload = New System.Windows.Forms.CheckBox()
        Me.btnCheck = New System.Windows.Forms.Button()
        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.dgv_object = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgv_number = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgv_use = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.dgv_icon = New System.Windows.Forms.DataGridViewImageColumn()
        Me.dgv_stateimage = New System.Windows.Forms.DataGridViewImageColumn()
        Me.dgv_title = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgv_description = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgv_localversion = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgv_onlineversion = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgv_onlinelink = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgv_filesize = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgv_onlinehash = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgv_downloadedhash = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgv_progress = New System.Windows.Forms.DataGridViewImageColumn()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.chkChildUpdates = New System.Windows.Forms.CheckBox()
        Me.btnSaveLog = New System.Windows.Forms.Button()
        Me.chkAllowOlderVersions = New System.Windows.Forms.CheckBox()
        Me.btnUncheckSelected = New System.Windows.Forms.Button()
        Me.btnCheckSelected = New System.Windows.Forms.Button()
        Me.chkBeta = New System.Windows.Forms.CheckBox()
        Me.chkLog = New System.Windows.Forms.CheckBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblUpdateDescription = New System.Windows.Forms.Label()
        Me.lblUpdate = New System.Windows.Forms.Label()
        Me.PanelLogo = New System.Windows.Forms.Panel()
        Me.TimerCheck = New System.Windows.Forms.Timer(Me.components)
        Me.imgInfo = New System.Windows.Forms.ImageList(Me.components)
        Me.imgLogo = New System.Windows.Forms.ImageList(Me.components)
        Me.TimerMakeVisibleAtStartUp = New System.Windows.Forms.Timer(Me.components)
        Me.TableLayoutPanelMain.SuspendLayout()
        Me.TableLayoutPanelLog.SuspendLayout()
        Me.TabControlLog.SuspendLayout()
        Me.TabPageLog.SuspendLayout()
        Me.TabPageBrowser.SuspendLayout()
        Me.Panel3.SuspendLayout()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel5.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanelMain
        '
        Me.TableLayoutPanelMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.TableLayoutPanelMain.ColumnCount = 2
        Me.TableLayoutPanelMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 200.0!))
        Me.TableLayoutPanelMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanelMain.Controls.Add(Me.TableLayoutPanelLog, 1, 2)
        Me.TableLayoutPanelMain.Controls.Add(Me.Panel3, 0, 1)
        Me.TableLayoutPanelMain.Controls.Add(Me.dgv, 1, 1)
        Me.TableLayoutPanelMain.Controls.Add(Me.Panel5, 0, 2)
        Me.TableLayoutPanelMain.Controls.Add(Me.Panel2, 1, 0)
        Me.TableLayoutPanelMain.Controls.Add(Me.PanelLogo, 0, 0)
        Me.TableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanelMain.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanelMain.Name = "TableLayoutPanelMain"
        Me.TableLayoutPanelMain.RowCount = 3
        Me.TableLayoutPanelMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 140.0!))
        Me.TableLayoutPanelMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanelMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 190.0!))
        Me.TableLayoutPanelMain.Size = New System.Drawing.Size(848, 529)
        Me.TableLayoutPanelMain.TabIndex = 0
        '
        'TableLayoutPanelLog
        '
        Me.TableLayoutPanelLog.ColumnCount = 1
        Me.TableLayoutPanelLog.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 648.0!))
        Me.TableLayoutPanelLog.Controls.Add(Me.prgBarStep, 0, 0)
        Me.TableLayoutPanelLog.Controls.Add(Me.prgBarAll, 0, 1)
        Me.TableLayoutPanelLog.Controls.Add(Me.TabControlLog, 0, 2)
        Me.TableLayoutPanelLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanelLog.Location = New System.Drawing.Point(200, 339)
        Me.TableLayoutPanelLog.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanelLog.Name = "TableLayoutPanelLog"
        Me.TableLayoutPanelLog.RowCount = 3
        Me.TableLayoutPanelLog.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanelLog.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanelLog.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanelLog.Size = New System.Drawing.Size(648, 190)
        Me.TableLayoutPanelLog.TabIndex = 1
        '
        'prgBarStep
        '
        Me.prgBarStep.Location = New System.Drawing.Point(0, 0)
        Me.prgBarStep.Margin = New System.Windows.Forms.Padding(0)
        Me.prgBarStep.Name = "prgBarStep"
        Me.prgBarStep.Size = New System.Drawing.Size(296, 14)
        Me.prgBarStep.TabIndex = 2
        '
        'prgBarAll
        '
        Me.prgBarAll.Location = New System.Drawing.Point(0, 20)
        Me.prgBarAll.Margin = New System.Windows.Forms.Padding(0)
        Me.prgBarAll.Name = "prgBarAll"
        Me.prgBarAll.Size = New System.Drawing.Size(296, 14)
        Me.prgBarAll.TabIndex = 1
        '
        'TabControlLog
        '
        Me.TabControlLog.Controls.Add(Me.TabPageLog)
        Me.TabControlLog.Controls.Add(Me.TabPageBrowser)
        Me.TabControlLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlLog.Location = New System.Drawing.Point(3, 43)
        Me.TabControlLog.Name = "TabControlLog"
        Me.TabControlLog.SelectedIndex = 0
        Me.TabControlLog.Size = New System.Drawing.Size(642, 144)
        Me.TabControlLog.TabIndex = 3
        '
        'TabPageLog
        '
        Me.TabPageLog.Controls.Add(Me.rtbLog)
        Me.TabPageLog.Location = New System.Drawing.Point(4, 22)
        Me.TabPageLog.Name = "TabPageLog"
        Me.TabPageLog.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageLog.Size = New System.Drawing.Size(634, 118)
        Me.TabPageLog.TabIndex = 0
        Me.TabPageLog.Text = "Log"
        Me.TabPageLog.UseVisualStyleBackColor = True
        '
        'rtbLog
        '
        Me.rtbLog.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.rtbLog.Font = New System.Drawing.Font("Lucida Console", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbLog.Location = New System.Drawing.Point(6, 8)
        Me.rtbLog.Name = "rtbLog"
        Me.rtbLog.Size = New System.Drawing.Size(131, 98)
        Me.rtbLog.TabIndex = 0
        Me.rtbLog.Text = "1" & Global.Microsoft.VisualBasic.ChrW(10) & "2" & Global.Microsoft.VisualBasic.ChrW(10) & "3" & Global.Microsoft.VisualBasic.ChrW(10) & "4" & Global.Microsoft.VisualBasic.ChrW(10) & "5" & Global.Microsoft.VisualBasic.ChrW(10) & "6" & Global.Microsoft.VisualBasic.ChrW(10) & _
            "7" & Global.Microsoft.VisualBasic.ChrW(10) & "8"
        '
        'TabPageBrowser
        '
        Me.TabPageBrowser.Controls.Add(Me.WebBrowser1)
        Me.TabPageBrowser.Location = New System.Drawing.Point(4, 22)
        Me.TabPageBrowser.Name = "TabPageBrowser"
        Me.TabPageBrowser.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageBrowser.Size = New System.Drawing.Size(634, 118)
        Me.TabPageBrowser.TabIndex = 1
        Me.TabPageBrowser.Text = "Browser"
        Me.TabPageBrowser.UseVisualStyleBackColor = True
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebBrowser1.Location = New System.Drawing.Point(3, 3)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Size = New System.Drawing.Size(628, 112)
        Me.WebBrowser1.TabIndex = 1
        '
        'Panel3
        '
        Me.Panel3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Panel3.Controls.Add(Me.btnRestart)
        Me.Panel3.Controls.Add(Me.chkDownload)
        Me.Panel3.Controls.Add(Me.btnCheck)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(0, 140)
        Me.Panel3.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(200, 199)
        Me.Panel3.TabIndex = 7
        '
        'btnRestart
        '
        Me.btnRestart.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.btnRestart.Font = New System.Drawing.Font("Courier New", 14.25!, System.Drawing.FontStyle.Bold)
        Me.btnRestart.ForeColor = System.Drawing.Color.SteelBlue
        Me.btnRestart.Location = New System.Drawing.Point(15, 107)
        Me.btnRestart.Name = "btnRestart"
        Me.btnRestart.Padding = New System.Windows.Forms.Padding(50, 0, 0, 0)
        Me.btnRestart.Size = New System.Drawing.Size(168, 48)
        Me.btnRestart.TabIndex = 10
        Me.btnRestart.Text = "RESTART"
        Me.btnRestart.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnRestart.UseVisualStyleBackColor = True
        '
        'chkDownload
        '
        Me.chkDownload.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkDownload.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.chkDownload.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.chkDownload.Font = New System.Drawing.Font("Courier New", 14.25!, System.Drawing.FontStyle.Bold)
        Me.chkDownload.ForeColor = System.Drawing.Color.SteelBlue
        Me.chkDownload.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.chkDownload.Location = New System.Drawing.Point(15, 60)
        Me.chkDownload.Name = "chkDownload"
        Me.chkDownload.Padding = New System.Windows.Forms.Padding(50, 0, 0, 0)
        Me.chkDownload.Size = New System.Drawing.Size(168, 48)
        Me.chkDownload.TabIndex = 9
        Me.chkDownload.Text = "DOWNLOAD"
        Me.chkDownload.UseVisualStyleBackColor = False
        '
        'btnCheck
        '
        Me.btnCheck.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.btnCheck.Font = New System.Drawing.Font("Courier New", 14.25!, System.Drawing.FontStyle.Bold)
        Me.btnCheck.ForeColor = System.Drawing.Color.SteelBlue
        Me.btnCheck.Location = New System.Drawing.Point(15, 13)
        Me.btnCheck.Name = "btnCheck"
        Me.btnCheck.Padding = New System.Windows.Forms.Padding(50, 0, 0, 0)
        Me.btnCheck.Size = New System.Drawing.Size(168, 48)
        Me.btnCheck.TabIndex = 7
        Me.btnCheck.Text = "CHECK"
        Me.btnCheck.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCheck.UseVisualStyleBackColor = True
        '
        'dgv
        '
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.dgv_object, Me.dgv_number, Me.dgv_use, Me.dgv_icon, Me.dgv_stateimage, Me.dgv_title, Me.dgv_description, Me.dgv_localversion, Me.dgv_onlineversion, Me.dgv_onlinelink, Me.dgv_filesize, Me.dgv_onlinehash, Me.dgv_downloadedhash, Me.dgv_progress})
        Me.dgv.Location = New System.Drawing.Point(203, 143)
        Me.dgv.Name = "dgv"
        Me.dgv.Size = New System.Drawing.Size(573, 125)
        Me.dgv.TabIndex = 0
        '
        'dgv_object
        '
        Me.dgv_object.HeaderText = "Object"
        Me.dgv_object.Name = "dgv_object"
        Me.dgv_object.Visible = False
        '
        'dgv_number
        '
        Me.dgv_number.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.dgv_number.FillWeight = 10.0!
        Me.dgv_number.HeaderText = "N°"
        Me.dgv_number.MinimumWidth = 30
        Me.dgv_number.Name = "dgv_number"
        Me.dgv_number.Width = 30
        '
        'dgv_use
        '
        Me.dgv_use.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.dgv_use.FillWeight = 10.0!
        Me.dgv_use.HeaderText = "use"
        Me.dgv_use.MinimumWidth = 30
        Me.dgv_use.Name = "dgv_use"
        Me.dgv_use.Width = 30
        '
        'dgv_icon
        '
        Me.dgv_icon.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.dgv_icon.FillWeight = 48.0!
        Me.dgv_icon.HeaderText = "Icon"
        Me.dgv_icon.MinimumWidth = 48
        Me.dgv_icon.Name = "dgv_icon"
        Me.dgv_icon.Width = 48
        '
        'dgv_stateimage
        '
        Me.dgv_stateimage.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.dgv_stateimage.FillWeight = 20.0!
        Me.dgv_stateimage.HeaderText = "State"
        Me.dgv_stateimage.MinimumWidth = 50
        Me.dgv_stateimage.Name = "dgv_stateimage"
        Me.dgv_stateimage.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_stateimage.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.dgv_stateimage.Width = 50
        '
        'dgv_title
        '
        Me.dgv_title.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.dgv_title.HeaderText = "Title"
        Me.dgv_title.MinimumWidth = 80
        Me.dgv_title.Name = "dgv_title"
        '
        'dgv_description
        '
        Me.dgv_description.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.dgv_description.HeaderText = "Description"
        Me.dgv_description.Name = "dgv_description"
        '
        'dgv_localversion
        '
        Me.dgv_localversion.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.dgv_localversion.HeaderText = "Local version"
        Me.dgv_localversion.MinimumWidth = 80
        Me.dgv_localversion.Name = "dgv_localversion"
        Me.dgv_localversion.Width = 80
        '
        'dgv_onlineversion
        '
        Me.dgv_onlineversion.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.dgv_onlineversion.HeaderText = "Online version"
        Me.dgv_onlineversion.MinimumWidth = 80
        Me.dgv_onlineversion.Name = "dgv_onlineversion"
        Me.dgv_onlineversion.Width = 80
        '
        'dgv_onlinelink
        '
        Me.dgv_onlinelink.HeaderText = "Online link"
        Me.dgv_onlinelink.Name = "dgv_onlinelink"
        Me.dgv_onlinelink.Visible = False
        '
        'dgv_filesize
        '
        Me.dgv_filesize.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.dgv_filesize.HeaderText = "FileSize"
        Me.dgv_filesize.MinimumWidth = 80
        Me.dgv_filesize.Name = "dgv_filesize"
        Me.dgv_filesize.Width = 80
        '
        'dgv_onlinehash
        '
        Me.dgv_onlinehash.HeaderText = "Online hash"
        Me.dgv_onlinehash.Name = "dgv_onlinehash"
        Me.dgv_onlinehash.Visible = False
        '
        'dgv_downloadedhash
        '
        Me.dgv_downloadedhash.HeaderText = "Downloaded Hash"
        Me.dgv_downloadedhash.Name = "dgv_downloadedhash"
        Me.dgv_downloadedhash.Visible = False
        '
        'dgv_progress
        '
        Me.dgv_progress.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.dgv_progress.FillWeight = 50.0!
        Me.dgv_progress.HeaderText = "Progress"
        Me.dgv_progress.MinimumWidth = 100
        Me.dgv_progress.Name = "dgv_progress"
        '
        'Panel5
        '
        Me.Panel5.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.Panel5.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Panel5.Controls.Add(Me.chkChildUpdates)
        Me.Panel5.Controls.Add(Me.btnSaveLog)
        Me.Panel5.Controls.Add(Me.chkAllowOlderVersions)
        Me.Panel5.Controls.Add(Me.btnUncheckSelected)
        Me.Panel5.Controls.Add(Me.btnCheckSelected)
        Me.Panel5.Controls.Add(Me.chkBeta)
        Me.Panel5.Controls.Add(Me.chkLog)
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel5.Location = New System.Drawing.Point(0, 339)
        Me.Panel5.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(200, 190)
        Me.Panel5.TabIndex = 5
        '
        'chkChildUpdates
        '
        Me.chkChildUpdates.AutoSize = True
        Me.chkChildUpdates.BackColor = System.Drawing.Color.Transparent
        Me.chkChildUpdates.Location = New System.Drawing.Point(15, 83)
        Me.chkChildUpdates.Name = "chkChildUpdates"
        Me.chkChildUpdates.Size = New System.Drawing.Size(91, 17)
        Me.chkChildUpdates.TabIndex = 13
        Me.chkChildUpdates.Text = "Check all files"
        Me.chkChildUpdates.UseVisualStyleBackColor = False
        '
        'btnSaveLog
        '
        Me.btnSaveLog.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnSaveLog.ForeColor = System.Drawing.Color.SteelBlue
        Me.btnSaveLog.Location = New System.Drawing.Point(57, 102)
        Me.btnSaveLog.Name = "btnSaveLog"
        Me.btnSaveLog.Size = New System.Drawing.Size(43, 23)
        Me.btnSaveLog.TabIndex = 10
        Me.btnSaveLog.Text = "Save"
        Me.btnSaveLog.UseVisualStyleBackColor = True
        '
        'chkAllowOlderVersions
        '
        Me.chkAllowOlderVersions.AutoSize = True
        Me.chkAllowOlderVersions.BackColor = System.Drawing.Color.Transparent
        Me.chkAllowOlderVersions.Location = New System.Drawing.Point(15, 60)
        Me.chkAllowOlderVersions.Name = "chkAllowOlderVersions"
        Me.chkAllowOlderVersions.Size = New System.Drawing.Size(150, 17)
        Me.chkAllowOlderVersions.TabIndex = 13
        Me.chkAllowOlderVersions.Text = "Allow same / older version"
        Me.chkAllowOlderVersions.UseVisualStyleBackColor = False
        '
        'btnUncheckSelected
        '
        Me.btnUncheckSelected.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnUncheckSelected.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnUncheckSelected.ForeColor = System.Drawing.Color.SteelBlue
        Me.btnUncheckSelected.Location = New System.Drawing.Point(99, 16)
        Me.btnUncheckSelected.Name = "btnUncheckSelected"
        Me.btnUncheckSelected.Size = New System.Drawing.Size(84, 38)
        Me.btnUncheckSelected.TabIndex = 12
        Me.btnUncheckSelected.Text = "Uncheck selected items"
        Me.btnUncheckSelected.UseVisualStyleBackColor = True
        '
        'btnCheckSelected
        '
        Me.btnCheckSelected.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnCheckSelected.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnCheckSelected.ForeColor = System.Drawing.Color.SteelBlue
        Me.btnCheckSelected.Location = New System.Drawing.Point(15, 16)
        Me.btnCheckSelected.Name = "btnCheckSelected"
        Me.btnCheckSelected.Size = New System.Drawing.Size(85, 38)
        Me.btnCheckSelected.TabIndex = 11
        Me.btnCheckSelected.Text = "Check selected items"
        Me.btnCheckSelected.UseVisualStyleBackColor = True
        '
        'chkBeta
        '
        Me.chkBeta.AutoSize = True
        Me.chkBeta.BackColor = System.Drawing.Color.Transparent
        Me.chkBeta.Location = New System.Drawing.Point(15, 131)
        Me.chkBeta.Name = "chkBeta"
        Me.chkBeta.Size = New System.Drawing.Size(130, 17)
        Me.chkBeta.TabIndex = 9
        Me.chkBeta.Text = "Check BETA versions"
        Me.chkBeta.UseVisualStyleBackColor = False
        '
        'chkLog
        '
        Me.chkLog.AutoSize = True
        Me.chkLog.BackColor = System.Drawing.Color.Transparent
        Me.chkLog.Location = New System.Drawing.Point(15, 106)
        Me.chkLog.Name = "chkLog"
        Me.chkLog.Size = New System.Drawing.Size(44, 17)
        Me.chkLog.TabIndex = 9
        Me.chkLog.Text = "Log"
        Me.chkLog.UseVisualStyleBackColor = False
        '
        'Panel2
        '
        Me.Panel2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Panel2.Controls.Add(Me.Label1)
        Me.Panel2.Controls.Add(Me.lblUpdateDescription)
        Me.Panel2.Controls.Add(Me.lblUpdate)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(200, 0)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(648, 140)
        Me.Panel2.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.Label1.ForeColor = System.Drawing.Color.SteelBlue
        Me.Label1.Location = New System.Drawing.Point(10, 31)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(152, 22)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Stay up to date"
        '
        'lblUpdateDescription
        '
        Me.lblUpdateDescription.BackColor = System.Drawing.Color.Transparent
        Me.lblUpdateDescription.Font = New System.Drawing.Font("Arial", 9.0!)
        Me.lblUpdateDescription.ForeColor = System.Drawing.Color.SteelBlue
        Me.lblUpdateDescription.Location = New System.Drawing.Point(10, 53)
        Me.lblUpdateDescription.Name = "lblUpdateDescription"
        Me.lblUpdateDescription.Size = New System.Drawing.Size(544, 44)
        Me.lblUpdateDescription.TabIndex = 2
        Me.lblUpdateDescription.Text = "This formular needs internet connection. Connect to the internet and click the ""ch" & _
            "eck"" button."
        '
        'lblUpdate
        '
        Me.lblUpdate.BackColor = System.Drawing.Color.Transparent
        Me.lblUpdate.Font = New System.Drawing.Font("Courier New", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUpdate.ForeColor = System.Drawing.Color.SteelBlue
        Me.lblUpdate.Location = New System.Drawing.Point(9, 9)
        Me.lblUpdate.Name = "lblUpdate"
        Me.lblUpdate.Size = New System.Drawing.Size(123, 22)
        Me.lblUpdate.TabIndex = 1
        Me.lblUpdate.Text = "UPDATE"
        Me.lblUpdate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PanelLogo
        '
        Me.PanelLogo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PanelLogo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelLogo.Location = New System.Drawing.Point(0, 0)
        Me.PanelLogo.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelLogo.Name = "PanelLogo"
        Me.PanelLogo.Size = New System.Drawing.Size(200, 140)
        Me.PanelLogo.TabIndex = 1
        '
        'TimerCheck
        '
        Me.TimerCheck.Interval = 1000
        '
        'imgInfo
        '
        Me.imgInfo.ImageStream = CType(resources.GetObject("imgInfo.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgInfo.TransparentColor = System.Drawing.Color.Transparent
        Me.imgInfo.Images.SetKeyName(0, "DownloadIcon.png")
        Me.imgInfo.Images.SetKeyName(1, "ErrorIcon.png")
        Me.imgInfo.Images.SetKeyName(2, "InfoIcon.png")
        Me.imgInfo.Images.SetKeyName(3, "OkDownloadIcon.png")
        Me.imgInfo.Images.SetKeyName(4, "OkIcon.png")
        Me.imgInfo.Images.SetKeyName(5, "NoInfoIcon.png")
        Me.imgInfo.Images.SetKeyName(6, "QuestionIcon.png")
        Me.imgInfo.Images.SetKeyName(7, "DownloadIcon_off.png")
        Me.imgInfo.Images.SetKeyName(8, "RestartIcon_off.png")
        Me.imgInfo.Images.SetKeyName(9, "RestartIcon.png")
        Me.imgInfo.Images.SetKeyName(10, "BetaIcon.png")
        '
        'imgLogo
        '
        Me.imgLogo.ImageStream = CType(resources.GetObject("imgLogo.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgLogo.TransparentColor = System.Drawing.Color.Transparent
        Me.imgLogo.Images.SetKeyName(0, "UPDATEM.jpg")
        '
        'frmUpdateSoftware
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(848, 529)
        Me.Controls.Add(Me.TableLayoutPanelMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmUpdateSoftware"
        Me.Text = "Software Update"
        Me.TableLayoutPanelMain.ResumeLayout(False)
        Me.TableLayoutPanelLog.ResumeLayout(False)
        Me.TabControlLog.ResumeLayout(False)
        Me.TabPageLog.ResumeLayout(False)
        Me.TabPageBrowser.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanelMain As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PanelLogo As System.Windows.Forms.Panel
    Friend WithEvents dgv As System.Windows.Forms.DataGridView
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents lblUpdateDescription As System.Windows.Forms.Label
    Friend WithEvents lblUpdate As System.Windows.Forms.Label
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents btnCheck As System.Windows.Forms.Button
    Friend WithEvents TimerCheck As System.Windows.Forms.Timer
    Friend WithEvents chkDownload As System.Windows.Forms.CheckBox
    Friend WithEvents imgInfo As System.Windows.Forms.ImageList
    Friend WithEvents dgv_object As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgv_number As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgv_use As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents dgv_icon As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents dgv_stateimage As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents dgv_title As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgv_description As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgv_localversion As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgv_onlineversion As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgv_onlinelink As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgv_filesize As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgv_onlinehash As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgv_downloadedhash As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgv_progress As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents TableLayoutPanelLog As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents rtbLog As System.Windows.Forms.RichTextBox
    Friend WithEvents prgBarStep As System.Windows.Forms.ProgressBar
    Friend WithEvents prgBarAll As System.Windows.Forms.ProgressBar
    Friend WithEvents TabControlLog As System.Windows.Forms.TabControl
    Friend WithEvents TabPageLog As System.Windows.Forms.TabPage
    Friend WithEvents TabPageBrowser As System.Windows.Forms.TabPage
    Friend WithEvents WebBrowser1 As System.Windows.Forms.WebBrowser
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    Friend WithEvents chkChildUpdates As System.Windows.Forms.CheckBox
    Friend WithEvents btnSaveLog As System.Windows.Forms.Button
    Friend WithEvents chkAllowOlderVersions As System.Windows.Forms.CheckBox
    Friend WithEvents btnUncheckSelected As System.Windows.Forms.Button
    Friend WithEvents btnCheckSelected As System.Windows.Forms.Button
    Friend WithEvents chkLog As System.Windows.Forms.CheckBox
    Friend WithEvents btnRestart As System.Windows.Forms.Button
    Friend WithEvents imgLogo As System.Windows.Forms.ImageList
    Friend WithEvents chkBeta As System.Windows.Forms.CheckBox
    Friend WithEvents TimerMakeVisibleAtStartUp As System.Windows.Forms.Timer
End Class
