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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.GPSData = New System.Windows.Forms.TextBox()
        Me.GPSStatus = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.EnableGPSToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EnableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GpsControl1 = New GPSControl.GPSControl()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GPSData
        '
        Me.GPSData.Dock = System.Windows.Forms.DockStyle.Top
        Me.GPSData.Location = New System.Drawing.Point(0, 24)
        Me.GPSData.Multiline = True
        Me.GPSData.Name = "GPSData"
        Me.GPSData.Size = New System.Drawing.Size(292, 195)
        Me.GPSData.TabIndex = 1
        '
        'GPSStatus
        '
        Me.GPSStatus.Location = New System.Drawing.Point(110, 226)
        Me.GPSStatus.Name = "GPSStatus"
        Me.GPSStatus.Size = New System.Drawing.Size(100, 20)
        Me.GPSStatus.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(42, 229)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(62, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "GPS Status"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EnableGPSToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(292, 24)
        Me.MenuStrip1.TabIndex = 4
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'EnableGPSToolStripMenuItem
        '
        Me.EnableGPSToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EnableToolStripMenuItem})
        Me.EnableGPSToolStripMenuItem.Name = "EnableGPSToolStripMenuItem"
        Me.EnableGPSToolStripMenuItem.Size = New System.Drawing.Size(38, 20)
        Me.EnableGPSToolStripMenuItem.Text = "GPS"
        '
        'EnableToolStripMenuItem
        '
        Me.EnableToolStripMenuItem.Name = "EnableToolStripMenuItem"
        Me.EnableToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.EnableToolStripMenuItem.Text = "Enable"
        '
        'GpsControl1
        '
        Me.GpsControl1.BackgroundImage = CType(resources.GetObject("GpsControl1.BackgroundImage"), System.Drawing.Image)
        Me.GpsControl1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.GpsControl1.BitRate = 4800
        Me.GpsControl1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.GpsControl1.Location = New System.Drawing.Point(12, 226)
        Me.GpsControl1.Name = "GpsControl1"
        Me.GpsControl1.Size = New System.Drawing.Size(33, 35)
        Me.GpsControl1.TabIndex = 0
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(48, 20)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 252)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GPSStatus)
        Me.Controls.Add(Me.GPSData)
        Me.Controls.Add(Me.GpsControl1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GPS Control Test"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GpsControl1 As GPSControl.GPSControl
    Friend WithEvents GPSData As System.Windows.Forms.TextBox
    Friend WithEvents GPSStatus As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents EnableGPSToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EnableToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
