<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MissionCommInterfaceSelectControl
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
        Me.SplitContainer5 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer()
        Me.CommunicationInterfaceSelectedSplitContainer = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer4 = New System.Windows.Forms.SplitContainer()
        Me.SerialInterfaceSelectButton = New System.Windows.Forms.Button()
        Me.EthernetInterfaceSelectButton = New System.Windows.Forms.Button()
        Me.DisconnectButton = New System.Windows.Forms.Button()
        Me.NaSelectGroupBox = New System.Windows.Forms.GroupBox()
        Me.SummaryLabel = New System.Windows.Forms.Label()
        Me.SettingsToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.DeviceMonitorAndControlGroupBox.SuspendLayout()
        Me.AdapterConfigurationMenuStrip.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.AdapterStatusColorsSplitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.AdapterStatusColorsSplitContainer.Panel2.SuspendLayout()
        Me.AdapterStatusColorsSplitContainer.SuspendLayout()
        CType(Me.SplitContainer5, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer5.Panel1.SuspendLayout()
        Me.SplitContainer5.Panel2.SuspendLayout()
        Me.SplitContainer5.SuspendLayout()
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        CType(Me.CommunicationInterfaceSelectedSplitContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.CommunicationInterfaceSelectedSplitContainer.SuspendLayout()
        CType(Me.SplitContainer4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer4.Panel1.SuspendLayout()
        Me.SplitContainer4.Panel2.SuspendLayout()
        Me.SplitContainer4.SuspendLayout()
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
        Me.DeviceMonitorAndControlGroupBox.Margin = New System.Windows.Forms.Padding(4)
        Me.DeviceMonitorAndControlGroupBox.Name = "DeviceMonitorAndControlGroupBox"
        Me.DeviceMonitorAndControlGroupBox.Padding = New System.Windows.Forms.Padding(4)
        Me.DeviceMonitorAndControlGroupBox.Size = New System.Drawing.Size(449, 194)
        Me.DeviceMonitorAndControlGroupBox.TabIndex = 2
        Me.DeviceMonitorAndControlGroupBox.TabStop = False
        '
        'AdapterConfigurationMenuStrip
        '
        Me.AdapterConfigurationMenuStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.AdapterConfigurationMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SetAliasToolStripMenuItem, Me.UpdateFirmwareToolStripMenuItem})
        Me.AdapterConfigurationMenuStrip.Name = "AdapterConfigurationMenuStrip"
        Me.AdapterConfigurationMenuStrip.Size = New System.Drawing.Size(193, 52)
        Me.AdapterConfigurationMenuStrip.Text = "Configuration"
        '
        'SetAliasToolStripMenuItem
        '
        Me.SetAliasToolStripMenuItem.Name = "SetAliasToolStripMenuItem"
        Me.SetAliasToolStripMenuItem.Size = New System.Drawing.Size(192, 24)
        Me.SetAliasToolStripMenuItem.Text = "Set Alias"
        '
        'UpdateFirmwareToolStripMenuItem
        '
        Me.UpdateFirmwareToolStripMenuItem.Name = "UpdateFirmwareToolStripMenuItem"
        Me.UpdateFirmwareToolStripMenuItem.Size = New System.Drawing.Size(192, 24)
        Me.UpdateFirmwareToolStripMenuItem.Text = "Update Firmware"
        Me.UpdateFirmwareToolStripMenuItem.Visible = False
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.IsSplitterFixed = True
        Me.SplitContainer1.Location = New System.Drawing.Point(4, 20)
        Me.SplitContainer1.Margin = New System.Windows.Forms.Padding(4)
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
        Me.SplitContainer1.Size = New System.Drawing.Size(441, 170)
        Me.SplitContainer1.SplitterDistance = 135
        Me.SplitContainer1.SplitterWidth = 5
        Me.SplitContainer1.TabIndex = 0
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Margin = New System.Windows.Forms.Padding(4)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.AdapterStatusColorsSplitContainer)
        Me.SplitContainer2.Size = New System.Drawing.Size(441, 135)
        Me.SplitContainer2.SplitterDistance = 181
        Me.SplitContainer2.SplitterWidth = 5
        Me.SplitContainer2.TabIndex = 0
        '
        'AdapterStatusColorsSplitContainer
        '
        Me.AdapterStatusColorsSplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AdapterStatusColorsSplitContainer.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.AdapterStatusColorsSplitContainer.IsSplitterFixed = True
        Me.AdapterStatusColorsSplitContainer.Location = New System.Drawing.Point(0, 0)
        Me.AdapterStatusColorsSplitContainer.Margin = New System.Windows.Forms.Padding(4)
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
        Me.AdapterStatusColorsSplitContainer.Panel2.Controls.Add(Me.SplitContainer5)
        Me.AdapterStatusColorsSplitContainer.Size = New System.Drawing.Size(181, 135)
        Me.AdapterStatusColorsSplitContainer.SplitterDistance = 25
        Me.AdapterStatusColorsSplitContainer.SplitterWidth = 5
        Me.AdapterStatusColorsSplitContainer.TabIndex = 0
        '
        'SplitContainer5
        '
        Me.SplitContainer5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer5.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer5.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer5.Name = "SplitContainer5"
        Me.SplitContainer5.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer5.Panel1
        '
        Me.SplitContainer5.Panel1.Controls.Add(Me.SplitContainer3)
        '
        'SplitContainer5.Panel2
        '
        Me.SplitContainer5.Panel2.Controls.Add(Me.DisconnectButton)
        Me.SplitContainer5.Size = New System.Drawing.Size(151, 135)
        Me.SplitContainer5.SplitterDistance = 106
        Me.SplitContainer5.TabIndex = 0
        '
        'SplitContainer3
        '
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer3.Margin = New System.Windows.Forms.Padding(4)
        Me.SplitContainer3.Name = "SplitContainer3"
        Me.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.CommunicationInterfaceSelectedSplitContainer)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.SplitContainer4)
        Me.SplitContainer3.Size = New System.Drawing.Size(151, 106)
        Me.SplitContainer3.SplitterDistance = 72
        Me.SplitContainer3.SplitterWidth = 5
        Me.SplitContainer3.TabIndex = 0
        '
        'CommunicationInterfaceSelectedSplitContainer
        '
        Me.CommunicationInterfaceSelectedSplitContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CommunicationInterfaceSelectedSplitContainer.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.CommunicationInterfaceSelectedSplitContainer.IsSplitterFixed = True
        Me.CommunicationInterfaceSelectedSplitContainer.Location = New System.Drawing.Point(0, 0)
        Me.CommunicationInterfaceSelectedSplitContainer.Margin = New System.Windows.Forms.Padding(4)
        Me.CommunicationInterfaceSelectedSplitContainer.Name = "CommunicationInterfaceSelectedSplitContainer"
        '
        'CommunicationInterfaceSelectedSplitContainer.Panel1
        '
        Me.CommunicationInterfaceSelectedSplitContainer.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(75, Byte), Integer), CType(CType(82, Byte), Integer), CType(CType(76, Byte), Integer))
        Me.CommunicationInterfaceSelectedSplitContainer.Panel1.Tag = ""
        '
        'CommunicationInterfaceSelectedSplitContainer.Panel2
        '
        Me.CommunicationInterfaceSelectedSplitContainer.Panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(37, Byte), Integer), CType(CType(82, Byte), Integer))
        Me.CommunicationInterfaceSelectedSplitContainer.Size = New System.Drawing.Size(151, 72)
        Me.CommunicationInterfaceSelectedSplitContainer.SplitterDistance = 70
        Me.CommunicationInterfaceSelectedSplitContainer.SplitterWidth = 5
        Me.CommunicationInterfaceSelectedSplitContainer.TabIndex = 0
        '
        'SplitContainer4
        '
        Me.SplitContainer4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer4.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer4.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer4.Margin = New System.Windows.Forms.Padding(4)
        Me.SplitContainer4.Name = "SplitContainer4"
        '
        'SplitContainer4.Panel1
        '
        Me.SplitContainer4.Panel1.Controls.Add(Me.SerialInterfaceSelectButton)
        '
        'SplitContainer4.Panel2
        '
        Me.SplitContainer4.Panel2.Controls.Add(Me.EthernetInterfaceSelectButton)
        Me.SplitContainer4.Size = New System.Drawing.Size(151, 29)
        Me.SplitContainer4.SplitterDistance = 70
        Me.SplitContainer4.SplitterWidth = 5
        Me.SplitContainer4.TabIndex = 0
        '
        'SerialInterfaceSelectButton
        '
        Me.SerialInterfaceSelectButton.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SerialInterfaceSelectButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SerialInterfaceSelectButton.Location = New System.Drawing.Point(0, 0)
        Me.SerialInterfaceSelectButton.Margin = New System.Windows.Forms.Padding(4)
        Me.SerialInterfaceSelectButton.Name = "SerialInterfaceSelectButton"
        Me.SerialInterfaceSelectButton.Size = New System.Drawing.Size(70, 29)
        Me.SerialInterfaceSelectButton.TabIndex = 0
        Me.SerialInterfaceSelectButton.Tag = "0"
        Me.SerialInterfaceSelectButton.Text = "Serial"
        Me.SerialInterfaceSelectButton.UseVisualStyleBackColor = True
        '
        'EthernetInterfaceSelectButton
        '
        Me.EthernetInterfaceSelectButton.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EthernetInterfaceSelectButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EthernetInterfaceSelectButton.Location = New System.Drawing.Point(0, 0)
        Me.EthernetInterfaceSelectButton.Margin = New System.Windows.Forms.Padding(4)
        Me.EthernetInterfaceSelectButton.Name = "EthernetInterfaceSelectButton"
        Me.EthernetInterfaceSelectButton.Size = New System.Drawing.Size(76, 29)
        Me.EthernetInterfaceSelectButton.TabIndex = 0
        Me.EthernetInterfaceSelectButton.Tag = "1"
        Me.EthernetInterfaceSelectButton.Text = "Ethernet"
        Me.EthernetInterfaceSelectButton.UseVisualStyleBackColor = True
        '
        'DisconnectButton
        '
        Me.DisconnectButton.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DisconnectButton.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DisconnectButton.Location = New System.Drawing.Point(0, 0)
        Me.DisconnectButton.Name = "DisconnectButton"
        Me.DisconnectButton.Size = New System.Drawing.Size(151, 25)
        Me.DisconnectButton.TabIndex = 0
        Me.DisconnectButton.Tag = "-1"
        Me.DisconnectButton.Text = "Disconnect"
        Me.DisconnectButton.UseVisualStyleBackColor = True
        '
        'NaSelectGroupBox
        '
        Me.NaSelectGroupBox.Controls.Add(Me.SummaryLabel)
        Me.NaSelectGroupBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.NaSelectGroupBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NaSelectGroupBox.Location = New System.Drawing.Point(0, 0)
        Me.NaSelectGroupBox.Margin = New System.Windows.Forms.Padding(4)
        Me.NaSelectGroupBox.Name = "NaSelectGroupBox"
        Me.NaSelectGroupBox.Padding = New System.Windows.Forms.Padding(4)
        Me.NaSelectGroupBox.Size = New System.Drawing.Size(441, 30)
        Me.NaSelectGroupBox.TabIndex = 0
        Me.NaSelectGroupBox.TabStop = False
        '
        'SummaryLabel
        '
        Me.SummaryLabel.AutoSize = True
        Me.SummaryLabel.ForeColor = System.Drawing.Color.DodgerBlue
        Me.SummaryLabel.Location = New System.Drawing.Point(5, 10)
        Me.SummaryLabel.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.SummaryLabel.Name = "SummaryLabel"
        Me.SummaryLabel.Size = New System.Drawing.Size(13, 17)
        Me.SummaryLabel.TabIndex = 0
        Me.SummaryLabel.Text = "-"
        '
        'SettingsToolTip
        '
        Me.SettingsToolTip.AutomaticDelay = 1000
        Me.SettingsToolTip.AutoPopDelay = 5000
        Me.SettingsToolTip.InitialDelay = 500
        Me.SettingsToolTip.ReshowDelay = 200
        Me.SettingsToolTip.ShowAlways = True
        '
        'MissionCommInterfaceSelectControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.DeviceMonitorAndControlGroupBox)
        Me.Name = "MissionCommInterfaceSelectControl"
        Me.Size = New System.Drawing.Size(449, 194)
        Me.DeviceMonitorAndControlGroupBox.ResumeLayout(False)
        Me.AdapterConfigurationMenuStrip.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.AdapterStatusColorsSplitContainer.Panel2.ResumeLayout(False)
        CType(Me.AdapterStatusColorsSplitContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.AdapterStatusColorsSplitContainer.ResumeLayout(False)
        Me.SplitContainer5.Panel1.ResumeLayout(False)
        Me.SplitContainer5.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer5, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer5.ResumeLayout(False)
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer3.ResumeLayout(False)
        CType(Me.CommunicationInterfaceSelectedSplitContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.CommunicationInterfaceSelectedSplitContainer.ResumeLayout(False)
        Me.SplitContainer4.Panel1.ResumeLayout(False)
        Me.SplitContainer4.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer4.ResumeLayout(False)
        Me.NaSelectGroupBox.ResumeLayout(False)
        Me.NaSelectGroupBox.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents DeviceMonitorAndControlGroupBox As GroupBox
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents SplitContainer2 As SplitContainer
    Friend WithEvents AdapterStatusColorsSplitContainer As SplitContainer
    Friend WithEvents SplitContainer3 As SplitContainer
    Friend WithEvents CommunicationInterfaceSelectedSplitContainer As SplitContainer
    Friend WithEvents SplitContainer4 As SplitContainer
    Friend WithEvents SerialInterfaceSelectButton As Button
    Friend WithEvents EthernetInterfaceSelectButton As Button
    Friend WithEvents NaSelectGroupBox As GroupBox
    Friend WithEvents SummaryLabel As Label
    Friend WithEvents SettingsToolTip As ToolTip
    Friend WithEvents AdapterConfigurationMenuStrip As ContextMenuStrip
    Friend WithEvents SetAliasToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents UpdateFirmwareToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SplitContainer5 As SplitContainer
    Friend WithEvents DisconnectButton As Button
End Class
