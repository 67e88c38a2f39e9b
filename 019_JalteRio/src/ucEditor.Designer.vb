Partial Class ucEditor
    Inherits System.Windows.Forms.UserControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pic = New System.Windows.Forms.PictureBox()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.AddNewItemToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.INPUTToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DSPToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OUTPUTToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.UnknownPluginToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ErrorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClearAllPluginsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DublicateCurrentSelectedPluginToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyToClipboardToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PasteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PasteApplyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripSeparator()
        Me.ClearAllConnectionsNewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CleanUnusedOrBadConnectionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CleanUnusedOrBadConnectionsAndBadPluginsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem5 = New System.Windows.Forms.ToolStripSeparator()
        Me.ResetZoomToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SnapToGridToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ResnapToGridToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EnabledToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.SaveToFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveSettingAndPropertyValuesAsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadFromFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadPropertyValuesFromToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.SaveAsDefaultToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadDefaultToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RecentToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.TimerRefreshUserControl = New System.Windows.Forms.Timer(Me.components)
        Me.TrackBarZoomMain = New System.Windows.Forms.TrackBar()
        Me.HScrollBar1 = New System.Windows.Forms.HScrollBar()
        Me.VScrollBar1 = New System.Windows.Forms.VScrollBar()
        Me.TimerRefreshHQ = New System.Windows.Forms.Timer(Me.components)
        Me.lblZoom = New System.Windows.Forms.Label()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.TimerStartFocus = New System.Windows.Forms.Timer(Me.components)
        Me.lblLocked = New System.Windows.Forms.Label()
        Me.TimerMouseMove = New System.Windows.Forms.Timer(Me.components)
        Me.lblPicFocus = New System.Windows.Forms.Label()
        Me.TimerPicFocus = New System.Windows.Forms.Timer(Me.components)
        Me.OpenFileDialog2 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveAsBitmapToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem6 = New System.Windows.Forms.ToolStripSeparator()
        CType(Me.pic, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStrip1.SuspendLayout()
        CType(Me.TrackBarZoomMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pic
        '
        Me.pic.Location = New System.Drawing.Point(0, 0)
        Me.pic.Name = "pic"
        Me.pic.Size = New System.Drawing.Size(521, 346)
        Me.pic.TabIndex = 0
        Me.pic.TabStop = False
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddNewItemToolStripMenuItem, Me.ClearAllPluginsToolStripMenuItem, Me.DublicateCurrentSelectedPluginToolStripMenuItem, Me.CopyToClipboardToolStripMenuItem, Me.ToolStripMenuItem4, Me.ClearAllConnectionsNewToolStripMenuItem, Me.CleanUnusedOrBadConnectionsToolStripMenuItem, Me.CleanUnusedOrBadConnectionsAndBadPluginsToolStripMenuItem, Me.ToolStripMenuItem5, Me.ResetZoomToolStripMenuItem, Me.SnapToGridToolStripMenuItem, Me.ToolStripMenuItem1, Me.SaveToFileToolStripMenuItem, Me.SaveSettingAndPropertyValuesAsToolStripMenuItem, Me.LoadFromFileToolStripMenuItem, Me.LoadPropertyValuesFromToolStripMenuItem, Me.ToolStripMenuItem2, Me.SaveAsDefaultToolStripMenuItem, Me.LoadDefaultToolStripMenuItem, Me.RecentToolStripMenuItem, Me.ToolStripMenuItem6, Me.SaveAsBitmapToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(340, 430)
        '
        'AddNewItemToolStripMenuItem
        '
        Me.AddNewItemToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.INPUTToolStripMenuItem, Me.DSPToolStripMenuItem, Me.OUTPUTToolStripMenuItem, Me.ToolStripMenuItem3, Me.UnknownPluginToolStripMenuItem, Me.ErrorToolStripMenuItem})
        Me.AddNewItemToolStripMenuItem.Name = "AddNewItemToolStripMenuItem"
        Me.AddNewItemToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.AddNewItemToolStripMenuItem.Text = "Add new item"
        '
        'INPUTToolStripMenuItem
        '
        Me.INPUTToolStripMenuItem.Name = "INPUTToolStripMenuItem"
        Me.INPUTToolStripMenuItem.Size = New System.Drawing.Size(125, 22)
        Me.INPUTToolStripMenuItem.Text = "INPUT"
        '
        'DSPToolStripMenuItem
        '
        Me.DSPToolStripMenuItem.Name = "DSPToolStripMenuItem"
        Me.DSPToolStripMenuItem.Size = New System.Drawing.Size(125, 22)
        Me.DSPToolStripMenuItem.Text = "DSP"
        '
        'OUTPUTToolStripMenuItem
        '
        Me.OUTPUTToolStripMenuItem.Name = "OUTPUTToolStripMenuItem"
        Me.OUTPUTToolStripMenuItem.Size = New System.Drawing.Size(125, 22)
        Me.OUTPUTToolStripMenuItem.Text = "OUTPUT"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(122, 6)
        '
        'UnknownPluginToolStripMenuItem
        '
        Me.UnknownPluginToolStripMenuItem.Name = "UnknownPluginToolStripMenuItem"
        Me.UnknownPluginToolStripMenuItem.Size = New System.Drawing.Size(125, 22)
        Me.UnknownPluginToolStripMenuItem.Text = "Unknown"
        '
        'ErrorToolStripMenuItem
        '
        Me.ErrorToolStripMenuItem.Name = "ErrorToolStripMenuItem"
        Me.ErrorToolStripMenuItem.Size = New System.Drawing.Size(125, 22)
        Me.ErrorToolStripMenuItem.Text = "Error"
        '
        'ClearAllPluginsToolStripMenuItem
        '
        Me.ClearAllPluginsToolStripMenuItem.Name = "ClearAllPluginsToolStripMenuItem"
        Me.ClearAllPluginsToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.ClearAllPluginsToolStripMenuItem.Text = "Clear all plugins"
        '
        'DublicateCurrentSelectedPluginToolStripMenuItem
        '
        Me.DublicateCurrentSelectedPluginToolStripMenuItem.Name = "DublicateCurrentSelectedPluginToolStripMenuItem"
        Me.DublicateCurrentSelectedPluginToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.DublicateCurrentSelectedPluginToolStripMenuItem.Text = "Dublicate current selected plugin"
        '
        'CopyToClipboardToolStripMenuItem
        '
        Me.CopyToClipboardToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyToolStripMenuItem, Me.PasteToolStripMenuItem, Me.PasteApplyToolStripMenuItem})
        Me.CopyToClipboardToolStripMenuItem.Name = "CopyToClipboardToolStripMenuItem"
        Me.CopyToClipboardToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.CopyToClipboardToolStripMenuItem.Text = "Clipboard"
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.CopyToolStripMenuItem.Text = "Copy"
        '
        'PasteToolStripMenuItem
        '
        Me.PasteToolStripMenuItem.Name = "PasteToolStripMenuItem"
        Me.PasteToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.PasteToolStripMenuItem.Text = "Paste"
        '
        'PasteApplyToolStripMenuItem
        '
        Me.PasteApplyToolStripMenuItem.Name = "PasteApplyToolStripMenuItem"
        Me.PasteApplyToolStripMenuItem.Size = New System.Drawing.Size(263, 22)
        Me.PasteApplyToolStripMenuItem.Text = "Paste apply (Apply to selected item)"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(336, 6)
        '
        'ClearAllConnectionsNewToolStripMenuItem
        '
        Me.ClearAllConnectionsNewToolStripMenuItem.Name = "ClearAllConnectionsNewToolStripMenuItem"
        Me.ClearAllConnectionsNewToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.ClearAllConnectionsNewToolStripMenuItem.Text = "Clear all connections (New)"
        '
        'CleanUnusedOrBadConnectionsToolStripMenuItem
        '
        Me.CleanUnusedOrBadConnectionsToolStripMenuItem.Name = "CleanUnusedOrBadConnectionsToolStripMenuItem"
        Me.CleanUnusedOrBadConnectionsToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.CleanUnusedOrBadConnectionsToolStripMenuItem.Text = "Clean unused or bad connections"
        '
        'CleanUnusedOrBadConnectionsAndBadPluginsToolStripMenuItem
        '
        Me.CleanUnusedOrBadConnectionsAndBadPluginsToolStripMenuItem.Name = "CleanUnusedOrBadConnectionsAndBadPluginsToolStripMenuItem"
        Me.CleanUnusedOrBadConnectionsAndBadPluginsToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.CleanUnusedOrBadConnectionsAndBadPluginsToolStripMenuItem.Text = "Clean unused or bad connections and bad plugins"
        '
        'ToolStripMenuItem5
        '
        Me.ToolStripMenuItem5.Name = "ToolStripMenuItem5"
        Me.ToolStripMenuItem5.Size = New System.Drawing.Size(336, 6)
        '
        'ResetZoomToolStripMenuItem
        '
        Me.ResetZoomToolStripMenuItem.Name = "ResetZoomToolStripMenuItem"
        Me.ResetZoomToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.ResetZoomToolStripMenuItem.Text = "Reset Zoom"
        '
        'SnapToGridToolStripMenuItem
        '
        Me.SnapToGridToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ResnapToGridToolStripMenuItem, Me.EnabledToolStripMenuItem})
        Me.SnapToGridToolStripMenuItem.Name = "SnapToGridToolStripMenuItem"
        Me.SnapToGridToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.SnapToGridToolStripMenuItem.Text = "Snap to grid"
        '
        'ResnapToGridToolStripMenuItem
        '
        Me.ResnapToGridToolStripMenuItem.Name = "ResnapToGridToolStripMenuItem"
        Me.ResnapToGridToolStripMenuItem.Size = New System.Drawing.Size(150, 22)
        Me.ResnapToGridToolStripMenuItem.Text = "Resnap to grid"
        '
        'EnabledToolStripMenuItem
        '
        Me.EnabledToolStripMenuItem.Name = "EnabledToolStripMenuItem"
        Me.EnabledToolStripMenuItem.Size = New System.Drawing.Size(150, 22)
        Me.EnabledToolStripMenuItem.Text = "Enabled"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(336, 6)
        '
        'SaveToFileToolStripMenuItem
        '
        Me.SaveToFileToolStripMenuItem.Name = "SaveToFileToolStripMenuItem"
        Me.SaveToFileToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.SaveToFileToolStripMenuItem.Text = "Save setting as..."
        '
        'SaveSettingAndPropertyValuesAsToolStripMenuItem
        '
        Me.SaveSettingAndPropertyValuesAsToolStripMenuItem.Name = "SaveSettingAndPropertyValuesAsToolStripMenuItem"
        Me.SaveSettingAndPropertyValuesAsToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.SaveSettingAndPropertyValuesAsToolStripMenuItem.Text = "Save setting and property values as..."
        '
        'LoadFromFileToolStripMenuItem
        '
        Me.LoadFromFileToolStripMenuItem.Name = "LoadFromFileToolStripMenuItem"
        Me.LoadFromFileToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.LoadFromFileToolStripMenuItem.Text = "Load setting from ..."
        '
        'LoadPropertyValuesFromToolStripMenuItem
        '
        Me.LoadPropertyValuesFromToolStripMenuItem.Name = "LoadPropertyValuesFromToolStripMenuItem"
        Me.LoadPropertyValuesFromToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.LoadPropertyValuesFromToolStripMenuItem.Text = "Load property values from..."
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(336, 6)
        '
        'SaveAsDefaultToolStripMenuItem
        '
        Me.SaveAsDefaultToolStripMenuItem.Name = "SaveAsDefaultToolStripMenuItem"
        Me.SaveAsDefaultToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.SaveAsDefaultToolStripMenuItem.Text = "Save as default"
        '
        'LoadDefaultToolStripMenuItem
        '
        Me.LoadDefaultToolStripMenuItem.Name = "LoadDefaultToolStripMenuItem"
        Me.LoadDefaultToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.LoadDefaultToolStripMenuItem.Text = "Load default"
        '
        'RecentToolStripMenuItem
        '
        Me.RecentToolStripMenuItem.Name = "RecentToolStripMenuItem"
        Me.RecentToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.RecentToolStripMenuItem.Text = "Recent"
        '
        'TimerRefreshUserControl
        '
        Me.TimerRefreshUserControl.Interval = 13
        '
        'TrackBarZoomMain
        '
        Me.TrackBarZoomMain.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TrackBarZoomMain.LargeChange = 10
        Me.TrackBarZoomMain.Location = New System.Drawing.Point(688, 0)
        Me.TrackBarZoomMain.Maximum = 500
        Me.TrackBarZoomMain.Minimum = 1
        Me.TrackBarZoomMain.Name = "TrackBarZoomMain"
        Me.TrackBarZoomMain.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.TrackBarZoomMain.Size = New System.Drawing.Size(45, 104)
        Me.TrackBarZoomMain.TabIndex = 1
        Me.TrackBarZoomMain.TickFrequency = 100
        Me.TrackBarZoomMain.TickStyle = System.Windows.Forms.TickStyle.Both
        Me.TrackBarZoomMain.Value = 100
        '
        'HScrollBar1
        '
        Me.HScrollBar1.LargeChange = 1
        Me.HScrollBar1.Location = New System.Drawing.Point(0, 503)
        Me.HScrollBar1.Name = "HScrollBar1"
        Me.HScrollBar1.Size = New System.Drawing.Size(733, 16)
        Me.HScrollBar1.TabIndex = 2
        '
        'VScrollBar1
        '
        Me.VScrollBar1.LargeChange = 1
        Me.VScrollBar1.Location = New System.Drawing.Point(733, 0)
        Me.VScrollBar1.Name = "VScrollBar1"
        Me.VScrollBar1.Size = New System.Drawing.Size(16, 503)
        Me.VScrollBar1.TabIndex = 3
        '
        'TimerRefreshHQ
        '
        Me.TimerRefreshHQ.Interval = 1000
        '
        'lblZoom
        '
        Me.lblZoom.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblZoom.Location = New System.Drawing.Point(688, 99)
        Me.lblZoom.Name = "lblZoom"
        Me.lblZoom.Size = New System.Drawing.Size(42, 29)
        Me.lblZoom.TabIndex = 4
        Me.lblZoom.Text = "ZOOM" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "100%"
        Me.lblZoom.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.Filter = "SELREREX-PlugInProgrammer ("".PIP)|*.pip"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "SELREREX-PlugInProgrammer ("".PIP)|*.pip"
        '
        'TimerStartFocus
        '
        '
        'lblLocked
        '
        Me.lblLocked.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblLocked.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLocked.ForeColor = System.Drawing.Color.Red
        Me.lblLocked.Location = New System.Drawing.Point(54, 9)
        Me.lblLocked.Name = "lblLocked"
        Me.lblLocked.Size = New System.Drawing.Size(177, 46)
        Me.lblLocked.TabIndex = 5
        Me.lblLocked.Text = "LOCKED"
        Me.lblLocked.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblLocked.Visible = False
        '
        'TimerMouseMove
        '
        Me.TimerMouseMove.Interval = 1
        '
        'lblPicFocus
        '
        Me.lblPicFocus.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPicFocus.AutoSize = True
        Me.lblPicFocus.Location = New System.Drawing.Point(691, 132)
        Me.lblPicFocus.Name = "lblPicFocus"
        Me.lblPicFocus.Size = New System.Drawing.Size(36, 13)
        Me.lblPicFocus.TabIndex = 6
        Me.lblPicFocus.Text = "Focus"
        '
        'TimerPicFocus
        '
        Me.TimerPicFocus.Interval = 250
        '
        'OpenFileDialog2
        '
        Me.OpenFileDialog2.Filter = "SELREREX-PlugInProgrammer ("".PIP)|*.pip"
        '
        'SaveAsBitmapToolStripMenuItem
        '
        Me.SaveAsBitmapToolStripMenuItem.Name = "SaveAsBitmapToolStripMenuItem"
        Me.SaveAsBitmapToolStripMenuItem.Size = New System.Drawing.Size(339, 22)
        Me.SaveAsBitmapToolStripMenuItem.Text = "Save as Bitmap"
        '
        'ToolStripMenuItem6
        '
        Me.ToolStripMenuItem6.Name = "ToolStripMenuItem6"
        Me.ToolStripMenuItem6.Size = New System.Drawing.Size(336, 6)
        '
        'ucEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblPicFocus)
        Me.Controls.Add(Me.lblZoom)
        Me.Controls.Add(Me.lblLocked)
        Me.Controls.Add(Me.TrackBarZoomMain)
        Me.Controls.Add(Me.VScrollBar1)
        Me.Controls.Add(Me.HScrollBar1)
        Me.Controls.Add(Me.pic)
        Me.Name = "ucEditor"
        Me.Size = New System.Drawing.Size(749, 519)
        CType(Me.pic, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStrip1.ResumeLayout(False)
        CType(Me.TrackBarZoomMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pic As PictureBox
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents AddNewItemToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TimerRefreshUserControl As Timer
    Friend WithEvents TrackBarZoomMain As TrackBar
    Friend WithEvents HScrollBar1 As HScrollBar
    Friend WithEvents VScrollBar1 As VScrollBar
    Friend WithEvents ClearAllConnectionsNewToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents TimerRefreshHQ As Timer
    Friend WithEvents lblZoom As Label
    Friend WithEvents ToolStripMenuItem1 As ToolStripSeparator
    Friend WithEvents SaveToFileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LoadFromFileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SaveFileDialog1 As SaveFileDialog
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents ToolStripMenuItem2 As ToolStripSeparator
End Class
