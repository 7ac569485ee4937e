''' <summary>
''' Talks to a serial unit over a port opened at 115200 baud, 8 data bits, no parity, one stop bit:
''' outgoing commands are framed and written as strings, and incoming bytes are parsed into framed
''' messages. On .NET the port's DataReceived handler copies bytes into a 4096-byte ring, while on
''' Mono a 4 ms timer tick does that copy itself; either way the same tick then runs a byte-by-byte
''' state machine over the ring. When a frame's checksum matches, the tick raises
''' IxtetroStyleUnitMessageReceived with the command byte, the shared data buffer and its length.
''' Connect must run before sending, and Close stops the timer, closes the port and raises
''' InterfaceClosed.
''' </summary>
Public Class SelveniaAccessorySerialInterface

    Public Event IxtetroStyleUnitMessageReceived(Command As Byte, ByRef ReceiveBuffer() As Byte, Length As UInt16)
    Public Event InterfaceClosed(ByRef sender As SelveniaAccessorySerialInterface)

    Private Const BUFFER_LENGTH As UInt16 = 4096

    Private Enum sSerialStateMachine
        Ack
        Command
        Data
        Etx
        CheckSum
        MessageAvailable
        ProcessingMessage
    End Enum

    Private IxtetroStyleUnitSerialCommunicationStateMachine As sSerialStateMachine

    ''' <summary>
    ''' Running XOR over the frame, seeded with the ACK value and folded with the command byte,
    ''' every payload byte and the ETX; the byte after ETX must equal it.
    ''' </summary>
    Private IxtetroStyleUnitSerialCommunicationCheckSum As Integer = 0
    ''' <summary>
    ''' Ring filled by CommunicationInterface_DataReceived and drained by
    ''' IxtetroStyleUnitSerialBufferHandler; one slot is always left free so that equal read and
    ''' write indices mean empty.
    ''' </summary>
    Private IxtetroStyleUnitSerialCommunicationIncomingByteBuffer(BUFFER_LENGTH - 1) As Byte
    ''' <summary>
    ''' Read index into the ring, advanced only by the parser and kept below BUFFER_LENGTH by the
    ''' Mod on every step.
    ''' </summary>
    Private IxtetroStyleUnitSerialCommunicationBufferCurrentByteIndex As UInt32 = 0
    ''' <summary>
    ''' Write index, advanced only by the receive handler; bytes from the read index up to but not
    ''' including this one are still unparsed.
    ''' </summary>
    Private IxtetroStyleUnitSerialCommunicationBufferDataEndIndex As UInt32 = 0

    Private IxtetroStyleUnitSerialCommunicationMessageCommandByte As Byte = 0
    ''' <summary>
    ''' Payload of the frame being built, without framing bytes. It is reused for every frame, so
    ''' event handlers must copy what they need before returning.
    ''' </summary>
    Private IxtetroStyleUnitSerialCommunicationMessageData(BUFFER_LENGTH - 1) As Byte
    ''' <summary>
    ''' Count of payload bytes stored so far; it is reset when a frame's ACK is accepted and is
    ''' passed to handlers as the message length.
    ''' </summary>
    Private MessageBufferByteIndex As UInt32 = 0
    Private WithEvents UnitSerialInterface As New IO.Ports.SerialPort
    ''' <summary>
    ''' Ticks every 4 ms once Connect runs, and each tick delivers at most one message.
    ''' </summary>
    Private WithEvents SerialDataProcessingTimer As New System.Timers.Timer
    Private BaudRate As Integer = 115200
    ''' <summary>
    ''' Mono never raises DataReceived, so there the 4 ms tick reads the port itself.
    ''' </summary>
    Private Shared ReadOnly RunsOnMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing




    ''' <summary>
    ''' Characters go out through the port's encoding, which Connect sets to ISO 8859-1, so each
    ''' character below 256 becomes one byte of the same value. A failed write closes the interface
    ''' instead of throwing, and a closed port makes the call do nothing.
    ''' </summary>
    Public Sub SendSerial(ByRef data As String)
        If UnitSerialInterface.IsOpen Then
            Try
                UnitSerialInterface.Write(data)
            Catch ex As Exception
                Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Send Raw Data to Serial Port, Does not insert STX, ETX, CheckSum
    ''' </summary>
    ''' <param name="RawData">Data to be sent to Serial Port</param>
    ''' <remarks></remarks>
    Public Sub SendRawData(ByRef RawData() As Byte)
        ' Same failure rule as SendSerial: any write error closes the interface and raises
        ' InterfaceClosed.
        If UnitSerialInterface.IsOpen Then
            Try
                UnitSerialInterface.Write(RawData, 0, RawData.Length)
            Catch ex As Exception
                Close()
            End Try
        End If
    End Sub

    Public Sub Close()
        ' The timer is stopped first so that no tick reads or parses while the port is closing.
        SerialDataProcessingTimer.Enabled = False


        ' InterfaceClosed is raised only when the port was open, so a second Close stays silent.
        If UnitSerialInterface.IsOpen Then
            ' A port whose device is gone fails the discards, and it must still be closed.
            Try
                UnitSerialInterface.DiscardInBuffer()
                UnitSerialInterface.DiscardOutBuffer()
            Catch ex As Exception
            End Try
            UnitSerialInterface.Close()
            RaiseEvent InterfaceClosed(Me)
        End If
    End Sub

    ''' <summary>
    ''' Every ErrorReceived event from the port is reported as InterfaceClosed; the port is not
    ''' closed here, so a listener that wants it shut calls Close.
    ''' </summary>
    Private Sub InterfaceRemoved() Handles UnitSerialInterface.ErrorReceived
        ' Close all you connections an start again!
        RaiseEvent InterfaceClosed(Me)

    End Sub

    Public Function IsConnected() As Boolean
        Return UnitSerialInterface.IsOpen
    End Function

    Public Function GetComPortName() As String
        Return UnitSerialInterface.PortName
    End Function

    Public Sub Connect(ComPort As String)
        ' An empty port name or an already open port returns without change; a failing Open throws
        ' to the caller.
        If ComPort.Length() = 0 Then Exit Sub
        If UnitSerialInterface.IsOpen Then Exit Sub

        UnitSerialInterface.PortName = ComPort
        UnitSerialInterface.BaudRate = BaudRate
        UnitSerialInterface.DataBits = 8
        UnitSerialInterface.Parity = IO.Ports.Parity.None
        UnitSerialInterface.StopBits = IO.Ports.StopBits.One
        UnitSerialInterface.Open()


        ' Code page 28591 maps characters 0 to 255 one to one onto bytes, which lets SendCommand
        ' put raw command and checksum values on the wire as characters.
        UnitSerialInterface.Encoding = System.Text.Encoding.GetEncoding(28591)                                      'ISO 8859-1 = Western European (ISO)             
        ' Drops anything queued before this connection so the parser starts on fresh data.
        UnitSerialInterface.DiscardInBuffer()
        UnitSerialInterface.DiscardOutBuffer()
        ' Close disables the timer, so a reconnect after Close starts it again here.
        If SerialDataProcessingTimer.Enabled = False Then
            SerialDataProcessingTimer.Interval = 4
            SerialDataProcessingTimer.Enabled = True
        End If


    End Sub

    Public Function GetPortName() As String
        Return UnitSerialInterface.PortName()
    End Function

    ''' <summary>
    ''' Builds STX, command, data and ETX as characters, appends one checksum character that
    ''' GenerateCheckSumCommand computes over that whole string, and writes the result with
    ''' SendSerial.
    ''' </summary>
    Private Sub SendCommand(Command As Byte, ByRef Data As String)
        'Utility function for sending commands to the unit.
        'Put framing bytes around your command data then compute checksum.

        Dim CommandString = ""
        Dim CheckSum As Integer
        CommandString = Chr(STX) + ChrW(Command) + Data + Chr(ETX)
        CheckSum = GenerateCheckSumCommand(CommandString)

        Dim TotalCommand As String = CommandString + ChrW(CheckSum)

        SendSerial(TotalCommand)
    End Sub

    ''' <summary>
    ''' Only the first Size bytes from RawSerialize are sent, as text with two uppercase hex digits
    ''' per byte, so bytes 0x01 and 0xAB become the data string "01AB". A Size of zero or less sends
    ''' a frame with no data, which is how a plain request with Data Nothing goes out.
    ''' </summary>
    Public Sub SendBinaryCommand(Command As Byte, ByRef Data As Object, Size As Integer)
        If Size > 0 Then
            Dim TempArr(Size - 1) As Byte
            Dim SB As New System.Text.StringBuilder()
            TempArr = RawSerialize(Data)
            For i = 0 To Size - 1
                SB.Append(TempArr(i).ToString("X2", ci))
            Next
            SendCommand(Command, SB.ToString)
        Else
            SendCommand(Command, "")
        End If

    End Sub

    ''' <summary>
    ''' Walks the ring from the read index toward the write index, one byte per step, until a whole
    ''' frame is found: an ACK byte, a command byte, payload bytes, an ETX byte and a checksum byte.
    ''' The read index moves past every examined byte, the checksum included, so bytes after a
    ''' finished frame stay in the ring for a later call.
    ''' </summary>
    Private Sub IxtetroStyleUnitSerialBufferHandler()
        'Ixtetro specific data handler

        If IxtetroStyleUnitSerialCommunicationStateMachine = sSerialStateMachine.MessageAvailable Or IxtetroStyleUnitSerialCommunicationStateMachine = sSerialStateMachine.ProcessingMessage Then
            'A message has been recieved and must be processed in order to receieve another one, exit.
            Exit Sub
        End If


        While ((IxtetroStyleUnitSerialCommunicationBufferCurrentByteIndex <> IxtetroStyleUnitSerialCommunicationBufferDataEndIndex) And (IxtetroStyleUnitSerialCommunicationStateMachine <> sSerialStateMachine.MessageAvailable) And (IxtetroStyleUnitSerialCommunicationStateMachine <> sSerialStateMachine.ProcessingMessage))
            'first thing's first, if an ACK is received anywhere out of order it can simply be tossed.
            If (IxtetroStyleUnitSerialCommunicationIncomingByteBuffer(IxtetroStyleUnitSerialCommunicationBufferCurrentByteIndex) = ACK) And (IxtetroStyleUnitSerialCommunicationStateMachine <> sSerialStateMachine.CheckSum) Then
                IxtetroStyleUnitSerialCommunicationStateMachine = sSerialStateMachine.Ack
            End If

            Select Case IxtetroStyleUnitSerialCommunicationStateMachine

                Case sSerialStateMachine.Ack

                    If IxtetroStyleUnitSerialCommunicationIncomingByteBuffer(IxtetroStyleUnitSerialCommunicationBufferCurrentByteIndex) = ACK Then
                        IxtetroStyleUnitSerialCommunicationStateMachine = sSerialStateMachine.Command
                        ' The checksum starts from the ACK value, so for a frame ACK, C, D1, ETX,
                        ' S the byte S must equal ACK Xor C Xor D1 Xor ETX.
                        IxtetroStyleUnitSerialCommunicationCheckSum = ACK
                        MessageBufferByteIndex = 0

                    End If

                Case sSerialStateMachine.Command
                    IxtetroStyleUnitSerialCommunicationStateMachine = sSerialStateMachine.Data
                    IxtetroStyleUnitSerialCommunicationMessageCommandByte = IxtetroStyleUnitSerialCommunicationIncomingByteBuffer(IxtetroStyleUnitSerialCommunicationBufferCurrentByteIndex)
                    IxtetroStyleUnitSerialCommunicationCheckSum = IxtetroStyleUnitSerialCommunicationCheckSum Xor IxtetroStyleUnitSerialCommunicationIncomingByteBuffer(IxtetroStyleUnitSerialCommunicationBufferCurrentByteIndex)

                Case sSerialStateMachine.Data
                    ' ETX is folded into the checksum before it is recognized, as the worked frame
                    ' at the Ack case shows.
                    IxtetroStyleUnitSerialCommunicationCheckSum = IxtetroStyleUnitSerialCommunicationCheckSum Xor IxtetroStyleUnitSerialCommunicationIncomingByteBuffer(IxtetroStyleUnitSerialCommunicationBufferCurrentByteIndex)


                    If IxtetroStyleUnitSerialCommunicationIncomingByteBuffer(IxtetroStyleUnitSerialCommunicationBufferCurrentByteIndex) = ETX Then
                        IxtetroStyleUnitSerialCommunicationStateMachine = sSerialStateMachine.CheckSum
                    Else
                        IxtetroStyleUnitSerialCommunicationMessageData(MessageBufferByteIndex) = IxtetroStyleUnitSerialCommunicationIncomingByteBuffer(IxtetroStyleUnitSerialCommunicationBufferCurrentByteIndex)

                        MessageBufferByteIndex += 1
                        ' A payload longer than 1400 bytes drops the frame: the 1401st byte sets
                        ' Ack and the parser waits for the next ACK.
                        If MessageBufferByteIndex > 1400 Then
                            IxtetroStyleUnitSerialCommunicationStateMachine = sSerialStateMachine.Ack
                        End If
                    End If

                Case sSerialStateMachine.CheckSum

                    ' A mismatch drops the frame without any report.
                    If IxtetroStyleUnitSerialCommunicationIncomingByteBuffer(IxtetroStyleUnitSerialCommunicationBufferCurrentByteIndex) = IxtetroStyleUnitSerialCommunicationCheckSum Then

                        IxtetroStyleUnitSerialCommunicationStateMachine = sSerialStateMachine.MessageAvailable
                    Else
                        IxtetroStyleUnitSerialCommunicationStateMachine = sSerialStateMachine.Ack
                    End If

                Case sSerialStateMachine.MessageAvailable
                Case sSerialStateMachine.ProcessingMessage
            End Select
            ' Wraps at BUFFER_LENGTH, so index 4095 advances to 0.
            IxtetroStyleUnitSerialCommunicationBufferCurrentByteIndex = (IxtetroStyleUnitSerialCommunicationBufferCurrentByteIndex + 1) Mod BUFFER_LENGTH
        End While
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. Each tick pulls bytes from the port on Mono, parses the ring,
    ''' then delivers at most one finished message.
    ''' </summary>
    Private Sub SerialDataProcessingTimer_Elapsed(sender As Object, e As EventArgs) Handles SerialDataProcessingTimer.Elapsed

        ' Elapsed can fire again while a tick is still running. This flag, tested and set in one
        ' step, makes the overlapping call return at once.
        Static InTimerTick As Integer = 0
        If Threading.Interlocked.Exchange(InTimerTick, 1) = 1 Then
            Exit Sub
        End If

        ' Errors from the manual read are swallowed so that parsing below still runs on this tick.
        If RunsOnMono AndAlso UnitSerialInterface.IsOpen Then
            Try
                CommunicationInterface_DataReceived(UnitSerialInterface, Nothing)
            Catch ex As Exception
            End Try
        End If
        IxtetroStyleUnitSerialBufferHandler()
        If IxtetroStyleUnitSerialCommunicationStateMachine = sSerialStateMachine.MessageAvailable Then
            ' ProcessingMessage keeps the parser away from the data buffer while handlers run, and
            ' Ack afterwards lets the next tick look for a new frame. MessageBufferByteIndex is at
            ' most 1400 here, so it fits the UInt16 length.
            IxtetroStyleUnitSerialCommunicationStateMachine = sSerialStateMachine.ProcessingMessage
            RaiseEvent IxtetroStyleUnitMessageReceived(IxtetroStyleUnitSerialCommunicationMessageCommandByte, IxtetroStyleUnitSerialCommunicationMessageData, MessageBufferByteIndex)
            IxtetroStyleUnitSerialCommunicationStateMachine = sSerialStateMachine.Ack
        End If
        ' Clearing the flag last lets the next Elapsed run the tick body again.
        InTimerTick = 0

    End Sub

    ''' <summary>
    ''' Runs on a SerialPort worker thread and copies what is available into the ring, starting at
    ''' the write index. It takes no more than the ring's free space; the rest waits in the port.
    ''' </summary>
    Private Sub CommunicationInterface_DataReceived(sender As Object, e As IO.Ports.SerialDataReceivedEventArgs) Handles UnitSerialInterface.DataReceived
        ' Free space is (read + 4095 - write) Mod 4096: with both indices at 10 the ring is empty
        ' and 4095 bytes fit; with write at 9 and read at 10 it is full and nothing is read.
        Dim SerialBytesToReadCount As Integer = Math.Min(UnitSerialInterface.BytesToRead, CInt((IxtetroStyleUnitSerialCommunicationBufferCurrentByteIndex + BUFFER_LENGTH - 1 - IxtetroStyleUnitSerialCommunicationBufferDataEndIndex) Mod BUFFER_LENGTH))
        Dim TempBuffer(SerialBytesToReadCount - 1) As Byte
        Dim RxBufferIdx As UInt32

        If SerialBytesToReadCount = 0 Then
            Exit Sub
        End If

        ' Read can return fewer bytes than asked for, and only those are copied.
        SerialBytesToReadCount = UnitSerialInterface.Read(TempBuffer, 0, SerialBytesToReadCount)

        For RxBufferIdx = 0 To SerialBytesToReadCount - 1
            ' Bytes are stored from the write index onward, wrapping at the ring end, and the
            ' write index is updated only after the whole copy.
            IxtetroStyleUnitSerialCommunicationIncomingByteBuffer((RxBufferIdx + IxtetroStyleUnitSerialCommunicationBufferDataEndIndex) Mod BUFFER_LENGTH) = TempBuffer(RxBufferIdx)

        Next

        IxtetroStyleUnitSerialCommunicationBufferDataEndIndex = (IxtetroStyleUnitSerialCommunicationBufferDataEndIndex + SerialBytesToReadCount) Mod BUFFER_LENGTH
    End Sub
End Class
