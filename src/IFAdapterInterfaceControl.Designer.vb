<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IFAdapterInterfaceControl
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
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.AdapterStatusColorsSplitContainer = New System.Windows.Forms.SplitContainer()
        Me.IfAndReferenceSplitContainer = New System.Windows.Forms.SplitContainer()
        Me.IfStatusSplitContainer = New System.Windows.Forms.SplitContainer()
        Me.ReferenceTypeSplitContainer = New System.Windows.Forms.SplitContainer()
        Me.OutputSettingGroupBox = New System.Windows.Forms.GroupBox()
        Me.OutputSettingDomainUpDown = New System.Windows.Forms.DomainUpDown()
        Me.FrequencySelectGroupBox = New System.Windows.Forms.GroupBox()
        Me.FrequencySelectTrackbar = New System.Windows.Forms.TrackBar()
        Me.DeviceMonitorAndControlGroupBox = New System.Windows.Forms.GroupBox()
        Me.AdapterConfigurationMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SetAliasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UpdateFirmwareToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FirmwareVersionToolStripSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.FirmwareVersionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SettingsToolTip = New System.Windows.Forms.ToolTip(Me.components)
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
        CType(Me.IfAndReferenceSplitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.IfAndReferenceSplitContainer.Panel1.SuspendLayout()
        Me.IfAndReferenceSplitContainer.Panel2.SuspendLayout()
        Me.IfAndReferenceSplitContainer.SuspendLayout()
        CType(Me.IfStatusSplitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.IfStatusSplitContainer.SuspendLayout()
        CType(Me.ReferenceTypeSplitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ReferenceTypeSplitContainer.SuspendLayout()
        Me.OutputSettingGroupBox.SuspendLayout()
        Me.FrequencySelectGroupBox.SuspendLayout()
        CType(Me.FrequencySelectTrackbar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.DeviceMonitorAndControlGroupBox.SuspendLayout()
        Me.AdapterConfigurationMenuStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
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
        Me.SplitContainer1.Panel2.Controls.Add(Me.FrequencySelectGroupBox)
        Me.SplitContainer1.Size = New System.Drawing.Size(331, 139)
        Me.SplitContainer1.SplitterDistance = 94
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
        Me.SplitContainer2.Panel2.Controls.Add(Me.OutputSettingGroupBox)
        Me.SplitContainer2.Size = New System.Drawing.Size(331, 94)
        Me.SplitContainer2.SplitterDistance = 68
        Me.SplitContainer2.TabIndex = 0
        '
        'AdapterStatusColorsSplitContainer
        '
        Me.AdapterStatusColorsSplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AdapterStatusColorsSplitContainer.Location = New System.Drawing.Point(0, 0)
        Me.AdapterStatusColorsSplitContainer.Name = "AdapterStatusColorsSplitContainer"
        '
        'AdapterStatusColorsSplitContainer.Panel1
        '
        Me.AdapterStatusColorsSplitContainer.Panel1.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.AdapterStatusColorsSplitContainer.Panel1.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.AdapterStatusColorsSplitContainer.Panel1MinSize = 10
        '
        'AdapterStatusColorsSplitContainer.Panel2
        '
        Me.AdapterStatusColorsSplitContainer.Panel2.Controls.Add(Me.IfAndReferenceSplitContainer)
        Me.AdapterStatusColorsSplitContainer.Size = New System.Drawing.Size(68, 94)
        Me.AdapterStatusColorsSplitContainer.SplitterDistance = 24
        Me.AdapterStatusColorsSplitContainer.TabIndex = 0
        '
        'IfAndReferenceSplitContainer
        '
        Me.IfAndReferenceSplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.IfAndReferenceSplitContainer.IsSplitterFixed = True
        Me.IfAndReferenceSplitContainer.Location = New System.Drawing.Point(0, 0)
        Me.IfAndReferenceSplitContainer.Name = "IfAndReferenceSplitContainer"
        Me.IfAndReferenceSplitContainer.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'IfAndReferenceSplitContainer.Panel1
        '
        Me.IfAndReferenceSplitContainer.Panel1.Controls.Add(Me.IfStatusSplitContainer)
        Me.IfAndReferenceSplitContainer.Panel1.Tag = ""
        '
        'IfAndReferenceSplitContainer.Panel2
        '
        Me.IfAndReferenceSplitContainer.Panel2.Controls.Add(Me.ReferenceTypeSplitContainer)
        Me.IfAndReferenceSplitContainer.Size = New System.Drawing.Size(40, 94)
        Me.IfAndReferenceSplitContainer.SplitterDistance = 45
        Me.IfAndReferenceSplitContainer.TabIndex = 0
        '
        'IfStatusSplitContainer
        '
        Me.IfStatusSplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.IfStatusSplitContainer.IsSplitterFixed = True
        Me.IfStatusSplitContainer.Location = New System.Drawing.Point(0, 0)
        Me.IfStatusSplitContainer.Name = "IfStatusSplitContainer"
        '
        'IfStatusSplitContainer.Panel1
        '
        Me.IfStatusSplitContainer.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(75, Byte), Integer), CType(CType(82, Byte), Integer), CType(CType(76, Byte), Integer))
        Me.IfStatusSplitContainer.Panel1.Tag = "IF Status"
        Me.IfStatusSplitContainer.Panel1MinSize = 0
        '
        'IfStatusSplitContainer.Panel2
        '
        Me.IfStatusSplitContainer.Panel2.BackColor = System.Drawing.SystemColors.Control
        Me.IfStatusSplitContainer.Panel2MinSize = 0
        Me.IfStatusSplitContainer.Size = New System.Drawing.Size(40, 45)
        Me.IfStatusSplitContainer.SplitterDistance = 18
        Me.IfStatusSplitContainer.TabIndex = 0
        '
        'ReferenceTypeSplitContainer
        '
        Me.ReferenceTypeSplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ReferenceTypeSplitContainer.IsSplitterFixed = True
        Me.ReferenceTypeSplitContainer.Location = New System.Drawing.Point(0, 0)
        Me.ReferenceTypeSplitContainer.Name = "ReferenceTypeSplitContainer"
        '
        'ReferenceTypeSplitContainer.Panel1
        '
        Me.ReferenceTypeSplitContainer.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(37, Byte), Integer), CType(CType(82, Byte), Integer))
        Me.ReferenceTypeSplitContainer.Panel1.Tag = "10M"
        Me.ReferenceTypeSplitContainer.Panel1MinSize = 0
        '
        'ReferenceTypeSplitContainer.Panel2
        '
        Me.ReferenceTypeSplitContainer.Panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(23, Byte), Integer), CType(CType(2, Byte), Integer))
        Me.ReferenceTypeSplitContainer.Panel2MinSize = 0
        Me.ReferenceTypeSplitContainer.Size = New System.Drawing.Size(40, 45)
        Me.ReferenceTypeSplitContainer.SplitterDistance = 18
        Me.ReferenceTypeSplitContainer.TabIndex = 0
        '
        'OutputSettingGroupBox
        '
        Me.OutputSettingGroupBox.Controls.Add(Me.OutputSettingDomainUpDown)
        Me.OutputSettingGroupBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OutputSettingGroupBox.Location = New System.Drawing.Point(3, 3)
        Me.OutputSettingGroupBox.Name = "OutputSettingGroupBox"
        Me.OutputSettingGroupBox.Size = New System.Drawing.Size(105, 38)
        Me.OutputSettingGroupBox.TabIndex = 0
        Me.OutputSettingGroupBox.TabStop = False
        Me.OutputSettingGroupBox.Text = "IF Output:"
        '
        'OutputSettingDomainUpDown
        '
        Me.OutputSettingDomainUpDown.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OutputSettingDomainUpDown.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OutputSettingDomainUpDown.Items.Add("+8.00")
        Me.OutputSettingDomainUpDown.Items.Add("+7.75")
        Me.OutputSettingDomainUpDown.Items.Add("+7.50")
        Me.OutputSettingDomainUpDown.Items.Add("+7.25")
        Me.OutputSettingDomainUpDown.Items.Add("+7.00")
        Me.OutputSettingDomainUpDown.Items.Add("+6.75")
        Me.OutputSettingDomainUpDown.Items.Add("+6.50")
        Me.OutputSettingDomainUpDown.Items.Add("+6.25")
        Me.OutputSettingDomainUpDown.Items.Add("+6.00")
        Me.OutputSettingDomainUpDown.Items.Add("+5.75")
        Me.OutputSettingDomainUpDown.Items.Add("+5.50")
        Me.OutputSettingDomainUpDown.Items.Add("+5.25")
        Me.OutputSettingDomainUpDown.Items.Add("+5.00")
        Me.OutputSettingDomainUpDown.Items.Add("+4.75")
        Me.OutputSettingDomainUpDown.Items.Add("+4.50")
        Me.OutputSettingDomainUpDown.Items.Add("+4.25")
        Me.OutputSettingDomainUpDown.Items.Add("+4.00")
        Me.OutputSettingDomainUpDown.Items.Add("+3.75")
        Me.OutputSettingDomainUpDown.Items.Add("+3.50")
        Me.OutputSettingDomainUpDown.Items.Add("+3.25")
        Me.OutputSettingDomainUpDown.Items.Add("+3.00")
        Me.OutputSettingDomainUpDown.Items.Add("+2.75")
        Me.OutputSettingDomainUpDown.Items.Add("+2.50")
        Me.OutputSettingDomainUpDown.Items.Add("+2.25")
        Me.OutputSettingDomainUpDown.Items.Add("+2.00")
        Me.OutputSettingDomainUpDown.Items.Add("+1.75")
        Me.OutputSettingDomainUpDown.Items.Add("+1.50")
        Me.OutputSettingDomainUpDown.Items.Add("+1.25")
        Me.OutputSettingDomainUpDown.Items.Add("+1.00")
        Me.OutputSettingDomainUpDown.Items.Add("+0.75")
        Me.OutputSettingDomainUpDown.Items.Add("+0.50")
        Me.OutputSettingDomainUpDown.Items.Add("+0.25")
        Me.OutputSettingDomainUpDown.Items.Add("+0.00")
        Me.OutputSettingDomainUpDown.Items.Add("-0.25")
        Me.OutputSettingDomainUpDown.Items.Add("-0.50")
        Me.OutputSettingDomainUpDown.Items.Add("-0.75")
        Me.OutputSettingDomainUpDown.Items.Add("-1.00")
        Me.OutputSettingDomainUpDown.Items.Add("-1.25")
        Me.OutputSettingDomainUpDown.Items.Add("-1.50")
        Me.OutputSettingDomainUpDown.Items.Add("-1.75")
        Me.OutputSettingDomainUpDown.Items.Add("-2.00")
        Me.OutputSettingDomainUpDown.Items.Add("-2.25")
        Me.OutputSettingDomainUpDown.Items.Add("-2.50")
        Me.OutputSettingDomainUpDown.Items.Add("-2.75")
        Me.OutputSettingDomainUpDown.Items.Add("-3.00")
        Me.OutputSettingDomainUpDown.Items.Add("-3.25")
        Me.OutputSettingDomainUpDown.Items.Add("-3.50")
        Me.OutputSettingDomainUpDown.Items.Add("-3.75")
        Me.OutputSettingDomainUpDown.Items.Add("-4.00")
        Me.OutputSettingDomainUpDown.Items.Add("-4.25")
        Me.OutputSettingDomainUpDown.Items.Add("-4.50")
        Me.OutputSettingDomainUpDown.Items.Add("-4.75")
        Me.OutputSettingDomainUpDown.Items.Add("-5.00")
        Me.OutputSettingDomainUpDown.Items.Add("-5.25")
        Me.OutputSettingDomainUpDown.Items.Add("-5.50")
        Me.OutputSettingDomainUpDown.Items.Add("-5.75")
        Me.OutputSettingDomainUpDown.Items.Add("-6.00")
        Me.OutputSettingDomainUpDown.Items.Add("-6.25")
        Me.OutputSettingDomainUpDown.Items.Add("-6.50")
        Me.OutputSettingDomainUpDown.Items.Add("-6.75")
        Me.OutputSettingDomainUpDown.Items.Add("-7.00")
        Me.OutputSettingDomainUpDown.Items.Add("-7.25")
        Me.OutputSettingDomainUpDown.Items.Add("-7.50")
        Me.OutputSettingDomainUpDown.Items.Add("-7.75")
        Me.OutputSettingDomainUpDown.Items.Add("-8.00")
        Me.OutputSettingDomainUpDown.Items.Add("-8.25")
        Me.OutputSettingDomainUpDown.Items.Add("-8.50")
        Me.OutputSettingDomainUpDown.Items.Add("-8.75")
        Me.OutputSettingDomainUpDown.Items.Add("-9.00")
        Me.OutputSettingDomainUpDown.Items.Add("-9.25")
        Me.OutputSettingDomainUpDown.Items.Add("-9.50")
        Me.OutputSettingDomainUpDown.Items.Add("-9.75")
        Me.OutputSettingDomainUpDown.Items.Add("-10.00")
        Me.OutputSettingDomainUpDown.Items.Add("-10.25")
        Me.OutputSettingDomainUpDown.Items.Add("-10.50")
        Me.OutputSettingDomainUpDown.Items.Add("-10.75")
        Me.OutputSettingDomainUpDown.Items.Add("-11.00")
        Me.OutputSettingDomainUpDown.Items.Add("-11.25")
        Me.OutputSettingDomainUpDown.Items.Add("-11.50")
        Me.OutputSettingDomainUpDown.Items.Add("-11.75")
        Me.OutputSettingDomainUpDown.Items.Add("-12.00")
        Me.OutputSettingDomainUpDown.Items.Add("-12.25")
        Me.OutputSettingDomainUpDown.Items.Add("-12.50")
        Me.OutputSettingDomainUpDown.Items.Add("-12.75")
        Me.OutputSettingDomainUpDown.Items.Add("-13.00")
        Me.OutputSettingDomainUpDown.Items.Add("-13.25")
        Me.OutputSettingDomainUpDown.Items.Add("-13.50")
        Me.OutputSettingDomainUpDown.Items.Add("-13.75")
        Me.OutputSettingDomainUpDown.Items.Add("-14.00")
        Me.OutputSettingDomainUpDown.Items.Add("-14.25")
        Me.OutputSettingDomainUpDown.Items.Add("-14.50")
        Me.OutputSettingDomainUpDown.Items.Add("-14.75")
        Me.OutputSettingDomainUpDown.Items.Add("-15.00")
        Me.OutputSettingDomainUpDown.Items.Add("-15.25")
        Me.OutputSettingDomainUpDown.Items.Add("-15.50")
        Me.OutputSettingDomainUpDown.Items.Add("-15.75")
        Me.OutputSettingDomainUpDown.Items.Add("-16.00")
        Me.OutputSettingDomainUpDown.Items.Add("-16.25")
        Me.OutputSettingDomainUpDown.Items.Add("-16.50")
        Me.OutputSettingDomainUpDown.Items.Add("-16.75")
        Me.OutputSettingDomainUpDown.Items.Add("-17.00")
        Me.OutputSettingDomainUpDown.Items.Add("-17.25")
        Me.OutputSettingDomainUpDown.Items.Add("-17.50")
        Me.OutputSettingDomainUpDown.Items.Add("-17.75")
        Me.OutputSettingDomainUpDown.Items.Add("-18.00")
        Me.OutputSettingDomainUpDown.Items.Add("-18.25")
        Me.OutputSettingDomainUpDown.Items.Add("-18.50")
        Me.OutputSettingDomainUpDown.Items.Add("-18.75")
        Me.OutputSettingDomainUpDown.Items.Add("-19.00")
        Me.OutputSettingDomainUpDown.Items.Add("-19.25")
        Me.OutputSettingDomainUpDown.Items.Add("-19.50")
        Me.OutputSettingDomainUpDown.Items.Add("-19.75")
        Me.OutputSettingDomainUpDown.Items.Add("-20.00")
        Me.OutputSettingDomainUpDown.Items.Add("-20.25")
        Me.OutputSettingDomainUpDown.Items.Add("-20.50")
        Me.OutputSettingDomainUpDown.Items.Add("-20.75")
        Me.OutputSettingDomainUpDown.Items.Add("-21.00")
        Me.OutputSettingDomainUpDown.Items.Add("-21.25")
        Me.OutputSettingDomainUpDown.Items.Add("-21.50")
        Me.OutputSettingDomainUpDown.Items.Add("-21.75")
        Me.OutputSettingDomainUpDown.Items.Add("-22.00")
        Me.OutputSettingDomainUpDown.Items.Add("-22.25")
        Me.OutputSettingDomainUpDown.Items.Add("-22.50")
        Me.OutputSettingDomainUpDown.Items.Add("-22.75")
        Me.OutputSettingDomainUpDown.Items.Add("-23.00")
        Me.OutputSettingDomainUpDown.Items.Add("-23.25")
        Me.OutputSettingDomainUpDown.Items.Add("-23.50")
        Me.OutputSettingDomainUpDown.Items.Add("-23.75")
        Me.OutputSettingDomainUpDown.Location = New System.Drawing.Point(3, 16)
        Me.OutputSettingDomainUpDown.Name = "OutputSettingDomainUpDown"
        Me.OutputSettingDomainUpDown.Size = New System.Drawing.Size(99, 20)
        Me.OutputSettingDomainUpDown.TabIndex = 0
        Me.OutputSettingDomainUpDown.Text = "Output Setting"
        Me.OutputSettingDomainUpDown.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'FrequencySelectGroupBox
        '
        Me.FrequencySelectGroupBox.Controls.Add(Me.FrequencySelectTrackbar)
        Me.FrequencySelectGroupBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FrequencySelectGroupBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FrequencySelectGroupBox.Location = New System.Drawing.Point(0, 0)
        Me.FrequencySelectGroupBox.Name = "FrequencySelectGroupBox"
        Me.FrequencySelectGroupBox.Size = New System.Drawing.Size(331, 41)
        Me.FrequencySelectGroupBox.TabIndex = 0
        Me.FrequencySelectGroupBox.TabStop = False
        Me.FrequencySelectGroupBox.Text = "Frequency: 1000 MHz"
        '
        'FrequencySelectTrackbar
        '
        Me.FrequencySelectTrackbar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FrequencySelectTrackbar.LargeChange = 10
        Me.FrequencySelectTrackbar.Location = New System.Drawing.Point(3, 16)
        Me.FrequencySelectTrackbar.Maximum = 210
        Me.FrequencySelectTrackbar.Minimum = 90
        Me.FrequencySelectTrackbar.Name = "FrequencySelectTrackbar"
        Me.FrequencySelectTrackbar.Size = New System.Drawing.Size(325, 22)
        Me.FrequencySelectTrackbar.TabIndex = 0
        Me.FrequencySelectTrackbar.TickFrequency = 50
        Me.FrequencySelectTrackbar.TickStyle = System.Windows.Forms.TickStyle.None
        Me.FrequencySelectTrackbar.Value = 90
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
        Me.DeviceMonitorAndControlGroupBox.TabIndex = 0
        Me.DeviceMonitorAndControlGroupBox.TabStop = False
        '
        'AdapterConfigurationMenuStrip
        '
        Me.AdapterConfigurationMenuStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.AdapterConfigurationMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SetAliasToolStripMenuItem, Me.UpdateFirmwareToolStripMenuItem, Me.FirmwareVersionToolStripSeparator, Me.FirmwareVersionToolStripMenuItem})
        Me.AdapterConfigurationMenuStrip.Name = "AdapterConfigurationMenuStrip"
        Me.AdapterConfigurationMenuStrip.Size = New System.Drawing.Size(165, 76)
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
        'FirmwareVersionToolStripSeparator
        '
        Me.FirmwareVersionToolStripSeparator.Name = "FirmwareVersionToolStripSeparator"
        Me.FirmwareVersionToolStripSeparator.Size = New System.Drawing.Size(161, 6)
        '
        'FirmwareVersionToolStripMenuItem
        '
        Me.FirmwareVersionToolStripMenuItem.Enabled = False
        Me.FirmwareVersionToolStripMenuItem.Name = "FirmwareVersionToolStripMenuItem"
        Me.FirmwareVersionToolStripMenuItem.Size = New System.Drawing.Size(164, 22)
        Me.FirmwareVersionToolStripMenuItem.Text = "Firmware:"
        '
        'SettingsToolTip
        '
        Me.SettingsToolTip.AutomaticDelay = 1000
        Me.SettingsToolTip.AutoPopDelay = 5000
        Me.SettingsToolTip.InitialDelay = 500
        Me.SettingsToolTip.ReshowDelay = 200
        Me.SettingsToolTip.ShowAlways = True
        '
        'IFAdapterInterfaceControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.DeviceMonitorAndControlGroupBox)
        Me.Name = "IFAdapterInterfaceControl"
        Me.Size = New System.Drawing.Size(337, 158)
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
        Me.IfAndReferenceSplitContainer.Panel1.ResumeLayout(False)
        Me.IfAndReferenceSplitContainer.Panel2.ResumeLayout(False)
        CType(Me.IfAndReferenceSplitContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.IfAndReferenceSplitContainer.ResumeLayout(False)
        CType(Me.IfStatusSplitContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.IfStatusSplitContainer.ResumeLayout(False)
        CType(Me.ReferenceTypeSplitContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ReferenceTypeSplitContainer.ResumeLayout(False)
        Me.OutputSettingGroupBox.ResumeLayout(False)
        Me.FrequencySelectGroupBox.ResumeLayout(False)
        Me.FrequencySelectGroupBox.PerformLayout()
        CType(Me.FrequencySelectTrackbar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.DeviceMonitorAndControlGroupBox.ResumeLayout(False)
        Me.AdapterConfigurationMenuStrip.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents FrequencySelectGroupBox As GroupBox
    Friend WithEvents FrequencySelectTrackbar As TrackBar
    Friend WithEvents SplitContainer2 As SplitContainer
    Friend WithEvents IfAndReferenceSplitContainer As SplitContainer
    Friend WithEvents IfStatusSplitContainer As SplitContainer
    Friend WithEvents ReferenceTypeSplitContainer As SplitContainer
    Friend WithEvents AdapterStatusColorsSplitContainer As SplitContainer
    Friend WithEvents DeviceMonitorAndControlGroupBox As GroupBox
    Friend WithEvents OutputSettingGroupBox As GroupBox
    Friend WithEvents OutputSettingDomainUpDown As DomainUpDown
    Friend WithEvents AdapterConfigurationMenuStrip As ContextMenuStrip
    Friend WithEvents SetAliasToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents UpdateFirmwareToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FirmwareVersionToolStripSeparator As ToolStripSeparator
    Friend WithEvents FirmwareVersionToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SettingsToolTip As ToolTip
End Class
