<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWMUtil1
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
        Me.components = New System.ComponentModel.Container
        Me.btnCompact = New System.Windows.Forms.Button
        Me.btnRepair = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtDBFile = New System.Windows.Forms.TextBox
        Me.btnDBFile = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.OFDDBFile = New System.Windows.Forms.OpenFileDialog
        Me.GBUtils = New System.Windows.Forms.GroupBox
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.btnFileStats = New System.Windows.Forms.Button
        Me.btnZeroes = New System.Windows.Forms.Button
        Me.btnXOut = New System.Windows.Forms.Button
        Me.GBUtils.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnCompact
        '
        Me.btnCompact.Location = New System.Drawing.Point(6, 19)
        Me.btnCompact.Name = "btnCompact"
        Me.btnCompact.Size = New System.Drawing.Size(75, 37)
        Me.btnCompact.TabIndex = 0
        Me.btnCompact.Text = "Compact Database"
        Me.btnCompact.UseVisualStyleBackColor = True
        '
        'btnRepair
        '
        Me.btnRepair.Location = New System.Drawing.Point(98, 19)
        Me.btnRepair.Name = "btnRepair"
        Me.btnRepair.Size = New System.Drawing.Size(75, 37)
        Me.btnRepair.TabIndex = 1
        Me.btnRepair.Text = "Repair Database"
        Me.btnRepair.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Database"
        '
        'txtDBFile
        '
        Me.txtDBFile.Location = New System.Drawing.Point(12, 34)
        Me.txtDBFile.Name = "txtDBFile"
        Me.txtDBFile.Size = New System.Drawing.Size(457, 20)
        Me.txtDBFile.TabIndex = 3
        '
        'btnDBFile
        '
        Me.btnDBFile.Location = New System.Drawing.Point(405, 61)
        Me.btnDBFile.Name = "btnDBFile"
        Me.btnDBFile.Size = New System.Drawing.Size(64, 23)
        Me.btnDBFile.TabIndex = 4
        Me.btnDBFile.Text = "Change"
        Me.btnDBFile.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(405, 109)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(64, 23)
        Me.btnClose.TabIndex = 5
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'OFDDBFile
        '
        Me.OFDDBFile.FileName = "OpenFileDialog1"
        Me.OFDDBFile.RestoreDirectory = True
        Me.OFDDBFile.Title = "Select Database File"
        '
        'GBUtils
        '
        Me.GBUtils.Controls.Add(Me.btnXOut)
        Me.GBUtils.Controls.Add(Me.btnCompact)
        Me.GBUtils.Controls.Add(Me.btnRepair)
        Me.GBUtils.ForeColor = System.Drawing.SystemColors.ControlText
        Me.GBUtils.Location = New System.Drawing.Point(12, 61)
        Me.GBUtils.Name = "GBUtils"
        Me.GBUtils.Size = New System.Drawing.Size(285, 71)
        Me.GBUtils.TabIndex = 6
        Me.GBUtils.TabStop = False
        Me.GBUtils.Text = "Database Utilities"
        '
        'Timer1
        '
        Me.Timer1.Interval = 5000
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnFileStats)
        Me.GroupBox1.Controls.Add(Me.btnZeroes)
        Me.GroupBox1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.GroupBox1.Location = New System.Drawing.Point(12, 138)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(233, 71)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "File Utilities"
        '
        'btnFileStats
        '
        Me.btnFileStats.Location = New System.Drawing.Point(6, 19)
        Me.btnFileStats.Name = "btnFileStats"
        Me.btnFileStats.Size = New System.Drawing.Size(75, 37)
        Me.btnFileStats.TabIndex = 0
        Me.btnFileStats.Text = "File Statistics"
        Me.btnFileStats.UseVisualStyleBackColor = True
        '
        'btnZeroes
        '
        Me.btnZeroes.Location = New System.Drawing.Point(152, 19)
        Me.btnZeroes.Name = "btnZeroes"
        Me.btnZeroes.Size = New System.Drawing.Size(75, 37)
        Me.btnZeroes.TabIndex = 1
        Me.btnZeroes.Text = "Clean Blank Files"
        Me.btnZeroes.UseVisualStyleBackColor = True
        '
        'btnXOut
        '
        Me.btnXOut.Location = New System.Drawing.Point(190, 19)
        Me.btnXOut.Name = "btnXOut"
        Me.btnXOut.Size = New System.Drawing.Size(75, 37)
        Me.btnXOut.TabIndex = 2
        Me.btnXOut.Text = "Clear Outbox"
        Me.btnXOut.UseVisualStyleBackColor = True
        '
        'frmWMUtil1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(481, 220)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GBUtils)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnDBFile)
        Me.Controls.Add(Me.txtDBFile)
        Me.Controls.Add(Me.Label1)
        Me.Name = "frmWMUtil1"
        Me.Text = "WMUtil -- www.mailutility.example"
        Me.GBUtils.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnCompact As System.Windows.Forms.Button
    Friend WithEvents btnRepair As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtDBFile As System.Windows.Forms.TextBox
    Friend WithEvents btnDBFile As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents OFDDBFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents GBUtils As System.Windows.Forms.GroupBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnFileStats As System.Windows.Forms.Button
    Friend WithEvents btnZeroes As System.Windows.Forms.Button
    Friend WithEvents btnXOut As System.Windows.Forms.Button

End Class
