<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RelayController26
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.SettingsToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.NaSelectGroupBox = New System.Windows.Forms.GroupBox()
        Me.SummaryLabel = New System.Windows.Forms.Label()
        Me.AdapterStatusColorsSplitContainer = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.UpdateFirmwareToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SetAliasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AdapterConfigurationMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.DeviceMonitorAndControlGroupBox = New System.Windows.Forms.GroupBox()
        Me.NaSelectGroupBox.SuspendLayout()
        CType(Me.AdapterStatusColorsSplitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.AdapterStatusColorsSplitContainer.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.AdapterConfigurationMenuStrip.SuspendLayout()
        Me.DeviceMonitorAndControlGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'SettingsToolTip
        '
        Me.SettingsToolTip.AutomaticDelay = 1000
        Me.SettingsToolTip.AutoPopDelay = 5000
        Me.SettingsToolTip.InitialDelay = 500
        Me.SettingsToolTip.ReshowDelay = 200
        Me.SettingsToolTip.ShowAlways = True
        '
        'NaSelectGroupBox
        '
        Me.NaSelectGroupBox.Controls.Add(Me.SummaryLabel)
        Me.NaSelectGroupBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.NaSelectGroupBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NaSelectGroupBox.Location = New System.Drawing.Point(0, 0)
        Me.NaSelectGroupBox.Name = "NaSelectGroupBox"
        Me.NaSelectGroupBox.Size = New System.Drawing.Size(331, 25)
        Me.NaSelectGroupBox.TabIndex = 0
        Me.NaSelectGroupBox.TabStop = False
        '
        'SummaryLabel
        '
        Me.SummaryLabel.AutoSize = True
        Me.SummaryLabel.ForeColor = System.Drawing.Color.DodgerBlue
        Me.SummaryLabel.Location = New System.Drawing.Point(4, 8)
        Me.SummaryLabel.Name = "SummaryLabel"
        Me.SummaryLabel.Size = New System.Drawing.Size(10, 13)
        Me.SummaryLabel.TabIndex = 0
        Me.SummaryLabel.Text = "-"
        '
        'AdapterStatusColorsSplitContainer
        '
        Me.AdapterStatusColorsSplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AdapterStatusColorsSplitContainer.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.AdapterStatusColorsSplitContainer.IsSplitterFixed = True
        Me.AdapterStatusColorsSplitContainer.Location = New System.Drawing.Point(0, 0)
        Me.AdapterStatusColorsSplitContainer.Name = "AdapterStatusColorsSplitContainer"
        '
        'AdapterStatusColorsSplitContainer.Panel1
        '
        Me.AdapterStatusColorsSplitContainer.Panel1.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.AdapterStatusColorsSplitContainer.Panel1.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.AdapterStatusColorsSplitContainer.Panel1MinSize = 15
        Me.AdapterStatusColorsSplitContainer.Size = New System.Drawing.Size(181, 110)
        Me.AdapterStatusColorsSplitContainer.SplitterDistance = 25
        Me.AdapterStatusColorsSplitContainer.TabIndex = 0
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.AdapterStatusColorsSplitContainer)
        Me.SplitContainer2.Size = New System.Drawing.Size(331, 110)
        Me.SplitContainer2.SplitterDistance = 181
        Me.SplitContainer2.TabIndex = 0
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.IsSplitterFixed = True
        Me.SplitContainer1.Location = New System.Drawing.Point(3, 16)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer2)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.NaSelectGroupBox)
        Me.SplitContainer1.Panel2MinSize = 20
        Me.SplitContainer1.Size = New System.Drawing.Size(331, 139)
        Me.SplitContainer1.SplitterDistance = 110
        Me.SplitContainer1.TabIndex = 0
        '
        'UpdateFirmwareToolStripMenuItem
        '
        Me.UpdateFirmwareToolStripMenuItem.Name = "UpdateFirmwareToolStripMenuItem"
        Me.UpdateFirmwareToolStripMenuItem.Size = New System.Drawing.Size(164, 22)
        Me.UpdateFirmwareToolStripMenuItem.Text = "Update Firmware"
        Me.UpdateFirmwareToolStripMenuItem.Visible = False
        '
        'SetAliasToolStripMenuItem
        '
        Me.SetAliasToolStripMenuItem.Name = "SetAliasToolStripMenuItem"
        Me.SetAliasToolStripMenuItem.Size = New System.Drawing.Size(164, 22)
        Me.SetAliasToolStripMenuItem.Text = "Set Alias"
        '
        'AdapterConfigurationMenuStrip
        '
        Me.AdapterConfigurationMenuStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.AdapterConfigurationMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SetAliasToolStripMenuItem, Me.UpdateFirmwareToolStripMenuItem})
        Me.AdapterConfigurationMenuStrip.Name = "AdapterConfigurationMenuStrip"
        Me.AdapterConfigurationMenuStrip.Size = New System.Drawing.Size(165, 48)
        Me.AdapterConfigurationMenuStrip.Text = "Configuration"
        '
        'DeviceMonitorAndControlGroupBox
        '
        Me.DeviceMonitorAndControlGroupBox.ContextMenuStrip = Me.AdapterConfigurationMenuStrip
        Me.DeviceMonitorAndControlGroupBox.Controls.Add(Me.SplitContainer1)
        Me.DeviceMonitorAndControlGroupBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DeviceMonitorAndControlGroupBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DeviceMonitorAndControlGroupBox.Location = New System.Drawing.Point(0, 0)
        Me.DeviceMonitorAndControlGroupBox.Name = "DeviceMonitorAndControlGroupBox"
        Me.DeviceMonitorAndControlGroupBox.Size = New System.Drawing.Size(337, 158)
        Me.DeviceMonitorAndControlGroupBox.TabIndex = 3
        Me.DeviceMonitorAndControlGroupBox.TabStop = False
        '
        'RelayController26
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.DeviceMonitorAndControlGroupBox)
        Me.Name = "RelayController26"
        Me.Size = New System.Drawing.Size(337, 158)
        Me.NaSelectGroupBox.ResumeLayout(False)
        Me.NaSelectGroupBox.PerformLayout()
        CType(Me.AdapterStatusColorsSplitContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.AdapterStatusColorsSplitContainer.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.AdapterConfigurationMenuStrip.ResumeLayout(False)
        Me.DeviceMonitorAndControlGroupBox.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents SettingsToolTip As ToolTip
    Friend WithEvents NaSelectGroupBox As GroupBox
    Friend WithEvents SummaryLabel As Label
    Friend WithEvents AdapterStatusColorsSplitContainer As SplitContainer
    Friend WithEvents SplitContainer2 As SplitContainer
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents UpdateFirmwareToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SetAliasToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AdapterConfigurationMenuStrip As ContextMenuStrip
    Friend WithEvents DeviceMonitorAndControlGroupBox As GroupBox
End Class
