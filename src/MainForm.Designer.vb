<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.MainFormMenuStrip = New System.Windows.Forms.MenuStrip()
        Me.SearchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MainFormStatusStrip = New System.Windows.Forms.StatusStrip()
        Me.SerialDownloadProgressBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.SerialDownloadLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.MainControlPanel = New System.Windows.Forms.Panel()
        Me.MainFormMenuStrip.SuspendLayout()
        Me.MainFormStatusStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainFormMenuStrip
        '
        Me.MainFormMenuStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MainFormMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SearchToolStripMenuItem})
        Me.MainFormMenuStrip.Location = New System.Drawing.Point(0, 0)
        Me.MainFormMenuStrip.Name = "MainFormMenuStrip"
        Me.MainFormMenuStrip.Padding = New System.Windows.Forms.Padding(4, 2, 0, 2)
        Me.MainFormMenuStrip.Size = New System.Drawing.Size(402, 24)
        Me.MainFormMenuStrip.TabIndex = 0
        Me.MainFormMenuStrip.Text = "MenuStrip1"
        '
        'SearchToolStripMenuItem
        '
        Me.SearchToolStripMenuItem.Name = "SearchToolStripMenuItem"
        Me.SearchToolStripMenuItem.Size = New System.Drawing.Size(54, 20)
        Me.SearchToolStripMenuItem.Text = "Search"
        Me.SearchToolStripMenuItem.Visible = False
        '
        'MainFormStatusStrip
        '
        Me.MainFormStatusStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MainFormStatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SerialDownloadProgressBar, Me.SerialDownloadLabel})
        Me.MainFormStatusStrip.Location = New System.Drawing.Point(0, 203)
        Me.MainFormStatusStrip.Name = "MainFormStatusStrip"
        Me.MainFormStatusStrip.Size = New System.Drawing.Size(402, 22)
        Me.MainFormStatusStrip.TabIndex = 1
        Me.MainFormStatusStrip.Text = "StatusStrip1"
        '
        'SerialDownloadProgressBar
        '
        Me.SerialDownloadProgressBar.Name = "SerialDownloadProgressBar"
        Me.SerialDownloadProgressBar.Size = New System.Drawing.Size(100, 16)
        Me.SerialDownloadProgressBar.Step = 1
        Me.SerialDownloadProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.SerialDownloadProgressBar.Visible = False
        '
        'SerialDownloadLabel
        '
        Me.SerialDownloadLabel.AutoSize = False
        Me.SerialDownloadLabel.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.SerialDownloadLabel.BorderStyle = System.Windows.Forms.Border3DStyle.Sunken
        Me.SerialDownloadLabel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.SerialDownloadLabel.Name = "SerialDownloadLabel"
        Me.SerialDownloadLabel.Size = New System.Drawing.Size(148, 17)
        Me.SerialDownloadLabel.Text = "Serial Download:"
        Me.SerialDownloadLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.SerialDownloadLabel.Visible = False
        '
        'MainControlPanel
        '
        Me.MainControlPanel.AutoScroll = True
        Me.MainControlPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainControlPanel.Location = New System.Drawing.Point(0, 24)
        Me.MainControlPanel.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.MainControlPanel.Name = "MainControlPanel"
        Me.MainControlPanel.Size = New System.Drawing.Size(402, 179)
        Me.MainControlPanel.TabIndex = 2
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(402, 225)
        Me.Controls.Add(Me.MainControlPanel)
        Me.Controls.Add(Me.MainFormStatusStrip)
        Me.Controls.Add(Me.MainFormMenuStrip)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MainFormMenuStrip
        Me.MaximizeBox = False
        Me.Name = "MainForm"
        Me.Text = "SelveniaCircuits"
        Me.MainFormMenuStrip.ResumeLayout(False)
        Me.MainFormMenuStrip.PerformLayout()
        Me.MainFormStatusStrip.ResumeLayout(False)
        Me.MainFormStatusStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents MainFormMenuStrip As MenuStrip
    Friend WithEvents MainFormStatusStrip As StatusStrip
    Friend WithEvents MainControlPanel As Panel
    Friend WithEvents SearchToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SerialDownloadProgressBar As ToolStripProgressBar
    Friend WithEvents SerialDownloadLabel As ToolStripStatusLabel
End Class
