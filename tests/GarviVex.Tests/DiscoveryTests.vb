Public Class DiscoveryTests

    <Fact>
    Public Sub EachBoardGetsOnePanelOfItsKindAndTheForeignDeviceNone()
        Using Boards As New BoardStandIns
            Boards.Start("if", "COM11", "IfAdapter")
            Boards.Start("relay", "COM12", "Relays")
            Boards.Start("switch", "COM13", "Switch")
            Boards.Start("comm", "COM14", "MissionComm")
            Boards.Start("comm", "COM15", "Foreign")
            SetPorts(PortLine("COM11", BoardHardwareId), PortLine("COM12", BoardHardwareId), PortLine("COM13", BoardHardwareId),
                     PortLine("COM14", BoardHardwareId), PortLine("COM15", ForeignHardwareId))
            Using Running As New RunningMainForm
                Dim Main = Running.Main
                Dim Units = UnitControls(Main)
                ' Only the four boards with BoardHardwareId get panels, in port order: if, relay,
                ' switch, then comm.
                Assert.Equal({GetType(GarviVex.IFAdapterInterfaceControl), GetType(GarviVex.RelayController26),
                              GetType(GarviVex.MiniWaveguideSwitchControl), GetType(GarviVex.MissionCommInterfaceSelectControl)},
                             Units.Select(Function(Unit) Unit.GetType()))
                Assert.False(Boards.Said("COM15", "link opened"))
                Dim Titles = {"1:IfAdapter [COM11]", "2:Relays [COM12]", "3:Switch [COM13]", "4:MissionComm [COM14]"}
                ' The alias comes from each board's config after connecting, so the titles may
                ' take up to 10 seconds to appear. Unit numbers start at 1.
                Assert.True(WaitFor(Function() Units.Select(Function(Unit) Unit.Controls(0).Text).SequenceEqual(Titles), 10000))
                ' Each unit's parent sits 170 pixels below the one before, so four units start at
                ' 0, 170, 340 and 510, and the panel must be at least 680 high.
                Assert.Equal({0, 170, 340, 510}, Units.Select(Function(Unit) Unit.Parent.Top))
                Assert.True(Main.MainControlPanel.ClientSize.Height >= 4 * 170)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DeviceChangePrunesAStoppedBoardAndAddsANewOneWithoutDoubling()
        Using Boards As New BoardStandIns
            Boards.Start("if", "COM21", "Leaving")
            Boards.Start("comm", "COM22", "Staying")
            ListBoards("COM21", "COM22")
            Using Running As New RunningMainForm
                Dim Main = Running.Main
                Assert.Equal(2, UnitControls(Main).Count)

                Boards.StopBoard("COM21")
                Dim Leaving = CType(UnitControls(Main)(0), GarviVex.IFAdapterInterfaceControl)
                ' The panel must first notice that its port is gone; only then does a device
                ' change prune it.
                Assert.True(WaitFor(Function() Not Leaving.IsConnected()))
                SendDeviceChange(Main)
                ' Only the disconnected IF panel is removed, leaving the comm panel.
                Assert.True(WaitFor(Function() UnitControls(Main).Count = 1))
                Assert.IsType(Of GarviVex.MissionCommInterfaceSelectControl)(UnitControls(Main)(0))
                ' What the user still does on the pruned panel does nothing.
                DoubleClick(Leaving.IfStatusSplitContainer.Panel1)
                DoubleClick(Leaving.AdapterStatusColorsSplitContainer.Panel1)
                Drag(Leaving.FrequencySelectTrackbar, 120)

                Boards.Start("switch", "COM23", "Arriving")
                ' COM21 is no longer listed, and COM22 stays listed so the form can show it is not
                ' added twice.
                ListBoards("COM22", "COM23")
                SendDeviceChange(Main)
                Assert.True(WaitFor(Function() UnitControls(Main).Count = 2))
                Dim Arriving = CType(UnitControls(Main)(1), GarviVex.MiniWaveguideSwitchControl)
                ' The new panel is placed directly under the remaining one: its top equals the
                ' first parent's height.
                Assert.Equal(UnitControls(Main)(0).Parent.Height, UnitControls(Main)(1).Parent.Top)
                ' The staying unit is number 2, so the new one takes 3, and pruning it removes its own panel.
                Assert.True(WaitFor(Function() Arriving.DeviceMonitorAndControlGroupBox.Text = "3:Arriving [COM23]"))
                Boards.StopBoard("COM23")
                Assert.True(WaitFor(Function() Not Arriving.IsConnected()))
                SendDeviceChange(Main)
                Assert.True(WaitFor(Function() UnitControls(Main).Count = 1))
                Assert.IsType(Of GarviVex.MissionCommInterfaceSelectControl)(UnitControls(Main)(0))
                ' The switch panel has already been pruned here, so this click and the
                ' double-click pass only if they do nothing and throw nothing.
                Arriving.Position2Button.PerformClick()
                DoubleClick(Arriving.AdapterStatusColorsSplitContainer.Panel1)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub APanelWhosePortWillNotOpenIsShownDisconnectedAndDismissedQuietly()
        For Each Unit As Control In {New GarviVex.IFAdapterInterfaceControl(0, "COM29"), New GarviVex.RelayController26(0, "COM29"),
                                                  New GarviVex.MiniWaveguideSwitchControl(0, "COM29"), New GarviVex.MissionCommInterfaceSelectControl(0, "COM29")}
            Assert.Equal("1: [Disconnected]", Unit.Controls(0).Text)
            ' CObj gives late binding, since the four control types share no declared type that
            ' has these methods.
            Assert.False(CObj(Unit).IsConnected())
            CObj(Unit).PrepareForDismissal()
        Next
    End Sub

    <Fact>
    Public Sub TheScannerAsksEachNewlyConnectedBoardForItsAlias()
        Using Boards As New BoardStandIns
            Boards.Start("relay", "COM24", "First")
            Boards.Start("switch", "COM25", "Second")
            Dim Scanner As New GarviVex.SelveniaDiscovery
            For Each Board In {("COM24", "First"), ("COM25", "Second")}
                ' One scanner is reused for both boards: connect, read the alias, close, then the
                ' next board.
                Assert.True(Scanner.Connect(Board.Item1))
                Assert.Equal(Board.Item2, Scanner.GetAlias())
                Scanner.CloseComm()
            Next
            Assert.False(Scanner.IsConnected())
            ' A second CloseComm on a scanner that is already closed must not throw.
            Scanner.CloseComm()
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowClosesEveryPort()
        Using Boards As New BoardStandIns
            Boards.Start("relay", "COM31", "One")
            Boards.Start("switch", "COM32", "Two")
            ListBoards("COM31", "COM32")
            Dim Main As New GarviVex.MainForm
            Main.Show()
            Assert.Equal(2, UnitControls(Main).Count)
            Main.Close()
            Assert.True(WaitFor(Function() Boards.Said("COM31", "link closed") AndAlso Boards.Said("COM32", "link closed")))
        End Using
    End Sub
End Class
