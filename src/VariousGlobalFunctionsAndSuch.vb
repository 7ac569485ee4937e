Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Module-level helpers for serial-port discovery through SetupAPI, hex and byte conversion,
''' structure marshalling, Intel HEX firmware loading, XOR and CRC checksums, and byte-scaled colour
''' conversion; callers use them without creating an instance.
''' </summary>
Module VariousGlobalFunctionsAndSuch

#Region "declare's those who come before"
    ''' <summary>
    ''' Declared as a class, so each SetupAPI call gets a pointer to these sequentially laid out
    ''' fields rather than a copy on the stack.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Class SP_DEVINFO_DATA
        Public cbSize As Integer
        Public ClassGuid As Guid
        Public DevInst As Integer
        Public Reserved As ULong
    End Class

    Public Structure SCROLLINFO
        Public cbSize As Integer
        Public fMask As Integer
        Public min As Integer
        Public max As Integer
        Public nPage As Integer
        Public nPos As Integer
        Public nTrackPos As Integer
    End Structure

    ''' <summary>
    ''' Holds parse state for one Intel HEX download; the two extended base addresses carry over
    ''' from line to line and are added to each later data record's 16-bit address.
    ''' </summary>
    Public Structure sSerialDownload
        Public UpdatingFirmware As Boolean
        Public FlashDownload As Boolean
        Public HexLine As Integer
        Public ByteCount As Integer
        Public ExtendedSegmentAddress As Integer
        Public ExtendedLinearAddress As Integer
        Public Address As Integer
        Public RecordType As Integer
        Public Data As String
        Public CheckSum As Integer
    End Structure

    ''' <summary>
    ''' Called twice in the enumeration code: first with a size of zero to learn how many GUIDs the
    ''' class name maps to, then with a buffer of that size.
    ''' </summary>
    <DllImport("setupapi.dll")> _
    Public Function SetupDiClassGuidsFromNameA(ClassN As String, ByRef guids As Guid, ClassNameSize As UInteger, ByRef ReqSize As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Passing 0 for the enumerator and IntPtr.Zero for the parent window means no enumerator
    ''' filter and no owner window.
    ''' </summary>
    <DllImport("setupapi.dll")> _
    Public Function SetupDiGetClassDevsA(ByRef ClassGuid As Guid, Enumerator As UInteger, hwndParent As IntPtr, Flags As UInteger) As IntPtr
    End Function

    <DllImport("setupapi.dll")> _
    Public Function SetupDiEnumDeviceInfo(DeviceInfoSet As IntPtr, MemberIndex As UInteger, DeviceInfoData As SP_DEVINFO_DATA) As Boolean
    End Function

    <DllImport("setupapi.dll")> _
    Public Function SetupDiDestroyDeviceInfoList(DeviceInfoSet As IntPtr) As Boolean
    End Function

    <DllImport("setupapi.dll")> _
    Public Function SetupDiGetDeviceRegistryPropertyA(DeviceInfoSet As IntPtr, DeviceInfoData As SP_DEVINFO_DATA, Propert As UInteger, PropertyRegDataType As UInteger, PropertyBuffer As System.Text.StringBuilder, PropertyBufferSize As UInteger, RequiredSize As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Flash sizes and base addresses that callers use to size firmware buffers and to compute the
    ''' offset passed to GetHexFileAndParseToBuffer.
    ''' </summary>
    Public Const STM32F091_FLASH_SIZE As Integer = &H40000
    Public Const STM32F071_FLASH_SIZE As Integer = &H20000
    Public Const STM32F303_FLASH_SIZE As Integer = &H20000
    Public Const STM32_STARTING_FLASH_ADDRESS As Integer = &H8000000
    Public Const Stm32F0NewApplicationCodeAddress As Integer = &H9800
#End Region

    Public Const PACKET_SIZE As Integer = 64

#Region "Globals, in camel case, the big necessary ones, they need to remain"

    ''' <summary>
    ''' Fixed culture for hex formatting, so the output of BinaryToHexAscii and
    ''' ChecksumComplicationCharactersPresent does not depend on the machine's regional settings.
    ''' </summary>
    Public ci As CultureInfo = New CultureInfo("en-us")

    ''' <summary>
    ''' Framing bytes are typed Object so they can go straight into Chr() when a packet string is
    ''' built.
    ''' </summary>
    Public STX As Object = 2
    Public ETX As Object = 3
    Public ACK As Object = 6
    Public NACK As Object = 21


    ''' <summary>
    ''' DIGCF_PRESENT limits enumeration to devices that are attached now; the SPDRP values choose
    ''' which registry property SetupDiGetDeviceRegistryPropertyA reads.
    ''' </summary>
    Public DIGCF_PRESENT As Integer = &H2
    Public MAX_DEV_LEN As Integer = 1000
    Public SPDRP_FRIENDLYNAME As Integer = &HC
    Public SPDRP_DEVICEDESC As Integer = &H0
    Public SPDRP_HARDWAREID As Integer = &H1
    Public WM_DEVICECHANGE As Integer = &H219
    Public DBT_DEVICEARRIVAL As Integer = &H8000
    Public DBT_DEVNODES_CHANGED As Integer = &H7
    Public WM_USER As Integer = &H400
    Public EM_GETSCROLLPOS As Integer = WM_USER + 221
    Public EM_SETSCROLLPOS As Integer = WM_USER + 222
#End Region


    ''' <summary>
    ''' Copies each column's Name onto the matching subitem so values can be looked up by column
    ''' key; subitem 0 is the item itself, so its name comes from column 0 and the loop starts at 1.
    ''' The item must already have one subitem per column, or SubItems(i) throws.
    ''' </summary>
    Public Sub InitiateListViewItemColumnNames(ByRef pListViewItem As ListViewItem, ByRef pListView As ListView)
        pListViewItem.Name = pListView.Columns(0).Name
        For i = 1 To pListView.Columns.Count - 1
            pListViewItem.SubItems(i).Name = pListView.Columns(i).Name
        Next i

    End Sub

    ''' <summary>
    ''' Looks up the present device at DeviceIndex in the named setup class and leaves its display
    ''' name in DeviceName. Returns 0 on success, -1 when the index is past the last device, -2 when
    ''' the class name resolves to no GUID, -3 when the device set cannot be opened, and -4 when no
    ''' name property can be read.
    ''' </summary>
    Function EnumerateDevices(DeviceIndex As UInteger, ClassName As String, DeviceName As StringBuilder) As Integer
        Dim mClassGuidSize As UInteger = &H0
        Dim mDeviceListGuidArray(0) As Guid
        Dim mDevInfoHandle As IntPtr
        Dim DevInfoData As SP_DEVINFO_DATA = New SP_DEVINFO_DATA

        ' returns the required size to store the guid in RequiredSize
        Dim bret As Boolean = SetupDiClassGuidsFromNameA(ClassName, mDeviceListGuidArray(0), mClassGuidSize, mClassGuidSize)

        ' A required size of zero means no setup class has this name.
        If mClassGuidSize = 0 Then
            DeviceName = New StringBuilder("")
            Return -2
        Else
            ' The first call fails when the one-element array is too small, so the array is
            ' resized to the reported count and the lookup is repeated; only the first GUID is
            ' used afterwards.
            If Not bret Then
                ReDim mDeviceListGuidArray(Convert.ToInt32(mClassGuidSize) - 1)
                bret = SetupDiClassGuidsFromNameA(ClassName, mDeviceListGuidArray(0), mClassGuidSize, mClassGuidSize)
                If Not bret Or mClassGuidSize = 0 Then
                    DeviceName = New StringBuilder("")
                    Return -2
                End If
            End If

            'Return device set for enumerated class here
            mDevInfoHandle = SetupDiGetClassDevsA(mDeviceListGuidArray(0), 0, IntPtr.Zero, DIGCF_PRESENT)


            ' An all-ones handle is INVALID_HANDLE_VALUE, which SetupDiGetClassDevsA returns on
            ' failure; no device list exists to destroy in that case.
            If mDevInfoHandle.ToInt32() = &HFFFFFFFF Then
                DeviceName = New StringBuilder("")
                Return -3
            End If

            ' SetupDiEnumDeviceInfo checks cbSize before writing into the structure, so it is
            ' filled in first.
            DevInfoData.cbSize = 28
            DevInfoData.DevInst = 0
            DevInfoData.ClassGuid = Guid.Empty
            DevInfoData.Reserved = 0
            ' Fails once DeviceIndex passes the last present device; GetPorts relies on this to
            ' end its loop.
            bret = SetupDiEnumDeviceInfo(mDevInfoHandle, DeviceIndex, DevInfoData)
            If Not bret Then
                SetupDiDestroyDeviceInfoList(mDevInfoHandle)
                DeviceName = New StringBuilder(String.Empty)
                Return -1
            End If


            'set the capacity to the max device name length
            DeviceName.Capacity = MAX_DEV_LEN
            ' The friendly name is tried first (for ports it usually contains the COM name), and
            ' the device description is the fallback; a False result compares equal to 0 here.
            If SetupDiGetDeviceRegistryPropertyA(mDevInfoHandle, DevInfoData, SPDRP_FRIENDLYNAME, 0, DeviceName, MAX_DEV_LEN, IntPtr.Zero) = 0 Then
                bret = SetupDiGetDeviceRegistryPropertyA(mDevInfoHandle, DevInfoData, SPDRP_DEVICEDESC, 0, DeviceName, MAX_DEV_LEN, IntPtr.Zero)
                If Not bret Then
                    SetupDiDestroyDeviceInfoList(mDevInfoHandle)
                    DeviceName = New StringBuilder("")
                    Return -4
                End If
            End If
            ' Every path that opened the device list destroys it before returning.
            SetupDiDestroyDeviceInfoList(mDevInfoHandle)

        End If

        Return 0
    End Function
    ''' <summary>
    ''' Asks for indexes 0, 1, 2 and so on until EnumerateDevices returns a non-zero code, and joins
    ''' the names with line feeds. The result ends in a line feed, so splitting it gives a trailing
    ''' empty entry, and entry order matches device index order, which GetPortIndexUsingName depends
    ''' on.
    ''' </summary>
    Function GetPorts() As String
        Dim mCurrentDevice As StringBuilder = New StringBuilder("")
        Dim mCurrentDevicesEnumerator As UInteger = 0
        Dim ret As Integer = 0
        Dim ReturnDevices As String = ""
        Do
            ret = EnumerateDevices(mCurrentDevicesEnumerator, "Ports", mCurrentDevice)
            mCurrentDevicesEnumerator += 1
            ' Any non-zero return code converts to True, so every error code, not only -1, ends
            ' the loop.
            If ret Then
                Exit Do
            Else
                ' One StringBuilder is reused; each successful property read overwrites its
                ' contents before it is appended.
                ReturnDevices = ReturnDevices + mCurrentDevice.ToString + ControlChars.Lf
            End If
        Loop
        Return ReturnDevices
    End Function
    ''' <summary>
    ''' Upper-cases the input and returns the first "COM" followed by digits, or Nothing when there
    ''' is none; for example "USB Serial Device (com12)" gives "COM12".
    ''' </summary>
    Function ReturnComPortFromString(InputString As String) As String
        Dim mReturnValue As String = Nothing
        Dim pattern As String = "(COM\d+)" 'looking for anything of the form COM7
        Dim matches As MatchCollection = Regex.Matches(InputString.ToUpper, pattern)

        If matches.Count > 0 Then
            'there should not be more than 1 match
            mReturnValue = matches.Item(0).Value
        End If
        Return mReturnValue
    End Function

#Region "Struct to Byte and Bytes to Struct"
    ''' <summary>
    ''' Replaces pStructure with a new boxed instance of its own runtime type, built from the bytes;
    ''' pStructure must therefore already hold a value so GetType can be called.
    ''' </summary>
    Sub RawBytesToStructure(ByRef RawData() As Byte, ByRef pStructure As Object)
        pStructure = BuildStructure(RawData, pStructure.GetType())

    End Sub

    ''' <summary>
    ''' Marshal.SizeOf gives the unmanaged, marshalled size, so the returned array follows the
    ''' marshalled field layout rather than the managed one.
    ''' </summary>
    Function RawSerialize(ByRef anything As Object) As Byte()

        ' determines the length of memory that is necessary to store the object
        Dim rawsize As Integer = Marshal.SizeOf(anything)

        ' memory is allocated. It is done in unmanaged way and it 
        ' requires to release the memory manually. In this case the
        ' memory is returned in IntPtr variable
        Dim rawdata As IntPtr = Marshal.AllocHGlobal(rawsize)

        ' the object is moved into the allocated array
        Marshal.StructureToPtr(anything, rawdata, False)

        ' the allocated memory is converted into managed array so it can be easily
        ' accessed and used from the .NET environment
        Dim rawDatas(rawsize - 1) As Byte
        Marshal.Copy(rawdata, rawDatas, 0, rawsize)

        ' the unmanaged memory that was allocated must be explicitly
        ' released by the programmer
        Marshal.FreeHGlobal(rawdata)

        ' the managed array is returned 
        Return rawDatas
    End Function

    ''' <summary>
    ''' Length counts output bytes, so AsciiString needs at least 2 * Length characters and pIn at
    ''' least Length elements; for example "1AFF" with Length 2 gives &amp;H1A, &amp;HFF.
    ''' </summary>
    Sub HexAsciiToBinary(ByRef AsciiString As String, ByRef pIn() As Byte, ByVal Length As Integer)
        'this operates 2 bytes at a time, so length must be half the length of the string to parse

        For i As Integer = 0 To Length - 1
            ' Prefixing "&h" lets the string-to-Byte conversion read the two characters as a hex
            ' literal; a non-hex character raises InvalidCastException.
            pIn(i) = CByte("&h" + AsciiString.Substring(i * 2, 2))
        Next

    End Sub

#End Region
#Region "Memcpy and memset"
    ''' <summary>
    ''' Copies the first Length bytes, both arrays starting at index 0; each array must hold at
    ''' least Length elements.
    ''' </summary>
    Sub MemCpy(ByRef pBufferOut() As Byte, ByRef pBufferIn() As Byte, ByVal Length As UInteger)
        ' Returns early because, when Length is 0, the loop bound Length - 1 cannot be held by the
        ' UInteger counter.
        If Length = 0 Then Exit Sub

        Dim Index As UInteger = 0
        For Index = 0 To Length - 1
            pBufferOut(Index) = pBufferIn(Index)
        Next

    End Sub

    ''' <summary>
    ''' Fills the first Length bytes with Value; used to pre-fill firmware buffers and structure
    ''' images.
    ''' </summary>
    Sub MemSet(ByRef pBuffer() As Byte, ByVal Value As Byte, ByVal Length As UInteger)
        For Index As UInteger = 0 To Length - 1
            pBuffer(Index) = Value
        Next
    End Sub

#End Region

#Region "Binary to printable hex and back" 'used to send commands
    ''' <summary>
    ''' Writes two upper-case hex digits per byte for the first Length bytes, so {&amp;H0A,
    ''' &amp;HFF} becomes "0AFF"; ToBytes and HexAsciiToBinary turn such strings back into bytes.
    ''' </summary>
    Function BinaryToHexAscii(ByRef Data() As Byte, ByVal Length As UInt16) As String
        Dim Result As New StringBuilder()
        For i As Integer = 0 To Length - 1
            Result.Append(Data(i).ToString("X2", ci))
        Next
        Return Result.ToString()
    End Function
    ''' <summary>
    ''' XORs the UTF-16 code of every character together, so "AB" gives &amp;H41 Xor &amp;H42 =
    ''' &amp;H03, and an empty string gives 0; for characters below 256 the result fits in a byte.
    ''' </summary>
    Function GenerateCheckSumCommand(ByVal Input As String) As Integer
        'verified with excel spreadsheet, I created AA in cell A2, and in A3 =BITXOR(A1, A2), gave me 6B
        'verified with two values, CMD1 and CMD2 also 
        Dim CheckSum As Integer = 0
        Dim SymbolAsInt As Integer
        Dim Index As Integer
        For Index = 0 To Input.Length - 1
            SymbolAsInt = AscW(Input.Substring(Index, 1))
            CheckSum = (SymbolAsInt Xor CheckSum)
        Next Index
        Return CheckSum

    End Function
#End Region


#Region "Anything routine"
    ''' <summary>
    ''' Pins the managed array so the garbage collector cannot move it while PtrToStructure reads
    ''' from its address; Buff must hold at least the marshalled size of MyType.
    ''' </summary>
    Function BuildStructure(ByVal Buff() As Byte, ByVal MyType As System.Type) As Object
        Dim ptr As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(Buff, System.Runtime.InteropServices.GCHandleType.Pinned)
        BuildStructure = System.Runtime.InteropServices.Marshal.PtrToStructure(ptr.AddrOfPinnedObject(), MyType)
        ptr.Free()
    End Function
#End Region


#Region "HexAscii to Structure"
    ''' <summary>
    ''' StructureData holds ASCII hex digits, two per output byte, and Length is the number of
    ''' output bytes; the decoded bytes are marshalled into a new instance of StructureReference's
    ''' type.
    ''' </summary>
    Sub ParseStructureData(ByRef StructureData() As Byte, ByRef StructureReference As Object, ByVal Length As UInt16)
        Dim RawBytes(Length - 1) As Byte
        Dim NibbleData As Byte = 0

        Dim UpperNibble As Byte = &H0 'this is assuming the data is pre-terminated, so only garbage is at the back

        For i As UInt16 = 0 To Length - 1

            UpperNibble = StructureData(i * 2)
            ' Codes above '9' (&H39) are treated as letters, and subtracting &H37 maps 'A'..'F' to
            ' 10..15, so upper-case hex digits are expected; for example "3F" gives 3 and 15.
            If UpperNibble > &H39 Then
                UpperNibble -= &H37
            Else
                UpperNibble -= &H30
            End If
            NibbleData = StructureData((i * 2) + 1)
            If NibbleData > &H39 Then
                NibbleData -= &H37
            Else
                NibbleData -= &H30
            End If
            ' Shift binds tighter than Or, so this is (upper << 4) Or lower, for example 3 << 4 Or
            ' 15 = &H3F.
            RawBytes(i) = UpperNibble << 4 Or NibbleData

        Next i
        StructureReference = BuildStructure(RawBytes, StructureReference.GetType)

    End Sub
#End Region

    ''' <summary>
    ''' Reads the text as a Double number of seconds, fractions allowed, and adds it to the UTC
    ''' epoch; "86400" gives exactly one day after the epoch, with Kind Utc.
    ''' </summary>
    Function UnixToDateTime(ByVal strUnixTime As String) As DateTime
        Dim NumSeconds As Double
        NumSeconds = CType(strUnixTime, Double)
        Dim dtDateTime As New DateTime(1970, 1, 1, 0, 0, 0, 0, System.DateTimeKind.Utc)
        dtDateTime = dtDateTime.AddSeconds(NumSeconds)
        Return dtDateTime
    End Function
    ''' <summary>
    ''' Whole seconds since the 1970 epoch; the fractional TotalSeconds is rounded when it is stored
    ''' in an Integer and then widened to UInteger on return.
    ''' </summary>
    Function GetEpochTime() As UInteger

        Dim start As DateTime = New DateTime(1970, 1, 1)
        Dim epochTimeSeconds As Integer = (DateTime.UtcNow - start).TotalSeconds
        Return epochTimeSeconds
    End Function
    Function StringToBytes(ByVal Data As String) As Byte()
        ' Code page 28591 (ISO-8859-1) maps each character from 0 to 255 to a single byte of the
        ' same value.
        Return System.Text.Encoding.GetEncoding(28591).GetBytes(Data)
    End Function

    ''' <summary>
    ''' Builds a Length-byte image where every byte equals Value and marshals it into a new instance
    ''' of pStructure's type, so &amp;HFF sets every field to all ones; Length should cover the
    ''' marshalled size.
    ''' </summary>
    Sub InitializeStructureWithValue(ByRef pStructure As Object, ByVal Value As Byte, ByVal Length As UInt16)
        Dim RawBytes(Length - 1) As Byte
        'fill that up with the value
        MemSet(RawBytes, Value, Length)
        pStructure = BuildStructure(RawBytes, pStructure.GetType)
    End Sub

    ''' <summary>
    ''' Downloads an Intel HEX file and writes its data records into pBuffer at (record address +
    ''' extended bases - BufferOffsetToSubtractOut). The URL is the configured server plus
    ''' "/Firmware/Project" + ProjectId as two hex digits + "/Project" + ProjectId, ProjectSubId and
    ''' Revision each in hex; for example 3, 1, 10 gives ".../Project03/Project31A.hex".
    ''' </summary>
    Sub GetHexFileAndParseToBuffer(ByVal ProjectId As Byte, ByVal ProjectSubId As Byte, ByVal Revision As Byte, ByRef pBuffer() As Byte, BufferOffsetToSubtractOut As UInteger)
        Dim request As WebClient = New WebClient()

        Dim url As String = System.Configuration.ConfigurationManager.AppSettings("FirmwareServer") + "/Firmware/Project" + ProjectId.ToString("X2") + "/Project" + ProjectId.ToString("X1") + ProjectSubId.ToString("X1") + Revision.ToString("X1") + ".hex"

        ' Pre-filling with &HFF means bytes that no data record covers stay &HFF, which
        ' IsAnAllFFFirmwarePacket can detect later.
        MemSet(pBuffer, 255, pBuffer.Length)
        Dim Data As sSerialDownload
        Data = New sSerialDownload
        Data.ExtendedLinearAddress = &H0
        Data.ExtendedSegmentAddress = &H0

        Using reader As New StreamReader(request.OpenRead(url))

            Dim line As String
            Do
                line = reader.ReadLine()
                If line Is Nothing Then Exit Do
                Data.HexLine += 1
                ' Each record is ':' then a count (chars 1-2), an address (3-6), a type (7-8),
                ' data from char 9, and a checksum in the last two chars; assigning the "&H"
                ' string to an Integer converts it as a hex literal.
                Data.RecordType = "&H" + line.Substring(7, 2)
                Select Case Data.RecordType
                    Case 0 'data record
                        Data.ByteCount = "&h" + line.Substring(1, 2)
                        Data.Address = "&h" + line.Substring(3, 4)
                        Data.Data = line.Substring(9, Data.ByteCount * 2)
                        Data.CheckSum = "&h" + line.Substring(line.Length - 2, 2)

                        ' Example: a type 4 record with data "0800" sets the linear base to
                        ' &H08000000; a following data record at &H9800, with an offset of
                        ' &H08009800, lands at buffer index 0.
                        Dim RawBytes(Data.ByteCount - 1) As Byte
                        HexAsciiToBinary(Data.Data, RawBytes, Data.ByteCount)
                        'we have to adjust this: Hex File we save at - STM32_STARTING_FLASH_ADDRESS + Stm32F0NewApplicationCodeAddress')  
                        'currently in Project3's hex file, the hex file starts at 0x08000000 + Stm32F0NewApplicationCodeAddress', so paste the data into the buffer at BufferOffsetToSubtractOut which is STM32_STARTING_FLASH_ADDRESS + Stm32F0NewApplicationCodeAddress 
                        System.Buffer.BlockCopy(RawBytes, 0, pBuffer, Data.Address + Data.ExtendedLinearAddress + Data.ExtendedSegmentAddress - BufferOffsetToSubtractOut, Data.ByteCount)
                    Case 2
                        Data.ByteCount = "&h" + line.Substring(1, 2)
                        Data.Address = "&h" + line.Substring(3, 4)
                        ' A type 2 record gives a segment base that is multiplied by 16 to form a
                        ' byte address.
                        Data.ExtendedSegmentAddress = ("&h" + line.Substring(9, Data.ByteCount * 2)) * 16
                        Data.CheckSum = "&h" + line.Substring(line.Length - 2, 2)
                    Case 4
                        Data.ByteCount = "&h" + line.Substring(1, 2)
                        Data.Address = "&h" + line.Substring(3, 4)
                        ' A type 4 record gives the upper 16 bits of a 32-bit address, hence the
                        ' shift by 16.
                        Data.ExtendedLinearAddress = ("&h" + line.Substring(9, Data.ByteCount * 2)) << 16
                        Data.CheckSum = "&h" + line.Substring(line.Length - 2, 2)
                    ' Other record types, such as end-of-file or start-address records, change no
                    ' state.
                    Case Else
                End Select
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Counts leading &amp;HFF bytes and stops at the first other value, so it returns True only
    ''' when the first Length bytes are all &amp;HFF; a Length of 0 also returns True, since both
    ''' counts are then zero.
    ''' </summary>
    Function IsAnAllFFFirmwarePacket(ByRef pBuffer() As Byte, ByVal Length As UInteger) As Boolean
        Dim FFByteCount As Integer = 0
        For i As Integer = 0 To Length - 1
            If pBuffer(i) = &HFF Then
                FFByteCount += 1
            Else
                Exit For
            End If
        Next i
        If FFByteCount = Length Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Both strings need at least 12 characters: a year (chars 0-3), month (4-5) and day (6-7),
    ''' then a two-character field (8-9) and two single characters (10 and 11). It returns True only
    ''' when chars 8 to 11 match in both strings, the date fields are numeric, and the unit's date
    ''' is earlier than the hex file's.
    ''' </summary>
    Function CompareFirmwareToServerVersion(ByVal HexFileFirmwareVersion As String, ByVal UnitFirmwareVersion As String) As Boolean
        Dim FirmwareNeedsRefresh As Boolean = False
        'Firmware version looks like this 20343011
        'parse it like this
        Dim DayHexFile As String = HexFileFirmwareVersion.Substring(6, 2)
        Dim MonthHexFile As String = HexFileFirmwareVersion.Substring(4, 2)
        Dim YearHexFile As String = HexFileFirmwareVersion.Substring(0, 4)
        Dim YearMonthDiffHexFile As String = HexFileFirmwareVersion.Substring(11, 1)
        Dim JadeOrSolaceMonthHexFile As String = HexFileFirmwareVersion.Substring(8, 2)
        Dim JadeOrSolaceYearHexFile As String = HexFileFirmwareVersion.Substring(10, 1)


        Dim DayUnitFirmware As String = UnitFirmwareVersion.Substring(6, 2)
        Dim MonthUnitFirmware As String = UnitFirmwareVersion.Substring(4, 2)
        Dim YearUnitFirmware As String = UnitFirmwareVersion.Substring(0, 4)
        Dim YearMonthDiffUnitFirmware As String = UnitFirmwareVersion.Substring(11, 1)
        Dim JadeOrSolaceMonthUnitFirmware As String = UnitFirmwareVersion.Substring(8, 2)
        Dim JadeOrSolaceYearUnitFirmware As String = UnitFirmwareVersion.Substring(10, 1)

        ' When the date fields are not all numeric, or chars 8-9 differ, nothing is compared and
        ' False is returned.
        If JadeOrSolaceMonthUnitFirmware = JadeOrSolaceMonthHexFile And IsNumeric(YearHexFile) And IsNumeric(MonthHexFile) And IsNumeric(DayHexFile) And IsNumeric(YearUnitFirmware) And IsNumeric(MonthUnitFirmware) And IsNumeric(DayUnitFirmware) Then
            If YearMonthDiffHexFile <> YearMonthDiffUnitFirmware Then
                Return False
            ElseIf JadeOrSolaceMonthHexFile <> JadeOrSolaceMonthUnitFirmware Then
                Return False
            End If
            If JadeOrSolaceYearHexFile <> JadeOrSolaceYearUnitFirmware Then Return False
            ' The DateTime constructor throws if a month or day is out of range, for example month
            ' "13".
            Dim dtHex As New DateTime(CInt(YearHexFile), CInt(MonthHexFile), CInt(DayHexFile))
            Dim dtUnit As New DateTime(CInt(YearUnitFirmware), CInt(MonthUnitFirmware), CInt(DayUnitFirmware))
            Dim CompareResult As Integer = 0  'A returned integer that is zero indicates that the two values are equal, less than zero indicates the first value is earlier than the second, and greater than zero indicates the first value is greater than the second
            'Now Compare
            'lower month lower year
            Dim MonthDiff As Byte = 0
            MonthDiff = Convert.ToByte(YearMonthDiffHexFile) - Convert.ToByte(YearMonthDiffUnitFirmware)
            ' Date.Compare is negative when the unit's date comes before the file's date; for two
            ' strings that differ only in day, 01 against 15, the unit needs the refresh.
            CompareResult = Date.Compare(dtUnit, dtHex)
            If CompareResult < 0 Or MonthDiff > 0 Then
                Return True
            End If

        End If
        Return FirmwareNeedsRefresh
    End Function
    ''' <summary>
    ''' Decodes as ASCII, so bytes above &amp;H7F become '?', and removes every NUL character,
    ''' wherever it is, so zero-padded fixed-length fields come back as plain text.
    ''' </summary>
    Function BytestoSanitizedString(ByRef Data() As Byte) As String
        Dim NewString As String = System.Text.Encoding.ASCII.GetString(Data)
        NewString = NewString.Replace(vbNullChar, "")
        Return NewString
    End Function
    ''' <summary>
    ''' Reads the string two hex digits at a time, either letter case, so "0aFF" gives {&amp;H0A,
    ''' &amp;HFF}; an empty string gives an empty array, and an odd length makes the last Substring
    ''' throw.
    ''' </summary>
    Function ToBytes(ByVal hexStr As String) As Byte()
        Dim m_list As New List(Of Byte)()

        For i As Integer = 0 To hexStr.Length - 1 Step 2
            m_list.Add(Byte.Parse(hexStr.Substring(i, 2), NumberStyles.HexNumber))
        Next

        Return m_list.ToArray()
    End Function
    ''' <summary>
    ''' Builds the frame a command would be sent as (STX, the command character, the serialized data
    ''' in hex ASCII, ETX), XORs its characters with GenerateCheckSumCommand, and returns True when
    ''' that checksum equals &amp;H17.
    ''' </summary>
    Function ChecksumComplicationCharactersPresent(ByVal Command As Byte, ByRef pData As Object, ByVal Length As UInteger) As Boolean
        Dim RetVal As Boolean = False
        Dim CheckSum As Integer
        Dim SendPacket As String = ""
        Dim rawBytes(Length - 1) As Byte
        Dim RawDataAsHexAscii As New StringBuilder()

        'need an ASCII hex command
        rawBytes = RawSerialize(pData)
        For i As Integer = 0 To Length - 1
            RawDataAsHexAscii.Append(rawBytes(i).ToString("X2", ci))
        Next
        SendPacket = Chr(STX) & ChrW(Command) & RawDataAsHexAscii.ToString & Chr(ETX)
        CheckSum = VariousGlobalFunctionsAndSuch.GenerateCheckSumCommand(SendPacket)
        If CheckSum = &H17 Then RetVal = True
        Return RetVal
    End Function

#Region "RGB to HSV"

    ''' <summary>
    ''' Byte-scaled HSV: H from 0 to 255 is split into three sectors of about 85 (red to green,
    ''' green to blue, blue to red), each with a rising half and a falling half of 43 steps. The
    ''' pure hue is computed at brightness V and then lifted toward V by saturation; V = 0 gives
    ''' black, and S = 0 gives the grey (V, V, V).
    ''' </summary>
    Sub HSVtoRGB(H As Byte, S As Byte, V As Byte, ByRef R As Byte, ByRef G As Byte, ByRef B As Byte)
        If V = 0 Then
            R = 0
            G = 0
            B = 0
        ElseIf S = 0 Then
            R = V
            G = V
            B = V
        Else
            Dim MaxValue As Byte = V
            ' MinValue is V scaled by S, and FlipIndex = V - MinValue becomes the floor for every
            ' channel after the final step.
            Dim MinValue As Byte = CByte(S / 255 * MaxValue)
            Dim FlipIndex As Byte = MaxValue - MinValue
            Dim FlipValue As Single
            Select Case H
                ' Case Else takes hues below 85; a FlipValue under 1 is the rising half of a
                ' sector, and from 1 upward the other channel is at full value and this one falls.
                Case Is >= 170
                    FlipValue = (H - 170) / 43
                    If FlipValue < 1 Then
                        B = MaxValue
                        R = MaxValue * FlipValue
                    Else
                        R = MaxValue
                        B = MaxValue * (2 - FlipValue)
                    End If
                    G = 0
                Case Is >= 85
                    FlipValue = (H - 85) / 43
                    If FlipValue < 1 Then
                        G = MaxValue
                        B = MaxValue * FlipValue
                    Else
                        B = MaxValue
                        G = MaxValue * (2 - FlipValue)
                    End If
                    R = 0
                Case Else 'Is < 85
                    FlipValue = H / 43
                    If FlipValue < 1 Then
                        R = MaxValue
                        G = MaxValue * FlipValue
                    Else
                        G = MaxValue
                        R = MaxValue * (2 - FlipValue)
                    End If
                    B = 0
            End Select
            ' Remaps each channel from 0..V into FlipIndex..V; for V = 200 and S = 100, MinValue =
            ' 78 and FlipIndex = 122, so a channel at 200 stays 200 and a channel at 0 becomes
            ' 122.
            R = (R / MaxValue * (MaxValue - FlipIndex)) + FlipIndex
            G = (G / MaxValue * (MaxValue - FlipIndex)) + FlipIndex
            B = (B / MaxValue * (MaxValue - FlipIndex)) + FlipIndex
        End If
    End Sub

#End Region

    ''' <summary>
    ''' XORs every byte in the list, so {&amp;H02, &amp;H41} gives &amp;H43; the list must not be
    ''' empty, because item 0 is read first.
    ''' </summary>
    Private Function ChecksumFromArrayList(ByRef DataArrayList As List(Of Byte)) As Byte
        Dim Checksum As Byte = CByte(DataArrayList(0))
        For i As Integer = 1 To DataArrayList.Count - 1
            Checksum = DataArrayList(i) Xor Checksum
        Next
        Return Checksum
    End Function
    ' reads input string, including non-printing Command Complication Codes, output is the resulting bytes. 
    'For example, replace '$0A' with [LF] ASCII character. (x0A = 10 Dec = Octal 12). 
    Function ExamineForMacros(InputString As String) As Byte()
        ' The pattern is in capturing groups, so Regex.Split keeps each matched token as a piece,
        ' and the final (.) makes every other character a piece of its own, with empty strings in
        ' between that the loop skips.
        Dim pattern As String = "(\${2})|(\#{2})|(\$[0-9a-fA-F]{2})|(\$[0-9]{3})|(%XOR)|(.)" 'looking for anything as in this pattern: $[0-9a-fA-F]{2}|[.]|
        Dim pieces() As String = Regex.Split(InputString, pattern)
        Dim DataStream As New List(Of Byte)
        For Each piece As String In pieces
            If piece.Length > 0 Then
                If piece.Contains("$") Then
                    If piece = "$$" Then 'index is special, it should probably be a byte
                        DataStream.Add(&H24)
                    Else
                        Dim tempPiece As String = piece.Replace("$", "")
                        ' "$0A" leaves "0A", which the "&h" prefix lets IsNumeric accept, and it
                        ' becomes the byte 10; a lone "$" leaves an empty string and adds nothing.
                        If IsNumeric(tempPiece) Or IsNumeric("&h" + tempPiece) Then DataStream.Add(CByte("&H" + tempPiece.ToUpper()))
                    End If
                ElseIf piece.Contains("#") Then
                    If piece = "##" Then
                        DataStream.Add(&H23)
                    Else
                        ' The pattern has no '#' plus digits token, so a single '#' arrives on its
                        ' own and, being empty after the Replace, adds nothing.
                        Dim tempPiece As String = piece.Replace("#", "")
                        If IsNumeric(tempPiece) Then
                            DataStream.Add(CByte(tempPiece.ToUpper()))

                        End If
                    End If
                ElseIf piece.Contains("%XOR") Then
                    ' %XOR appends the XOR of every byte emitted before it, so at least one byte
                    ' must come earlier in the input.
                    DataStream.Add(ChecksumFromArrayList(DataStream))
                Else
                    ' Any other single character is added as its character code.
                    DataStream.Add(Asc(piece))
                End If
            End If
        Next
        Dim Result As Byte() = DataStream.ToArray
        Return Result


    End Function


    ''' <summary>
    ''' Each numeric piece overwrites the result, so the number returned is the last one in the
    ''' string, for example "COM3 (USB 2)" gives 2; -1 is returned when the string contains no
    ''' number.
    ''' </summary>
    Function ReturnFirstFloatInString(InputString As String) As Single
        Dim ExtractedFloat As Single = -1
        Dim pattern As String = "([-+]?\d*\.\d+|\d+)" 'match any float value https://stackoverflow.com/questions/14379430/regex-tester-for-float-number
        Dim pieces() As String = Regex.Split(InputString, pattern)
        For Each piece As String In pieces
            If piece.Length > 0 Then

                If IsNumeric(piece) Then
                    ExtractedFloat = CSng(piece)
                End If

            End If
        Next
        Return ExtractedFloat
    End Function

    ''' <summary>
    ''' Stops at the first numeric piece, so "COM12" gives 12; CInt rounds a decimal piece such as
    ''' "2.5", and -1 means no number was found.
    ''' </summary>
    Function ReturnFirstIntInString(InputString As String) As Integer
        Dim ExtractedInteger As Integer = -1
        Dim pattern As String = "([-+]?\d*\.\d+|\d+)" 'match any float value https://stackoverflow.com/questions/14379430/regex-tester-for-float-number
        Dim pieces() As String = Regex.Split(InputString, pattern)
        For Each piece As String In pieces
            If piece.Length > 0 Then
                If IsNumeric(piece) Then
                    ExtractedInteger = CInt(piece)
                    Exit For
                End If

            End If
        Next
        Return ExtractedInteger
    End Function


#Region "Manual CRC"
    ''' <summary>
    ''' Builds a reflected (low bit first) lookup table: each index is shifted right eight times,
    ''' and the polynomial is XORed in whenever the bit shifted out is 1. CalculateCrc indexes the
    ''' table with a byte, so the table needs 256 entries.
    ''' </summary>
    Sub InitCrcLookupTable(ByRef pCrcTable() As UInteger, ByVal DefaultPolynomial As UInteger)
        Dim crc As UInteger
        For i As Integer = 0 To pCrcTable.Length - 1
            crc = CType(i, UInteger)
            For j As Integer = 0 To 7
                If (crc And &H1) > 0 Then
                    crc = (crc >> 1) Xor DefaultPolynomial
                Else
                    crc = crc >> 1
                End If
            Next
            pCrcTable(i) = crc
        Next
    End Sub


    ''' <summary>
    ''' Runs the table-driven reflected CRC from StartIndexOffet to the end of the array, starting
    ''' from all ones; the register is returned with no final XOR applied.
    ''' </summary>
    Function CalculateCrc(ByRef pBuffer() As Byte, ByVal StartIndexOffet As UInteger, ByRef pCrcLookupTable() As UInteger) As UInteger
        Dim LocalCrcValue As UInteger = &HFFFFFFFFUI
        Dim DataByte As Byte
        Dim CrcByte As Byte
        Dim TempVal As UInteger

        For DataByteIndex As UInteger = StartIndexOffet To pBuffer.Length - 1
            ' C equivalent: crc = (crc >> 8) ^ crcTable[(uint8_t)crc ^ d];
            ' processed here one byte at a time
            TempVal = pBuffer(DataByteIndex)
            DataByte = CByte(LocalCrcValue And &HFF)
            CrcByte = DataByte Xor TempVal
            ' The low byte of the running CRC is XORed with the data byte to choose a table entry,
            ' which is then XORed into the CRC shifted right by 8.
            LocalCrcValue = (LocalCrcValue >> 8) Xor pCrcLookupTable(CrcByte)
        Next

        Return LocalCrcValue
    End Function
#End Region

    ''' <summary>
    ''' Takes the number in Name and finds the first enumerated port whose description has the same
    ''' number, returning its index in GetPorts order, which is also the index EnumerateDevices and
    ''' GetHardwareId use. Returns 2147483647 when nothing matches.
    ''' </summary>
    Function GetPortIndexUsingName(Name As String) As UInteger

        Dim PortIndexUsingName As UInteger = 2147483647 'bail if the comparison is larger than any legit value
        ' The number found in Name is stored as a Byte, so it must lie from 0 to 255.
        Dim TargetValue As Byte = ReturnFirstFloatInString(Name)
        Dim ActivePortsArray() As String = GetPorts.Split(ControlChars.Lf)
        For Index As UInteger = 0 To ActivePortsArray.Count - 1

            ' The trailing empty entry from the split yields -1, which never equals a Byte value.
            Dim CurrentPortValue As Single = ReturnFirstFloatInString(ActivePortsArray(Index))

            If CurrentPortValue = TargetValue Then
                ' Found a match
                PortIndexUsingName = Index
                Exit For
            End If

        Next Index


        Return PortIndexUsingName

    End Function
    ' Wireless uses this function
    ' Wired uses this function to check the HWID before sending certain commands
    Function GetHardwareId(ByVal PortName As String) As String

        Dim mCurrentDevice As StringBuilder = New StringBuilder("")
        ' With the no-match index from GetPortIndexUsingName, SetupDiEnumDeviceInfo fails and the
        ' function returns "-1"; every integer error code here comes back as its string form.
        Dim mCurrentDevicesEnumerator As UInteger = GetPortIndexUsingName(PortName)
        Dim mClassGuidSize As UInteger = &H0 ' Needed for call to SetupDiClassGuidsFromNameA

        Dim mDeviceListGuidArray(0) As Guid ' Needed for call to SetupDiClassGuidsFromNameA
        Dim mDevInfoHandle As IntPtr

        ' returns the required size to store the guid in RequiredSize
        Dim ret As Boolean = SetupDiClassGuidsFromNameA("Ports", mDeviceListGuidArray(0), mClassGuidSize, mClassGuidSize)

        If (mClassGuidSize = 0) Then
            mCurrentDevice = New StringBuilder("")
            Return -2
        Else
            If (ret = False) Then
                ' Annoying, need to redim to match the array size requested
                ReDim mDeviceListGuidArray(Convert.ToInt32(mClassGuidSize) - 1)

                ret = SetupDiClassGuidsFromNameA("Ports", mDeviceListGuidArray(0), mClassGuidSize, mClassGuidSize)

                If (ret = False Or mClassGuidSize = 0) Then
                    mCurrentDevice = New StringBuilder("")
                    Return -2
                End If
            End If

            ' Return device set for enumerated class here
            mDevInfoHandle = SetupDiGetClassDevsA(mDeviceListGuidArray(0), 0, IntPtr.Zero, DIGCF_PRESENT)

            If (mDevInfoHandle.ToInt32() = &HFFFFFFFF) Then
                mCurrentDevice = New StringBuilder("")
                Return -3
            End If

            Dim mdiDevInfoData As SP_DEVINFO_DATA = New SP_DEVINFO_DATA()

            mdiDevInfoData.cbSize = 28
            mdiDevInfoData.DevInst = 0
            mdiDevInfoData.ClassGuid = Guid.Empty
            mdiDevInfoData.Reserved = 0

            ret = SetupDiEnumDeviceInfo(mDevInfoHandle, mCurrentDevicesEnumerator, mdiDevInfoData)

            If Not ret Then
                ' Clean and get out
                SetupDiDestroyDeviceInfoList(mDevInfoHandle)
                mCurrentDevice = New StringBuilder("")
                Return -1
            End If

            ' Device found
            mCurrentDevice.Capacity = MAX_DEV_LEN ' Max Device Name
            ' The hardware ID property holds several NUL-separated strings, and StringBuilder
            ' marshalling stops at the first NUL, so only the first ID is returned.
            ret = SetupDiGetDeviceRegistryPropertyA(mDevInfoHandle, mdiDevInfoData, SPDRP_HARDWAREID, 0, mCurrentDevice, MAX_DEV_LEN, IntPtr.Zero)

            If Not ret Then
                ' Clean and get out
                SetupDiDestroyDeviceInfoList(mDevInfoHandle)
                mCurrentDevice = New StringBuilder("")
                Return -4
            Else
                SetupDiDestroyDeviceInfoList(mDevInfoHandle)
                Return mCurrentDevice.ToString
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns True when the port's hardware ID contains both the "VID_0483" and the "PID_5740"
    ''' substrings; error strings such as "-1" contain neither, so they return False.
    ''' </summary>
    Function IsSelveniaCircuitSerialInterface(ByVal ComPortName As String) As Boolean
        Dim FoundMatch As Boolean
        Dim HardwareId As String = GetHardwareId(ComPortName)
        FoundMatch = False

        If HardwareId.Contains("VID_0483") And HardwareId.Contains("PID_5740") Then
            FoundMatch = True
        End If
        Return FoundMatch
    End Function
End Module
