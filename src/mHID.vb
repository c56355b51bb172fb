''' <summary>
''' The device table and the Windows HID calls behind tmHIDLD, shared by every instance.
''' </summary>
Module mHID

    ''' <summary>
    ''' Each read report is 64 bytes, one fewer than a write report.
    ''' </summary>
    Public Const OUTBUFSIZE As Integer = 65             'Report ID and 64 bytes, as WriteFile sends them
    Public Const INBUFSIZE As Integer = 64

    ''' <summary>
    ''' Each device found gets one entry. tmGetUSBDevicePath sets only the path and the two handles
    ''' here; the card, product and hardware fields are left for other code to fill.
    ''' </summary>
    Public Structure TM_DEVICEPATH
        Dim devicePath As String
        Dim readHandle As SafeFileHandle
        Dim writeHandle As SafeFileHandle
        Dim cardNo As Integer
        Dim ProductNo As Integer
        Dim btHardInf As Byte
        Dim btHardInf2 As Byte
    End Structure

    ''' <summary>
    ''' tmInitHID sizes both arrays with ReDim to an upper bound of iMaxUnit, giving iMaxUnit + 1
    ''' slots; tmGetUSBDevicePath fills at most iMaxUnit of them.
    ''' </summary>
    Public hidDevicePath() As TM_DEVICEPATH
    Public bBdTempRead10bit() As Boolean
    ''' <summary>
    ''' The number of filled table entries, counted from 0. hidDeviceCountOver counts the matches
    ''' that did not fit.
    ''' </summary>
    Public hidDeviceCount As Integer
    Public hidDeviceCountOver As Integer
    Public iMaxUnit As Integer = 20                     'EEPdat holds ids 0 to 20
    Public iUseUnit As Integer
    Public DeviceIDToFind As String = ""
    Public bCoexistence As Boolean
    Public strProp As String
    ''' <summary>
    ''' GetExecutingAssembly names the assembly that holds this module, so this is the library's own
    ''' version rather than the host's.
    ''' </summary>
    Public stVersion As String = Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

    'Filled by GetPD
    Public sPDCurrent, sPDCurrent80, sPDCurrent16, sLDTemp, sBDTemp As Single
    ''' <summary>
    ''' These are module fields shared by every instance and board, so a GetPD on one board replaces
    ''' the readings left by a GetPD on another.
    ''' </summary>
    Public sTEC_current, sTEC_current80, sBias, sPulse, sSOACurrent, sPulseWidth, sRV1Value As Single
    Public bState, sInfo As Byte
    Public usPDdata As UInt16
    Public bOverLightLimit, bAnalogModulationFunction As Boolean

    'Filled by OSC_NAME_READ
    Public sOscName As String = ""
    Public bytMCP4728AD As Byte
    Public bOSC_NAME_READ As Boolean

    ''' <summary>
    ''' A DispatcherTimer binds to the Dispatcher of the thread that creates it, here the thread
    ''' that first touches the module. Its ticks run only while that thread pumps messages.
    ''' </summary>
    Public tmrInt As New System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' This layout must match the setupapi structure; cbSize has to be set from Marshal.SizeOf
    ''' before enumeration.
    ''' </summary>
    Public Structure SP_DEVICE_INTERFACE_DATA
        Dim cbSize As Int32
        Dim InterfaceClassGuid As Guid
        Dim Flags As Int32
        Dim Reserved As IntPtr
    End Structure

    Const DIGCF_PRESENT As Int32 = 2
    Const DIGCF_DEVICEINTERFACE As Int32 = &H10
    Const GENERIC_READ As UInt32 = &H80000000UI
    ''' <summary>
    ''' The value fits in Int32 and widens to UInt32 without a sign change, unlike GENERIC_READ,
    ''' which needs the UI suffix.
    ''' </summary>
    Const GENERIC_WRITE As UInt32 = &H40000000
    Const FILE_SHARE_READ_WRITE As Int32 = 3
    Const OPEN_EXISTING As Int32 = 3

    <DllImport("hid.dll", SetLastError:=True)>
    Sub HidD_GetHidGuid(ByRef HidGuid As Guid)
    End Sub

    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Function SetupDiGetClassDevs(ByRef ClassGuid As Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Int32, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Int32, ByRef RequiredSize As Int32, ByVal DeviceInfoData As IntPtr) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As UInt32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As IntPtr) As SafeFileHandle
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Function WriteFile(ByVal hFile As SafeFileHandle, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As Int32, ByRef lpNumberOfBytesWritten As UInt32, ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Function ReadFile(ByVal hFile As SafeFileHandle, ByVal lpBuffer As IntPtr, ByVal nNumberOfBytesToRead As UInt32, ByRef lpNumberOfBytesRead As UInt32, ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Empties the device table, with room for iMaxUnit devices and one spare entry, and sets
    ''' hidDeviceCount to 0; hidDeviceCountOver is left as the last enumeration counted it. No
    ''' handle is closed: CheckUSB copies entries across this call.
    ''' </summary>
    Public Sub tmInitHID()
        ' ReDim allocates new arrays and drops the old entries without closing their handles.
        ReDim hidDevicePath(iMaxUnit)
        ReDim bBdTempRead10bit(iMaxUnit)
        hidDeviceCount = 0
    End Sub

    ''' <summary>
    ''' Fills the table with the present HID devices whose path contains id (any case), up to
    ''' iMaxUnit of them, and counts the rest in hidDeviceCountOver, from 0 at each call. A handle
    ''' that can't be opened stays Nothing. Returns True when any device matched.
    ''' </summary>
    Public Function tmGetUSBDevicePath(ByVal id As String) As Boolean
        Dim hidGuid As Guid
        HidD_GetHidGuid(hidGuid)
        ' DIGCF_PRESENT limits the set to interfaces attached now. DIGCF_DEVICEINTERFACE makes it
        ' list interfaces of the HID class GUID.
        Dim deviceInfoSet As IntPtr = SetupDiGetClassDevs(hidGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
        Dim ifData As New SP_DEVICE_INTERFACE_DATA
        ' Enumeration fails unless cbSize holds the structure's own size.
        ifData.cbSize = Marshal.SizeOf(ifData)
        Dim matched As Integer = 0
        Dim member As Integer = 0
        ' This is reset on each call, but hidDeviceCount is not, so callers run tmInitHID first to
        ' start the table from 0.
        hidDeviceCountOver = 0
        ' The loop ends the first time enumeration returns False, which happens when member passes
        ' the last interface.
        While SetupDiEnumDeviceInterfaces(deviceInfoSet, IntPtr.Zero, hidGuid, member, ifData)
            member += 1
            Dim size As Int32 = 0
            ' This first call passes no buffer and only reports the required byte count in size;
            ' its False return is expected.
            SetupDiGetDeviceInterfaceDetail(deviceInfoSet, ifData, IntPtr.Zero, 0, size, IntPtr.Zero)
            Dim detail As IntPtr = Marshal.AllocHGlobal(size)
            'cbSize of SP_DEVICE_INTERFACE_DETAIL_DATA: the DWORD and one character, padded on 64 bits
            Marshal.WriteInt32(detail, If(IntPtr.Size = 8, 8, 4 + Marshal.SystemDefaultCharSize))
            Dim path As String = ""
            ' The second call fills the buffer; size is passed both as the buffer length and as
            ' the required-size output.
            If SetupDiGetDeviceInterfaceDetail(deviceInfoSet, ifData, detail, size, size, IntPtr.Zero) Then
                ' The path starts right after the 4-byte cbSize field.
                path = Marshal.PtrToStringAuto(IntPtr.Add(detail, 4))
            End If
            ' The path string is a managed copy, so freeing the buffer here leaves it intact.
            Marshal.FreeHGlobal(detail)
            ' A failed detail call leaves path empty and skips the interface. Both sides are
            ' lowered, so "HID#Find" matches "hid#find".
            If path <> "" AndAlso path.ToLower.Contains(id.ToLower) Then
                ' matched counts every match, including those beyond the limit, and strProp and
                ' the return value report this total.
                matched += 1
                If hidDeviceCount < iMaxUnit Then
                    hidDevicePath(hidDeviceCount).devicePath = path
                    ' Write and read are opened as separate handles; either one can be Nothing
                    ' while the entry still counts.
                    hidDevicePath(hidDeviceCount).writeHandle = OpenHandle(path, GENERIC_WRITE)
                    hidDevicePath(hidDeviceCount).readHandle = OpenHandle(path, GENERIC_READ)
                    hidDeviceCount += 1
                Else
                    hidDeviceCountOver += 1
                End If
            End If
        End While
        SetupDiDestroyDeviceInfoList(deviceInfoSet)
        ' For example, id "abc" with two matches gives: DeviceID "abc": 2 found.
        strProp = "DeviceID """ + id + """: " + matched.ToString + " found"
        ' The result is True even when every match was over the limit and the table stayed empty.
        Return matched > 0
    End Function

    Private Function OpenHandle(ByVal path As String, ByVal access As UInt32) As SafeFileHandle
        Dim h As SafeFileHandle = CreateFile(path, access, FILE_SHARE_READ_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
        ' Callers test for Nothing, not IsInvalid.
        If h.IsInvalid Then Return Nothing
        Return h
    End Function

End Module
