''' <summary>
''' Drives each kind of board panel through the real main window and checks both what the panel
''' shows and what the board reports it received. Each test first starts boards on named ports and
''' lists those ports, and only then creates RunningMainForm, since the main form finds its boards
''' when shown; ShowPanelFor does these steps in that order and waits for the first title. User
''' input comes from DoubleClick, Drag and OpenMenu, which call the controls' protected event
''' methods, while DialogAnswers answers input boxes and records message boxes. Panel updates and
''' board commands happen asynchronously, so nearly every check polls through WaitFor, which pumps
''' the message loop between tries.
''' </summary>
Public Class PanelTests
    ''' <summary>
    ''' Colours the panels are expected to show for an enabled state. The tests compare them
    ''' exactly, so any change to the panel's palette must be made here too.
    ''' </summary>
    Private Shared ReadOnly IfEnabled As Color = Color.FromArgb(0, 255, 30)
    Private Shared ReadOnly TenMHzEnabled As Color = Color.FromArgb(0, 115, 255)
    Private Shared ReadOnly FiftyMHzEnabled As Color = Color.FromArgb(156, 71, 6)

    <Fact>
    Public Sub IfAdapterPanelFollowsAndSetsTheBoard()
        Using Boards As New BoardStandIns
            Using Running = ShowPanelFor(Boards, "if", "COM51", "Bench")
                Dim Unit = CType(Panel(Running), GarviVex.IFAdapterInterfaceControl)
                ' A fresh board starts at 1.50GHz, which the group box title shows before any
                ' input.
                Assert.Equal("Frequency: 1.50GHz", Unit.FrequencySelectGroupBox.Text)

                DoubleClick(Unit.IfStatusSplitContainer.Panel1)
                Assert.True(WaitFor(Function() Unit.IfStatusSplitContainer.Panel1.BackColor = IfEnabled))
                ' Enabling IF must send command 33 with payload 01, and disabling it later sends
                ' 00.
                Assert.True(Boards.Said("COM51", "command 33 01"))
                DoubleClick(Unit.ReferenceTypeSplitContainer.Panel1)
                Assert.True(WaitFor(Function() Unit.ReferenceTypeSplitContainer.Panel1.BackColor = TenMHzEnabled))
                DoubleClick(Unit.ReferenceTypeSplitContainer.Panel2)
                Assert.True(WaitFor(Function() Unit.ReferenceTypeSplitContainer.Panel2.BackColor = FiftyMHzEnabled))
                DoubleClick(Unit.IfStatusSplitContainer.Panel1)
                ' Disabling waits for both the command and the colour, because the colour changes
                ' only after the board answers.
                Assert.True(WaitFor(Function() Boards.Said("COM51", "command 33 00") AndAlso Unit.IfStatusSplitContainer.Panel1.BackColor <> IfEnabled))

                ' Drag sets the value and then raises Scroll, because the panel reacts to
                ' scrolling, not to value changes.
                Drag(Unit.FrequencySelectTrackbar, 120)
                Assert.Equal("Frequency: 1.20GHz", Unit.FrequencySelectGroupBox.Text)
                ' Trackbar value 120 becomes 1.20GHz, which is 1200000000 Hz, or &H47868C00, sent
                ' low byte first as 00-8C-86-47.
                Assert.True(WaitFor(Function() Boards.Said("COM51", "command 36 00-8C-86-47")))

                Unit.OutputSettingDomainUpDown.SelectedIndex = Unit.OutputSettingDomainUpDown.Items.IndexOf("+5.00")
                Assert.True(WaitFor(Function() Boards.Said("COM51", "command 37 2C-01")))

                ' Double-clicking the status colour asks the board to identify itself.
                DoubleClick(Unit.AdapterStatusColorsSplitContainer.Panel1)
                Assert.True(WaitFor(Function() Boards.Said("COM51", "identify")))

                ' The firmware item's text is filled when the menu opens. "20260101A744" is the
                ' default date code followed by the "if" image suffix.
                OpenMenu(Unit.AdapterConfigurationMenuStrip)
                Assert.Equal("Firmware: 20260101A744", Unit.FirmwareVersionToolStripMenuItem.Text)
            End Using
            ' Shown again, the panel starts from what the board now holds.
            ListBoards("COM51")
            Using Running As New RunningMainForm
                Dim Unit = CType(Panel(Running), GarviVex.IFAdapterInterfaceControl)
                Assert.True(WaitFor(Function() CStr(Unit.OutputSettingDomainUpDown.SelectedItem) = "+5.00" AndAlso Unit.FrequencySelectTrackbar.Value = 120))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AnIfAdapterReportingAFrequencyAndLevelBeyondThePanelsRangeStillShowsItsStatus()
        Using Boards As New BoardStandIns
            Boards.Start("if", "COM62", "Beyond")
            ' Configures the board directly, bypassing the panel, with a frequency of 0 MHz and an
            ' attenuation of 32.
            Dim Adapter As New GarviVex.IfAdapterInterfaceClass
            Adapter.Connect("COM62")
            Adapter.SetVcoFrequencyInMHz(0)
            Adapter.SetAttenuation(32)
            Adapter.IfEnable()
            Assert.True(WaitFor(Function() Boards.Said("COM62", "command 33 01")))
            ' The port is closed so that the main form can open it.
            Adapter.CloseComm()
            ListBoards("COM62")
            Using Running As New RunningMainForm
                Dim Unit = CType(Panel(Running), GarviVex.IFAdapterInterfaceControl)
                Assert.True(WaitFor(Function() Unit.IfStatusSplitContainer.Panel1.BackColor = IfEnabled))
                ' The label shows the board's 0.00GHz, while the trackbar and level selector
                ' settle on 90 and "+8.00".
                Assert.Equal("Frequency: 0.00GHz", Unit.FrequencySelectGroupBox.Text)
                Assert.Equal(90, Unit.FrequencySelectTrackbar.Value)
                Assert.Equal("+8.00", CStr(Unit.OutputSettingDomainUpDown.SelectedItem))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OnlyAnIfAdapterOfSubRevisionFourShowsFiftyMHzAndAnAttenuatorHasNoFrequency()
        Using Boards As New BoardStandIns
            Boards.Start("if", "COM52", "Four")
            ' The same board kind, with sub-revision 0 passed as an extra argument.
            Boards.Start("if", "COM53", "Zero", Extra:="--subrevision=0")
            Boards.Start("attenuator", "COM54", "Attenuator")
            ListBoards("COM52", "COM53", "COM54")
            Using Running As New RunningMainForm
                Dim Units = UnitControls(Running.Main).Cast(Of GarviVex.IFAdapterInterfaceControl)().ToList()
                ' The third panel belongs to the attenuator. Waiting for its frequency box to
                ' become disabled shows that all three panels have read their boards.
                Assert.True(WaitFor(Function() Not Units(2).FrequencySelectGroupBox.Enabled))
                ' Only the first panel, sub-revision four by default, keeps its 50 MHz half
                ' visible.
                Assert.Equal({False, True, True}, Units.Select(Function(Unit) Unit.ReferenceTypeSplitContainer.Panel2Collapsed))
                Assert.True(Units(0).FrequencySelectGroupBox.Enabled)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WaveguideSwitchPanelMovesTheSwitchAndSwitchesAutomatically()
        Using Boards As New BoardStandIns
            Using Running = ShowPanelFor(Boards, "switch", "COM55", "Waveguide")
                Dim Unit = CType(Panel(Running), GarviVex.MiniWaveguideSwitchControl)
                Assert.Equal("12.0V", Unit.DriveVoltageValue.Text)
                ' ControlLight is the colour for no fault.
                Assert.Equal(Color.FromKnownColor(KnownColor.ControlLight), Unit.AdapterStatusColorsSplitContainer.Panel1.BackColor)
                Dim Position1Color = Unit.WaveguideSwitchPositionSplitContainer.Panel1.BackColor
                Dim Position2Off = Unit.WaveguideSwitchPositionSplitContainer.Panel2.BackColor

                ' Each position change increases the switch count by one, and both position
                ' indicators change colour.
                Unit.Position2Button.PerformClick()
                Assert.True(WaitFor(Function() Unit.SummaryLabel.Text = "Switch Count:1"))
                Assert.NotEqual(Position2Off, Unit.WaveguideSwitchPositionSplitContainer.Panel2.BackColor)
                Assert.NotEqual(Position1Color, Unit.WaveguideSwitchPositionSplitContainer.Panel1.BackColor)
                Unit.Position1Button.PerformClick()
                Assert.True(WaitFor(Function() Unit.SummaryLabel.Text = "Switch Count:2" AndAlso Unit.WaveguideSwitchPositionSplitContainer.Panel1.BackColor = Position1Color))

                ' "00:05:00" is 300 seconds, &H12C, which the board receives as the four bytes
                ' 2C-01-00-00, low byte first.
                Using Answers As New DialogAnswers("00:05:00")
                    DoubleClick(Unit.SwitchIntervalValue)
                    Assert.True(WaitFor(Function() Unit.SwitchIntervalValue.Text = "00:05:00"))
                    Assert.True(Boards.Said("COM55", "command 43 2C-01-00-00"))
                End Using

                Unit.AutoSwitchControlEnableCheckBox.Checked = True
                ' While auto-switching, the switch count moves to the group box title and the
                ' summary shows the state duration.
                Assert.True(WaitFor(Function() Unit.UtilityGroupBox.Text = "Switch Count:2" AndAlso Unit.SummaryLabel.Text.StartsWith("State Duration")))
                Assert.True(Boards.Said("COM55", "command 44 01"))
                Unit.AutoSwitchControlEnableCheckBox.Checked = False
                Assert.True(WaitFor(Function() Unit.UtilityGroupBox.Text = "Auto Switch: Disabled"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SwitchIntervalRefusesABadFormatZeroAndAnyChangeWhileSwitchingAutomatically()
        Using Boards As New BoardStandIns
            Using Running = ShowPanelFor(Boards, "switch", "COM56", "Interval")
                Dim Unit = CType(Panel(Running), GarviVex.MiniWaveguideSwitchControl)
                ' The answers are a bad format, zero, a negative time, and Cancel, which shows no
                ' message. The fifth double-click then gets its refusal before any input box
                ' opens: an input box would find the queue empty, and Dequeue would throw.
                Using Answers As New DialogAnswers("5 minutes", "00:00:00", "-00:00:10", Nothing)
                    For Attempt = 1 To 4
                        DoubleClick(Unit.SwitchIntervalValue)
                    Next
                    Unit.AutoSwitchControlEnableCheckBox.Checked = True
                    Assert.True(WaitFor(Function() Unit.UtilityGroupBox.Text.StartsWith("Switch Count")))
                    DoubleClick(Unit.SwitchIntervalValue)
                    Assert.Equal({"Interval is not in correct format [hh:mm:ss].",
                                  "An input field is out of range [hh:mm:ss] with a time greater than zero.",
                                  "An input field is out of range [hh:mm:ss].",
                                  "Can't adjust time while auto-switching is enabled"}, Answers.Messages)
                End Using
                ' Because every attempt was refused or cancelled, no interval command was sent and
                ' the interval keeps its starting "00:01:00".
                Assert.False(Boards.Said("COM56", "command 43"))
                Assert.Equal("00:01:00", Unit.SwitchIntervalValue.Text)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WaveguideSwitchShowsItsLowVoltageFaultInRed()
        Using Boards As New BoardStandIns
            ' "--fault" makes the board report the low drive voltage, 4.5V, and the status turns
            ' red.
            Using Running = ShowPanelFor(Boards, "switch", "COM57", "Faulty", "--fault")
                Dim Unit = CType(Panel(Running), GarviVex.MiniWaveguideSwitchControl)
                Assert.True(WaitFor(Function() Unit.AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.Red))
                Assert.Equal("4.5V", Unit.DriveVoltageValue.Text)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub MissionCommPanelSelectsTheInterface()
        Using Boards As New BoardStandIns
            Using Running = ShowPanelFor(Boards, "comm", "COM58", "Mission")
                Dim Unit = CType(Panel(Running), GarviVex.MissionCommInterfaceSelectControl)
                Dim Indicators = Unit.CommunicationInterfaceSelectedSplitContainer
                ' The summary text is the signal that the panel has read the board's interface
                ' state.
                Assert.True(WaitFor(Function() Unit.SummaryLabel.Text = "All Interfaces Disconnected"))
                Dim Off = Indicators.Panel1.BackColor

                Unit.SerialInterfaceSelectButton.PerformClick()
                Assert.True(WaitFor(Function() Unit.SummaryLabel.Text = "Serial Interface Selected"))
                ' Only the selected interface's indicator differs from the off colour.
                Assert.True(Indicators.Panel1.BackColor <> Off AndAlso Indicators.Panel2.BackColor = Off)
                Unit.EthernetInterfaceSelectButton.PerformClick()
                Assert.True(WaitFor(Function() Unit.SummaryLabel.Text = "Ethernet Interface Selected"))
                Assert.True(Indicators.Panel1.BackColor = Off AndAlso Indicators.Panel2.BackColor <> Off)
                Unit.DisconnectButton.PerformClick()
                Assert.True(WaitFor(Function() Unit.SummaryLabel.Text = "All Interfaces Disconnected"))
                ' Commands 32, 33 and 34 must each have been sent at least once by the three
                ' buttons.
                Assert.True(Boards.Said("COM58", "command 32") AndAlso Boards.Said("COM58", "command 33") AndAlso Boards.Said("COM58", "command 34"))

                DoubleClick(Unit.AdapterStatusColorsSplitContainer.Panel1)
                Assert.True(WaitFor(Function() Boards.Said("COM58", "identify")))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RelayControllerPanelShowsItsTitleAndFaultColour()
        Using Boards As New BoardStandIns
            Boards.Start("relay", "COM59", "Healthy")
            Boards.Start("relay", "COM60", "Faulty", Extra:="--fault")
            ListBoards("COM59", "COM60")
            Using Running As New RunningMainForm
                Dim Units = UnitControls(Running.Main).Cast(Of GarviVex.RelayController26)().ToList()
                ' Only the second relay was started with "--fault", so only its status turns red.
                Assert.True(WaitFor(Function() Units(1).AdapterStatusColorsSplitContainer.Panel1.BackColor = Color.Red))
                Assert.Equal(Color.FromKnownColor(KnownColor.ControlLight), Units(0).AdapterStatusColorsSplitContainer.Panel1.BackColor)
                Assert.Equal({"1:Healthy [COM59]", "2:Faulty [COM60]"}, Units.Select(Function(Unit) Unit.DeviceMonitorAndControlGroupBox.Text))
            End Using
        End Using
    End Sub

    <Theory>
    <InlineData("if")>
    <InlineData("relay")>
    <InlineData("switch")>
    <InlineData("comm")>
    Public Sub SetAliasStoresAtMost32CharactersAndRefusesALoneSpace(Kind As String)
        Using Boards As New BoardStandIns
            Using Running = ShowPanelFor(Boards, Kind, "COM61", "Before")
                ' The alias item is reached through its private backing field, since every panel
                ' kind names it the same way.
                Dim Menu = CType(Panel(Running).GetType().GetField("_SetAliasToolStripMenuItem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Panel(Running)), ToolStripMenuItem)
                ' The replies are a lone space, which is refused, then Cancel, which shows no
                ' message and sends nothing, then a long alias that must be cut to its first 32
                ' characters, "A-much-longer-alias-than-32-char".
                Using Answers As New DialogAnswers(" ", Nothing, "A-much-longer-alias-than-32-chars-fits")
                    Menu.PerformClick()
                    Menu.PerformClick()
                    Assert.Equal({"Please enter valid alias"}, Answers.Messages)
                    Assert.False(Boards.Said("COM61", "alias "))
                    Menu.PerformClick()
                    Assert.True(WaitFor(Function() Title(Running) = "1:A-much-longer-alias-than-32-char [COM61]"))
                    Assert.True(Boards.Said("COM61", "alias A-much-longer-alias-than-32-char"))
                End Using
            End Using
        End Using
    End Sub
End Class
