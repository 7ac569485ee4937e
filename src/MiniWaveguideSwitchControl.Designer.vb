<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MiniWaveguideSwitchControl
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
        Me.DeviceMonitorAndControlGroupBox = New System.Windows.Forms.GroupBox()
        Me.AdapterConfigurationMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SetAliasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UpdateFirmwareToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.AdapterStatusColorsSplitContainer = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer()
        Me.WaveguideSwitchPositionSplitContainer = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer4 = New System.Windows.Forms.SplitContainer()
        Me.Position1Button = New System.Windows.Forms.Button()
        Me.Position2Button = New System.Windows.Forms.Button()
        Me.UtilityGroupBox = New System.Windows.Forms.GroupBox()
        Me.DriveVoltageValue = New System.Windows.Forms.Label()
        Me.DriveVoltageLabel = New System.Windows.Forms.Label()
        Me.SwitchIntervalValue = New System.Windows.Forms.Label()
        Me.SwitchIntervalLabel = New System.Windows.Forms.Label()
        Me.AutoSwitchControlEnableCheckBox = New System.Windows.Forms.CheckBox()
        Me.NaSelectGroupBox = New System.Windows.Forms.GroupBox()
        Me.SettingsToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SummaryLabel = New System.Windows.Forms.Label()
        Me.DeviceMonitorAndControlGroupBox.SuspendLayout()
        Me.AdapterConfigurationMenuStrip.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.AdapterStatusColorsSplitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.AdapterStatusColorsSplitContainer.Panel2.SuspendLayout()
        Me.AdapterStatusColorsSplitContainer.SuspendLayout()
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        CType(Me.WaveguideSwitchPositionSplitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WaveguideSwitchPositionSplitContainer.SuspendLayout()
        CType(Me.SplitContainer4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer4.Panel1.SuspendLayout()
        Me.SplitContainer4.Panel2.SuspendLayout()
        Me.SplitContainer4.SuspendLayout()
        Me.UtilityGroupBox.SuspendLayout()
        Me.NaSelectGroupBox.SuspendLayout()
        Me.SuspendLayout()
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
        Me.DeviceMonitorAndControlGroupBox.TabIndex = 1
        Me.DeviceMonitorAndControlGroupBox.TabStop = False
        '
        'AdapterConfigurationMenuStrip
        '
        Me.AdapterConfigurationMenuStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.AdapterConfigurationMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SetAliasToolStripMenuItem, Me.UpdateFirmwareToolStripMenuItem})
        Me.AdapterConfigurationMenuStrip.Name = "AdapterConfigurationMenuStrip"
        Me.AdapterConfigurationMenuStrip.Size = New System.Drawing.Size(165, 48)
        Me.AdapterConfigurationMenuStrip.Text = "Configuration"
        '
        'SetAliasToolStripMenuItem
        '
        Me.SetAliasToolStripMenuItem.Name = "SetAliasToolStripMenuItem"
        Me.SetAliasToolStripMenuItem.Size = New System.Drawing.Size(164, 22)
        Me.SetAliasToolStripMenuItem.Text = "Set Alias"
        '
        'UpdateFirmwareToolStripMenuItem
        '
        Me.UpdateFirmwareToolStripMenuItem.Name = "UpdateFirmwareToolStripMenuItem"
        Me.UpdateFirmwareToolStripMenuItem.Size = New System.Drawing.Size(164, 22)
        Me.UpdateFirmwareToolStripMenuItem.Text = "Update Firmware"
        Me.UpdateFirmwareToolStripMenuItem.Visible = False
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
        Me.SplitContainer1.SplitterDistance = 95
        Me.SplitContainer1.TabIndex = 0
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
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.UtilityGroupBox)
        Me.SplitContainer2.Size = New System.Drawing.Size(331, 95)
        Me.SplitContainer2.SplitterDistance = 148
        Me.SplitContainer2.TabIndex = 0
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
        '
        'AdapterStatusColorsSplitContainer.Panel2
        '
        Me.AdapterStatusColorsSplitContainer.Panel2.Controls.Add(Me.SplitContainer3)
        Me.AdapterStatusColorsSplitContainer.Size = New System.Drawing.Size(148, 95)
        Me.AdapterStatusColorsSplitContainer.SplitterDistance = 20
        Me.AdapterStatusColorsSplitContainer.TabIndex = 0
        '
        'SplitContainer3
        '
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer3.Name = "SplitContainer3"
        Me.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.WaveguideSwitchPositionSplitContainer)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.SplitContainer4)
        Me.SplitContainer3.Size = New System.Drawing.Size(124, 95)
        Me.SplitContainer3.SplitterDistance = 53
        Me.SplitContainer3.TabIndex = 0
        '
        'WaveguideSwitchPositionSplitContainer
        '
        Me.WaveguideSwitchPositionSplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WaveguideSwitchPositionSplitContainer.IsSplitterFixed = True
        Me.WaveguideSwitchPositionSplitContainer.Location = New System.Drawing.Point(0, 0)
        Me.WaveguideSwitchPositionSplitContainer.Name = "WaveguideSwitchPositionSplitContainer"
        '
        'WaveguideSwitchPositionSplitContainer.Panel1
        '
        Me.WaveguideSwitchPositionSplitContainer.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(75, Byte), Integer), CType(CType(82, Byte), Integer), CType(CType(76, Byte), Integer))
        Me.WaveguideSwitchPositionSplitContainer.Panel1.Tag = ""
        '
        'WaveguideSwitchPositionSplitContainer.Panel2
        '
        Me.WaveguideSwitchPositionSplitContainer.Panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(37, Byte), Integer), CType(CType(82, Byte), Integer))
        Me.WaveguideSwitchPositionSplitContainer.Size = New System.Drawing.Size(124, 53)
        Me.WaveguideSwitchPositionSplitContainer.SplitterDistance = 60
        Me.WaveguideSwitchPositionSplitContainer.TabIndex = 0
        '
        'SplitContainer4
        '
        Me.SplitContainer4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer4.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer4.Name = "SplitContainer4"
        '
        'SplitContainer4.Panel1
        '
        Me.SplitContainer4.Panel1.Controls.Add(Me.Position1Button)
        '
        'SplitContainer4.Panel2
        '
        Me.SplitContainer4.Panel2.Controls.Add(Me.Position2Button)
        Me.SplitContainer4.Size = New System.Drawing.Size(124, 38)
        Me.SplitContainer4.SplitterDistance = 60
        Me.SplitContainer4.TabIndex = 0
        '
        'Position1Button
        '
        Me.Position1Button.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Position1Button.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Position1Button.Location = New System.Drawing.Point(0, 0)
        Me.Position1Button.Name = "Position1Button"
        Me.Position1Button.Size = New System.Drawing.Size(60, 38)
        Me.Position1Button.TabIndex = 0
        Me.Position1Button.Tag = "0"
        Me.Position1Button.Text = "Position 1"
        Me.Position1Button.UseVisualStyleBackColor = True
        '
        'Position2Button
        '
        Me.Position2Button.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Position2Button.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Position2Button.Location = New System.Drawing.Point(0, 0)
        Me.Position2Button.Name = "Position2Button"
        Me.Position2Button.Size = New System.Drawing.Size(60, 38)
        Me.Position2Button.TabIndex = 0
        Me.Position2Button.Tag = "1"
        Me.Position2Button.Text = "Position 2"
        Me.Position2Button.UseVisualStyleBackColor = True
        '
        'UtilityGroupBox
        '
        Me.UtilityGroupBox.Controls.Add(Me.DriveVoltageValue)
        Me.UtilityGroupBox.Controls.Add(Me.DriveVoltageLabel)
        Me.UtilityGroupBox.Controls.Add(Me.SwitchIntervalValue)
        Me.UtilityGroupBox.Controls.Add(Me.SwitchIntervalLabel)
        Me.UtilityGroupBox.Controls.Add(Me.AutoSwitchControlEnableCheckBox)
        Me.UtilityGroupBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UtilityGroupBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UtilityGroupBox.Location = New System.Drawing.Point(0, 0)
        Me.UtilityGroupBox.Name = "UtilityGroupBox"
        Me.UtilityGroupBox.Size = New System.Drawing.Size(179, 95)
        Me.UtilityGroupBox.TabIndex = 0
        Me.UtilityGroupBox.TabStop = False
        Me.UtilityGroupBox.Text = "Auto Switch: Disabled"
        '
        'DriveVoltageValue
        '
        Me.DriveVoltageValue.AutoSize = True
        Me.DriveVoltageValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DriveVoltageValue.ForeColor = System.Drawing.Color.DodgerBlue
        Me.DriveVoltageValue.Location = New System.Drawing.Point(90, 70)
        Me.DriveVoltageValue.Name = "DriveVoltageValue"
        Me.DriveVoltageValue.Size = New System.Drawing.Size(10, 13)
        Me.DriveVoltageValue.TabIndex = 4
        Me.DriveVoltageValue.Text = "-"
        '
        'DriveVoltageLabel
        '
        Me.DriveVoltageLabel.AutoSize = True
        Me.DriveVoltageLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DriveVoltageLabel.Location = New System.Drawing.Point(5, 70)
        Me.DriveVoltageLabel.Name = "DriveVoltageLabel"
        Me.DriveVoltageLabel.Size = New System.Drawing.Size(71, 13)
        Me.DriveVoltageLabel.TabIndex = 3
        Me.DriveVoltageLabel.Text = "Drive Voltage"
        '
        'SwitchIntervalValue
        '
        Me.SwitchIntervalValue.AutoSize = True
        Me.SwitchIntervalValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SwitchIntervalValue.ForeColor = System.Drawing.Color.DodgerBlue
        Me.SwitchIntervalValue.Location = New System.Drawing.Point(90, 45)
        Me.SwitchIntervalValue.Name = "SwitchIntervalValue"
        Me.SwitchIntervalValue.Size = New System.Drawing.Size(10, 13)
        Me.SwitchIntervalValue.TabIndex = 2
        Me.SwitchIntervalValue.Text = "-"
        '
        'SwitchIntervalLabel
        '
        Me.SwitchIntervalLabel.AutoSize = True
        Me.SwitchIntervalLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SwitchIntervalLabel.Location = New System.Drawing.Point(5, 45)
        Me.SwitchIntervalLabel.Name = "SwitchIntervalLabel"
        Me.SwitchIntervalLabel.Size = New System.Drawing.Size(77, 13)
        Me.SwitchIntervalLabel.TabIndex = 1
        Me.SwitchIntervalLabel.Text = "Switch Interval"
        '
        'AutoSwitchControlEnableCheckBox
        '
        Me.AutoSwitchControlEnableCheckBox.AutoSize = True
        Me.AutoSwitchControlEnableCheckBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AutoSwitchControlEnableCheckBox.Location = New System.Drawing.Point(5, 20)
        Me.AutoSwitchControlEnableCheckBox.Name = "AutoSwitchControlEnableCheckBox"
        Me.AutoSwitchControlEnableCheckBox.Size = New System.Drawing.Size(59, 17)
        Me.AutoSwitchControlEnableCheckBox.TabIndex = 0
        Me.AutoSwitchControlEnableCheckBox.Text = "Enable"
        Me.AutoSwitchControlEnableCheckBox.UseVisualStyleBackColor = True
        '
        'NaSelectGroupBox
        '
        Me.NaSelectGroupBox.Controls.Add(Me.SummaryLabel)
        Me.NaSelectGroupBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.NaSelectGroupBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NaSelectGroupBox.Location = New System.Drawing.Point(0, 0)
        Me.NaSelectGroupBox.Name = "NaSelectGroupBox"
        Me.NaSelectGroupBox.Size = New System.Drawing.Size(331, 40)
        Me.NaSelectGroupBox.TabIndex = 0
        Me.NaSelectGroupBox.TabStop = False
        '
        'SettingsToolTip
        '
        Me.SettingsToolTip.AutomaticDelay = 1000
        Me.SettingsToolTip.AutoPopDelay = 5000
        Me.SettingsToolTip.InitialDelay = 500
        Me.SettingsToolTip.ReshowDelay = 200
        Me.SettingsToolTip.ShowAlways = True
        '
        'SummaryLabel
        '
        Me.SummaryLabel.AutoSize = True
        Me.SummaryLabel.ForeColor = System.Drawing.Color.DodgerBlue
        Me.SummaryLabel.Location = New System.Drawing.Point(5, 15)
        Me.SummaryLabel.Name = "SummaryLabel"
        Me.SummaryLabel.Size = New System.Drawing.Size(10, 13)
        Me.SummaryLabel.TabIndex = 0
        Me.SummaryLabel.Text = "-"
        '
        'MiniWaveguideSwitchControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.DeviceMonitorAndControlGroupBox)
        Me.Name = "MiniWaveguideSwitchControl"
        Me.Size = New System.Drawing.Size(337, 158)
        Me.DeviceMonitorAndControlGroupBox.ResumeLayout(False)
        Me.AdapterConfigurationMenuStrip.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.AdapterStatusColorsSplitContainer.Panel2.ResumeLayout(False)
        CType(Me.AdapterStatusColorsSplitContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.AdapterStatusColorsSplitContainer.ResumeLayout(False)
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer3.ResumeLayout(False)
        CType(Me.WaveguideSwitchPositionSplitContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WaveguideSwitchPositionSplitContainer.ResumeLayout(False)
        Me.SplitContainer4.Panel1.ResumeLayout(False)
        Me.SplitContainer4.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer4.ResumeLayout(False)
        Me.UtilityGroupBox.ResumeLayout(False)
        Me.UtilityGroupBox.PerformLayout()
        Me.NaSelectGroupBox.ResumeLayout(False)
        Me.NaSelectGroupBox.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents DeviceMonitorAndControlGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents AdapterStatusColorsSplitContainer As System.Windows.Forms.SplitContainer
    Friend WithEvents WaveguideSwitchPositionSplitContainer As System.Windows.Forms.SplitContainer
    Friend WithEvents NaSelectGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents AdapterConfigurationMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents SetAliasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UpdateFirmwareToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SettingsToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents SplitContainer3 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer4 As System.Windows.Forms.SplitContainer
    Friend WithEvents Position1Button As System.Windows.Forms.Button
    Friend WithEvents Position2Button As System.Windows.Forms.Button
    Friend WithEvents UtilityGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents AutoSwitchControlEnableCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents SwitchIntervalLabel As System.Windows.Forms.Label
    Friend WithEvents SwitchIntervalValue As System.Windows.Forms.Label
    Friend WithEvents DriveVoltageValue As System.Windows.Forms.Label
    Friend WithEvents DriveVoltageLabel As System.Windows.Forms.Label
    Friend WithEvents SummaryLabel As Label
End Class
