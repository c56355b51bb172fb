''' <summary>
''' Drives the HID devices held in the shared mHID device table. Every public operation takes a
''' table index, builds an output report that carries a command code and exchanges it through
''' UsbWriteRead, which returns the reply with the report ID removed so the payload starts at index
''' 0. CheckUSB must run first: it enumerates the devices, optionally keeps only those that pass the
''' IsDFBDRV probe, caches each device's two hardware-information bytes and reorders the table by
''' card number. Those cached bytes, tested through fHardInfo and fHardInfo2, choose the scale
''' factors that GetPD, the temperature methods and the Val2Dac/Dac2Val conversions apply. GetPD and
''' PowerLockSetupRead leave decoded results in shared fields that the parameterless properties
''' return afterwards. Device-change notices from the optional hidden form start a one-second timer
''' whose tick raises tmDEVICECHANGE.
''' </summary>
Public Class tmHIDLD

    ''' <summary>
    ''' Set by CheckUSB after a successful enumeration and cleared by the first read of Updates, so
    ''' each enumeration is reported only once.
    ''' </summary>
    Dim bUpdates As Boolean = False
    ''' <summary>
    ''' Collects the log that CheckUSB writes: the property text, each device path and the final
    ''' count. It grows until Contents drains it.
    ''' </summary>
    Dim stbContents As New Text.StringBuilder
    ''' <summary>
    ''' Per-device cache of the last GetEEPROM or Get30Data reply, for indices 0 to 20. GetTempE,
    ''' GetBiasE, GetLDCurrentE and GetDCCurrentE read bytes 13 to 20 of it, so one of those reads
    ''' must come first for the same index.
    ''' </summary>
    Dim EEPdat(20)() As Byte

    ''' <summary>
    ''' Created only when the constructor is asked to create it; its tmDEVICECHANGE event is what
    ''' starts the debounce timer.
    ''' </summary>
    WithEvents frmA As Form1
    ''' <summary>
    ''' Raised one timer interval after the first device-change notice of a burst, or at once by
    ''' RaiseDEVICECHANGE.
    ''' </summary>
    Event tmDEVICECHANGE(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Holds the float decoded from bytes 21 to 24 of the last GetPD reply. It is shared by all
    ''' devices, so it reflects whichever device was polled last.
    ''' </summary>
    Dim OCBT_coef As Single
    ''' <summary>
    ''' sValA, sValB and the three integers below are filled only by PowerLockSetupRead. They are
    ''' shared across devices, like OCBT_coef.
    ''' </summary>
    Dim sValA As Single
    Dim sValB As Single
    Dim iTempMax, iTempMin, iMode As Integer

    ''' <summary>
    ''' Bit numbers that fHardInfo tests against the first cached hardware byte (EEPROM address 44).
    ''' For example, bit 5 (_hdDA2_048V_DA3V) selects the alternate conversion constants throughout.
    ''' _hdInvalid_Valid is used with fHardInfo2 in the code below.
    ''' </summary>
    Private _hdTemp60_40 As Integer = 0
    Private _hdNone_LongShort As Integer = 1
    Private _hdPulseWidth_Fix As Integer = 2
    Private _hdAnalogTEC_ICTEC As Integer = 3
    Private _hdDA3SOA_DA3TECIMAX As Integer = 4
    Private _hdDA2_048V_DA3V As Integer = 5
    Private _hdInvalid_Valid As Integer = 7
    ''' <summary>
    ''' Bit numbers that fHardInfo2 tests against the second cached hardware byte (EEPROM address
    ''' 49).
    ''' </summary>
    Private _hdNoOCBT As Integer = 0
    Private _hdBdTemp9or11 As Integer = 1
    Private _hd200mA_500mA As Integer = 2
    Private _hdPWEEP_Protect As Integer = 3
    Private _hdTemp70_60 As Integer = 4
    Private _hdPowerLimit As Integer = 5

    ''' <summary>
    ''' Bit number tested by fHardInfo3, which reads EEP_HardInfo3 from the device on every call.
    ''' </summary>
    Private _hdAnalogModulation As Integer = 0

    ''' <summary>
    ''' EEPROM byte addresses passed to GetEEPROM and SetEEPROM. EEP_OCBT_A and EEP_OCBT_B each
    ''' start a four-byte float, and EEP_PLIMITL starts a two-byte value.
    ''' </summary>
    Public ReadOnly EEP_PGSTAT As Integer = 4
    Public ReadOnly EEP_OCBT_A As Integer = 186
    Public ReadOnly EEP_OCBT_B As Integer = 190
    Public ReadOnly EEP_PulseWidth As Integer = 21
    Public ReadOnly EEP_PulseWidth1 As Integer = 22
    Public ReadOnly EEP_CRLIMITH As Integer = 42
    Public ReadOnly EEP_CRLIMIT2H As Integer = 184
    Public ReadOnly EEP_PLIMITL As Integer = 194
    Public ReadOnly EEP_PLIMITH As Integer = 195
    ''' <summary>
    ''' A command code, not an EEPROM address; IgnoreOverLightLimit sends it directly.
    ''' </summary>
    Public ReadOnly CMD_IGNORE_OVER_LIGHT_LIMIT As Integer = 35
    Public ReadOnly EEP_HardInfo3 As Integer = 200

    ''' <summary>
    ''' With bMkWinProc the form is shown and then hidden, so it exists as a window without
    ''' appearing, and its device-change event can arm the timer. The timer gets a one-second
    ''' interval and is left stopped. Coexistence filtering in CheckUSB starts enabled. An exception
    ''' is only shown in a message box, which can leave the object partly set up.
    ''' </summary>
    Public Sub New(bMkWinProc As Boolean)

        Try
            If bMkWinProc Then
                frmA = New Form1
                frmA.Show()
                frmA.Visible = False
            End If
            mHID.tmInitHID()
            mHID.tmrInt.Interval = System.TimeSpan.FromMilliseconds(1000)
            AddHandler mHID.tmrInt.Tick, AddressOf tmrInt_Tick
            mHID.tmrInt.Stop()
            mHID.bCoexistence = True
        Catch ex As Exception
            MsgBox(ex.Message, , "New")
        End Try

    End Sub

    Public Property MaxUnit() As Integer
        Get
            Return mHID.iMaxUnit
        End Get
        Set(ByVal value As Integer)
            mHID.iMaxUnit = value
        End Set
    End Property

    Public Property UseUnit() As Integer
        Get
            Return mHID.iUseUnit
        End Get
        Set(ByVal value As Integer)
            mHID.iUseUnit = value
        End Set
    End Property


    ''' <summary>
    ''' Reading returns the flag and clears it, so a second read returns False until CheckUSB sets
    ''' it again.
    ''' </summary>
    Public ReadOnly Property Updates() As Boolean
        Get
            Updates = bUpdates
            If bUpdates Then
                bUpdates = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns everything logged since the previous read and empties the builder.
    ''' </summary>
    Public ReadOnly Property Contents() As String
        Get
            Dim text As String = stbContents.ToString
            stbContents.Remove(0, stbContents.Length)
            Return text
        End Get
    End Property

    ''' <summary>
    ''' Default indexed property, so tm(i) gives the path of table entry i. The index follows the
    ''' order in which CheckUSB left the table.
    ''' </summary>
    Default Public ReadOnly Property DevicePath(ByVal num As Integer) As String
        Get
            Return mHID.hidDevicePath(num).devicePath
        End Get
    End Property

    Public ReadOnly Property CardNo(ByVal num As Integer) As Integer
        Get
            Return mHID.hidDevicePath(num).cardNo
        End Get
    End Property

    Public ReadOnly Property ProductNo(ByVal num As Integer) As Integer
        Get
            Return mHID.hidDevicePath(num).ProductNo
        End Get
    End Property

    Public ReadOnly Property HardInfoB(ByVal num As Integer) As Byte
        Get
            Return mHID.hidDevicePath(num).btHardInf
        End Get
    End Property

    Public ReadOnly Property HardInfo2B(ByVal num As Integer) As Byte
        Get
            Return mHID.hidDevicePath(num).btHardInf2
        End Get
    End Property


    ''' <summary>
    ''' After CheckUSB with coexistence on, this counts only the entries that passed IsDFBDRV.
    ''' </summary>
    Public ReadOnly Property DevCount() As Integer
        Get
            Return mHID.hidDeviceCount
        End Get
    End Property

    Public ReadOnly Property DevCountOver() As Integer
        Get
            Return mHID.hidDeviceCountOver
        End Get
    End Property

    Public Property ReadHandle(ByVal num As Integer) As SafeFileHandle
        Get
            Return mHID.hidDevicePath(num).readHandle
        End Get
        Set(ByVal value As SafeFileHandle)
            mHID.hidDevicePath(num).readHandle = value
        End Set
    End Property

    Public Property WriteHandle(ByVal num As Integer) As SafeFileHandle
        Get
            Return mHID.hidDevicePath(num).writeHandle
        End Get
        Set(ByVal value As SafeFileHandle)
            mHID.hidDevicePath(num).writeHandle = value
        End Set
    End Property

    ''' <summary>
    ''' The identifier that CheckUSB passes to tmGetUSBDevicePath when it enumerates.
    ''' </summary>
    Public Property DeviceId() As String
        Get
            Return mHID.DeviceIDToFind
        End Get
        Set(ByVal value As String)
            mHID.DeviceIDToFind = value
        End Set
    End Property

    ''' <summary>
    ''' Sends command 2 with sub-byte 0 and returns reply byte 0; an invalid handle gives 0.
    ''' CheckUSB uses the same exchange as the base of each card number.
    ''' </summary>
    Public Function GetCardNumber(ByVal id As Integer) As Integer
        If isHandleInvalid(id) Then
            Return 0
        End If
        Dim ibuf As New UsbBuffer(mHID.OUTBUFSIZE, &H2)
        ibuf.data(2) = &H0
        Dim obuf As New UsbBuffer(mHID.INBUFSIZE, &HFF)
        obuf.data = Me.UsbWriteRead(ibuf.data, mHID.hidDevicePath(id).writeHandle, mHID.hidDevicePath(id).readHandle)
        Return obuf.data(0)
    End Function

    ''' <summary>
    ''' Assembles the serial from two bytes at EEPROM address 2 and six at &amp;HA0. With valid
    ''' handles the returned array is the whole first reply buffer, with indices 2 to 7 overwritten
    ''' by the second read, so it is longer than eight bytes. Only an invalid handle gives the
    ''' eight-byte all-&amp;HFF array.
    ''' </summary>
    Public Property SerialNumber(ByVal id As Integer) As Byte()
        Get
            Dim sn1 As Byte() = {255, 255, 255, 255, 255, 255, 255, 255}
            Dim sn2 As Byte() = {255, 255, 255, 255, 255, 255}
            If isHandleInvalid(id) Then Return sn1
            sn1 = UsbWR(id, &H3, 2, 2)
            sn2 = UsbWR(id, &H3, &HA0, &H6).Take(6).ToArray
            sn2.CopyTo(sn1, 2)
            Return sn1
        End Get
        Set(ByVal value As Byte())
            ' Arrays shorter than eight bytes are ignored. Only the first of the two writes asks
            ' for confirmation; the second follows only when the first was written.
            If value.Length < 8 Then Exit Property
            If SetEEPROM(id, 2, 2, {value(0), value(1)}, True) Then
                SetEEPROM(id, &HA0, &H6, {value(2), value(3), value(4), value(5), value(6), value(7)}, False)
            End If
        End Set
    End Property

    Public Function getVersion() As String
        Return mHID.stVersion
    End Function

    ''' <summary>
    ''' Works like GetEEPROM but uses command &amp;H30; its reply also replaces the EEPdat(id)
    ''' cache.
    ''' </summary>
    Public Function Get30Data(ByVal id As Integer, ByVal add As Byte, ByVal cnt As Byte) As Byte()
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        If isHandleInvalid(id) Then Return obuf.data
        EEPdat(id) = UsbWR(id, &H30, add, cnt)
        Return EEPdat(id)
    End Function

    ''' <summary>
    ''' Builds the report by hand: index 1 holds command &amp;H31, 2 the address, 3 the count, and
    ''' cnt data bytes follow from index 4. A count that runs past the buffer end raises
    ''' IndexOutOfRangeException to the caller. Returns True once the report is sent, without
    ''' looking at the reply.
    ''' </summary>
    Public Function Set31Data(ByVal id As Integer, ByVal add As Byte, ByVal cnt As Byte, ByVal dat() As Byte) As Boolean
        If isHandleInvalid(id) Then Return False
        If dat.Length < cnt Then Return False
        Dim ibuf(mHID.OUTBUFSIZE) As Byte
        ibuf(1) = &H31
        ibuf(2) = add
        ibuf(3) = cnt
        For i As Integer = 4 To 3 + cnt
            ibuf(i) = dat(i - 4)
        Next
        UsbWRrf(id, ibuf)
        Return True
    End Function

    ''' <summary>
    ''' Formats the first two reply bytes of command 1 as lowercase hex separated by a space; bytes
    ''' &amp;H10 and &amp;H4F give "10 4f". FirmwareVerion reads the same two bytes as one number.
    ''' </summary>
    Public Function getFirmVersion(ByVal id As Integer) As String
        If isHandleInvalid(id) Then Return ""
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        obuf.data = UsbWR(id, &H1)
        Return obuf.data(0).ToString("x") + " " + obuf.data(1).ToString("x")
    End Function

    ''' <summary>
    ''' Reads cnt bytes starting at add with command 3 and caches the reply in EEPdat(id). On an
    ''' invalid handle a fresh buffer is returned and the cache is left as it was.
    ''' </summary>
    Public Function GetEEPROM(ByVal id As Integer, ByVal add As Byte, ByVal cnt As Byte) As Byte()
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        If isHandleInvalid(id) Then Return obuf.data
        EEPdat(id) = UsbWR(id, &H3, add, cnt)
        Return EEPdat(id)
    End Function

    ''' <summary>
    ''' The two bytes are reversed before BitConverter because the EEPROM holds the value high byte
    ''' first. Bytes &amp;H01, &amp;H02 give 258, and &amp;HFF, &amp;HFE give -2.
    ''' </summary>
    Public Function GetEEP_Short(ByVal id As Integer, ByVal add As Byte) As Int16
        If isHandleInvalid(id) Then Return 0
        Dim bt(1) As Byte
        Array.Copy(UsbWR(id, &H3, add, 2), bt, 2)
        Array.Reverse(bt)
        Return BitConverter.ToInt16(bt, 0)

    End Function

    ''' <summary>
    ''' Uses command 4 with the same layout as Set31Data. With bMes, a Cancel answer skips the write
    ''' and returns False. A cnt larger than dat is rejected first. Exceptions, including a count
    ''' past the buffer end, are shown and give False. True means the report was sent, not that the
    ''' reply was checked.
    ''' </summary>
    Public Function SetEEPROM(ByVal id As Integer, ByVal add As Byte, ByVal cnt As Byte, ByVal dat() As Byte, ByVal bMes As Boolean) As Boolean
        If isHandleInvalid(id) Then Return False
        If cnt > dat.Length Then Return False
        Try
            Dim bWrt As Boolean = True
            If bMes Then
                If MsgBox("Writing EEPROM data,  OK?", MsgBoxStyle.OkCancel, "EEPROM") <> MsgBoxResult.Ok Then bWrt = False
            End If
            If bWrt Then
                Dim ibuf(mHID.OUTBUFSIZE) As Byte
                ibuf(1) = &H4
                ibuf(2) = add
                ibuf(3) = cnt
                For i As Integer = 4 To 3 + cnt
                    ibuf(i) = dat(i - 4)
                Next
                UsbWRrf(id, ibuf)
                Return True
            Else
                If bMes Then MsgBox("Canceled")
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , "SetEEPROM")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike GetEEP_Short, the bytes are not reversed. They are read in BitConverter's order,
    ''' which is the order SetOverLightLimit writes with GetBytes, so the two round-trip.
    ''' </summary>
    Public Function GetOverLightLimit(ByVal id As Integer) As UInt16
        If isHandleInvalid(id) Then Return 0
        Dim bt(1) As Byte
        Array.Copy(UsbWR(id, &H3, EEP_PLIMITL, 2), bt, 2)
        Return BitConverter.ToUInt16(bt, 0)
    End Function

    ''' <summary>
    ''' Writes without a confirmation prompt, and the write result is discarded.
    ''' </summary>
    Public Sub SetOverLightLimit(ByVal id As Integer, ByVal dat As UInt16)
        If isHandleInvalid(id) Then Return
        SetEEPROM(id, EEP_PLIMITL, 2, System.BitConverter.GetBytes(dat), False)
    End Sub

    ''' <summary>
    ''' Sends command 35 with data byte 1 and ignores the reply.
    ''' </summary>
    Public Sub IgnoreOverLightLimit(ByVal id As Integer)
        If isHandleInvalid(id) Then Exit Sub
        UsbWR(id, CMD_IGNORE_OVER_LIGHT_LIMIT, 1)
    End Sub

    ''' <summary>
    ''' Reads EEPROM address 44, the same byte CheckUSB caches as the first hardware byte. Bit 7
    ''' wins over bit 0: &amp;H81 gives 0, &amp;H01 gives 2 and &amp;H00 gives 1. An invalid handle
    ''' gives 100.
    ''' </summary>
    Public Function GetTempMode(ByVal id As Integer) As Integer
        If isHandleInvalid(id) Then Return 100
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        Dim iRet As Integer = 1
        obuf.data = UsbWR(id, &H3, 44, 1)
        If (obuf.data(0) And 1) = 1 Then iRet = 2
        If (obuf.data(0) And 128) = 128 Then iRet = 0

        Return iRet
    End Function

    ''' <summary>
    ''' Reads, writes and reads back, pausing 100 ms and then 200 ms between the steps; the result
    ''' is decoded from the re-read byte as in GetTempMode. The cached hardware byte used by
    ''' fHardInfo keeps its old value until CheckUSB runs again.
    ''' </summary>
    Public Function SetTempMode(ByVal id As Integer, ByVal mode As Boolean) As Integer
        If isHandleInvalid(id) Then Return 100
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        obuf.data = UsbWR(id, &H3, 44, 1)
        System.Threading.Thread.Sleep(100)
        Dim md As Byte = 0
        If mode Then md = 1
        ' Bit 0 follows mode, bit 7 is cleared and the other bits stay as stored.
        md = md Or (obuf.data(0) And &H7E)
        UsbWR(id, &H4, 44, 1, md)
        System.Threading.Thread.Sleep(200)
        Dim iRet As Integer = 1
        obuf.data = UsbWR(id, &H3, 44, 1)
        If (obuf.data(0) And 1) = 1 Then iRet = 2
        If (obuf.data(0) And 128) = 128 Then iRet = 0
        Return iRet

    End Function

    ''' <summary>
    ''' Sends command 6 with cmd in data byte 2 and ignores the reply. TECOnOff does the same with
    ''' command 7.
    ''' </summary>
    Public Sub LDOnOFF(ByVal cmd As Integer, ByVal id As Integer)
        If isHandleInvalid(id) Then Return
        Dim ibuf As New UsbBuffer(mHID.OUTBUFSIZE, &H6)
        ibuf.data(2) = cmd
        Me.UsbWriteRead(ibuf.data, mHID.hidDevicePath(id).writeHandle, mHID.hidDevicePath(id).readHandle)
    End Sub

    Public Sub TECOnOFF(ByVal cmd As Integer, ByVal id As Integer)
        If isHandleInvalid(id) Then Return
        Dim ibuf As New UsbBuffer(mHID.OUTBUFSIZE, &H7)
        ibuf.data(2) = cmd
        Me.UsbWriteRead(ibuf.data, mHID.hidDevicePath(id).writeHandle, mHID.hidDevicePath(id).readHandle)
    End Sub

    ''' <summary>
    ''' Sends command 8 with sub-byte 2. Only reply byte 1 is used, so the result runs from 0 to 255
    ''' × 5.556, about 1416.8.
    ''' </summary>
    Public Function GetTEC_current(ByVal id As Integer) As Single
        If isHandleInvalid(id) Then Return 0
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        obuf.data = UsbWR(id, &H8, &H2)
        Return (obuf.data(1) * 5.556)
    End Function


    ''' <summary>
    ''' Sends command 8 with num and then dat high byte first, so dat 1000 goes out as &amp;H03,
    ''' &amp;HE8. Returns the first three reply bytes, or three zero bytes on an invalid handle.
    ''' </summary>
    Public Function PulseWidth(ByVal id As Integer, ByVal num As Integer, ByVal dat As UInt16) As Byte()
        Dim bt(2) As Byte
        If isHandleInvalid(id) Then Return bt
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        obuf.data = UsbWR(id, &H8, num, CByte(dat >> 8), CByte(dat And 255))
        bt(0) = obuf.data(0)
        bt(1) = obuf.data(1)
        bt(2) = obuf.data(2)
        Return bt
    End Function

    ''' <summary>
    ''' Polls command 9 once and decodes the whole status reply into mHID fields, which the
    ''' properties below then return. It also makes further exchanges through GetBdTemp and
    ''' FirmwareVerion. The temperature factor starts at 1, becomes 1.5 with first-byte bit 0, and
    ''' becomes 1.75 when GetMaxTemp is d70; the later test overrides the earlier one.
    ''' </summary>
    Public Function GetPD(ByVal id As Integer) As Single
        If isHandleInvalid(id) Then Return 0
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        obuf.data = UsbWR(id, &H9)
        Dim LDTemp_coef As Single = 1.0
        If fHardInfo(id, hdTemp60_40) Then LDTemp_coef = 1.5
        If GetMaxTemp(id) = MaxTemp.d70 Then LDTemp_coef = 1.75


        ' The PD raw value is high byte 0 and low byte 1, mapped through a log scale. Raw 512
        ' without bit 5 gives 512 × 3 / 1023 = 1.5015; minus 0.5 and divided by 0.2 gives 5.007,
        ' so about 10^5.007 ≈ 101,700. With bit 5 the 2.5 factor gives 10^3.756 ≈ 5,700.
        If fHardInfo(id, hdDA2_048V_DA3V) Then
            mHID.sPDCurrent = Math.Pow(10, ((obuf.data(0) * 256 + obuf.data(1)) * 2.5 / 1023 - 0.5) / 0.2)
        Else
            mHID.sPDCurrent = Math.Pow(10, ((obuf.data(0) * 256 + obuf.data(1)) * 3 / 1023 - 0.5) / 0.2)
        End If
        mHID.usPDdata = obuf.data(0) * 256 + obuf.data(1)
        mHID.sPDCurrent80 = (obuf.data(0) * 256 + obuf.data(1)) * 0.244
        mHID.sPDCurrent16 = 0.0
        ' Byte 2 is kept whole. GetAlarm0 to GetAlarm3 later test its bits 4 to 7 without any
        ' further device traffic.
        mHID.bState = obuf.data(2)
        If fHardInfo(id, hdDA2_048V_DA3V) Then
            mHID.sLDTemp = (obuf.data(3) * 256 + obuf.data(4)) * 0.04888 * LDTemp_coef
        Else
            mHID.sLDTemp = (obuf.data(3) * 256 + obuf.data(4)) * 0.0391 * LDTemp_coef
        End If
        mHID.sBDTemp = GetBdTemp(id)

        ' The TEC reading uses byte 16 as the high byte and byte 7 as the low byte. The 80
        ' variants subtract 614 or 512 counts first, so a raw value below that offset gives a
        ' negative result.
        If fHardInfo(id, hdAnalogTEC_ICTEC) Then
            mHID.sTEC_current = ((obuf.data(16) * 256 + obuf.data(7)) * 1.587)
            mHID.sTEC_current80 = obuf.data(16) * 256 + obuf.data(7)
        Else
            If fHardInfo(id, hdDA2_048V_DA3V) Then
                mHID.sTEC_current = ((obuf.data(16) * 256 + obuf.data(7)) / 196 * 1.27 * 629)
                mHID.sTEC_current80 = ((obuf.data(16) * 256 + obuf.data(7) - 614) * 2.5 / 1023 * 1.2 * 1000)
            Else
                mHID.sTEC_current = ((obuf.data(16) * 256 + obuf.data(7)) / 196 * 1.27 * 629)
                mHID.sTEC_current80 = ((obuf.data(16) * 256 + obuf.data(7) - 512) * 3.0 / 1023 * 1.2 * 1000)
            End If
        End If

        ' Bytes 8 to 13 hold three 12-bit DAC settings, high byte first. They are converted with
        ' the same full-scale values the setters use, so SetBias followed by GetPD reads back the
        ' bias that was set.
        mHID.sBias = Dac2Val(id, {obuf.data(8), obuf.data(9)}, Me.getCoeBias(id))
        mHID.sPulse = Dac2Val(id, {obuf.data(10), obuf.data(11)}, Me.getCoePulse(id))
        mHID.sSOACurrent = Dac2Val(id, {obuf.data(12), obuf.data(13)}, Me.getCoeSOA(id))
        ' Byte 15 is shared. Its low two bits extend byte 14 to a 10-bit pulse width: byte 15 =
        ' &H07 and byte 14 = &H20 give 3 × 256 + 32 = 800. Its upper six bits become IOInfo, here
        ' 4, which makes LDOn True.
        mHID.sPulseWidth = (obuf.data(15) And 3) * 256 + obuf.data(14)
        mHID.sInfo = obuf.data(15) And 252
        mHID.sRV1Value = (obuf.data(17) * 256 + obuf.data(18)) * 100 / 1023
        ' Bytes 21 to 24 are read in BitConverter's order. Byte 25 equal to 0 makes OverLightLimit
        ' True.
        OCBT_coef = BitConverter.ToSingle(obuf.data, 21)
        mHID.bOverLightLimit = (obuf.data(25) = 0)

        ' Firmware below &H104F always clears the analog-modulation flag. Newer firmware sets it
        ' when byte 26 is 1 and otherwise leaves the value from an earlier call in place.
        If FirmwareVerion(id) < &H104F Then
            mHID.bAnalogModulationFunction = False
        Else
            If obuf.data(26) = 1 Then
                mHID.bAnalogModulationFunction = True
            End If
        End If

        Return mHID.sPDCurrent
    End Function

    ''' <summary>
    ''' This and the following parameterless properties return what the most recent GetPD stored,
    ''' for whichever device it polled.
    ''' </summary>
    Public ReadOnly Property AnalogModulationFunction() As Boolean
        Get
            Return mHID.bAnalogModulationFunction
        End Get
    End Property

    Public ReadOnly Property OverLightLimit() As Boolean
        Get
            Return mHID.bOverLightLimit
        End Get
    End Property

    Public ReadOnly Property PD_Raw_Value() As UInt16
        Get
            Return mHID.usPDdata
        End Get
    End Property

    Public ReadOnly Property LD_Temp() As Single
        Get
            Return mHID.sLDTemp
        End Get
    End Property

    Public ReadOnly Property BD_Temp() As Single
        Get
            Return mHID.sBDTemp
        End Get
    End Property

    Public ReadOnly Property TEC_current() As Single
        Get
            Return mHID.sTEC_current
        End Get
    End Property

    Public ReadOnly Property TEC_current80() As Single
        Get
            Return mHID.sTEC_current80
        End Get
    End Property

    Public ReadOnly Property Bias() As Single
        Get
            Return mHID.sBias
        End Get
    End Property

    Public ReadOnly Property Pulse() As Single
        Get
            Return mHID.sPulse
        End Get
    End Property

    Public ReadOnly Property SOA_current() As Single
        Get
            Return mHID.sSOACurrent
        End Get
    End Property

    Public ReadOnly Property PD_current() As Single
        Get
            Return mHID.sPDCurrent
        End Get
    End Property

    ''' <summary>
    ''' Every GetPD sets this value to 0.
    ''' </summary>
    Public ReadOnly Property PD_current16() As Single
        Get
            Return mHID.sPDCurrent16
        End Get
    End Property

    Public ReadOnly Property PD_current80() As Single
        Get
            Return mHID.sPDCurrent80
        End Get
    End Property

    Public ReadOnly Property PulseWidthB() As Single
        Get
            Return mHID.sPulseWidth
        End Get
    End Property

    Public ReadOnly Property IOInfo() As Byte
        Get
            Return mHID.sInfo
        End Get
    End Property

    ''' <summary>
    ''' Bits 2 and 3 of IOInfo as decoded by the last GetPD; they stay unchanged until GetPD runs
    ''' again.
    ''' </summary>
    Public ReadOnly Property LDOn() As Boolean
        Get
            Return ((mHID.sInfo And &H4) = &H4)
        End Get
    End Property

    Public ReadOnly Property TECOn() As Boolean
        Get
            Return ((mHID.sInfo And &H8) = &H8)
        End Get
    End Property

    Public ReadOnly Property RV1Value() As Single
        Get
            Return mHID.sRV1Value
        End Get
    End Property

    ''' <summary>
    ''' Converts a requested temperature to a DAC code with 40 as full scale. It divides by 1.5 or
    ''' 1.75 for the wider ranges, caps at 40, then multiplies by 1000/1024 when first-byte bit 5 is
    ''' set. For example, 60 on a d60 device becomes 40, which without bit 5 is code 4095 (&amp;H0F,
    ''' &amp;HFF). The return value is that scaled figure, not the requested temperature.
    ''' </summary>
    Public Function SetTemp(ByVal id As Integer, ByVal temp As Single) As Single
        If isHandleInvalid(id) Then Return 0

        If GetMaxTemp(id) = MaxTemp.d60 Then temp /= 1.5
        If GetMaxTemp(id) = MaxTemp.d70 Then temp /= 1.75

        If temp > 40.0 Then temp = 40.0
        If fHardInfo(id, hdDA2_048V_DA3V) Then temp *= 1000 / 1024

        Dim dt() As Byte = Val2Dac(id, temp, 40.0F)
        UsbWR(id, &HA, dt(0), dt(1))
        Return temp
    End Function

    ''' <summary>
    ''' The id is not used. The bit comes from mHID.bState, which the most recent GetPD on any
    ''' device set. GetAlarm1 to GetAlarm3 test bits 5, 6 and 7 the same way.
    ''' </summary>
    Public Function GetAlarm0(ByVal id As Integer) As Boolean
        Dim bAlarm0 As Boolean = False
        If (mHID.bState And 1 << 4) = 1 << 4 Then bAlarm0 = True
        Return bAlarm0
    End Function

    Public Function GetAlarm1(ByVal id As Integer) As Boolean
        Dim bAlarm1 As Boolean = False
        If (mHID.bState And 1 << 5) = 1 << 5 Then bAlarm1 = True
        Return bAlarm1
    End Function

    Public Function GetAlarm2(ByVal id As Integer) As Boolean
        Dim bAlarm2 As Boolean = False
        If (mHID.bState And 1 << 6) = 1 << 6 Then bAlarm2 = True
        Return bAlarm2
    End Function

    Public Function GetAlarm3(ByVal id As Integer) As Boolean
        Dim bAlarm3 As Boolean = False
        If (mHID.bState And 1 << 7) = 1 << 7 Then bAlarm3 = True
        Return bAlarm3
    End Function

    ''' <summary>
    ''' Command &amp;HA with &amp;H80 reads the setting back. The 1.024 factor undoes SetTemp's
    ''' 1000/1024 step and the range factor undoes its division, so GetTemp after SetTemp(60) on a
    ''' d60 device returns about 60.
    ''' </summary>
    Public Function GetTemp(ByVal id As Integer) As Single
        If isHandleInvalid(id) Then Return 0
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        Dim coef As Single = 1.0F
        If fHardInfo(id, hdTemp60_40) Then coef = 1.5F
        If GetMaxTemp(id) = MaxTemp.d70 Then coef = 1.75F
        If fHardInfo(id, hdDA2_048V_DA3V) Then coef *= 1.024

        obuf.data = UsbWR(id, &HA, &H80, &H0)
        Return Dac2Val(id, {obuf.data(0), obuf.data(1)}, 40.0F) * coef
    End Function

    ''' <summary>
    ''' Applies the same conversion as GetTemp, but to bytes 17 and 18 of the cached EEPdat(id)
    ''' reply, with offsets relative to that read's start address. Without an earlier cached read
    ''' for this index, the access raises NullReferenceException.
    ''' </summary>
    Public Function GetTempE(ByVal id As Integer) As Single
        If isHandleInvalid(id) Then Return 0
        Dim coef As Single = 1.0F
        If fHardInfo(id, hdTemp60_40) Then coef = 1.5F
        If GetMaxTemp(id) = MaxTemp.d70 Then coef = 1.75F
        If fHardInfo(id, hdDA2_048V_DA3V) Then coef *= 1.024
        Return Dac2Val(id, {EEPdat(id)(17), EEPdat(id)(18)}, 40.0F) * coef
    End Function

    ''' <summary>
    ''' Reads a 10-bit raw value with command &amp;HB and scales 1023 counts to 40, or to 50 with
    ''' first-byte bit 5, then applies the range factor. Raw 512 with factor 1.5 and no bit 5 gives
    ''' 512 / 1023 × 40 × 1.5 ≈ 30.0.
    ''' </summary>
    Public Function GetLdTemp(ByVal id As Integer) As Single
        If isHandleInvalid(id) Then Return 0
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        obuf.data = UsbWR(id, &HB)
        Dim coef As Single = 1.0F
        If fHardInfo(id, hdTemp60_40) Then coef = 1.5F
        If GetMaxTemp(id) = MaxTemp.d70 Then coef = 1.75F
        If fHardInfo(id, hdDA2_048V_DA3V) Then
            Return (obuf.data(0) * 256 + obuf.data(1)) / 1023 * 50.0 * coef
        Else
            Return (obuf.data(0) * 256 + obuf.data(1)) / 1023 * 40.0 * coef
        End If

    End Function


    ''' <summary>
    ''' Uses only the cached hardware bytes, so it makes no device exchange. The two tests are
    ''' joined into a "First#Second" string. First-byte bit 0 gives d60, and d70 also needs
    ''' second-byte bit 4 set with bit 7 clear. "False#True", where only the second test holds,
    ''' falls to Case Else and reads as d40.
    ''' </summary>
    Public ReadOnly Property GetMaxTemp(ByVal id As Integer) As MaxTemp
        Get
            Dim sTmp As String = "False"
            If fHardInfo2(id, hdTemp70_60) And Not fHardInfo2(id, hdInvalid_Valid) Then sTmp = "True"
            Select Case fHardInfo(id, hdTemp60_40).ToString + "#" + sTmp
                Case "False#False"
                    GetMaxTemp = MaxTemp.d40
                Case "True#False"
                    GetMaxTemp = MaxTemp.d60
                Case "True#True"
                    GetMaxTemp = MaxTemp.d70
                Case Else
                    GetMaxTemp = MaxTemp.d40
            End Select

        End Get
    End Property

    ''' <summary>
    ''' Reads command &amp;HC and decodes two's complement in one of three formats. The default is
    ''' 9-bit at 0.5 per count. With the 10-bit flag from CheckUSB it is 11-bit at 0.125 per count.
    ''' Without second-byte bit 1 the bytes swap to low-first and the value is 16-bit at 1/256 per
    ''' count, overriding both. Values at or above half the range wrap negative: 9-bit raw 500 gives
    ''' (500 − 512) × 0.5 = −6, and 16-bit bytes &amp;H00, &amp;H19 give 6400 / 256 = 25.
    ''' </summary>
    Public Function GetBdTemp(ByVal id As Integer) As Single
        If isHandleInvalid(id) Then Return 0
        Dim tmb As Single = 0.5
        Dim coef As Single = 512.0
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        obuf.data = UsbWR(id, &HC)

        Dim d1 As Integer = obuf.data(0) * 256 + obuf.data(1)
        If mHID.bBdTempRead10bit(id) Then
            tmb = 0.125
            coef = 2048
        End If
        If Not fHardInfo2(id, hdBdTemp9or11) Then
            d1 = obuf.data(1) * 256 + obuf.data(0)
            tmb = 0.00390625
            coef = 65536
        End If

        If d1 >= coef / 2 Then
            Return (d1 - coef) * tmb
        Else
            Return d1 * tmb
        End If

    End Function

    Public Sub ConfigReset(ByVal id As Integer)
        If isHandleInvalid(id) Then Return
        UsbWR(id, &HD)
    End Sub

    ''' <summary>
    ''' Packs the three switches into bits 0, 1 and 2 of command &amp;HE's data byte. GetPGOnOff
    ''' sends &amp;H80 instead and returns reply byte 0, and SetPG2SingleShot sends bit 3.
    ''' </summary>
    Public Sub SetPGOnOff(ByVal id As Integer, ByVal pg1 As Boolean, ByVal pg2 As Boolean, ByVal ext As Boolean)
        If isHandleInvalid(id) Then Return
        Dim wt As Byte
        If pg1 Then wt = wt Or 1
        If pg2 Then wt = wt Or 2
        If ext Then wt = wt Or 4
        UsbWR(id, &HE, wt)
    End Sub

    Public Function GetPGOnOff(ByVal id As Integer) As Byte
        If isHandleInvalid(id) Then Return 0
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        obuf.data = UsbWR(id, &HE, &H80)
        Return obuf.data(0)
    End Function

    Public Sub SetPG2SingleShot(ByVal id As Integer)
        If isHandleInvalid(id) Then Return
        UsbWR(id, &HE, &H8)
    End Sub

    ''' <summary>
    ''' Sends the 32-bit value high byte first, so 1000 goes out as &amp;H00, &amp;H00, &amp;H03,
    ''' &amp;HE8. SetPG2Repetition does the same with command &amp;H10.
    ''' </summary>
    Public Sub SetPG1Repetition(ByVal id As Integer, ByVal freq As UInteger)
        If isHandleInvalid(id) Then Return
        UsbWR(id, &HF, CByte((freq >> 24) And &HFF), CByte((freq >> 16) And &HFF), CByte((freq >> 8) And &HFF), CByte((freq >> 0) And &HFF))
    End Sub

    ''' <summary>
    ''' Rebuilds the value high byte first, and four &amp;HFF bytes read as 0. The products use
    ''' Integer arithmetic, so a first byte of &amp;H80 or more overflows; the exception is shown
    ''' and 0 is returned. GetPG2Repetition does the same with command &amp;H10.
    ''' </summary>
    Public Function GetPG1Repetition(ByVal id As Integer) As UInteger
        If isHandleInvalid(id) Then Return 0
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        obuf.data = UsbWR(id, &HF, &H80, &H0, &H0, &H0)
        Try
            Dim i As UInteger = 0
            If Not (obuf.data(0) = &HFF And obuf.data(1) = &HFF And obuf.data(2) = &HFF And obuf.data(3) = &HFF) Then i = obuf.data(0) * 16777216 + obuf.data(1) * 65536 + obuf.data(2) * 256 + obuf.data(3)
            Return i
        Catch ex As Exception
            MsgBox(ex.Message, , "GetPG1Repetition")
            Return 0
        End Try
    End Function

    Public Sub SetPG2Repetition(ByVal id As Integer, ByVal freq As UInteger)
        If isHandleInvalid(id) Then Return

        UsbWR(id, &H10, CByte((freq >> 24) And &HFF), CByte((freq >> 16) And &HFF), CByte((freq >> 8) And &HFF), CByte((freq >> 0) And &HFF))

    End Sub

    Public Function GetPG2Repetition(ByVal id As Integer) As UInteger
        If isHandleInvalid(id) Then Return 0
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        obuf.data = UsbWR(id, &H10, &H80, &H0, &H0, &H0)
        Try
            Dim i As UInteger = 0
            If Not (obuf.data(0) = &HFF And obuf.data(1) = &HFF And obuf.data(2) = &HFF And obuf.data(3) = &HFF) Then i = obuf.data(0) * 16777216 + obuf.data(1) * 65536 + obuf.data(2) * 256 + obuf.data(3)
            Return i
        Catch ex As Exception
            MsgBox(ex.Message, , "GetPG2Repetition")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' With LongShort 1, the EEP_CRLIMIT2H limit, scaled by the bias full scale over 4095, is
    ''' divided by pulse width × 1E-10 and by bias plus LD current. Otherwise the bias is first
    ''' subtracted from the scaled EEP_CRLIMITH limit and only LD current divides. Each call makes
    ''' several device exchanges. A pulse width of 0, which GetPulseWidth returns whenever
    ''' first-byte bit 1 is set, makes the Single division give infinity or NaN instead of throwing.
    ''' </summary>
    Public ReadOnly Property GetBiasLimitRepetition(ByVal id As Integer) As Single
        Get
            Dim lmf As Single = 0
            If LongShort(id) = 1 Then
                lmf = GetEEP_Short(id, EEP_CRLIMIT2H) * Me.getCoeBias(id) / 4095 / GetPulseWidth(id) / 1E-10 / (GetBias(id) + GetLDCurrent(id))
            Else
                lmf = (GetEEP_Short(id, EEP_CRLIMITH) * Me.getCoeBias(id) / 4095 - GetBias(id)) / GetPulseWidth(id) / 1E-10 / GetLDCurrent(id)
            End If
            Return lmf
        End Get

    End Property

    ''' <summary>
    ''' Sends command &amp;H12 with sec as its data byte and ignores the reply.
    ''' </summary>
    Public Sub ImHere(ByVal id As Integer, ByVal sec As Byte)
        If isHandleInvalid(id) Then Return
        UsbWR(id, &H12, sec)
    End Sub

    ''' <summary>
    ''' getDA and getAD return fixed reference figures chosen by first-byte bit 5.
    ''' </summary>
    Public Function getDA(ByVal id As Integer) As Single
        If fHardInfo(id, hdDA2_048V_DA3V) Then
            Return 3
        Else
            Return 2.048
        End If
    End Function

    Public Function getAD(ByVal id As Integer) As Single
        If fHardInfo(id, hdDA2_048V_DA3V) Then
            Return 3
        Else
            Return 2.5
        End If
    End Function

    ''' <summary>
    ''' Full-scale values, in the setters' units, for 4095 DAC counts. The bit-5 variants are 1.024
    ''' times larger (204.8 = 200 × 1.024, 307.2 = 300 × 1.024). The 500 range, chosen when
    ''' second-byte bit 2 is clear, has no such variant.
    ''' </summary>
    Public Function getCoeBias(ByVal id As Integer) As Single
        If fHardInfo2(id, hd200mA_500mA) Then
            If fHardInfo(id, hdDA2_048V_DA3V) Then
                Return 204.8
            Else
                Return 200
            End If
        Else
            Return 500
        End If
    End Function

    Public Function getCoePulse(ByVal id As Integer) As Single
        If fHardInfo(id, hdDA2_048V_DA3V) Then
            Return 204.8
        Else
            Return 200
        End If
    End Function

    Public Function getCoeSOA(ByVal id As Integer) As Single
        If fHardInfo(id, hdDA2_048V_DA3V) Then
            Return 307.2
        Else
            Return 300
        End If
    End Function

    ''' <summary>
    ''' Clamps to 200 or 500 depending on second-byte bit 2, then sends command &amp;H13 with the
    ''' 12-bit code high byte first. SetBiasAdj differs only by setting bit 7 of the high byte, a
    ''' bit that a 12-bit code never uses.
    ''' </summary>
    Public Sub SetBias(ByVal id As Integer, ByVal val As Single)
        If isHandleInvalid(id) Then Return
        Dim sm As Single = 200.0F
        If Not fHardInfo2(id, hd200mA_500mA) Then sm = 500.0F
        If val > sm Then val = sm
        Dim dt() As Byte = Val2Dac(id, val, getCoeBias(id))
        UsbWR(id, &H13, dt(0), dt(1))
    End Sub

    Public Sub SetBiasAdj(ByVal id As Integer, ByVal val As Single)
        If isHandleInvalid(id) Then Return
        Dim sm As Single = 200.0F
        If Not fHardInfo2(id, hd200mA_500mA) Then sm = 500.0F
        If val > sm Then val = sm
        Dim dt() As Byte = Val2Dac(id, val, getCoeBias(id))
        UsbWR(id, &H13, dt(0) Or &H80, dt(1))
    End Sub

    ''' <summary>
    ''' Rounds val × 4095 / coe to the nearest integer with CUInt (halves go to even) and splits it
    ''' high byte first. For example, 100 with coe 200 gives 2047.5, which rounds to 2048 and is
    ''' sent as &amp;H08, &amp;H00. A negative val makes CUInt throw OverflowException, and nothing
    ''' here caps the code at 4095.
    ''' </summary>
    Public Function Val2Dac(ByVal id As Integer, ByVal val As Single, ByVal coe As Single) As Byte()
        Dim btAr(1) As Byte
        btAr(0) = (CUInt(val * 4095 / coe) >> 8) And &HFF
        btAr(1) = CUInt(val * 4095 / coe) And &HFF
        Return btAr
    End Function

    ''' <summary>
    ''' The &amp;H40 data byte asks for the current setting. Reply bytes 0 and 1 hold the code,
    ''' which Dac2Val turns back into a value.
    ''' </summary>
    Public Function GetBias(ByVal id As Integer) As Single
        If isHandleInvalid(id) Then Return 0
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        obuf.data = UsbWR(id, &H13, &H40, &H0)
        Return Dac2Val(id, {obuf.data(0), obuf.data(1)}, getCoeBias(id))
    End Function

    ''' <summary>
    ''' Reads bytes 13 and 14 of the cached EEPdat(id) reply instead of the device. GetLDCurrentE
    ''' uses bytes 15 and 16 and GetDCCurrentE bytes 19 and 20, all relative to the start address of
    ''' the last cached read.
    ''' </summary>
    Public Function GetBiasE(ByVal id As Integer) As Single
        If isHandleInvalid(id) Then Return 0
        Return Dac2Val(id, {EEPdat(id)(13), EEPdat(id)(14)}, getCoeBias(id))
    End Function

    ''' <summary>
    ''' The inverse of Val2Dac. Code 2048 with coe 200 gives 2048 × 200 / 4095 ≈ 100.02, so the
    ''' rounding step shows as a small offset. The id is not used.
    ''' </summary>
    Public Function Dac2Val(ByVal id As Integer, ByVal bt() As Byte, ByVal coe As Single) As Single
        Return (bt(0) * 256 + bt(1)) * coe / 4095
    End Function

    ''' <summary>
    ''' Follows the SetBias pattern with command &amp;H14, a fixed cap of 200 and the pulse full
    ''' scale. The Adj variant also catches and shows exceptions, such as the CUInt overflow on
    ''' negative input.
    ''' </summary>
    Public Sub SetLDCurrent(ByVal id As Integer, ByVal val As Single)
        If isHandleInvalid(id) Then Return
        If val > 200.0F Then val = 200.0F
        Dim dt() As Byte = Val2Dac(id, val, getCoePulse(id))
        UsbWR(id, &H14, dt(0), dt(1))
    End Sub

    Public Sub SetLDCurrentAdj(ByVal id As Integer, ByVal val As Single)
        If isHandleInvalid(id) Then Return
        Try
            If val > 200.0F Then val = 200.0F
            Dim dt() As Byte = Val2Dac(id, val, getCoePulse(id))
            UsbWR(id, &H14, dt(0) Or &H80, dt(1))
        Catch ex As Exception
            MsgBox(ex.Message, , "SetLDCurrentAdj")
        End Try
    End Sub

    Public Function GetLDCurrent(ByVal id As Integer) As Single
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        If isHandleInvalid(id) Then Return 0
        obuf.data = UsbWR(id, &H14, &H40, &H0)
        Return Dac2Val(id, {obuf.data(0), obuf.data(1)}, getCoePulse(id))
    End Function

    Public Function GetLDCurrentE(ByVal id As Integer) As Single
        If isHandleInvalid(id) Then Return 0
        Return Dac2Val(id, {EEPdat(id)(15), EEPdat(id)(16)}, getCoePulse(id))
    End Function

    ''' <summary>
    ''' Uses command &amp;H15 with a cap of 300 and the SOA full scale; the Adj variant again sets
    ''' bit 7 of the high byte.
    ''' </summary>
    Public Sub SetDCCurrent(ByVal id As Integer, ByVal val As Single)
        If isHandleInvalid(id) Then Return
        If val > 300.0F Then val = 300.0F
        Dim dt() As Byte = Val2Dac(id, val, getCoeSOA(id))
        UsbWR(id, &H15, dt(0), dt(1))
    End Sub

    Public Sub SetDCCurrentAdj(ByVal id As Integer, ByVal val As Single)
        If isHandleInvalid(id) Then Return
        If val > 300.0F Then val = 300.0F
        Dim dt() As Byte = Val2Dac(id, val, getCoeSOA(id))
        UsbWR(id, &H15, dt(0) Or &H80, dt(1))
    End Sub

    Public Function GetDCCurrent(ByVal id As Integer) As Single
        If isHandleInvalid(id) Then Return 0
        Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
        obuf.data = UsbWR(id, &H15, &H40, &H0)
        Return Dac2Val(id, {obuf.data(0), obuf.data(1)}, getCoeSOA(id))
    End Function

    Public Function GetDCCurrentE(ByVal id As Integer) As Single
        If isHandleInvalid(id) Then Return 0
        Return Dac2Val(id, {EEPdat(id)(19), EEPdat(id)(20)}, getCoeSOA(id))
    End Function

    ''' <summary>
    ''' Command &amp;H19 takes a pair of bits per setting, one to select each state: 1 or 2 here, 4
    ''' or 8 in PowerDownMode, &amp;H10 or &amp;H20 in AutoAdjustmentMode and &amp;H40 or &amp;H80
    ''' in OCBTOnOff. Each returns one bit of reply byte 0 as the resulting state: bits 0, 1, 2 and
    ''' 6 respectively. None of them checks the handle; with a missing handle UsbWriteRead returns
    ''' zeros, so they return False.
    ''' </summary>
    Public Function HeaterMode(ByVal id As Integer, ByVal ICT As Boolean) As Boolean
        Dim bData As Byte
        If ICT Then
            bData = 1
        Else
            bData = 2
        End If
        Dim obuf() As Byte = UsbWR(id, &H19, bData)
        Dim bRet As Boolean = False
        If (obuf(0) And 1) = 1 Then bRet = True
        Return bRet
    End Function

    Public Function PowerDownMode(ByVal id As Integer, ByVal PDN1 As Boolean) As Boolean
        Dim bData As Byte
        If PDN1 Then
            bData = 4
        Else
            bData = 8
        End If
        Dim obuf() As Byte = UsbWR(id, &H19, bData)
        Dim bRet As Boolean = False
        If (obuf(0) And 2) = 2 Then bRet = True
        Return bRet
    End Function

    Public Function AutoAdjustmentMode(ByVal id As Integer, ByVal NoAuto As Boolean) As Boolean

        Dim bData As Byte
        If NoAuto Then
            bData = &H10
        Else
            bData = &H20
        End If
        Dim obuf() As Byte = UsbWR(id, &H19, bData)
        Dim bRet As Boolean = False
        If (obuf(0) And &H4) = &H4 Then bRet = True
        Return bRet

    End Function

    Public Function OCBTOnOff(ByVal id As Integer, ByVal [on] As Boolean) As Boolean
        Dim bData As Byte
        If [on] Then
            bData = &H40
        Else
            bData = &H80
        End If
        Dim obuf() As Byte = UsbWR(id, &H19, bData)
        Dim bRet As Boolean = False
        If (obuf(0) And &H40) = &H40 Then bRet = True
        Return bRet
    End Function

    ''' <summary>
    ''' Reads the &amp;H19 status with data byte 0 and treats a nonzero bit 6 as True.
    ''' </summary>
    Public Function GetOCBTOnOff(ByVal id As Integer) As Boolean
        Return HeaterControl(id) And &H40
    End Function

    ''' <summary>
    ''' Reads four bytes from EEP_OCBT_A in BitConverter's order; the setter writes them back in the
    ''' same order, so the value round-trips. OCBT_B works the same way at EEP_OCBT_B.
    ''' </summary>
    Public Property OCBT_A(ByVal id As Integer) As Single
        Get
            Dim btAr() As Byte = GetEEPROM(id, EEP_OCBT_A, 4)
            Return BitConverter.ToSingle(btAr, 0)
        End Get
        Set(ByVal value As Single)
            SetEEPROM(id, EEP_OCBT_A, 4, System.BitConverter.GetBytes(value), False)
        End Set
    End Property

    Public Property OCBT_B(ByVal id As Integer) As Single
        Get
            Dim btAr() As Byte = GetEEPROM(id, EEP_OCBT_B, 4)
            Return BitConverter.ToSingle(btAr, 0)
        End Get
        Set(ByVal value As Single)
            SetEEPROM(id, EEP_OCBT_B, 4, System.BitConverter.GetBytes(value), False)
        End Set
    End Property

    Public ReadOnly Property OCBT_COE() As Single
        Get
            Return OCBT_coef
        End Get
    End Property

    ''' <summary>
    ''' Second-byte bit 3 counts only when bit 7 is clear. After CheckUSB, bit 7 of the cached byte
    ''' is never set, because a stored byte with bit 7 set is replaced by 7.
    ''' </summary>
    Public ReadOnly Property PWEEP_Protect(ByVal id As Integer) As Boolean
        Get
            Return fHardInfo2(id, hdPWEEP_Protect) And Not fHardInfo2(id, hdInvalid_Valid)
        End Get
    End Property

    ''' <summary>
    ''' Data byte 0 reads the status without changing any setting. The setter sends the raw value,
    ''' which may combine several of the bit pairs.
    ''' </summary>
    Public Property HeaterControl(ByVal id As Integer) As Byte
        Get
            Dim obuf() As Byte = UsbWR(id, &H19, &H0)
            Return obuf(0)
        End Get
        Set(ByVal value As Byte)
            UsbWR(id, &H19, value)
        End Set
    End Property

    ''' <summary>
    ''' Reads a 10-bit value from command 32 and scales it so that 1023 counts give 100. GetPD
    ''' derives RV1Value from bytes 17 and 18 the same way.
    ''' </summary>
    Public Function GetVR(ByVal id As Integer) As Single
        Dim bf() As Byte = UsbWR(id, 32)
        Return (bf(0) * 256 + bf(1)) * 100 / 1023
    End Function


    ''' <summary>
    ''' Read-modify-write of bit 0 of the EEP_PGSTAT byte, with a 50 ms pause between the read and
    ''' the write. InitialPG2 uses bit 1; InitialLDON, InitialTECON and InitialLongShort use bits 3,
    ''' 4 and 5 of EEPROM address 0. The other bits of the byte are written back unchanged.
    ''' </summary>
    Public Property InitialPG1(ByVal id As Integer) As Boolean
        Get
            Dim btAr() As Byte = GetEEPROM(id, EEP_PGSTAT, 1)
            If ((btAr(0) And 1) = 1) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            Dim btAr() As Byte = GetEEPROM(id, EEP_PGSTAT, 1)
            If value Then
                btAr(0) = btAr(0) Or 1
            Else
                btAr(0) = btAr(0) And Not 1
            End If
            System.Threading.Thread.Sleep(50)
            SetEEPROM(id, EEP_PGSTAT, 1, btAr, False)
        End Set
    End Property


    Public Property InitialPG2(ByVal id As Integer) As Boolean

        Get
            Dim btAr() As Byte = GetEEPROM(id, EEP_PGSTAT, 1)
            If ((btAr(0) And 2) = 2) Then
                Return True
            Else
                Return False
            End If
        End Get

        Set(ByVal value As Boolean)
            Dim btAr() As Byte = GetEEPROM(id, EEP_PGSTAT, 1)
            If value Then
                btAr(0) = btAr(0) Or 2
            Else
                btAr(0) = btAr(0) And Not 2
            End If
            System.Threading.Thread.Sleep(50)
            SetEEPROM(id, EEP_PGSTAT, 1, btAr, False)
        End Set

    End Property

    Public Property InitialLDON(ByVal id As Integer) As Boolean

        Get
            Dim btAr() As Byte = GetEEPROM(id, 0, 1)
            If ((btAr(0) And 8) = 8) Then
                Return True
            Else
                Return False
            End If
        End Get

        Set(ByVal value As Boolean)
            Dim btAr() As Byte = GetEEPROM(id, 0, 1)
            If value Then
                btAr(0) = btAr(0) Or 8
            Else
                btAr(0) = btAr(0) And Not 8
            End If
            System.Threading.Thread.Sleep(50)
            SetEEPROM(id, 0, 1, btAr, False)
        End Set
    End Property


    Public Property InitialTECON(ByVal id As Integer) As Boolean

        Get
            Dim btAr() As Byte = GetEEPROM(id, 0, 1)
            If ((btAr(0) And &H10) = &H10) Then
                Return True
            Else
                Return False
            End If
        End Get

        Set(ByVal value As Boolean)
            Dim btAr() As Byte = GetEEPROM(id, 0, 1)
            If value Then
                btAr(0) = btAr(0) Or &H10
            Else
                btAr(0) = btAr(0) And Not &H10
            End If
            System.Threading.Thread.Sleep(50)
            SetEEPROM(id, 0, 1, btAr, False)
        End Set
    End Property

    Public Property InitialLongShort(ByVal id As Integer) As Boolean
        Get
            Dim bRet As Boolean = False
            Dim btAr() As Byte = GetEEPROM(id, 0, 1)
            If ((btAr(0) And &H20) = &H20) Then bRet = True

            Return bRet
        End Get
        Set(ByVal value As Boolean)
            Dim btAr() As Byte = GetEEPROM(id, 0, 1)
            If value Then
                btAr(0) = btAr(0) Or &H20
            Else
                btAr(0) = btAr(0) And Not &H20
            End If
            System.Threading.Thread.Sleep(50)
            SetEEPROM(id, 0, 1, btAr, False)
        End Set
    End Property

    ''' <summary>
    ''' Command &amp;H11 with sub-byte 0 reads the state, and a reply of 1 means on. The setter
    ''' sends 1 for on and 2 for off. Sub-bytes 3 and 4 carry the setup handled below.
    ''' </summary>
    Public Property PowerLock(ByVal id As Integer) As Boolean
        Get
            Dim bRet As Boolean = False
            Dim obuf() As Byte = UsbWR(id, &H11, &H0)
            If (obuf(0) = 1) Then bRet = True
            Return bRet
        End Get

        Set(ByVal value As Boolean)

            Dim bData As Byte = 2
            If value Then bData = 1
            UsbWR(id, &H11, bData)
        End Set
    End Property

    ''' <summary>
    ''' Each Single is sent with its BitConverter bytes reversed, each temperature as its
    ''' BitConverter bytes 1 then 0, and the mode as one byte. A mode outside 0 to 255 throws
    ''' OverflowException when it is converted. The reply is not checked.
    ''' </summary>
    Public Sub PowerLockSetup(ByVal id As Integer, ByVal ValA As Single, ByVal ValB As Single, ByVal TempMax As Integer, ByVal TempMin As Integer, ByVal Mode As Integer)
        Dim ibuf(mHID.OUTBUFSIZE) As Byte
        ibuf(0) = 0
        ibuf(1) = &H11
        ibuf(2) = &H3

        ibuf(3) = BitConverter.GetBytes(ValA)(3)
        ibuf(4) = BitConverter.GetBytes(ValA)(2)
        ibuf(5) = BitConverter.GetBytes(ValA)(1)
        ibuf(6) = BitConverter.GetBytes(ValA)(0)

        ibuf(7) = BitConverter.GetBytes(ValB)(3)
        ibuf(8) = BitConverter.GetBytes(ValB)(2)
        ibuf(9) = BitConverter.GetBytes(ValB)(1)
        ibuf(10) = BitConverter.GetBytes(ValB)(0)

        ibuf(11) = BitConverter.GetBytes(TempMax)(1)
        ibuf(12) = BitConverter.GetBytes(TempMax)(0)
        ibuf(13) = BitConverter.GetBytes(TempMin)(1)
        ibuf(14) = BitConverter.GetBytes(TempMin)(0)

        ibuf(15) = Mode
        UsbWRrf(id, ibuf)

    End Sub

    Public ReadOnly Property PowerLockValA() As Single
        Get
            Return sValA
        End Get
    End Property

    Public ReadOnly Property PowerLockValB() As Single
        Get
            Return sValB
        End Get
    End Property

    Public ReadOnly Property PowerLockTempMax() As Integer
        Get
            Return iTempMax
        End Get
    End Property
    Public ReadOnly Property PowerLockTempMin() As Integer
        Get
            Return iTempMin
        End Get
    End Property
    Public ReadOnly Property PowerLockMode() As Integer
        Get
            Return iMode
        End Get
    End Property

    ''' <summary>
    ''' Reverses PowerLockSetup's layout: reply bytes 0 to 3 and 4 to 7 are flipped back into
    ''' Singles, and bytes 8 to 11 give two 16-bit values, high byte first. The results go into
    ''' fields shared across devices. An error is shown and may leave the fields partly updated.
    ''' </summary>
    Public Sub PowerLockSetupRead(ByVal id As Integer)
        Try
            Dim ibuf(mHID.OUTBUFSIZE) As Byte
            ibuf(0) = 0
            ibuf(1) = &H11
            ibuf(2) = &H4
            Dim obuf() As Byte = UsbWRrf(id, ibuf)
            Dim bt(3) As Byte
            bt(0) = obuf(3)
            bt(1) = obuf(2)
            bt(2) = obuf(1)
            bt(3) = obuf(0)
            sValA = BitConverter.ToSingle(bt, 0)
            bt(0) = obuf(7)
            bt(1) = obuf(6)
            bt(2) = obuf(5)
            bt(3) = obuf(4)
            sValB = BitConverter.ToSingle(bt, 0)
            iTempMax = obuf(8) * 256 + obuf(9)
            iTempMin = obuf(10) * 256 + obuf(11)
            iMode = obuf(12)
        Catch ex As Exception
            MsgBox(ex.Message, , "PowerLockSetupRead")
        End Try
    End Sub

    ''' <summary>
    ''' Reads and writes EEPROM address 44 directly. The copy that CheckUSB cached and fHardInfo
    ''' uses is not refreshed.
    ''' </summary>
    Public Property HardInfo(ByVal id As Integer) As Byte
        Get
            Dim obuf() As Byte = GetEEPROM(id, 44, 1)
            Return obuf(0)
        End Get
        Set(ByVal value As Byte)
            SetEEPROM(id, 44, 1, {value}, False)
        End Set
    End Property

    ''' <summary>
    ''' Tests one bit of the cached first hardware byte, so it makes no device exchange. Bit 5
    ''' builds the mask 32, and &amp;H21 And 32 = 32 gives True. Useful bit numbers are 0 to 7.
    ''' </summary>
    Public Function fHardInfo(ByVal id As Integer, ByVal bit As Integer) As Boolean
        Dim fRet As Boolean = False
        Dim d As Double = 2 ^ bit
        If (HardInfoB(id) And d) = d Then fRet = True
        Return fRet
    End Function

    ''' <summary>
    ''' Applies the same test to the cached second hardware byte.
    ''' </summary>
    Public Function fHardInfo2(ByVal id As Integer, ByVal bit As Integer) As Boolean
        Dim fRet As Boolean = False
        Dim d As Double = 2 ^ bit
        If (HardInfo2B(id) And d) = d Then fRet = True
        Return fRet
    End Function

    Public ReadOnly Property hdTemp60_40() As Integer
        Get
            Return _hdTemp60_40
        End Get
    End Property

    Public ReadOnly Property hdNone_LongShort() As Integer
        Get
            Return _hdNone_LongShort
        End Get
    End Property

    Public ReadOnly Property hdPulseWidth_Fix() As Integer
        Get
            Return _hdPulseWidth_Fix
        End Get
    End Property

    Public ReadOnly Property hdAnalogTEC_ICTEC() As Integer
        Get
            Return _hdAnalogTEC_ICTEC
        End Get
    End Property

    Public ReadOnly Property hdDA3SOA_DA3TECIMAX() As Integer
        Get
            Return _hdDA3SOA_DA3TECIMAX
        End Get
    End Property

    Public ReadOnly Property hdDA2_048V_DA3V() As Integer
        Get
            Return _hdDA2_048V_DA3V
        End Get
    End Property

    Public ReadOnly Property hdInvalid_Valid() As Integer
        Get
            Return _hdInvalid_Valid
        End Get
    End Property

    Public ReadOnly Property hdNoOCBT() As Integer
        Get
            Return _hdNoOCBT
        End Get
    End Property


    Public ReadOnly Property hdBdTemp9or11() As Integer
        Get
            Return _hdBdTemp9or11
        End Get
    End Property


    Public ReadOnly Property hd200mA_500mA() As Integer
        Get
            Return _hd200mA_500mA
        End Get
    End Property

    Public ReadOnly Property hdPWEEP_Protect() As Integer
        Get
            Return _hdPWEEP_Protect
        End Get
    End Property

    Public ReadOnly Property hdTemp70_60() As Integer
        Get
            Return _hdTemp70_60
        End Get
    End Property

    Public ReadOnly Property hdPowerLimit() As Integer
        Get
            Return _hdPowerLimit
        End Get
    End Property


    ''' <summary>
    ''' Unlike the two tests above, this one reads EEP_HardInfo3 from the device on every call.
    ''' </summary>
    Public Function fHardInfo3(ByVal id As Integer, ByVal bit As Integer) As Boolean
        Dim fRet As Boolean = False
        Dim d As Double = 2 ^ bit
        If (GetEEPROM(id, EEP_HardInfo3, 1)(0) And d) = d Then fRet = True
        Return fRet
    End Function

    Public ReadOnly Property hdAnalogModulation() As Integer
        Get
            Return _hdAnalogModulation
        End Get
    End Property

    ''' <summary>
    ''' Firmware below &amp;H104F reads as off and ignores writes. The stored bit 0 is inverted, so
    ''' clear means on. Turning it on also writes a zero byte to EEP_PGSTAT, which clears the
    ''' InitialPG1 and InitialPG2 bits.
    ''' </summary>
    Public Property AnalogModulationOn(ByVal id As Integer) As Boolean

        Get
            If FirmwareVerion(id) < &H104F Then Return False
            Return Not fHardInfo3(id, hdAnalogModulation)
        End Get

        Set(ByVal value As Boolean)

            If FirmwareVerion(id) < &H104F Then Exit Property
            Dim fo As Byte = GetEEPROM(id, EEP_HardInfo3, 1)(0)
            If value Then
                fo = fo And &HFE
                SetEEPROM(id, EEP_PGSTAT, 1, New Byte(0) {}, False)
            Else
                fo = fo Or &H1
            End If
            SetEEPROM(id, EEP_HardInfo3, 1, {fo}, False)

        End Set

    End Property

    ''' <summary>
    ''' With first-byte bit 1 set it returns 2 without asking the device. Otherwise command &amp;H22
    ''' with sub-byte 2 gives 1 when reply byte 0 is 1, and 0 in all other cases. The setter maps 0
    ''' to 0 and any other value to 1.
    ''' </summary>
    Public Property LongShort(ByVal id As Integer) As Integer
        Get
            Dim iRet As Integer = 0

            If fHardInfo(id, hdNone_LongShort) Then
                iRet = 2
            Else
                Dim obuf() As Byte = UsbWR(id, &H22, &H2)
                If (obuf(0) = 1) Then iRet = 1
            End If
            Return iRet
        End Get

        Set(ByVal value As Integer)
            Dim iVal As Byte = 1
            If value = 0 Then iVal = 0
            UsbWR(id, &H22, iVal)
        End Set

    End Property

    ''' <summary>
    ''' Makes the same exchange as LongShort. Bytes 1 and 2 form a 10-bit width, with byte 2's low
    ''' two bits as the high part. Returns 0 when first-byte bit 1 is set.
    ''' </summary>
    Public ReadOnly Property GetPulseWidth(ByVal id As Integer) As Integer
        Get
            Dim iPulseWidth As Integer = 0
            If fHardInfo(id, hdNone_LongShort) Then
                iPulseWidth = 0
            Else
                Dim obuf() As Byte = UsbWR(id, &H22, &H2)
                iPulseWidth = obuf(1) + (obuf(2) And 3) * 256
            End If
            Return iPulseWidth
        End Get
    End Property

    Public ReadOnly Property OSC_NAME() As String
        Get
            Return mHID.sOscName
        End Get
    End Property

    Public ReadOnly Property MCP4728_I2C_Adress() As Byte
        Get
            Return mHID.bytMCP4728AD
        End Get
    End Property

    ''' <summary>
    ''' The shared oscillator name and MCP4728 address change only when the reply passes the byte 0
    ''' + byte 1 check, a sum of 0 modulo 256. Otherwise they keep their earlier values.
    ''' </summary>
    Public ReadOnly Property OSC_NAME_READ(ByVal id As Integer) As Boolean
        Get
            If isHandleInvalid(id) Then Return False
            Dim obuf As New UsbBuffer(mHID.OUTBUFSIZE, &HFF)
            obuf.data = UsbWR(id, &H1, &H2)
            mHID.bOSC_NAME_READ = (((CInt(obuf.data(0)) + obuf.data(1)) And &HFF) = 0)
            If mHID.bOSC_NAME_READ Then
                ' Byte 2 selects one of two fixed oscillator names and any other value leaves the
                ' name empty; byte 3 is stored as the address byte.
                Select Case obuf.data(2)
                    Case 0
                        mHID.sOscName = "Si514"
                    Case 1
                        mHID.sOscName = "Si5351"
                    Case Else
                        mHID.sOscName = ""
                End Select
                mHID.bytMCP4728AD = obuf.data(3)
            End If
            Return mHID.bOSC_NAME_READ
        End Get
    End Property

    ''' <summary>
    ''' Has no handle check. With a missing handle UsbWriteRead returns zeros, so the version reads
    ''' 0 and each &amp;H104F comparison treats the device as older firmware. Bytes &amp;H10,
    ''' &amp;H4F give &amp;H104F.
    ''' </summary>
    Public ReadOnly Property FirmwareVerion(ByVal id As Integer) As UInt16
        Get
            Dim obuf() As Byte
            obuf = UsbWR(id, &H1)
            Return obuf(0) * 256 + obuf(1)
        End Get
    End Property


    ''' <summary>
    ''' CheckUSB reads this flag; when it is True, devices that fail IsDFBDRV are dropped from the
    ''' table.
    ''' </summary>
    Public Property Coexistence() As Boolean
        Get
            Return mHID.bCoexistence
        End Get
        Set(ByVal value As Boolean)
            mHID.bCoexistence = value
        End Set
    End Property


#Region "UsbWriteRead"
    ''' <summary>
    ''' Each overload builds a buffer for cmd, places up to four data bytes at indices 2 to 5 and
    ''' exchanges it with the device at table index id. None of them checks the handles;
    ''' UsbWriteRead copes with a missing one by returning zeros.
    ''' </summary>
    Private Function UsbWR(ByVal id As Integer, ByVal cmd As Byte) As Byte()
        Dim ibuf As New UsbBuffer(mHID.OUTBUFSIZE, cmd)
        Return UsbWriteRead(ibuf.data, mHID.hidDevicePath(id).writeHandle, mHID.hidDevicePath(id).readHandle)
    End Function
    Private Function UsbWR(ByVal id As Integer, ByVal cmd As Byte, ByVal d1 As Byte) As Byte()
        Dim ibuf As New UsbBuffer(mHID.OUTBUFSIZE, cmd)
        ibuf.data(2) = d1
        Return UsbWriteRead(ibuf.data, mHID.hidDevicePath(id).writeHandle, mHID.hidDevicePath(id).readHandle)
    End Function
    Private Function UsbWR(ByVal id As Integer, ByVal cmd As Byte, ByVal d1 As Byte, ByVal d2 As Byte) As Byte()
        Dim ibuf As New UsbBuffer(mHID.OUTBUFSIZE, cmd)
        ibuf.data(2) = d1
        ibuf.data(3) = d2
        Return UsbWriteRead(ibuf.data, mHID.hidDevicePath(id).writeHandle, mHID.hidDevicePath(id).readHandle)
    End Function
    Private Function UsbWR(ByVal id As Integer, ByVal cmd As Byte, ByVal d1 As Byte, ByVal d2 As Byte, ByVal d3 As Byte) As Byte()
        Dim ibuf As New UsbBuffer(mHID.OUTBUFSIZE, cmd)
        ibuf.data(2) = d1
        ibuf.data(3) = d2
        ibuf.data(4) = d3
        Return UsbWriteRead(ibuf.data, mHID.hidDevicePath(id).writeHandle, mHID.hidDevicePath(id).readHandle)
    End Function
    Private Function UsbWR(ByVal id As Integer, ByVal cmd As Byte, ByVal d1 As Byte, ByVal d2 As Byte, ByVal d3 As Byte, ByVal d4 As Byte) As Byte()
        Dim ibuf As New UsbBuffer(mHID.OUTBUFSIZE, cmd)
        ibuf.data(2) = d1
        ibuf.data(3) = d2
        ibuf.data(4) = d3
        ibuf.data(5) = d4
        Return UsbWriteRead(ibuf.data, mHID.hidDevicePath(id).writeHandle, mHID.hidDevicePath(id).readHandle)
    End Function
    ''' <summary>
    ''' Sends a buffer the caller built, unchanged apart from byte 0, which UsbWriteRead overwrites
    ''' with the report ID.
    ''' </summary>
    Private Function UsbWRrf(ByVal id As Integer, ByVal ibuf() As Byte) As Byte()
        Return UsbWriteRead(ibuf, mHID.hidDevicePath(id).writeHandle, mHID.hidDevicePath(id).readHandle)
    End Function

#End Region

    ''' <summary>
    ''' Checks only for Nothing, so a handle object that exists but is closed is not detected here.
    ''' The index must lie within the device table.
    ''' </summary>
    Private Function isHandleInvalid(ByVal id As Integer) As Boolean
        Return IsNothing(mHID.hidDevicePath(id).writeHandle) Or mHID.hidDevicePath(id).readHandle Is Nothing
    End Function

    ''' <summary>
    ''' Writes OUTBUFSIZE bytes, then reads a 65-byte input report and shifts bytes 1 to 64 down one
    ''' place, dropping the report ID so the payload starts at index 0. When a handle is missing, or
    ''' the write or the read fails, the returned buffer holds zeros, so callers cannot tell a
    ''' failure from an all-zero reply. Exceptions are shown together with the command byte in hex.
    ''' </summary>
    Public Function UsbWriteRead(ByVal Outbuffer() As Byte, ByVal WriteHandleToUSBDevice As Microsoft.Win32.SafeHandles.SafeFileHandle _
    , ByVal ReadHandleToUSBDevice As Microsoft.Win32.SafeHandles.SafeFileHandle) As Byte()

        Dim bytesWritten As UInt32 = 0
        Dim bytesRead As UInt32 = 0
        Dim ErrorStatus As UInt32
        Dim InputReportBuffer(mHID.INBUFSIZE) As Byte
        '
        ' Don't attempt to exchange reports if valid handles aren't available
        ' (as for a mouse or keyboard under Windows 2000/XP).
        '
        If Not IsNothing(WriteHandleToUSBDevice) _
        And Not IsNothing(ReadHandleToUSBDevice) Then

            Try
                ' The first byte of the output buffer holds the report ID.
                ' Many HIDs have only one Output report and use 0 for the report ID.
                ' Set the first byte to 0 to indicate that the report ID is not used.

                Outbuffer(0) = 0

                If mHID.WriteFile(WriteHandleToUSBDevice, Outbuffer, mHID.OUTBUFSIZE, bytesWritten, IntPtr.Zero) Then
                    InputReportBuffer(0) = 0
                    ' Asks for 65 bytes, the report ID plus the 64 payload bytes the shift moves;
                    ' InputReportBuffer must hold at least that many. After the shift, index 64
                    ' keeps its earlier content.
                    If ReadFileManagedBuffer(ReadHandleToUSBDevice, InputReportBuffer, 65, bytesRead, IntPtr.Zero) Then
                        For ix As Integer = 0 To 63
                            InputReportBuffer(ix) = InputReportBuffer(ix + 1)
                        Next
                    End If
                Else
                    ErrorStatus = Marshal.GetLastWin32Error()
                End If

            Catch ex As Exception
                MsgBox(ex.Message, , "UsbWriteRead : " + Outbuffer(1).ToString("x"))
            End Try

        End If

        Return InputReportBuffer

    End Function

    ''' <summary>
    ''' Reads into an unmanaged block and copies only the bytes actually read into INBuffer. The
    ''' block is freed on success, on failure and on exception. INBuffer must be at least as long as
    ''' the count read, or Marshal.Copy throws, which is caught and reported as False.
    ''' </summary>
    Private Function ReadFileManagedBuffer(ByVal hFile As SafeFileHandle, ByRef INBuffer() As Byte, ByVal nNumberOfBytesToRead As UInteger, ByRef lpNumberOfBytesRead As UInteger, ByVal lpOverlapped As IntPtr) As Boolean
        Dim lpBuffer As IntPtr = IntPtr.Zero

        Try
            lpBuffer = Marshal.AllocHGlobal(CInt(nNumberOfBytesToRead))

            ' ReadFile fills the unmanaged block
            If mHID.ReadFile(hFile, lpBuffer, nNumberOfBytesToRead, lpNumberOfBytesRead, lpOverlapped) Then

                ' Copy from the unmanaged block to the managed buffer
                Marshal.Copy(lpBuffer, INBuffer, 0, CInt(lpNumberOfBytesRead))

                Marshal.FreeHGlobal(lpBuffer)
                Return True
            End If

            Marshal.FreeHGlobal(lpBuffer)
            Return False

        Catch ex As Exception
            If lpBuffer <> IntPtr.Zero Then Marshal.FreeHGlobal(lpBuffer)
            MsgBox(ex.Message, , "ReadFileManagedBuffer")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The first notice starts the timer, and notices that arrive while it runs are ignored, so a
    ''' burst becomes one event.
    ''' </summary>
    Private Sub Form1_tmDEVICECHANGE(ByVal sender As Object, ByVal e As System.EventArgs) Handles frmA.tmDEVICECHANGE
        If Not mHID.tmrInt.IsEnabled Then
            mHID.tmrInt.Start()
        End If
    End Sub

    ''' <summary>
    ''' Stops the timer before raising the event, so the event fires once per burst.
    ''' </summary>
    Private Sub tmrInt_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        mHID.tmrInt.Stop()
        RaiseEvent tmDEVICECHANGE(New Object, New EventArgs)
    End Sub

    ''' <summary>
    ''' Raises the event at once, bypassing the timer.
    ''' </summary>
    Public Sub RaiseDEVICECHANGE()
        RaiseEvent tmDEVICECHANGE(New Object, New EventArgs)
    End Sub

    ''' <summary>
    ''' Re-initialises the device table, enumerates with DeviceIDToFind and logs the results. It
    ''' then derives a card number and caches the hardware bytes for each device, and finally sorts
    ''' the table. Each device costs several exchanges here, including two per SerialNumber read.
    ''' </summary>
    Public Sub CheckUSB()

        Try
            mHID.tmInitHID()
            Dim cardNo(mHID.iMaxUnit) As Integer
            If mHID.tmGetUSBDevicePath(mHID.DeviceIDToFind) Then
                stbContents.AppendLine(mHID.strProp)
                For ix As Integer = 0 To mHID.hidDeviceCount - 1
                    stbContents.AppendLine(mHID.hidDevicePath(ix).devicePath)
                Next
                bUpdates = True

                For i As Integer = 0 To mHID.iMaxUnit - 1
                    cardNo(i) = 99
                Next

                If mHID.bCoexistence Then
                    Dim x As Integer = -1
                    ' Array.FindAll visits elements in index order, so the counter x, advanced
                    ' inside the predicate, tracks the index of the element being tested, and
                    ' IsDFBDRV probes that table entry. The table is then re-initialised and the
                    ' kept entries are copied to its start.
                    Dim filtered() As mHID.TM_DEVICEPATH = Array.FindAll(mHID.hidDevicePath, Function()
                                                                                              x += 1
                                                                                              Return IsDFBDRV(x)
                                                                                          End Function)
                    mHID.tmInitHID()
                    mHID.hidDeviceCount = filtered.Count
                    filtered.CopyTo(mHID.hidDevicePath, 0)
                End If

                For ix As Integer = 0 To mHID.hidDeviceCount - 1
                    Dim ibuf As New UsbBuffer(mHID.OUTBUFSIZE, &H2)
                    ibuf.data(2) = &H0
                    Dim obuf As New UsbBuffer(mHID.INBUFSIZE, &HFF)
                    obuf.data = Me.UsbWriteRead(ibuf.data, mHID.hidDevicePath(ix).writeHandle, mHID.hidDevicePath(ix).readHandle)
                    ' The card number is reply byte 0 of command 2, plus 100 × serial byte 0
                    ' unless that byte is &HFF; card 3 with serial byte 2 gives 203, which is
                    ' stored in the table. A serial byte 1 other than &HFF then replaces only the
                    ' local sort key, so the sort can follow a different number than the stored
                    ' cardNo.
                    cardNo(ix) = obuf.data(0)

                    If Me.SerialNumber(ix)(0) <> &HFF Then
                        cardNo(ix) += Me.SerialNumber(ix)(0) * 100
                    End If

                    mHID.hidDevicePath(ix).cardNo = cardNo(ix)

                    If Me.SerialNumber(ix)(1) <> &HFF Then
                        cardNo(ix) = Me.SerialNumber(ix)(1)
                    End If

                    obuf.data = Me.GetEEPROM(ix, 44, 1)
                    mHID.hidDevicePath(ix).btHardInf = obuf.data(0)

                    ' Bit 6 of EEPROM byte 44 clear selects the 11-bit board temperature format in
                    ' GetBdTemp.
                    If (obuf.data(0) And &H40) = &H40 Then
                        mHID.bBdTempRead10bit(ix) = False
                    Else
                        mHID.bBdTempRead10bit(ix) = True
                    End If

                    obuf.data = Me.GetEEPROM(ix, 49, 1)
                    mHID.hidDevicePath(ix).btHardInf2 = obuf.data(0)

                    ' A stored byte with bit 7 set is replaced by 7, which sets bits 0, 1 and 2.
                    ' Such devices therefore read as having second-byte bits 0 to 2 and never bit
                    ' 7.
                    If (obuf.data(0) And &H80) <> 0 Then
                        mHID.hidDevicePath(ix).btHardInf2 = 7 'serian no.5bytes
                    End If

                    mHID.hidDevicePath(ix).ProductNo = 1

                Next

                ' For each key ix from 1 upward, the first entry at or after sel with that key is
                ' swapped into sel. The same key is searched again before ix advances, so
                ' duplicates stay together: keys [3, 1, 3] become [1, 3, 3]. Keys of 0 or above
                ' 5000 are never matched and end up after the sorted entries. The
                ' board-temperature flag is swapped separately because it lives in its own array.
                If mHID.hidDeviceCount >= 1 Then

                    Dim sel As Integer = 0
                    Dim ix As Integer = 1
                    Do
                        Dim fnd As Boolean = False
                        Dim index As Integer = 0
                        For i As Integer = sel To mHID.hidDeviceCount - 1
                            If cardNo(i) = ix Then
                                fnd = True
                                index = i
                                Exit For
                            End If
                        Next

                        If fnd Then
                            If sel <> index Then
                                Dim tmp As mHID.TM_DEVICEPATH = mHID.hidDevicePath(sel)
                                mHID.hidDevicePath(sel) = mHID.hidDevicePath(index)
                                mHID.hidDevicePath(index) = tmp
                                Dim t As Integer = cardNo(sel)
                                cardNo(sel) = cardNo(index)
                                cardNo(index) = t
                                Dim b As Boolean = mHID.bBdTempRead10bit(sel)
                                mHID.bBdTempRead10bit(sel) = mHID.bBdTempRead10bit(index)
                                mHID.bBdTempRead10bit(index) = b
                            End If
                            sel += 1
                        End If

                        If Not fnd Then
                            ix += 1
                            If ix > 5000 Then Exit Do
                        End If

                    Loop

                End If

            End If
            stbContents.AppendLine("count = " + mHID.hidDeviceCount.ToString)
        Catch ex As Exception
            MsgBox(ex.Message, , "CheckUSB")
        End Try


    End Sub

    ''' <summary>
    ''' Probes whether the device answers the auto-adjustment bit pair of command &amp;H19. It reads
    ''' bit 2, sends the setting that should flip it (&amp;H10 if the bit is clear, &amp;H20 if set)
    ''' and checks that the reply shows the flip. It then sends the opposite setting to restore the
    ''' original state, and returns True only when the flip was seen.
    ''' </summary>
    Public Function IsDFBDRV(ByVal id As Integer) As Boolean
        Dim obuf() As Byte
        Dim btData As Byte = &H20

        Dim bRet As Boolean = False

        obuf = UsbWR(id, &H19, &H0)
        If (obuf(0) And &H4) = 0 Then
            obuf = UsbWR(id, &H19, &H10)
            If (obuf(0) And &H4) = &H4 Then
                bRet = True
            End If
        Else
            btData = &H10
            obuf = UsbWR(id, &H19, &H20)
            If (obuf(0) And &H4) = 0 Then
                bRet = True
            End If
        End If

        UsbWR(id, &H19, btData)

        Return bRet
    End Function

End Class
