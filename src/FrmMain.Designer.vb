<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.LblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripProgress = New System.Windows.Forms.ToolStripProgressBar()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.TxtDumpPath = New System.Windows.Forms.TextBox()
        Me.BtnBrowse = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.RTBStackTrace = New System.Windows.Forms.RichTextBox()
        Me.StatusStrip1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LblStatus, Me.ToolStripProgress})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 428)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(800, 22)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'LblStatus
        '
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.Size = New System.Drawing.Size(57, 17)
        Me.LblStatus.Text = "Waiting..."
        '
        'ToolStripProgress
        '
        Me.ToolStripProgress.Name = "ToolStripProgress"
        Me.ToolStripProgress.Size = New System.Drawing.Size(100, 16)
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.TxtDumpPath)
        Me.GroupBox1.Controls.Add(Me.BtnBrowse)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(800, 39)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "SHAR Crash Dump"
        '
        'TxtDumpPath
        '
        Me.TxtDumpPath.BackColor = System.Drawing.Color.White
        Me.TxtDumpPath.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TxtDumpPath.Location = New System.Drawing.Point(3, 16)
        Me.TxtDumpPath.Name = "TxtDumpPath"
        Me.TxtDumpPath.ReadOnly = True
        Me.TxtDumpPath.Size = New System.Drawing.Size(719, 20)
        Me.TxtDumpPath.TabIndex = 1
        '
        'BtnBrowse
        '
        Me.BtnBrowse.Dock = System.Windows.Forms.DockStyle.Right
        Me.BtnBrowse.Location = New System.Drawing.Point(722, 16)
        Me.BtnBrowse.Name = "BtnBrowse"
        Me.BtnBrowse.Size = New System.Drawing.Size(75, 20)
        Me.BtnBrowse.TabIndex = 0
        Me.BtnBrowse.Text = "Browse"
        Me.BtnBrowse.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.RTBStackTrace)
        Me.GroupBox2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox2.Location = New System.Drawing.Point(0, 39)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(800, 389)
        Me.GroupBox2.TabIndex = 2
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Dump Stack Trace"
        '
        'RTBStackTrace
        '
        Me.RTBStackTrace.BackColor = System.Drawing.Color.White
        Me.RTBStackTrace.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RTBStackTrace.EnableAutoDragDrop = True
        Me.RTBStackTrace.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RTBStackTrace.Location = New System.Drawing.Point(3, 16)
        Me.RTBStackTrace.Name = "RTBStackTrace"
        Me.RTBStackTrace.ReadOnly = True
        Me.RTBStackTrace.Size = New System.Drawing.Size(794, 370)
        Me.RTBStackTrace.TabIndex = 0
        Me.RTBStackTrace.Text = ""
        Me.RTBStackTrace.WordWrap = False
        '
        'FrmMain
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FrmMain"
        Me.Text = "SHAR Crash Analyser"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents LblStatus As ToolStripStatusLabel
    Friend WithEvents ToolStripProgress As ToolStripProgressBar
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents TxtDumpPath As TextBox
    Friend WithEvents BtnBrowse As Button
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents RTBStackTrace As RichTextBox
End Class
