<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmEditor
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEditor))
        Me.btnApplyConnections = New System.Windows.Forms.Button()
        Me.chkExtendetView = New System.Windows.Forms.CheckBox()
        Me.chkMainConnector = New System.Windows.Forms.CheckBox()
        Me.txtSetCurrentSelectedPublicValue = New System.Windows.Forms.TextBox()
        Me.btnSetCurrentSelectedPublicValue = New System.Windows.Forms.Button()
        Me.lblCurrenSelectedClassKeyName = New System.Windows.Forms.Label()
        Me.lblCurrentSelectedPropertyName = New System.Windows.Forms.Label()
        Me.lblCurrentSelectedClassGuid = New System.Windows.Forms.Label()
        Me.gpSetCurrentSelectedValue = New System.Windows.Forms.GroupBox()
        Me.chkShowConnections = New System.Windows.Forms.CheckBox()
        Me.lblSelectedConnectionIndex = New System.Windows.Forms.Label()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.rtbLog = New System.Windows.Forms.RichTextBox()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.chkShowGuiObjects = New System.Windows.Forms.CheckBox()
        Me.lblInfos = New System.Windows.Forms.Label()
        Me.TimerSetBlink = New System.Windows.Forms.Timer(Me.components)
        Me.chkRefreshView = New System.Windows.Forms.CheckBox()
        Me.chkDrawValues = New System.Windows.Forms.CheckBox()
        Me.btnCopyError = New System.Windows.Forms.Button()
        Me.btnDiscronnectConsRuns = New System.Windows.Forms.Button()
        Me.chkDrawPropertyNames = New System.Windows.Forms.CheckBox()
        Me.chkShowImages = New System.Windows.Forms.CheckBox()
        Me.cmbCanvasSize = New System.Windows.Forms.ComboBox()
        Me.txtPath = New System.Windows.Forms.TextBox()
        Me.btnPathExplorer = New System.Windows.Forms.Button()
        Me.chkDrawLines = New System.Windows.Forms.CheckBox()
        Me.chkMouseScroll = New System.Windows.Forms.CheckBox()
        Me.chkForwardProperties = New System.Windows.Forms.CheckBox()
        Me.chkMonitorProperties = New System.Windows.Forms.CheckBox()
        Me.UcEditor1 = New JalteRio.ucEditor()
        Me.MyPropertyGrid1 = New TB.Controls.myPropertyGrid()
        Me.btnClearError = New System.Windows.Forms.Button()
        Me.gpSetCurrentSelectedValue.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnApplyConnections
        '
        Me.btnApplyConnections.Location = New System.Drawing.Point(4, 18)
        Me.btnApplyConnections.Name = "btnApplyConnections"
        Me.btnApplyConnections.Size = New System.Drawing.Size(129, 29)
        Me.btnApplyConnections.TabIndex = 8
        Me.btnApplyConnections.Text = "Reconnect connections"
        Me.btnApplyConnections.UseVisualStyleBackColor = True
        '
        'chkExtendetView
        '
        Me.chkExtendetView.AutoSize = True
        Me.chkExtendetView.Location = New System.Drawing.Point(139, 3)
        Me.chkExtendetView.Name = "chkExtendetView"
        Me.chkExtendetView.Size = New System.Drawing.Size(96, 17)
        Me.chkExtendetView.TabIndex = 9
        Me.chkExtendetView.Text = "Extended view"
        Me.chkExtendetView.UseVisualStyleBackColor = True
        '
        'chkMainConnector
        '
        Me.chkMainConnector.AutoSize = True
        Me.chkMainConnector.Location = New System.Drawing.Point(12, 3)
        Me.chkMainConnector.Name = "chkMainConnector"
        Me.chkMainConnector.Size = New System.Drawing.Size(101, 17)
        Me.chkMainConnector.TabIndex = 10
        Me.chkMainConnector.Text = "Main Connector"
        Me.chkMainConnector.UseVisualStyleBackColor = True
        '
        'txtSetCurrentSelectedPublicValue
        '
        Me.txtSetCurrentSelectedPublicValue.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSetCurrentSelectedPublicValue.Location = New System.Drawing.Point(9, 62)
        Me.txtSetCurrentSelectedPublicValue.Name = "txtSetCurrentSelectedPublicValue"
        Me.txtSetCurrentSelectedPublicValue.Size = New System.Drawing.Size(303, 20)
        Me.txtSetCurrentSelectedPublicValue.TabIndex = 11
        '
        'btnSetCurrentSelectedPublicValue
        '
        Me.btnSetCurrentSelectedPublicValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSetCurrentSelectedPublicValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSetCurrentSelectedPublicValue.Location = New System.Drawing.Point(332, 62)
        Me.btnSetCurrentSelectedPublicValue.Name = "btnSetCurrentSelectedPublicValue"
        Me.btnSetCurrentSelectedPublicValue.Size = New System.Drawing.Size(55, 20)
        Me.btnSetCurrentSelectedPublicValue.TabIndex = 13
        Me.btnSetCurrentSelectedPublicValue.Text = "SET"
        Me.btnSetCurrentSelectedPublicValue.UseVisualStyleBackColor = True
        '
        'lblCurrenSelectedClassKeyName
        '
        Me.lblCurrenSelectedClassKeyName.AutoSize = True
        Me.lblCurrenSelectedClassKeyName.Location = New System.Drawing.Point(6, 29)
        Me.lblCurrenSelectedClassKeyName.Name = "lblCurrenSelectedClassKeyName"
        Me.lblCurrenSelectedClassKeyName.Size = New System.Drawing.Size(78, 13)
        Me.lblCurrenSelectedClassKeyName.TabIndex = 14
        Me.lblCurrenSelectedClassKeyName.Text = "ClassKeyName"
        '
        'lblCurrentSelectedPropertyName
        '
        Me.lblCurrentSelectedPropertyName.AutoSize = True
        Me.lblCurrentSelectedPropertyName.Location = New System.Drawing.Point(6, 42)
        Me.lblCurrentSelectedPropertyName.Name = "lblCurrentSelectedPropertyName"
        Me.lblCurrentSelectedPropertyName.Size = New System.Drawing.Size(13, 13)
        Me.lblCurrentSelectedPropertyName.TabIndex = 15
        Me.lblCurrentSelectedPropertyName.Text = "?"
        '
        'lblCurrentSelectedClassGuid
        '
        Me.lblCurrentSelectedClassGuid.AutoSize = True
        Me.lblCurrentSelectedClassGuid.Location = New System.Drawing.Point(6, 16)
        Me.lblCurrentSelectedClassGuid.Name = "lblCurrentSelectedClassGuid"
        Me.lblCurrentSelectedClassGuid.Size = New System.Drawing.Size(29, 13)
        Me.lblCurrentSelectedClassGuid.TabIndex = 16
        Me.lblCurrentSelectedClassGuid.Text = "Guid"
        '
        'gpSetCurrentSelectedValue
        '
        Me.gpSetCurrentSelectedValue.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gpSetCurrentSelectedValue.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.gpSetCurrentSelectedValue.Controls.Add(Me.btnSetCurrentSelectedPublicValue)
        Me.gpSetCurrentSelectedValue.Controls.Add(Me.chkShowConnections)
        Me.gpSetCurrentSelectedValue.Controls.Add(Me.lblSelectedConnectionIndex)
        Me.gpSetCurrentSelectedValue.Controls.Add(Me.lblCurrentSelectedClassGuid)
        Me.gpSetCurrentSelectedValue.Controls.Add(Me.txtSetCurrentSelectedPublicValue)
        Me.gpSetCurrentSelectedValue.Controls.Add(Me.lblCurrentSelectedPropertyName)
        Me.gpSetCurrentSelectedValue.Controls.Add(Me.lblCurrenSelectedClassKeyName)
        Me.gpSetCurrentSelectedValue.Location = New System.Drawing.Point(0, 387)
        Me.gpSetCurrentSelectedValue.Name = "gpSetCurrentSelectedValue"
        Me.gpSetCurrentSelectedValue.Size = New System.Drawing.Size(399, 100)
        Me.gpSetCurrentSelectedValue.TabIndex = 17
        Me.gpSetCurrentSelectedValue.TabStop = False
        Me.gpSetCurrentSelectedValue.Text = "Current selected property"
        '
        'chkShowConnections
        '
        Me.chkShowConnections.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkShowConnections.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkShowConnections.Location = New System.Drawing.Point(311, 32)
        Me.chkShowConnections.Name = "chkShowConnections"
        Me.chkShowConnections.Size = New System.Drawing.Size(76, 23)
        Me.chkShowConnections.TabIndex = 18
        Me.chkShowConnections.Text = "Connections"
        Me.chkShowConnections.UseVisualStyleBackColor = True
        '
        'lblSelectedConnectionIndex
        '
        Me.lblSelectedConnectionIndex.Location = New System.Drawing.Point(116, 16)
        Me.lblSelectedConnectionIndex.Name = "lblSelectedConnectionIndex"
        Me.lblSelectedConnectionIndex.Size = New System.Drawing.Size(159, 13)
        Me.lblSelectedConnectionIndex.TabIndex = 17
        Me.lblSelectedConnectionIndex.Text = "Selected connection Index"
        Me.lblSelectedConnectionIndex.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(738, 0)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(64, 23)
        Me.Button7.TabIndex = 18
        Me.Button7.Text = "Plugin info"
        Me.Button7.UseVisualStyleBackColor = True
        '
        'rtbLog
        '
        Me.rtbLog.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rtbLog.BackColor = System.Drawing.Color.Silver
        Me.rtbLog.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.rtbLog.Cursor = System.Windows.Forms.Cursors.Default
        Me.rtbLog.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbLog.Location = New System.Drawing.Point(1, 563)
        Me.rtbLog.Name = "rtbLog"
        Me.rtbLog.Size = New System.Drawing.Size(1071, 73)
        Me.rtbLog.TabIndex = 19
        Me.rtbLog.Text = ""
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer1.Location = New System.Drawing.Point(4, 69)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.UcEditor1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.gpSetCurrentSelectedValue)
        Me.SplitContainer1.Panel2.Controls.Add(Me.MyPropertyGrid1)
        Me.SplitContainer1.Size = New System.Drawing.Size(1068, 487)
        Me.SplitContainer1.SplitterDistance = 595
        Me.SplitContainer1.SplitterWidth = 10
        Me.SplitContainer1.TabIndex = 20
        '
        'chkShowGuiObjects
        '
        Me.chkShowGuiObjects.AutoSize = True
        Me.chkShowGuiObjects.Location = New System.Drawing.Point(139, 18)
        Me.chkShowGuiObjects.Name = "chkShowGuiObjects"
        Me.chkShowGuiObjects.Size = New System.Drawing.Size(112, 17)
        Me.chkShowGuiObjects.TabIndex = 21
        Me.chkShowGuiObjects.Text = "Show GUI objects"
        Me.chkShowGuiObjects.UseVisualStyleBackColor = True
        '
        'lblInfos
        '
        Me.lblInfos.AutoSize = True
        Me.lblInfos.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInfos.ForeColor = System.Drawing.Color.Green
        Me.lblInfos.Location = New System.Drawing.Point(438, 0)
        Me.lblInfos.Name = "lblInfos"
        Me.lblInfos.Size = New System.Drawing.Size(294, 48)
        Me.lblInfos.TabIndex = 22
        Me.lblInfos.Text = resources.GetString("lblInfos.Text")
        '
        'TimerSetBlink
        '
        Me.TimerSetBlink.Interval = 500
        '
        'chkRefreshView
        '
        Me.chkRefreshView.AutoSize = True
        Me.chkRefreshView.Location = New System.Drawing.Point(279, 3)
        Me.chkRefreshView.Name = "chkRefreshView"
        Me.chkRefreshView.Size = New System.Drawing.Size(113, 17)
        Me.chkRefreshView.TabIndex = 23
        Me.chkRefreshView.Text = "Auto Refresh view"
        Me.chkRefreshView.UseVisualStyleBackColor = True
        '
        'chkDrawValues
        '
        Me.chkDrawValues.AutoSize = True
        Me.chkDrawValues.Location = New System.Drawing.Point(279, 18)
        Me.chkDrawValues.Name = "chkDrawValues"
        Me.chkDrawValues.Size = New System.Drawing.Size(85, 17)
        Me.chkDrawValues.TabIndex = 24
        Me.chkDrawValues.Text = "Draw values"
        Me.chkDrawValues.UseVisualStyleBackColor = True
        '
        'btnCopyError
        '
        Me.btnCopyError.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCopyError.Location = New System.Drawing.Point(931, 562)
        Me.btnCopyError.Name = "btnCopyError"
        Me.btnCopyError.Size = New System.Drawing.Size(103, 23)
        Me.btnCopyError.TabIndex = 25
        Me.btnCopyError.Text = "Copy to clipboard"
        Me.btnCopyError.UseVisualStyleBackColor = True
        '
        'btnDiscronnectConsRuns
        '
        Me.btnDiscronnectConsRuns.Location = New System.Drawing.Point(4, 47)
        Me.btnDiscronnectConsRuns.Name = "btnDiscronnectConsRuns"
        Me.btnDiscronnectConsRuns.Size = New System.Drawing.Size(129, 22)
        Me.btnDiscronnectConsRuns.TabIndex = 26
        Me.btnDiscronnectConsRuns.Text = "Disconnect Cons/Runs"
        Me.btnDiscronnectConsRuns.UseVisualStyleBackColor = True
        '
        'chkDrawPropertyNames
        '
        Me.chkDrawPropertyNames.AutoSize = True
        Me.chkDrawPropertyNames.Location = New System.Drawing.Point(279, 33)
        Me.chkDrawPropertyNames.Name = "chkDrawPropertyNames"
        Me.chkDrawPropertyNames.Size = New System.Drawing.Size(126, 17)
        Me.chkDrawPropertyNames.TabIndex = 27
        Me.chkDrawPropertyNames.Text = "Draw property names"
        Me.chkDrawPropertyNames.UseVisualStyleBackColor = True
        '
        'chkShowImages
        '
        Me.chkShowImages.AutoSize = True
        Me.chkShowImages.Location = New System.Drawing.Point(139, 33)
        Me.chkShowImages.Name = "chkShowImages"
        Me.chkShowImages.Size = New System.Drawing.Size(90, 17)
        Me.chkShowImages.TabIndex = 28
        Me.chkShowImages.Text = "Show Images"
        Me.chkShowImages.UseVisualStyleBackColor = True
        '
        'cmbCanvasSize
        '
        Me.cmbCanvasSize.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbCanvasSize.FormattingEnabled = True
        Me.cmbCanvasSize.Items.AddRange(New Object() {"Very Huge canvas (2600,1900)", "Huge canvas (1700,1500)", "Normal canvas (1100,800)", "Small canvas (750,650)"})
        Me.cmbCanvasSize.Location = New System.Drawing.Point(948, 3)
        Me.cmbCanvasSize.Name = "cmbCanvasSize"
        Me.cmbCanvasSize.Size = New System.Drawing.Size(121, 21)
        Me.cmbCanvasSize.TabIndex = 29
        '
        'txtPath
        '
        Me.txtPath.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPath.Location = New System.Drawing.Point(709, 34)
        Me.txtPath.Name = "txtPath"
        Me.txtPath.Size = New System.Drawing.Size(287, 20)
        Me.txtPath.TabIndex = 30
        '
        'btnPathExplorer
        '
        Me.btnPathExplorer.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPathExplorer.Location = New System.Drawing.Point(1002, 34)
        Me.btnPathExplorer.Name = "btnPathExplorer"
        Me.btnPathExplorer.Size = New System.Drawing.Size(67, 23)
        Me.btnPathExplorer.TabIndex = 31
        Me.btnPathExplorer.Text = "Explorer"
        Me.btnPathExplorer.UseVisualStyleBackColor = True
        '
        'chkDrawLines
        '
        Me.chkDrawLines.AutoSize = True
        Me.chkDrawLines.Location = New System.Drawing.Point(279, 51)
        Me.chkDrawLines.Name = "chkDrawLines"
        Me.chkDrawLines.Size = New System.Drawing.Size(75, 17)
        Me.chkDrawLines.TabIndex = 32
        Me.chkDrawLines.Text = "Draw lines"
        Me.chkDrawLines.UseVisualStyleBackColor = True
        '
        'chkMouseScroll
        '
        Me.chkMouseScroll.AutoSize = True
        Me.chkMouseScroll.Checked = True
        Me.chkMouseScroll.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMouseScroll.Location = New System.Drawing.Point(139, 51)
        Me.chkMouseScroll.Name = "chkMouseScroll"
        Me.chkMouseScroll.Size = New System.Drawing.Size(85, 17)
        Me.chkMouseScroll.TabIndex = 33
        Me.chkMouseScroll.Text = "Mouse scroll"
        Me.chkMouseScroll.UseVisualStyleBackColor = True
        '
        'chkForwardProperties
        '
        Me.chkForwardProperties.AutoSize = True
        Me.chkForwardProperties.BackColor = System.Drawing.Color.Chartreuse
        Me.chkForwardProperties.Checked = True
        Me.chkForwardProperties.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkForwardProperties.Location = New System.Drawing.Point(441, 52)
        Me.chkForwardProperties.Name = "chkForwardProperties"
        Me.chkForwardProperties.Size = New System.Drawing.Size(113, 17)
        Me.chkForwardProperties.TabIndex = 34
        Me.chkForwardProperties.Text = "Forward properties"
        Me.chkForwardProperties.UseVisualStyleBackColor = False
        '
        'chkMonitorProperties
        '
        Me.chkMonitorProperties.AutoSize = True
        Me.chkMonitorProperties.BackColor = System.Drawing.Color.Yellow
        Me.chkMonitorProperties.Location = New System.Drawing.Point(560, 52)
        Me.chkMonitorProperties.Name = "chkMonitorProperties"
        Me.chkMonitorProperties.Size = New System.Drawing.Size(68, 17)
        Me.chkMonitorProperties.TabIndex = 35
        Me.chkMonitorProperties.Text = "Print Log"
        Me.chkMonitorProperties.UseVisualStyleBackColor = False
        '
        'UcEditor1
        '
        Me.UcEditor1.CanvasSize = New System.Drawing.Size(1500, 1200)
        Me.UcEditor1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UcEditor1.DrawLines = True
        Me.UcEditor1.DrawPropertyNames = False
        Me.UcEditor1.DrawValues = False
        Me.UcEditor1.ExtendedViewMode = False
        Me.UcEditor1.LastSelectedConnectionIndex = -1
        Me.UcEditor1.LastSelectedPluginIndex = -1
        Me.UcEditor1.Location = New System.Drawing.Point(0, 0)
        Me.UcEditor1.MainConnect = False
        Me.UcEditor1.Margin = New System.Windows.Forms.Padding(4)
        Me.UcEditor1.Name = "UcEditor1"
        Me.UcEditor1.Pause = False
        Me.UcEditor1.Quality = JalteRio.ucEditor.QualityStyle.Mixed
        Me.UcEditor1.SelectedPaintPluginIndex = -1
        Me.UcEditor1.SelectedProperty = Nothing
        Me.UcEditor1.ShowConnections = False
        Me.UcEditor1.ShowGuiObjects = False
        Me.UcEditor1.ShowImages = False
        Me.UcEditor1.Size = New System.Drawing.Size(595, 487)
        Me.UcEditor1.TabIndex = 0
        Me.UcEditor1.UseForwardProperty = True
        Me.UcEditor1.UseMonitorProperty = False
        Me.UcEditor1.UseMouseScroll = True
        '
        'MyPropertyGrid1
        '
        Me.MyPropertyGrid1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MyPropertyGrid1.Location = New System.Drawing.Point(0, 0)
        Me.MyPropertyGrid1.Name = "MyPropertyGrid1"
        Me.MyPropertyGrid1.Size = New System.Drawing.Size(399, 381)
        Me.MyPropertyGrid1.TabIndex = 1
        '
        'btnClearError
        '
        Me.btnClearError.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClearError.Location = New System.Drawing.Point(822, 563)
        Me.btnClearError.Name = "btnClearError"
        Me.btnClearError.Size = New System.Drawing.Size(103, 23)
        Me.btnClearError.TabIndex = 36
        Me.btnClearError.Text = "Clear"
        Me.btnClearError.UseVisualStyleBackColor = True
        '
        'frmEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1076, 639)
        Me.Controls.Add(Me.btnClearError)
        Me.Controls.Add(Me.chkMonitorProperties)
        Me.Controls.Add(Me.chkMouseScroll)
        Me.Controls.Add(Me.chkDrawLines)
        Me.Controls.Add(Me.btnPathExplorer)
        Me.Controls.Add(Me.txtPath)
        Me.Controls.Add(Me.cmbCanvasSize)
        Me.Controls.Add(Me.chkShowImages)
        Me.Controls.Add(Me.btnDiscronnectConsRuns)
        Me.Controls.Add(Me.btnCopyError)
        Me.Controls.Add(Me.rtbLog)
        Me.Controls.Add(Me.chkDrawValues)
        Me.Controls.Add(Me.chkRefreshView)
        Me.Controls.Add(Me.lblInfos)
        Me.Controls.Add(Me.chkShowGuiObjects)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.Button7)
        Me.Controls.Add(Me.chkExtendetView)
        Me.Controls.Add(Me.btnApplyConnections)
        Me.Controls.Add(Me.chkMainConnector)
        Me.Controls.Add(Me.chkDrawPropertyNames)
        Me.Controls.Add(Me.chkForwardProperties)
        Me.DataBindings.Add(New System.Windows.Forms.Binding("Location", My.MySettings.Default, "FormLocation", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = My.MySettings.Default.FormLocation
        Me.Name = "frmEditor"
        Me.Text = "JalteRio"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.gpSetCurrentSelectedValue.ResumeLayout(False)
        Me.gpSetCurrentSelectedValue.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents UcEditor1 As ucEditor
    Friend WithEvents MyPropertyGrid1 As TB.Controls.myPropertyGrid
    Friend WithEvents btnApplyConnections As System.Windows.Forms.Button
    Friend WithEvents chkExtendetView As System.Windows.Forms.CheckBox
    Friend WithEvents chkMainConnector As System.Windows.Forms.CheckBox
    Friend WithEvents txtSetCurrentSelectedPublicValue As System.Windows.Forms.TextBox
    Friend WithEvents btnSetCurrentSelectedPublicValue As System.Windows.Forms.Button
    Friend WithEvents lblCurrenSelectedClassKeyName As System.Windows.Forms.Label
    Friend WithEvents lblCurrentSelectedPropertyName As System.Windows.Forms.Label
    Friend WithEvents lblCurrentSelectedClassGuid As System.Windows.Forms.Label
    Friend WithEvents gpSetCurrentSelectedValue As System.Windows.Forms.GroupBox
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents rtbLog As System.Windows.Forms.RichTextBox
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents chkShowGuiObjects As System.Windows.Forms.CheckBox
    Friend WithEvents lblInfos As System.Windows.Forms.Label
    Friend WithEvents TimerSetBlink As Timer
    Friend WithEvents lblSelectedConnectionIndex As Label
    Friend WithEvents chkShowConnections As CheckBox
    Friend WithEvents chkRefreshView As CheckBox
    Friend WithEvents chkDrawValues As CheckBox
    Friend WithEvents btnCopyError As Button
    Friend WithEvents btnDiscronnectConsRuns As Button
    Friend WithEvents chkDrawPropertyNames As CheckBox
    Friend WithEvents chkShowImages As CheckBox
    Friend WithEvents cmbCanvasSize As ComboBox
    Friend WithEvents txtPath As TextBox
    Friend WithEvents btnPathExplorer As Button
    Friend WithEvents chkDrawLines As CheckBox
    Friend WithEvents chkMouseScroll As CheckBox
    Friend WithEvents chkForwardProperties As CheckBox
    Friend WithEvents chkMonitorProperties As CheckBox
    Friend WithEvents btnClearError As Button
End Class
