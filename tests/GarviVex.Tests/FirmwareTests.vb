Imports System.Reflection

Public Class FirmwareTests
    ''' <summary>
    ''' Suffix that every panel title in the first test must end with once the panel has found newer
    ''' firmware on the server.
    ''' </summary>
    Private Const Available As String = " - Firmware Update Available"

    ''' <summary>
    ''' Reads the panel's private update flag by reflection, so the tests see exactly what drives
    ''' the offer; if the field is absent, GetField returns Nothing and the call throws.
    ''' </summary>
    Private Shared Function UpdateOffered(Unit As Control) As Boolean
        Return CBool(Unit.GetType().GetField("FirmwareUpdateAvailableFlag", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Unit))
    End Function

    ''' <summary>
    ''' Reads the WithEvents backing field of the panel's update menu item, so a test can click it
    ''' without opening the context menu.
    ''' </summary>
    Private Shared Function UpdateFirmwareItem(Unit As Control) As ToolStripMenuItem
        Return CType(Unit.GetType().GetField("_UpdateFirmwareToolStripMenuItem", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Unit), ToolStripMenuItem)
    End Function

    <Fact>
    Public Sub EveryPanelOfABoardOlderThanTheServersImageOffersTheUpdate()
        ' One board of each of the four kinds, all on the default date code, so every one is older
        ' than the images FirmwareServer holds.
        Using Server As New FirmwareServer, Boards As New BoardStandIns
            Boards.Start("if", "COM81", "If")
            Boards.Start("relay", "COM82", "Relay")
            Boards.Start("switch", "COM83", "Switch")
            Boards.Start("comm", "COM84", "Comm")
            ListBoards("COM81", "COM82", "COM83", "COM84")
            Using Running As New RunningMainForm
                Dim Titles = {"1:If [COM81]", "2:Relay [COM82]", "3:Switch [COM83]", "4:Comm [COM84]"}.Select(Function(Text) Text & Available)
                ' The titles are compared in port order, and the whole sequence must match within
                ' 15 seconds.
                Assert.True(WaitFor(Function() UnitControls(Running.Main).Select(Function(Unit) Unit.Controls(0).Text).SequenceEqual(Titles), 15000))
                ' Exactly one request for the "if" board's image shows that its version was looked
                ' up only once.
                Assert.Equal(1, Server.Requests("ProjectA7/ProjectA744.hex"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ABoardRunningTheServersVersionIsOfferedNothing()
        Using Server As New FirmwareServer, Boards As New BoardStandIns
            ' DateCode 20260601 makes the board report the same date code as the server's image.
            Using Running = ShowPanelFor(Boards, "switch", "COM85", "Current", DateCode:="20260601")
                ' Waiting for the image request first makes sure the comparison has happened
                ' before the test asserts that nothing is offered.
                Assert.True(WaitFor(Function() Server.Requests("ProjectA6/ProjectA610.hex") = 1))
                ' False from WaitFor means the flag stayed false for the whole 1.5 seconds, not
                ' just at one moment.
                Assert.False(WaitFor(Function() UpdateOffered(Panel(Running)), 1500))
                Assert.Equal("1:Current [COM85]", Title(Running))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub NoUpdateIsOfferedWhenTheServerCannotBeReached()
        ' No FirmwareServer is created, so every image request fails.
        Using Boards As New BoardStandIns
            Using Running = ShowPanelFor(Boards, "comm", "COM86", "Offline")
                Assert.False(WaitFor(Function() UpdateOffered(Panel(Running)), 3000))
                Assert.Equal("1:Offline [COM86]", Title(Running))
            End Using
        End Using
    End Sub

    <Theory>
    <InlineData("if", "ProjectA7/ProjectA744.hex")>
    <InlineData("relay", "ProjectA6/ProjectA600.hex")>
    <InlineData("switch", "ProjectA6/ProjectA610.hex")>
    <InlineData("comm", "ProjectA6/ProjectA620.hex")>
    Public Sub UpdateFirmwareSendsTheBoardToItsBootloaderThenProgramsTheImage(Kind As String, Image As String)
        Using Server As New FirmwareServer, Boards As New BoardStandIns
            Using Running = ShowPanelFor(Boards, Kind, "COM87", "Updating")
                Assert.True(WaitFor(Function() UpdateOffered(Panel(Running)), 8000))
                Dim Application = Panel(Running)
                UpdateFirmwareItem(Application).PerformClick()
                ' The first click only sends the board to its bootloader: the board must report
                ' "(bootloader)" and the old panel must have closed its connection.
                Assert.True(WaitFor(Function() Boards.Said("COM87", "(bootloader)") AndAlso Not CObj(Application).IsConnected()))
                ' The device-change message makes the main form enumerate again, which replaces
                ' the panel with one talking to the bootloader, and that panel must offer the
                ' update too.
                SendDeviceChange(Running.Main)
                Assert.True(WaitFor(Function() UnitControls(Running.Main).Count = 1 AndAlso Panel(Running) IsNot Application AndAlso UpdateOffered(Panel(Running)), 10000))

                Dim Progress As New List(Of String)
                ' Every title change is recorded so the progress text can be checked after
                ' programming ends.
                AddHandler Panel(Running).Controls(0).TextChanged, Sub(Sender, e) Progress.Add(CType(Sender, Control).Text)
                UpdateFirmwareItem(Panel(Running)).PerformClick()
                Assert.True(WaitFor(Function() Boards.Said("COM87", "application flash")))
                Assert.Equal("Firmware Update - 100%", Progress.Last())
                Assert.Contains("Firmware Update - 0%", Progress)

                Assert.Equal({"program 08009800 64", "program 0800A000 64"}, Boards.Lines("COM87", "program "))
                ' Characters 17 to 20 of the path are the image suffix. For
                ' "ProjectA7/ProjectA744.hex" that is "A744", so the board must report
                ' "application 20260601A744".
                Assert.Equal({"application 20260601" & Image.Substring(17, 4)}, Boards.Lines("COM87", "application 2"))
                Dim Expected(&H20000 - 1) As Byte
                ' The same suffix split as "A7", "4" and "4" gives the bytes &HA7, 4 and 4 that
                ' select the image, parsed into a 128 KiB buffer based at &H8000000.
                GarviVex.VariousGlobalFunctionsAndSuch.GetHexFileAndParseToBuffer(CByte("&H" & Image.Substring(17, 2)), CByte("&H" & Image.Substring(19, 1)), CByte("&H" & Image.Substring(20, 1)), Expected, &H8000000UI)
                Using Hash = Security.Cryptography.SHA256.Create()
                    ' Hashing from offset &H9800 to the end, 26624 bytes, matches the programmed
                    ' range that starts at 08009800.
                    Assert.Equal({"application flash sha256 " & BitConverter.ToString(Hash.ComputeHash(Expected, &H9800, Expected.Length - &H9800)).Replace("-", "")},
                                 Boards.Lines("COM87", "application flash"))
                End Using

                ' The board comes back running the new version, and no update is offered.
                Dim Loader = Panel(Running)
                Dim RequestsBefore As Integer = Server.Requests(Image)
                ' The test waits for the third "board on" line and for the loader panel to
                ' disconnect before it announces the device change.
                Assert.True(WaitFor(Function() Boards.Lines("COM87", Kind & " board on").Count = 3 AndAlso Not CObj(Loader).IsConnected()))
                SendDeviceChange(Running.Main)
                ' A request count above the earlier one proves the new panel asked the server
                ' again, and the title is the failure message.
                Assert.True(WaitFor(Function() Title(Running) = "1:Updating [COM87]" AndAlso Server.Requests(Image) > RequestsBefore, 10000), Title(Running))
                Assert.False(WaitFor(Function() UpdateOffered(Panel(Running)), 1500))
            End Using
        End Using
    End Sub
End Class
