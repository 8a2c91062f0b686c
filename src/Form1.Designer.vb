<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.myStatusi = New System.Windows.Forms.ToolStripStatusLabel()
        Me.BOpen = New System.Windows.Forms.Button()
        Me.BUpgrade = New System.Windows.Forms.Button()
        Me.FindUSB_DFU = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ProgressBar1
        '
        Me.ProgressBar1.ForeColor = System.Drawing.Color.LimeGreen
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 119)
        Me.ProgressBar1.MarqueeAnimationSpeed = 0
        Me.ProgressBar1.Maximum = 32
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(616, 23)
        Me.ProgressBar1.Step = 1
        Me.ProgressBar1.TabIndex = 23
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.myStatusi})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 161)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(643, 30)
        Me.StatusStrip1.TabIndex = 26
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'myStatusi
        '
        Me.myStatusi.AutoSize = False
        Me.myStatusi.Font = New System.Drawing.Font("Segoe UI Semibold", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.myStatusi.Name = "myStatusi"
        Me.myStatusi.Size = New System.Drawing.Size(590, 25)
        '
        'BOpen
        '
        Me.BOpen.Location = New System.Drawing.Point(139, 76)
        Me.BOpen.Name = "BOpen"
        Me.BOpen.Size = New System.Drawing.Size(156, 23)
        Me.BOpen.TabIndex = 27
        Me.BOpen.Text = "Open File"
        Me.BOpen.UseVisualStyleBackColor = True
        '
        'BUpgrade
        '
        Me.BUpgrade.Enabled = False
        Me.BUpgrade.Location = New System.Drawing.Point(360, 76)
        Me.BUpgrade.Name = "BUpgrade"
        Me.BUpgrade.Size = New System.Drawing.Size(156, 23)
        Me.BUpgrade.TabIndex = 28
        Me.BUpgrade.Text = "Upgrade"
        Me.BUpgrade.UseVisualStyleBackColor = True
        '
        'FindUSB_DFU
        '
        Me.FindUSB_DFU.Enabled = True
        Me.FindUSB_DFU.Interval = 500
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(27, 36)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(87, 16)
        Me.Label1.TabIndex = 30
        Me.Label1.Text = "Device found"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(139, 36)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(2, 18)
        Me.Label2.TabIndex = 31
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(643, 191)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.BUpgrade)
        Me.Controls.Add(Me.BOpen)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GARRETRA Firmware Upgrade"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents myStatusi As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents BOpen As System.Windows.Forms.Button
    Friend WithEvents BUpgrade As System.Windows.Forms.Button
    Friend WithEvents FindUSB_DFU As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label2 As System.Windows.Forms.Label

End Class
