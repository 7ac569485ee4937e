''' <summary>
''' Tests the firmware-update rules, either against a board faked on a test pseudo-terminal or
''' against pure helper functions. Timer-driven fake bootloaders scan the program's output for STX
''' (2) and take the next byte as the command. They answer with ACK frames built by
''' SerialRulesTests.Framed, while a FirmwareServer serves or withholds the image. The remaining
''' tests cover version comparison, Intel HEX address records, the checksum-17 flag and all-0xFF
''' packet detection.
''' </summary>
Public Class FirmwareRulesTests

    <Fact>
    Public Sub ABootloaderCommandLeftUnansweredIsSentAgain()
        Using Server As New FirmwareServer, Pty As New TestPty("COM73")
            Dim Adapter As New GarviVex.IfAdapterInterfaceClass
            Adapter.Connect("COM73")
            Dim Prepares As New List(Of Long)
            Dim Clock = Stopwatch.StartNew()
            ' Every 20 ms tick reads what the adapter has written so far and answers each command
            ' found in it.
            Dim Board As New Windows.Forms.Timer With {.Interval = 20}
            ' A board in its bootloader that lets the first CMD_PREPARE_SECTORS go unanswered.
            AddHandler Board.Tick, Sub()
                                       ' If the first prepare is never sent again within 5
                                       ' seconds, closing the port ends the update. The test then
                                       ' fails on the count instead of hanging.
                                       If Prepares.Count = 1 AndAlso Clock.ElapsedMilliseconds - Prepares(0) > 5000 Then Adapter.CloseComm()
                                       Dim Bytes = Pty.ReadBytes(4096, 1)
                                       For Each Start In Enumerable.Range(0, Bytes.Length).Where(Function(Index) Bytes(Index) = 2 AndAlso Index + 1 < Bytes.Length)
                                           Dim Command As Byte = Bytes(Start + 1)
                                           If Command = &H25 Then Prepares.Add(Clock.ElapsedMilliseconds)
                                           If Command = &H30 Then
                                               Pty.WriteBytes(SerialRulesTests.Framed(6, &H30, "A764").ToArray())
                                           ElseIf (Command = &H25 AndAlso Prepares.Count > 1) OrElse Command = &H21 OrElse Command = &H22 Then
                                               Pty.WriteBytes(SerialRulesTests.Framed(6, Command, "00").ToArray())
                                           End If
                                       Next
                                   End Sub
            Board.Start()
            ' IsInBootloader turns true once a config reply with flag bit 0x40 has arrived.
            Assert.True(WaitFor(Function() Adapter.IsInBootloader()))
            Adapter.CheckForFirmwareUpdate()
            Board.Stop()
            Assert.Equal(2, Prepares.Count)
            ' Exactly two prepares are sent: the first, which goes unanswered, and one resend 1 to
            ' 3.5 seconds later, which is answered.
            Assert.InRange(Prepares(1) - Prepares(0), 1000, 3500)
            Adapter.CloseComm()
        End Using
    End Sub

    <Theory>
    <InlineData("IfAdapterInterfaceClass", "A764")>
    <InlineData("SelveniaRelay26Interface", "A640")>
    <InlineData("MiniWaveguideSwitchController", "A641")>
    <InlineData("MissionCommInterfaceSelectionAdapter", "A642")>
    Public Sub AFailedDownloadCanBeTriedAgainAndClosingThePortEndsTheUpdate(AdapterClass As String, ProjectInfo As String)
        Using Pty As New TestPty("COM74")
            ' The adapter class is created by name and used late-bound, so one test covers all
            ' four adapter classes. The flags in ProjectInfo (0x40, 0x40, 0x41, 0x42) are the
            ' bootloader bit plus adapter types 0, 1 and 2.
            Dim Adapter As Object = Activator.CreateInstance(GetType(GarviVex.MainForm).Assembly.GetType("GarviVex." & AdapterClass))
            Adapter.Connect("COM74")
            Dim Commands As New List(Of Byte)
            Dim Board As New Windows.Forms.Timer With {.Interval = 20}
            ' A board in its bootloader that answers its config, and is unplugged when asked to
            ' prepare its sectors.
            AddHandler Board.Tick, Sub()
                                       Dim Bytes = Pty.ReadBytes(4096, 1)
                                       For Each Start In Enumerable.Range(0, Bytes.Length).Where(Function(Index) Bytes(Index) = 2 AndAlso Index + 1 < Bytes.Length)
                                           Commands.Add(Bytes(Start + 1))
                                           If Bytes(Start + 1) = &H30 Then Pty.WriteBytes(SerialRulesTests.Framed(6, &H30, ProjectInfo).ToArray())
                                           If Bytes(Start + 1) = &H25 Then Adapter.CloseComm()
                                       Next
                                   End Sub
            Board.Start()
            ' Waits until the config reply has set bootloader bit 0x40 in the adapter's flags.
            Assert.True(WaitFor(Function() CInt(Adapter.Config.ProjectId.Flags) >= &H40))
            ' With no firmware server the download fails and nothing reaches the board; with it the
            ' update starts again.
            Adapter.CheckForFirmwareUpdate()
            ' With no server the download fails before any prepare-sectors command (0x25) is sent.
            Assert.DoesNotContain(CByte(&H25), Commands)
            Using Server As New FirmwareServer
                ' With the server running, the update gets as far as prepare sectors, where the
                ' fake board closes the port. After that no page (0x21) may be written and the
                ' adapter must be disconnected.
                Adapter.CheckForFirmwareUpdate()
            End Using
            Board.Stop()
            Assert.Contains(CByte(&H25), Commands)
            Assert.DoesNotContain(CByte(&H21), Commands)
            Assert.False(Adapter.IsConnected())
        End Using
    End Sub

    <Theory>
    <InlineData("20260601A744", "20260101A744", True)>
    <InlineData("20260101A744", "20260101A744", False)>
    <InlineData("20251231A744", "20260101A744", False)>
    <InlineData("20260601A644", "20260101A744", False)>
    <InlineData("20260601A740", "20260101A744", False)>
    <InlineData("20260601A704", "20260101A744", False)>
    <InlineData("000000000000", "20260101A744", False)>
    Public Sub CompareFirmwareToServerVersionOffersOnlyANewerImageOfTheSameProjectAndRevision(ServerVersion As String, UnitVersion As String, Newer As Boolean)
        ' The versions are eight date digits plus four hex characters. Only the first row is
        ' newer: a later date with the same "A744". An equal or older date gives false, and so
        ' does any change in those four characters, such as A644, A740 or A704.
        Assert.Equal(Newer, GarviVex.VariousGlobalFunctionsAndSuch.CompareFirmwareToServerVersion(ServerVersion, UnitVersion))
    End Sub

    <Fact>
    Public Sub IntelHexDataLandsAtItsExtendedSegmentAndLinearAddress()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "garvivex-hex-" & Process.GetCurrentProcess().Id)
        IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "Firmware", "Project7F"))
        ' Record type 02 with 1000 sets the segment base to 0x1000 × 16 = 0x10000, so data at
        ' 0x0010 lands at 0x10010. The next 02 record resets the segment to 0, and the 04 record
        ' with 0001 sets the linear base to 0x10000, so data at 0x0020 lands at 0x10020. The 01
        ' record ends the file.
        IO.File.WriteAllLines(IO.Path.Combine(Folder, "Firmware", "Project7F", "Project7F12.hex"), {
            ":020000021000EC", ":02001000ABCD76",
            ":020000020000FC", ":020000040001F9", ":02002000123498",
            ":00000001FF"})
        Using Server As New FirmwareServer(Folder)
            Dim Image(&H20000 - 1) As Byte
            ' Project 0x7F with 1 and 2 asks for Project7F/Project7F12.hex, and the server log
            ' shows exactly one such request.
            GarviVex.VariousGlobalFunctionsAndSuch.GetHexFileAndParseToBuffer(&H7F, 1, 2, Image, 0)
            Assert.Equal(1, Server.Requests("Project7F/Project7F12.hex"))
            Assert.Equal(New Byte() {&HAB, &HCD}, Image.Skip(&H10010).Take(2).ToArray())
            Assert.Equal(New Byte() {&H12, &H34}, Image.Skip(&H10020).Take(2).ToArray())
            ' The image starts as zeros, so finding every byte but the four data bytes at 0xFF
            ' shows that the parser fills untouched bytes with 0xFF.
            Assert.Equal(Image.Length - 4, Image.Count(Function(Value) Value = &HFF))
        End Using
    End Sub

    <Fact>
    Public Sub OnlyAFrameWhoseChecksumWouldBe17IsFlaggedAndOnlyAll0xFFPacketsAreSkipped()
        ' STX, 0x16, "00", ETX xor to 0x17; a CMD_PROGRAM_PAGE frame never does (its checksum is
        ' always 0x2X or 0x5X), so the programming loops never halve a packet in practice.
        Assert.True(GarviVex.VariousGlobalFunctionsAndSuch.ChecksumComplicationCharactersPresent(&H16, CByte(0), 1))
        ' For command 0x17 the XOR is 2 ^ 0x17 ^ 0x30 ^ 0x30 ^ 3 = 0x16, not 0x17, so the frame is
        ' not flagged.
        Assert.False(GarviVex.VariousGlobalFunctionsAndSuch.ChecksumComplicationCharactersPresent(&H17, CByte(0), 1))
        Dim Packet(63) As Byte
        For Index = 0 To 63
            Packet(Index) = &HFF
        Next
        Assert.True(GarviVex.VariousGlobalFunctionsAndSuch.IsAnAllFFFirmwarePacket(Packet, 64))
        Packet(63) = 0
        Assert.False(GarviVex.VariousGlobalFunctionsAndSuch.IsAnAllFFFirmwarePacket(Packet, 64))
        ' Only the first Length bytes are checked, so the zero in byte 63 is ignored when the
        ' length is 63.
        Assert.True(GarviVex.VariousGlobalFunctionsAndSuch.IsAnAllFFFirmwarePacket(Packet, 63))
    End Sub
End Class
