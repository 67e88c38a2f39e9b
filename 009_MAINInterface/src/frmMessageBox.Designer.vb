<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMessageBox
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMessageBox))
        Me.lblMessageSizeHelper = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.TimerUnvisible = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBoxButtons = New System.Windows.Forms.GroupBox()
        Me.rtb = New System.Windows.Forms.RichTextBox()
        Me.pic = New System.Windows.Forms.PictureBox()
        Me.TimerCalcFormSize = New System.Windows.Forms.Timer(Me.components)
        Me.btnAbortClosing = New System.Windows.Forms.Button()
        Me.GroupBoxButtons.SuspendLayout()
        CType(Me.pic, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblMessageSizeHelper
        '
        Me.lblMessageSizeHelper.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMessageSizeHelper.AutoSize = True
        Me.lblMessageSizeHelper.Location = New System.Drawing.Point(110, 28)
        Me.lblMessageSizeHelper.MaximumSize = New System.Drawing.Size(120, 350)
        Me.lblMessageSizeHelper.Name = "lblMessageSizeHelper"
        Me.lblMessageSizeHelper.Size = New System.Drawing.Size(119, 117)
        Me.lblMessageSizeHelper.TabIndex = 0
        Me.lblMessageSizeHelper.Text = "lblMessageSizeHelper" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "as dfjahsdklj fhaskldjfh aklsdjfh aklsjdfh asdjök" &
    "f " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "as dfd" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "a sdfasj fklöasdjölfja sdlöfjk asdlöfjk aösldkj fölask" &
    "d fölaksjd flökjas dflökjas " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.lblMessageSizeHelper.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(58, 13)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(195, 29)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'TimerUnvisible
        '
        Me.TimerUnvisible.Interval = 1000
        '
        'GroupBoxButtons
        '
        Me.GroupBoxButtons.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBoxButtons.Controls.Add(Me.btnOK)
        Me.GroupBoxButtons.Location = New System.Drawing.Point(55, 255)
        Me.GroupBoxButtons.Name = "GroupBoxButtons"
        Me.GroupBoxButtons.Size = New System.Drawing.Size(305, 51)
        Me.GroupBoxButtons.TabIndex = 4
        Me.GroupBoxButtons.TabStop = False
        '
        'rtb
        '
        Me.rtb.Location = New System.Drawing.Point(28, 6)
        Me.rtb.Name = "rtb"
        Me.rtb.Size = New System.Drawing.Size(100, 96)
        Me.rtb.TabIndex = 5
        Me.rtb.Text = ""
        '
        'pic
        '
        Me.pic.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pic.BackColor = System.Drawing.Color.Black
        Me.pic.Location = New System.Drawing.Point(28, 114)
        Me.pic.Name = "pic"
        Me.pic.Size = New System.Drawing.Size(365, 135)
        Me.pic.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pic.TabIndex = 3
        Me.pic.TabStop = False
        '
        'TimerCalcFormSize
        '
        Me.TimerCalcFormSize.Interval = 1000
        '
        'btnAbortClosing
        '
        Me.btnAbortClosing.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAbortClosing.Location = New System.Drawing.Point(392, 6)
        Me.btnAbortClosing.Name = "btnAbortClosing"
        Me.btnAbortClosing.Size = New System.Drawing.Size(8, 8)
        Me.btnAbortClosing.TabIndex = 6
        Me.btnAbortClosing.UseVisualStyleBackColor = True
        '
        'frmMessageBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(421, 318)
        Me.Controls.Add(Me.GroupBoxButtons)
        Me.Controls.Add(Me.lblMessageSizeHelper)
        Me.Controls.Add(Me.pic)
        Me.Controls.Add(Me.btnAbortClosing)
        Me.Controls.Add(Me.rtb)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMessageBox"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Message"
        Me.GroupBoxButtons.ResumeLayout(False)
        CType(Me.pic, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblMessageSizeHelper As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents TimerUnvisible As System.Windows.Forms.Timer
    Friend WithEvents pic As PictureBox
    Friend WithEvents GroupBoxButtons As GroupBox
    Friend WithEvents rtb As RichTextBox
    Friend WithEvents TimerCalcFormSize As Timer
    Friend WithEvents btnAbortClosing As Button
End Class
