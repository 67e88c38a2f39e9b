<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmConnections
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
        Me.dgv = New System.Windows.Forms.DataGridView()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnResetMinMax = New System.Windows.Forms.Button()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.btnDown = New System.Windows.Forms.Button()
        Me.btnUp = New System.Windows.Forms.Button()
        Me.dgvConnectionIndex = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ProcIndex = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvConnectionTitle = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvConnectionContent = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvConnectionProcessing = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'dgv
        '
        Me.dgv.AllowUserToAddRows = False
        Me.dgv.AllowUserToDeleteRows = False
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.dgvConnectionIndex, Me.ProcIndex, Me.dgvConnectionTitle, Me.dgvConnectionContent, Me.dgvConnectionProcessing})
        Me.dgv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgv.Location = New System.Drawing.Point(3, 3)
        Me.dgv.Name = "dgv"
        Me.dgv.ReadOnly = True
        Me.dgv.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgv.Size = New System.Drawing.Size(609, 356)
        Me.dgv.TabIndex = 0
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.dgv, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(615, 442)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnResetMinMax)
        Me.Panel1.Controls.Add(Me.btnRefresh)
        Me.Panel1.Controls.Add(Me.btnDown)
        Me.Panel1.Controls.Add(Me.btnUp)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(3, 365)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(609, 74)
        Me.Panel1.TabIndex = 1
        '
        'btnResetMinMax
        '
        Me.btnResetMinMax.Location = New System.Drawing.Point(84, 48)
        Me.btnResetMinMax.Name = "btnResetMinMax"
        Me.btnResetMinMax.Size = New System.Drawing.Size(75, 23)
        Me.btnResetMinMax.TabIndex = 3
        Me.btnResetMinMax.Text = "Reset min/max"
        Me.btnResetMinMax.UseVisualStyleBackColor = True
        '
        'btnRefresh
        '
        Me.btnRefresh.Location = New System.Drawing.Point(3, 48)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(75, 23)
        Me.btnRefresh.TabIndex = 2
        Me.btnRefresh.Text = "Refresh"
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'btnDown
        '
        Me.btnDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDown.Location = New System.Drawing.Point(421, 48)
        Me.btnDown.Name = "btnDown"
        Me.btnDown.Size = New System.Drawing.Size(179, 23)
        Me.btnDown.TabIndex = 1
        Me.btnDown.Text = "v    Move selected row  down    v"
        Me.btnDown.UseVisualStyleBackColor = True
        '
        'btnUp
        '
        Me.btnUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnUp.Location = New System.Drawing.Point(421, 3)
        Me.btnUp.Name = "btnUp"
        Me.btnUp.Size = New System.Drawing.Size(179, 23)
        Me.btnUp.TabIndex = 0
        Me.btnUp.Text = "^    Move selected row  up    ^"
        Me.btnUp.UseVisualStyleBackColor = True
        '
        'dgvConnectionIndex
        '
        Me.dgvConnectionIndex.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.dgvConnectionIndex.HeaderText = "Index"
        Me.dgvConnectionIndex.Name = "dgvConnectionIndex"
        Me.dgvConnectionIndex.ReadOnly = True
        Me.dgvConnectionIndex.Width = 58
        '
        'ProcIndex
        '
        Me.ProcIndex.HeaderText = "ProcIndex"
        Me.ProcIndex.Name = "ProcIndex"
        Me.ProcIndex.ReadOnly = True
        '
        'dgvConnectionTitle
        '
        Me.dgvConnectionTitle.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.dgvConnectionTitle.HeaderText = "Title"
        Me.dgvConnectionTitle.Name = "dgvConnectionTitle"
        Me.dgvConnectionTitle.ReadOnly = True
        Me.dgvConnectionTitle.Width = 52
        '
        'dgvConnectionContent
        '
        Me.dgvConnectionContent.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.dgvConnectionContent.HeaderText = "Content"
        Me.dgvConnectionContent.Name = "dgvConnectionContent"
        Me.dgvConnectionContent.ReadOnly = True
        Me.dgvConnectionContent.Width = 69
        '
        'dgvConnectionProcessing
        '
        Me.dgvConnectionProcessing.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.dgvConnectionProcessing.HeaderText = "Processing [ms]"
        Me.dgvConnectionProcessing.Name = "dgvConnectionProcessing"
        Me.dgvConnectionProcessing.ReadOnly = True
        Me.dgvConnectionProcessing.Width = 97
        '
        'frmConnections
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(615, 442)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "frmConnections"
        Me.Text = "frmConnections"
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents dgv As DataGridView
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents btnDown As Button
    Friend WithEvents btnUp As Button
    Friend WithEvents btnRefresh As Button
    Friend WithEvents btnResetMinMax As Button
    Friend WithEvents dgvConnectionIndex As DataGridViewTextBoxColumn
    Friend WithEvents ProcIndex As DataGridViewTextBoxColumn
    Friend WithEvents dgvConnectionTitle As DataGridViewTextBoxColumn
    Friend WithEvents dgvConnectionContent As DataGridViewTextBoxColumn
    Friend WithEvents dgvConnectionProcessing As DataGridViewTextBoxColumn
End Class
