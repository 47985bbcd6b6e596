<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lblClass = New System.Windows.Forms.Label()
        Me.txtClass = New System.Windows.Forms.TextBox()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.txtTitle = New System.Windows.Forms.TextBox()
        Me.lblChildClass = New System.Windows.Forms.Label()
        Me.txtChildClass = New System.Windows.Forms.TextBox()
        Me.lblChildTitle = New System.Windows.Forms.Label()
        Me.txtChildTitle = New System.Windows.Forms.TextBox()
        Me.chkVisible = New System.Windows.Forms.CheckBox()
        Me.btnFind = New System.Windows.Forms.Button()
        Me.lvwWindows = New System.Windows.Forms.ListView()
        Me.lblFile = New System.Windows.Forms.Label()
        Me.txtFile = New System.Windows.Forms.TextBox()
        Me.lblRate = New System.Windows.Forms.Label()
        Me.nudRate = New System.Windows.Forms.NumericUpDown()
        Me.btnCodec = New System.Windows.Forms.Button()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.colHandle = New System.Windows.Forms.ColumnHeader()
        Me.colTitle = New System.Windows.Forms.ColumnHeader()
        Me.tmrCapture = New System.Windows.Forms.Timer(Me.components)
        Me.stsStatus = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        CType(Me.nudRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.stsStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblClass
        '
        Me.lblClass.AutoSize = True
        Me.lblClass.Location = New System.Drawing.Point(12, 15)
        Me.lblClass.Name = "lblClass"
        Me.lblClass.Size = New System.Drawing.Size(72, 13)
        Me.lblClass.TabIndex = 0
        Me.lblClass.Text = "Class:"
        '
        'txtClass
        '
        Me.txtClass.Location = New System.Drawing.Point(90, 12)
        Me.txtClass.Name = "txtClass"
        Me.txtClass.Size = New System.Drawing.Size(140, 20)
        Me.txtClass.TabIndex = 1
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Location = New System.Drawing.Point(240, 15)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(72, 13)
        Me.lblTitle.TabIndex = 2
        Me.lblTitle.Text = "Title:"
        '
        'txtTitle
        '
        Me.txtTitle.Location = New System.Drawing.Point(318, 12)
        Me.txtTitle.Name = "txtTitle"
        Me.txtTitle.Size = New System.Drawing.Size(130, 20)
        Me.txtTitle.TabIndex = 3
        '
        'lblChildClass
        '
        Me.lblChildClass.AutoSize = True
        Me.lblChildClass.Location = New System.Drawing.Point(12, 43)
        Me.lblChildClass.Name = "lblChildClass"
        Me.lblChildClass.Size = New System.Drawing.Size(72, 13)
        Me.lblChildClass.TabIndex = 4
        Me.lblChildClass.Text = "Child class:"
        '
        'txtChildClass
        '
        Me.txtChildClass.Location = New System.Drawing.Point(90, 40)
        Me.txtChildClass.Name = "txtChildClass"
        Me.txtChildClass.Size = New System.Drawing.Size(140, 20)
        Me.txtChildClass.TabIndex = 5
        '
        'lblChildTitle
        '
        Me.lblChildTitle.AutoSize = True
        Me.lblChildTitle.Location = New System.Drawing.Point(240, 43)
        Me.lblChildTitle.Name = "lblChildTitle"
        Me.lblChildTitle.Size = New System.Drawing.Size(72, 13)
        Me.lblChildTitle.TabIndex = 6
        Me.lblChildTitle.Text = "Child title:"
        '
        'txtChildTitle
        '
        Me.txtChildTitle.Location = New System.Drawing.Point(318, 40)
        Me.txtChildTitle.Name = "txtChildTitle"
        Me.txtChildTitle.Size = New System.Drawing.Size(130, 20)
        Me.txtChildTitle.TabIndex = 7
        '
        'chkVisible
        '
        Me.chkVisible.Location = New System.Drawing.Point(12, 68)
        Me.chkVisible.Name = "chkVisible"
        Me.chkVisible.Size = New System.Drawing.Size(120, 17)
        Me.chkVisible.TabIndex = 8
        Me.chkVisible.Text = "Visible only"
        '
        'btnFind
        '
        Me.btnFind.Location = New System.Drawing.Point(373, 66)
        Me.btnFind.Name = "btnFind"
        Me.btnFind.Size = New System.Drawing.Size(75, 23)
        Me.btnFind.TabIndex = 9
        Me.btnFind.Text = "Find"
        Me.btnFind.UseVisualStyleBackColor = True
        '
        'lvwWindows
        '
        Me.lvwWindows.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colHandle, Me.colTitle})
        Me.lvwWindows.FullRowSelect = True
        Me.lvwWindows.HideSelection = False
        Me.lvwWindows.MultiSelect = False
        Me.lvwWindows.View = System.Windows.Forms.View.Details
        Me.lvwWindows.Location = New System.Drawing.Point(12, 96)
        Me.lvwWindows.Name = "lvwWindows"
        Me.lvwWindows.Size = New System.Drawing.Size(436, 200)
        Me.lvwWindows.TabIndex = 10
        '
        'lblFile
        '
        Me.lblFile.AutoSize = True
        Me.lblFile.Location = New System.Drawing.Point(12, 311)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Size = New System.Drawing.Size(72, 13)
        Me.lblFile.TabIndex = 11
        Me.lblFile.Text = "AVI file:"
        '
        'txtFile
        '
        Me.txtFile.Location = New System.Drawing.Point(90, 308)
        Me.txtFile.Name = "txtFile"
        Me.txtFile.Size = New System.Drawing.Size(358, 20)
        Me.txtFile.TabIndex = 12
        '
        'lblRate
        '
        Me.lblRate.AutoSize = True
        Me.lblRate.Location = New System.Drawing.Point(12, 339)
        Me.lblRate.Name = "lblRate"
        Me.lblRate.Size = New System.Drawing.Size(72, 13)
        Me.lblRate.TabIndex = 13
        Me.lblRate.Text = "Frames/s:"
        '
        'nudRate
        '
        Me.nudRate.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        Me.nudRate.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudRate.Value = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudRate.Location = New System.Drawing.Point(90, 336)
        Me.nudRate.Name = "nudRate"
        Me.nudRate.Size = New System.Drawing.Size(60, 20)
        Me.nudRate.TabIndex = 14
        '
        'btnCodec
        '
        Me.btnCodec.Location = New System.Drawing.Point(211, 334)
        Me.btnCodec.Name = "btnCodec"
        Me.btnCodec.Size = New System.Drawing.Size(75, 23)
        Me.btnCodec.TabIndex = 15
        Me.btnCodec.Text = "Codec..."
        Me.btnCodec.UseVisualStyleBackColor = True
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(292, 334)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(75, 23)
        Me.btnStart.TabIndex = 16
        Me.btnStart.Text = "Start"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'btnStop
        '
        Me.btnStop.Enabled = False
        Me.btnStop.Location = New System.Drawing.Point(373, 334)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(75, 23)
        Me.btnStop.TabIndex = 17
        Me.btnStop.Text = "Stop"
        Me.btnStop.UseVisualStyleBackColor = True
        '
        'colHandle
        '
        Me.colHandle.Text = "Handle"
        Me.colHandle.Width = 100
        '
        'colTitle
        '
        Me.colTitle.Text = "Title"
        Me.colTitle.Width = 310
        '
        'stsStatus
        '
        Me.stsStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.stsStatus.Location = New System.Drawing.Point(0, 368)
        Me.stsStatus.Name = "stsStatus"
        Me.stsStatus.Size = New System.Drawing.Size(460, 22)
        Me.stsStatus.TabIndex = 18
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(100, 17)
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(460, 390)
        Me.Controls.Add(Me.lblClass)
        Me.Controls.Add(Me.txtClass)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.txtTitle)
        Me.Controls.Add(Me.lblChildClass)
        Me.Controls.Add(Me.txtChildClass)
        Me.Controls.Add(Me.lblChildTitle)
        Me.Controls.Add(Me.txtChildTitle)
        Me.Controls.Add(Me.chkVisible)
        Me.Controls.Add(Me.btnFind)
        Me.Controls.Add(Me.lvwWindows)
        Me.Controls.Add(Me.lblFile)
        Me.Controls.Add(Me.txtFile)
        Me.Controls.Add(Me.lblRate)
        Me.Controls.Add(Me.nudRate)
        Me.Controls.Add(Me.btnCodec)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.btnStop)
        Me.Controls.Add(Me.stsStatus)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.Text = "ZenviTor"
        CType(Me.nudRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.stsStatus.ResumeLayout(False)
        Me.stsStatus.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblClass As System.Windows.Forms.Label
    Friend WithEvents txtClass As System.Windows.Forms.TextBox
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents txtTitle As System.Windows.Forms.TextBox
    Friend WithEvents lblChildClass As System.Windows.Forms.Label
    Friend WithEvents txtChildClass As System.Windows.Forms.TextBox
    Friend WithEvents lblChildTitle As System.Windows.Forms.Label
    Friend WithEvents txtChildTitle As System.Windows.Forms.TextBox
    Friend WithEvents chkVisible As System.Windows.Forms.CheckBox
    Friend WithEvents btnFind As System.Windows.Forms.Button
    Friend WithEvents lvwWindows As System.Windows.Forms.ListView
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents txtFile As System.Windows.Forms.TextBox
    Friend WithEvents lblRate As System.Windows.Forms.Label
    Friend WithEvents nudRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnCodec As System.Windows.Forms.Button
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents btnStop As System.Windows.Forms.Button
    Friend WithEvents colHandle As System.Windows.Forms.ColumnHeader
    Friend WithEvents colTitle As System.Windows.Forms.ColumnHeader
    Friend WithEvents tmrCapture As System.Windows.Forms.Timer
    Friend WithEvents stsStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel

End Class
