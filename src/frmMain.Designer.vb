<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.btnInput = New System.Windows.Forms.Button
        Me.btnSave = New System.Windows.Forms.Button
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuDelete = New System.Windows.Forms.ToolStripMenuItem
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.ProgressBar1 = New System.Windows.Forms.ToolStripProgressBar
        Me.pnlPics = New System.Windows.Forms.Panel
        Me.picPics = New System.Windows.Forms.PictureBox
        Me.ContextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mmnuReset = New System.Windows.Forms.ToolStripMenuItem
        Me.numLimit = New System.Windows.Forms.NumericUpDown
        Me.dgvPics = New System.Windows.Forms.DataGridView
        Me.chkSelected = New System.Windows.Forms.CheckBox
        Me.radBone = New System.Windows.Forms.RadioButton
        Me.radSwitch = New System.Windows.Forms.RadioButton
        Me.radGroup = New System.Windows.Forms.RadioButton
        Me.numDocWidth = New System.Windows.Forms.NumericUpDown
        Me.numDocHeight = New System.Windows.Forms.NumericUpDown
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.btnReset = New System.Windows.Forms.Button
        Me.chkTrim = New System.Windows.Forms.CheckBox
        Me.ContextMenuStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.pnlPics.SuspendLayout()
        CType(Me.picPics, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStrip2.SuspendLayout()
        CType(Me.numLimit, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvPics, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numDocWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numDocHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnInput
        '
        Me.btnInput.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnInput.Location = New System.Drawing.Point(574, 29)
        Me.btnInput.Name = "btnInput"
        Me.btnInput.Size = New System.Drawing.Size(89, 27)
        Me.btnInput.TabIndex = 0
        Me.btnInput.Text = "&Add"
        Me.btnInput.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Enabled = False
        Me.btnSave.Location = New System.Drawing.Point(574, 161)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(89, 27)
        Me.btnSave.TabIndex = 1
        Me.btnSave.Text = "&Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDelete})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(104, 26)
        '
        'mnuDelete
        '
        Me.mnuDelete.Name = "mnuDelete"
        Me.mnuDelete.Size = New System.Drawing.Size(103, 22)
        Me.mnuDelete.Text = "&Delete"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.ProgressBar1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 538)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(667, 22)
        Me.StatusStrip1.TabIndex = 5
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(0, 17)
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(100, 16)
        '
        'pnlPics
        '
        Me.pnlPics.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlPics.AutoScroll = True
        Me.pnlPics.BackColor = System.Drawing.SystemColors.ControlDark
        Me.pnlPics.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlPics.Controls.Add(Me.picPics)
        Me.pnlPics.Location = New System.Drawing.Point(0, 264)
        Me.pnlPics.Name = "pnlPics"
        Me.pnlPics.Size = New System.Drawing.Size(667, 274)
        Me.pnlPics.TabIndex = 6
        '
        'picPics
        '
        Me.picPics.BackColor = System.Drawing.SystemColors.Control
        Me.picPics.BackgroundImage = CType(resources.GetObject("picPics.BackgroundImage"), System.Drawing.Image)
        Me.picPics.ContextMenuStrip = Me.ContextMenuStrip2
        Me.picPics.Location = New System.Drawing.Point(0, 0)
        Me.picPics.Name = "picPics"
        Me.picPics.Size = New System.Drawing.Size(64, 64)
        Me.picPics.TabIndex = 0
        Me.picPics.TabStop = False
        Me.picPics.Visible = False
        '
        'ContextMenuStrip2
        '
        Me.ContextMenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mmnuReset})
        Me.ContextMenuStrip2.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip2.Size = New System.Drawing.Size(101, 26)
        '
        'mmnuReset
        '
        Me.mmnuReset.Name = "mmnuReset"
        Me.mmnuReset.Size = New System.Drawing.Size(100, 22)
        Me.mmnuReset.Text = "&Reset"
        '
        'numLimit
        '
        Me.numLimit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.numLimit.Location = New System.Drawing.Point(621, 6)
        Me.numLimit.Maximum = New Decimal(New Integer() {254, 0, 0, 0})
        Me.numLimit.Name = "numLimit"
        Me.numLimit.Size = New System.Drawing.Size(41, 19)
        Me.numLimit.TabIndex = 9
        Me.numLimit.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'dgvPics
        '
        Me.dgvPics.AllowUserToAddRows = False
        Me.dgvPics.AllowUserToDeleteRows = False
        Me.dgvPics.AllowUserToOrderColumns = True
        Me.dgvPics.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvPics.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvPics.ContextMenuStrip = Me.ContextMenuStrip1
        Me.dgvPics.Location = New System.Drawing.Point(2, 3)
        Me.dgvPics.Name = "dgvPics"
        Me.dgvPics.ReadOnly = True
        Me.dgvPics.RowTemplate.Height = 21
        Me.dgvPics.Size = New System.Drawing.Size(566, 257)
        Me.dgvPics.TabIndex = 10
        '
        'chkSelected
        '
        Me.chkSelected.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkSelected.AutoSize = True
        Me.chkSelected.Location = New System.Drawing.Point(575, 246)
        Me.chkSelected.Name = "chkSelected"
        Me.chkSelected.Size = New System.Drawing.Size(56, 16)
        Me.chkSelected.TabIndex = 11
        Me.chkSelected.Text = "Offset"
        Me.chkSelected.UseVisualStyleBackColor = True
        '
        'radBone
        '
        Me.radBone.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.radBone.AutoSize = True
        Me.radBone.Checked = True
        Me.radBone.Location = New System.Drawing.Point(582, 59)
        Me.radBone.Name = "radBone"
        Me.radBone.Size = New System.Drawing.Size(49, 16)
        Me.radBone.TabIndex = 12
        Me.radBone.TabStop = True
        Me.radBone.Text = "Bone"
        Me.radBone.UseVisualStyleBackColor = True
        '
        'radSwitch
        '
        Me.radSwitch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.radSwitch.AutoSize = True
        Me.radSwitch.Location = New System.Drawing.Point(582, 77)
        Me.radSwitch.Name = "radSwitch"
        Me.radSwitch.Size = New System.Drawing.Size(57, 16)
        Me.radSwitch.TabIndex = 13
        Me.radSwitch.Text = "Switch"
        Me.radSwitch.UseVisualStyleBackColor = True
        '
        'radGroup
        '
        Me.radGroup.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.radGroup.AutoSize = True
        Me.radGroup.Location = New System.Drawing.Point(582, 95)
        Me.radGroup.Name = "radGroup"
        Me.radGroup.Size = New System.Drawing.Size(53, 16)
        Me.radGroup.TabIndex = 14
        Me.radGroup.Text = "Group"
        Me.radGroup.UseVisualStyleBackColor = True
        '
        'numDocWidth
        '
        Me.numDocWidth.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.numDocWidth.Location = New System.Drawing.Point(612, 114)
        Me.numDocWidth.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.numDocWidth.Name = "numDocWidth"
        Me.numDocWidth.Size = New System.Drawing.Size(48, 19)
        Me.numDocWidth.TabIndex = 15
        Me.numDocWidth.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'numDocHeight
        '
        Me.numDocHeight.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.numDocHeight.Location = New System.Drawing.Point(612, 136)
        Me.numDocHeight.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.numDocHeight.Name = "numDocHeight"
        Me.numDocHeight.Size = New System.Drawing.Size(48, 19)
        Me.numDocHeight.TabIndex = 16
        Me.numDocHeight.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(571, 117)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(33, 12)
        Me.Label2.TabIndex = 17
        Me.Label2.Text = "Width"
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(571, 139)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(38, 12)
        Me.Label3.TabIndex = 18
        Me.Label3.Text = "Height"
        '
        'btnReset
        '
        Me.btnReset.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnReset.Enabled = False
        Me.btnReset.Location = New System.Drawing.Point(574, 194)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(89, 27)
        Me.btnReset.TabIndex = 19
        Me.btnReset.Text = "&Reset"
        Me.btnReset.UseVisualStyleBackColor = True
        '
        'chkTrim
        '
        Me.chkTrim.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkTrim.AutoSize = True
        Me.chkTrim.Checked = True
        Me.chkTrim.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTrim.Location = New System.Drawing.Point(573, 8)
        Me.chkTrim.Name = "chkTrim"
        Me.chkTrim.Size = New System.Drawing.Size(47, 16)
        Me.chkTrim.TabIndex = 20
        Me.chkTrim.Text = "Trim"
        Me.chkTrim.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(667, 560)
        Me.Controls.Add(Me.numLimit)
        Me.Controls.Add(Me.chkTrim)
        Me.Controls.Add(Me.btnReset)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.numDocHeight)
        Me.Controls.Add(Me.numDocWidth)
        Me.Controls.Add(Me.radGroup)
        Me.Controls.Add(Me.radSwitch)
        Me.Controls.Add(Me.radBone)
        Me.Controls.Add(Me.dgvPics)
        Me.Controls.Add(Me.chkSelected)
        Me.Controls.Add(Me.pnlPics)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.btnInput)
        Me.Controls.Add(Me.btnSave)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(320, 320)
        Me.Name = "frmMain"
        Me.Text = "ASPConv"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.pnlPics.ResumeLayout(False)
        CType(Me.picPics, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStrip2.ResumeLayout(False)
        CType(Me.numLimit, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvPics, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numDocWidth, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numDocHeight, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnInput As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents pnlPics As System.Windows.Forms.Panel
    Friend WithEvents picPics As System.Windows.Forms.PictureBox
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents numLimit As System.Windows.Forms.NumericUpDown
    Friend WithEvents dgvPics As System.Windows.Forms.DataGridView
    Friend WithEvents chkSelected As System.Windows.Forms.CheckBox
    Friend WithEvents radBone As System.Windows.Forms.RadioButton
    Friend WithEvents radSwitch As System.Windows.Forms.RadioButton
    Friend WithEvents radGroup As System.Windows.Forms.RadioButton
    Friend WithEvents numDocWidth As System.Windows.Forms.NumericUpDown
    Friend WithEvents numDocHeight As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ContextMenuStrip2 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mmnuReset As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnReset As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents chkTrim As System.Windows.Forms.CheckBox

End Class
