<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
	Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Lamp_Val = New System.Windows.Forms.TextBox
        Me.Lamp_Bar = New System.Windows.Forms.HScrollBar
        Me.SpeedFrame = New System.Windows.Forms.GroupBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.LampNr = New System.Windows.Forms.NumericUpDown
        Me.Label1 = New System.Windows.Forms.Label
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SpeedFrame.SuspendLayout()
        CType(Me.LampNr, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Lamp_Val
        '
        Me.Lamp_Val.AcceptsReturn = True
        Me.Lamp_Val.BackColor = System.Drawing.SystemColors.Window
        Me.Lamp_Val.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.Lamp_Val.Enabled = False
        Me.Lamp_Val.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Lamp_Val.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Lamp_Val.Location = New System.Drawing.Point(521, 80)
        Me.Lamp_Val.MaxLength = 0
        Me.Lamp_Val.Name = "Lamp_Val"
        Me.Lamp_Val.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Lamp_Val.Size = New System.Drawing.Size(34, 20)
        Me.Lamp_Val.TabIndex = 50
        Me.Lamp_Val.Text = "0"
        Me.Lamp_Val.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Lamp_Bar
        '
        Me.Lamp_Bar.Cursor = System.Windows.Forms.Cursors.Default
        Me.Lamp_Bar.Location = New System.Drawing.Point(122, 79)
        Me.Lamp_Bar.Maximum = 264
        Me.Lamp_Bar.Name = "Lamp_Bar"
        Me.Lamp_Bar.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Lamp_Bar.Size = New System.Drawing.Size(385, 21)
        Me.Lamp_Bar.TabIndex = 51
        Me.Lamp_Bar.TabStop = True
        '
        'SpeedFrame
        '
        Me.SpeedFrame.Controls.Add(Me.Label2)
        Me.SpeedFrame.Controls.Add(Me.LampNr)
        Me.SpeedFrame.Controls.Add(Me.Label1)
        Me.SpeedFrame.Controls.Add(Me.Lamp_Val)
        Me.SpeedFrame.Controls.Add(Me.Lamp_Bar)
        Me.SpeedFrame.Location = New System.Drawing.Point(30, 12)
        Me.SpeedFrame.Name = "SpeedFrame"
        Me.SpeedFrame.Size = New System.Drawing.Size(574, 163)
        Me.SpeedFrame.TabIndex = 56
        Me.SpeedFrame.TabStop = False
        Me.SpeedFrame.Text = "Lamp Dimming Control"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Label2.Location = New System.Drawing.Point(240, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(154, 16)
        Me.Label2.TabIndex = 65
        Me.Label2.Text = "Dimmer Level (0-255)"
        '
        'LampNr
        '
        Me.LampNr.Cursor = System.Windows.Forms.Cursors.Default
        Me.LampNr.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LampNr.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LampNr.Location = New System.Drawing.Point(30, 80)
        Me.LampNr.Maximum = New Decimal(New Integer() {512, 0, 0, 0})
        Me.LampNr.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.LampNr.Name = "LampNr"
        Me.LampNr.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LampNr.Size = New System.Drawing.Size(60, 20)
        Me.LampNr.TabIndex = 58
        Me.LampNr.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.LampNr.UpDownAlign = System.Windows.Forms.LeftRightAlignment.Left
        Me.LampNr.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(6, 48)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(117, 16)
        Me.Label1.TabIndex = 64
        Me.Label1.Text = "Lamp Nr (1-512)"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStripStatusLabel1.ForeColor = System.Drawing.Color.Red
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(184, 17)
        Me.ToolStripStatusLabel1.Text = "DMX512 demoboard not found !"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 226)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(636, 22)
        Me.StatusStrip1.TabIndex = 57
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 200
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(636, 248)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.SpeedFrame)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "LPC2141 -  DMX512 demo"
        Me.SpeedFrame.ResumeLayout(False)
        Me.SpeedFrame.PerformLayout()
        CType(Me.LampNr, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents Lamp_Val As System.Windows.Forms.TextBox
    Public WithEvents Lamp_Bar As System.Windows.Forms.HScrollBar
    Friend WithEvents SpeedFrame As System.Windows.Forms.GroupBox
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LampNr As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label

End Class
