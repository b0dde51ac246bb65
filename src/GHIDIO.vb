' Wraps a native HID I/O library in an object shaped like a serial port. It holds one native
' handle, opens a device by name, moves bytes through Input and Output, and reports traffic and
' device changes as events. The library calls GHIDIOCallBackProc, which forwards each message as
' OnGHIDProc, except control traffic while a command runs. For data messages it sets CommEvent and
' raises OnComm, and for insert and remove messages it raises OnDevice. Device commands go through
' SendHIDCMD, which frames a command on the control channel and polls for the reply; baud rate and
' the USB300 routing and register helpers are built on it. Opening sends the stored baud rate and
' reads the routing, and closing writes the stored routing back before the handle is closed.
Option Strict Off
Option Explicit On


Friend Class GHIDIO
    ''' <summary>
    ''' Returned unchanged by both EnumCommPortEx overloads, whatever index is passed.
    ''' </summary>
    Private Const GHIDIO_NAME As String = "HIDIO"

    Private Const USB300_SERIALTO_HIDEX As Short = 1
    Private Const USB300_SERIALTO_KEYBD As Short = 0
    Private Const USB300_PS2TO_KEYBD As Short = 1
    Private Const USB300_PS2TO_HIDEX As Short = 0
    Private Const USB300_HIDEXTO_SERIAL As Short = 1
    Private Const USB300_HIDEXTO_PS2 As Short = 0

    ''' <summary>
    ''' Vendor and product IDs passed to every ghidCreate call; IsMyCommPort also searches device
    ''' paths for them as four hex digits.
    ''' </summary>
    Private Const GHID_DEFAULT_VID As Integer = &H1667
    Private Const GHID_DEFAULT_PID As Integer = &H5

    ''' <summary>
    ''' Message codes that arrive as wParam in GHIDIOCallBackProc: 0 to 7 cover data and control
    ''' read and write traffic, 8 and 9 are stops, &amp;H10 to &amp;H12 insert and remove, and
    ''' &amp;H23 a CTS change.
    ''' </summary>
    Private Const GHIDIO_MSG_READ As Integer = &H0
    Private Const GHIDIO_MSG_READ_OVER As Integer = &H1
    Private Const GHIDIO_MSG_WRITE As Integer = &H2
    Private Const GHIDIO_MSG_WRITE_OVER As Integer = &H3
    Private Const GHIDIO_MSG_READ_CTRL As Integer = &H4
    Private Const GHIDIO_MSG_READ_CTRL_OVER As Integer = &H5
    Private Const GHIDIO_MSG_WRITE_CTRL As Integer = &H6
    Private Const GHIDIO_MSG_WRITE_CTRL_OVER As Integer = &H7

    Private Const GHIDIO_MSG_DEV_ERR_STOP As Integer = &H8
    Private Const GHIDIO_MSG_DEV_REMOVE_STOP As Integer = &H9

    Private Const GHIDIO_MSG_DEV_INSERT As Integer = &H10
    Private Const GHIDIO_MSG_DEV_REMOVE As Integer = &H11
    Private Const GHIDIO_MSG_DEV_CLOSE_REMOVE As Integer = &H12
    Private Const GHIDIO_MSG_DEV_CTS_CHANGE As Integer = &H23


    ''' <summary>
    ''' The native library calls back through this signature with the C calling convention; dwParam
    ''' echoes the value given to ghidSetCallBackProc, which here is the registering thread's
    ''' managed ID.
    ''' </summary>
    <System.Runtime.InteropServices.UnmanagedFunctionPointer(System.Runtime.InteropServices.CallingConvention.Cdecl)> _
    Delegate Function DelegateGHIDIOCallBackProc(ByVal hGHIDIO As Integer, ByVal dwParam As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' Returns a handle, with zero meaning none; the class treats any nonzero value as present
    ''' through Integer-to-Boolean tests such as If m_hGHID Then.
    ''' </summary>
    Private Declare Function ghidCreate Lib "GHIDIO.dll" (ByVal dwVendorID As Integer, ByVal dwProductID As Integer) As Integer
    Private Declare Sub ghidDestroy Lib "GHIDIO.dll" (ByVal hGHID As Integer)

    Private Declare Function ghidNumberOfDevice Lib "GHIDIO.dll" (ByVal hGHID As Integer) As Integer
    Private Declare Function ghidEnumDevice Lib "GHIDIO.dll" (ByVal hGHID As Integer, ByVal dwIndex As Integer) As String
    Private Declare Function ghidEnumDeviceName Lib "GHIDIO.dll" (ByVal hGHID As Integer, ByVal dwIndex As Integer) As String

    Private Declare Function ghidIsOpen Lib "GHIDIO.dll" (ByVal hGHID As Integer) As Boolean
    Private Declare Function ghidOpen Lib "GHIDIO.dll" (ByVal hGHID As Integer, ByRef szDevice As String) As Boolean
    Private Declare Sub ghidClose Lib "GHIDIO.dll" (ByVal hGHID As Integer)

    ''' <summary>
    ''' Byte buffers cross as SAFEARRAYs of unsigned bytes passed by reference; every call in this
    ''' class leaves dwStart and dwSize at their default of zero.
    ''' </summary>
    Private Declare Function ghidWrite Lib "GHIDIO.dll" (ByVal hGHID As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.SafeArray, SafeArraySubType:=System.Runtime.InteropServices.VarEnum.VT_UI1)> ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = 0, Optional ByVal dwSize As Integer = 0) As Boolean
    Private Declare Function ghidBytesToWrite Lib "GHIDIO.dll" (ByVal hGHID As Integer) As Integer
    Private Declare Sub ghidDiscardWriteBuffer Lib "GHIDIO.dll" (ByVal hGHID As Integer)
    Private Declare Sub ghidSetWriteBufferSize Lib "GHIDIO.dll" (ByVal hGHID As Integer, ByVal dwSize As Integer)
    Private Declare Function ghidGetWriteBufferSize Lib "GHIDIO.dll" (ByVal hGHID As Integer) As Integer

    ''' <summary>
    ''' Returns the number of bytes placed into the buffer; Input uses that count to trim its array.
    ''' </summary>
    Private Declare Function ghidRead Lib "GHIDIO.dll" (ByVal hGHID As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.SafeArray, SafeArraySubType:=System.Runtime.InteropServices.VarEnum.VT_UI1)> ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = 0, Optional ByVal dwSize As Integer = 0) As Integer
    Private Declare Function ghidBytesToRead Lib "GHIDIO.dll" (ByVal hGHID As Integer) As Integer
    Private Declare Sub ghidDiscardReadBuffer Lib "GHIDIO.dll" (ByVal hGHID As Integer)
    Private Declare Sub ghidSetReadBufferSize Lib "GHIDIO.dll" (ByVal hGHID As Integer, ByVal dwSize As Integer)
    Private Declare Function ghidGetReadBufferSize Lib "GHIDIO.dll" (ByVal hGHID As Integer) As Integer

    Private Declare Function ghidWriteCtrl Lib "GHIDIO.dll" (ByVal hGHID As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.SafeArray, SafeArraySubType:=System.Runtime.InteropServices.VarEnum.VT_UI1)> ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = 0, Optional ByVal dwSize As Integer = 0) As Boolean
    Private Declare Function ghidBytesToWriteCtrl Lib "GHIDIO.dll" (ByVal hGHID As Integer) As Integer
    Private Declare Sub ghidDiscardWriteCtrlBuffer Lib "GHIDIO.dll" (ByVal hGHID As Integer)
    ''' <summary>
    ''' The control channel carries SendHIDCMD frames and replies, kept apart from the data buffers
    ''' used by Input and Output.
    ''' </summary>
    Private Declare Function ghidReadCtrl Lib "GHIDIO.dll" (ByVal hGHID As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.SafeArray, SafeArraySubType:=System.Runtime.InteropServices.VarEnum.VT_UI1)> ByRef bBuffer() As Byte, Optional ByVal dwStart As Integer = 0, Optional ByVal dwSize As Integer = 0) As Integer
    Private Declare Function ghidBytesToReadCtrl Lib "GHIDIO.dll" (ByVal hGHID As Integer) As Integer
    Private Declare Sub ghidDiscardReadCtrlBuffer Lib "GHIDIO.dll" (ByVal hGHID As Integer)

    Private Declare Function ghidGetScanTiming Lib "GHIDIO.dll" (ByVal hGHID As Integer) As Integer
    Private Declare Sub ghidSetScanTiming Lib "GHIDIO.dll" (ByVal hGHID As Integer, ByVal dwTiming As Integer)
    Private Declare Function ghidGetRequestTimeout Lib "GHIDIO.dll" (ByVal hGHID As Integer) As Integer
    Private Declare Sub ghidSetRequestTimeout Lib "GHIDIO.dll" (ByVal hGHID As Integer, ByVal dwTimeout As Integer)

    Private Declare Sub ghidSetCallBackWnd Lib "GHIDIO.dll" (ByVal hGHID As Integer, ByVal hWnd As Integer, ByVal uMsg As Integer)
    ''' <summary>
    ''' The delegate passed here must stay referenced from managed code for as long as the library
    ''' may call it, which m_oGHIDIOCallBackProc provides.
    ''' </summary>
    Private Declare Sub ghidSetCallBackProc Lib "GHIDIO.dll" (ByVal hGHID As Integer, ByVal pWndProc As DelegateGHIDIOCallBackProc, ByVal dwParam As Integer)

    Private Declare Function ghidGetEvent Lib "GHIDIO.dll" (ByVal hGHID As Integer, ByRef lParam As Integer) As Integer
    ''' <summary>
    ''' Read inside the callback for device messages and passed on as OnDeviceEventArgs.szDevice.
    ''' </summary>
    Private Declare Function ghidGetParamString Lib "GHIDIO.dll" (ByVal hGHID As Integer) As String

    Private Declare Function ghidGetDevicePrefix Lib "GHIDIO.dll" (ByVal hGHID As Integer) As String
    Private Declare Sub ghidSetDevicePrefix Lib "GHIDIO.dll" (ByVal hGHID As Integer, ByRef szPrefix As String)
    Private Declare Function ghidGetBreak Lib "GHIDIO.dll" (ByVal hGHID As Integer) As Boolean
    Private Declare Sub ghidSetBreak Lib "GHIDIO.dll" (ByVal hGHID As Integer, ByVal bIsBreak As Boolean)
    Private Declare Function ghidGetCTSHolding Lib "GHIDIO.dll" (ByVal hGHID As Integer) As Boolean
    Private Declare Function ghidGetAsyncIO Lib "GHIDIO.dll" (ByVal hGHID As Integer) As Boolean
    Private Declare Sub ghidSetAsyncIO Lib "GHIDIO.dll" (ByVal hGHID As Integer, ByVal bIsAsyncIO As Boolean)

    ''' <summary>
    ''' Raised with Nothing as its arguments; handlers read CommEvent to learn which event occurred.
    ''' </summary>
    Public Event OnComm(ByVal Sender As Object, ByVal e As EventArgs)
    Public Event OnDevice(ByVal Sender As Object, ByVal e As OnDeviceEventArgs)
    Public Event OnGHIDProc(ByVal Sender As Object, ByVal e As OnGHIDProcEventArgs)

    ''' <summary>
    ''' Held in a field so the delegate handed to native code is not garbage-collected while the
    ''' library can still call it.
    ''' </summary>
    Private m_oGHIDIOCallBackProc As DelegateGHIDIOCallBackProc = AddressOf GHIDIOCallBackProc
    ''' <summary>
    ''' False when ghidCreate threw in the constructor; lazy creation elsewhere checks it so a
    ''' failed library load is not retried.
    ''' </summary>
    Private m_bIsLoadGHIDDLL As Boolean
    ''' <summary>
    ''' One-shot timer started by the RThreshold setter; its Tick handler disables it again.
    ''' </summary>
    Private WithEvents m_oTimerReceive As New System.Windows.Forms.Timer
    Private m_hGHID As Integer
    Private m_szPortName As String
    ''' <summary>
    ''' Maximum bytes returned by one Input read; zero means no limit beyond the read buffer size.
    ''' </summary>
    Private m_iInputLen As Integer
    Private m_iInputMode As InputModeConstants
    ''' <summary>
    ''' Last event set by the callback or the timer just before OnComm is raised; exposed through
    ''' CommEvent.
    ''' </summary>
    Private m_iCommEvent As CommEventConstants
    ''' <summary>
    ''' True while SendHIDCMD waits for a reply; it blocks a second command and hides control
    ''' messages from OnGHIDProc.
    ''' </summary>
    Private m_bIsSendCMD As Boolean
    ''' <summary>
    ''' Deadline for SendHIDCMD replies; the callback resets it whenever control data is read,
    ''' extending the wait.
    ''' </summary>
    Private m_oTimeout As New clsTimeout
    ''' <summary>
    ''' Set by CancelHIDCommand and polled by the SendHIDCMD wait loop.
    ''' </summary>
    Private m_bIsCancel As Boolean
    ''' <summary>
    ''' Counts SendHIDCMD calls in progress, including ones entered again through DoEvents; IsBusy
    ''' reports it as nonzero.
    ''' </summary>
    Private m_iBusy As Integer
    ''' <summary>
    ''' Baud rate sent to the device on each open and reported by Settings.
    ''' </summary>
    Private m_iBaudrate As Integer
    ''' <summary>
    ''' Minimum buffered byte count that turns a read message into comEvReceive; zero or less turns
    ''' that event off.
    ''' </summary>
    Private m_iRThreshold As Integer
    Private m_iSThreshold As Integer
    Private m_bIsRTSEnable As Boolean
    Private m_iHandShaking As HandshakeConstants = HandshakeConstants.comNone

    ''' <summary>
    ''' Routing remembered at open and written back to the device by the PortOpen setter before
    ''' closing.
    ''' </summary>
    Private m_bSerial As USB300SerialDirectConstants
    Private m_bPS2 As USB300PS2DirectConstants
    Private m_bHIDEx As USB300HIDDirectConstants
    ''' <summary>
    ''' Bit &amp;H10 of the last GetUSB300IODirect reply.
    ''' </summary>
    Private m_bIsKeyboardExist As Boolean

    ''' <summary>
    ''' This class itself sets only comEvSend, comEvReceive, comEvCTS, comEventRxOver and
    ''' comEventTxFull.
    ''' </summary>
    Public Enum CommEventConstants
        comEventBreak = 1001
        comEventFrame = 1004
        comEventOverrun = 1006
        comEventRxOver = 1008
        comEventRxParity = 1009
        comEventTxFull = 1010
        comEvSend = 1
        comEvReceive = 2
        comEvCTS = 3
        comEvDSR = 4
        comEvCD = 5
        comEvRing = 6
        comEvEOF = 7
        comEvPower = 256
    End Enum

    Public Enum HandshakeConstants
        comNone = 0
        comXonXoff = 1
        comRtsCts = 2
        comBoth = 3
    End Enum

    Public Enum InputModeConstants
        comInputModeText = 0
        comInputModeBinary = 1
    End Enum

    ''' <summary>
    ''' Kind reported in OnDeviceEventArgs.lEvent; the error-stop, stop and close-remove messages
    ''' all map to DeviceRemoveClosed.
    ''' </summary>
    Public Enum DeviceEventConstants
        DeviceRemove = 0
        DevicePlugin = 1
        DeviceRemoveClosed = 2
    End Enum
    Public Enum CommPortEventConstants
        comEvRemove = 0
        comEvPlugin = 1
        comEvRemoveClosed = 2
    End Enum

    ''' <summary>
    ''' Each routing enum is one bit of the SetUSB300IODirect parameter byte: serial at bit 0, PS2
    ''' at bit 1, HIDEx at bit 2.
    ''' </summary>
    Public Enum USB300HIDDirectConstants
        USB300_HIDEXTO_SERIAL = 1
        USB300_HIDEXTO_PS2 = 0
    End Enum

    Public Enum USB300PS2DirectConstants
        USB300_PS2TO_KEYBD = 1
        USB300_PS2TO_HIDEX = 0
    End Enum

    Public Enum USB300SerialDirectConstants
        USB300_SERIALTO_HIDEX = 1
        USB300_SERIALTO_KEYBD = 0
    End Enum

    <System.Runtime.InteropServices.ProgId("OnDeviceEventArgs_NET.OnDeviceEventArgs")> _
    Public NotInheritable Class OnDeviceEventArgs
        Inherits System.EventArgs

        ''' <summary>
        ''' szDeviceName is DevicePrefix followed by the one-based device number; szDevice is the
        ''' library's parameter string for the message.
        ''' </summary>
        Public lEvent As DeviceEventConstants
        Public szDeviceName As String
        Public szDevice As String
        Public Sub New(ByVal lEvent As DeviceEventConstants, ByRef szDeviceName As String, ByRef szDevice As String)
            MyBase.New()
            Me.lEvent = lEvent
            Me.szDeviceName = szDeviceName
            Me.szDevice = szDevice
        End Sub

    End Class 'OnDeviceEventArgs


    <System.Runtime.InteropServices.ProgId("OnGHIDProcEventArgs_NET.OnGHIDProcEventArgs")> _
    Public NotInheritable Class OnGHIDProcEventArgs
        Inherits System.EventArgs

        ''' <summary>
        ''' Raw message code and parameter as the native callback delivered them.
        ''' </summary>
        Public wParam As Integer
        Public lParam As Integer
        Public Sub New(ByVal wParam As Integer, ByVal lParam As Integer)
            MyBase.New()
            Me.wParam = wParam
            Me.lParam = lParam
        End Sub

    End Class 'OnGHIDProcEventArgs


    ''' <summary>
    ''' Length of the array, with Nothing counting as zero so callers can skip empty parameters and
    ''' replies.
    ''' </summary>
    Private Function BytesSize(ByRef bBytes() As Byte) As Integer
        Dim i As Integer = 0
        If bBytes IsNot Nothing Then
            i = bBytes.Length
        End If
        Return i
    End Function
    ''' <summary>
    ''' Byte count of the string in the system's default ANSI code page, which can exceed its
    ''' character count for multibyte text.
    ''' </summary>
    Private Function LenX(ByRef szData As String) As Integer
        Return System.Text.Encoding.Default.GetBytes(szData).Length
    End Function
    ''' <summary>
    ''' Turns a value given to Output into bytes: numbers and Char through BitConverter in the
    ''' machine's byte order, strings through the default code page, byte arrays as they are; e.g.
    ''' the Short 258 becomes bytes 2, 1 on a little-endian machine. Any other type yields Nothing,
    ''' so Output sends nothing.
    ''' </summary>
    Private Function VarToBytes(ByRef vData As Object) As Byte()
        Dim bData() As Byte = Nothing
        If TypeOf vData Is Byte Then
            ReDim bData(0)
            bData(0) = CType(vData, Byte)
        ElseIf TypeOf vData Is Short Then
            bData = System.BitConverter.GetBytes(CType(vData, Short))
        ElseIf TypeOf vData Is UShort Then
            bData = System.BitConverter.GetBytes(CType(vData, UShort))
        ElseIf TypeOf vData Is Integer Then
            bData = System.BitConverter.GetBytes(CType(vData, Integer))
        ElseIf TypeOf vData Is UInteger Then
            bData = System.BitConverter.GetBytes(CType(vData, UInteger))
        ElseIf TypeOf vData Is Long Then
            bData = System.BitConverter.GetBytes(CType(vData, Long))
        ElseIf TypeOf vData Is ULong Then
            bData = System.BitConverter.GetBytes(CType(vData, ULong))
        ElseIf TypeOf vData Is Char Then
            bData = System.BitConverter.GetBytes(CType(vData, Char))
        ElseIf TypeOf vData Is String Then
            bData = System.Text.Encoding.Default.GetBytes(CType(vData, String))
        ElseIf TypeOf vData Is Byte() Then
            bData = CType(vData, Byte())
        End If
        Return bData
    End Function

    Public Sub New()
        MyBase.New()
        Dim oEx As Exception
        With m_oTimerReceive
            .Enabled = False
            ' Fifty milliseconds, so the first receive check runs soon after RThreshold is set.
            .Interval = 50
        End With
        ' A missing library or entry point surfaces as an exception from the Declare call, leaving
        ' m_bIsLoadGHIDDLL False and the handle zero.
        Try
            m_hGHID = ghidCreate(GHID_DEFAULT_VID, GHID_DEFAULT_PID)
            m_bIsLoadGHIDDLL = True
        Catch oEx
            m_bIsLoadGHIDDLL = False
        End Try
        If m_bIsLoadGHIDDLL Then
            ' The callback is registered only when a handle was created; PortOpen registers it
            ' again after each successful open.
            If m_hGHID Then ghidSetCallBackProc(m_hGHID, m_oGHIDIOCallBackProc, System.Threading.Thread.CurrentThread.ManagedThreadId)
        End If
        ' Defaults are binary Input, 19200 baud and a receive threshold of one byte; the timer
        ' stays off until RThreshold is assigned.
        m_iInputMode = InputModeConstants.comInputModeBinary
        m_iBaudrate = 19200
        m_iRThreshold = 1
    End Sub

    ''' <summary>
    ''' Entry point for every library message. During a command the four control-channel codes are
    ''' kept out of OnGHIDProc; all other messages are forwarded, and when no command runs every
    ''' message is forwarded. After that, each message is mapped to CommEvent and OnComm or to
    ''' OnDevice.
    ''' </summary>
    Private Function GHIDIOCallBackProc(ByVal hGHIDIO As Integer, ByVal dwParam As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Dim szParamString As String
        If m_bIsSendCMD Then
            Select Case wParam
                Case GHIDIO_MSG_READ_CTRL, GHIDIO_MSG_READ_CTRL_OVER, GHIDIO_MSG_WRITE_CTRL, GHIDIO_MSG_WRITE_CTRL_OVER
                Case Else
                    RaiseEvent OnGHIDProc(Me, New OnGHIDProcEventArgs(wParam, lParam))
            End Select
        Else
            RaiseEvent OnGHIDProc(Me, New OnGHIDProcEventArgs(wParam, lParam))
        End If
        Select Case wParam
            Case GHIDIO_MSG_READ
                ' As in the timer, a read message raises comEvReceive only once InBufferCount
                ' reaches the threshold; e.g. with RThreshold 8 and 5 bytes buffered nothing is
                ' raised until more arrive.
                If m_iRThreshold > 0 Then
                    If InBufferCount >= m_iRThreshold Then
                        m_iCommEvent = CommEventConstants.comEvReceive
                        RaiseEvent OnComm(Me, Nothing)
                    End If
                End If
            Case GHIDIO_MSG_READ_OVER
                m_iCommEvent = CommEventConstants.comEventRxOver : RaiseEvent OnComm(Me, Nothing)
            Case GHIDIO_MSG_WRITE
                m_iCommEvent = CommEventConstants.comEvSend : RaiseEvent OnComm(Me, Nothing)
            Case GHIDIO_MSG_WRITE_OVER
                m_iCommEvent = CommEventConstants.comEventTxFull : RaiseEvent OnComm(Me, Nothing)
            Case GHIDIO_MSG_READ_CTRL
                ' Control data arriving restarts the SendHIDCMD deadline, so a long reply keeps
                ' the wait alive.
                m_oTimeout.Reset()
            Case GHIDIO_MSG_READ_CTRL_OVER
            Case GHIDIO_MSG_WRITE_CTRL
            Case GHIDIO_MSG_WRITE_CTRL_OVER
            Case GHIDIO_MSG_DEV_ERR_STOP
                ' The device number is lParam plus one, so library index 0 is reported as
                ' DevicePrefix followed by 1, matching the 1 to 256 names IsMyCommPort and
                ' EnumHIDPort accept.
                szParamString = ghidGetParamString(hGHIDIO) : RaiseEvent OnDevice(Me, New OnDeviceEventArgs(DeviceEventConstants.DeviceRemoveClosed, DevicePrefix & (lParam + 1), szParamString))
            Case GHIDIO_MSG_DEV_INSERT
                szParamString = ghidGetParamString(hGHIDIO) : RaiseEvent OnDevice(Me, New OnDeviceEventArgs(DeviceEventConstants.DevicePlugin, DevicePrefix & (lParam + 1), szParamString))
            Case GHIDIO_MSG_DEV_REMOVE
                szParamString = ghidGetParamString(hGHIDIO) : RaiseEvent OnDevice(Me, New OnDeviceEventArgs(DeviceEventConstants.DeviceRemove, DevicePrefix & (lParam + 1), szParamString))
            Case GHIDIO_MSG_DEV_REMOVE_STOP, GHIDIO_MSG_DEV_CLOSE_REMOVE
                szParamString = ghidGetParamString(hGHIDIO) : RaiseEvent OnDevice(Me, New OnDeviceEventArgs(DeviceEventConstants.DeviceRemoveClosed, DevicePrefix & (lParam + 1), szParamString))
            Case GHIDIO_MSG_DEV_CTS_CHANGE
                m_iCommEvent = CommEventConstants.comEvCTS
                RaiseEvent OnComm(Me, Nothing)
        End Select
    End Function

    Public Property ScanTiming() As Integer
        Get
            ' With no handle the property returns its default value; the same holds for Break,
            ' CTSHolding, DevicePrefix and AsyncIO.
            If m_hGHID Then ScanTiming = ghidGetScanTiming(m_hGHID)
        End Get
        Set(ByVal dwValue As Integer)
            If m_hGHID Then ghidSetScanTiming(m_hGHID, dwValue)
        End Set
    End Property

    Public Property [Break]() As Boolean
        Get
            If m_hGHID Then Break = ghidGetBreak(m_hGHID)
        End Get
        Set(ByVal bIsBreak As Boolean)
            If m_hGHID Then ghidSetBreak(m_hGHID, bIsBreak)
        End Set
    End Property

    ''' <summary>
    ''' Always False, as is DSRHolding.
    ''' </summary>
    Public ReadOnly Property CDHolding() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Exposes the native handle, zero when none exists.
    ''' </summary>
    Public ReadOnly Property CommID() As Integer
        Get
            Return m_hGHID
        End Get
    End Property

    Public Property CommPort() As String
        Get
            Return m_szPortName
        End Get
        Set(ByVal Value As String)
            If Not PortOpen Then PortOpen = False
            ' The name is stored only while the port is closed and is what ghidOpen receives on
            ' the next open.
            If Not PortOpen Then m_szPortName = Value
        End Set
    End Property

    Public ReadOnly Property CTSHolding() As Boolean
        Get
            If m_hGHID Then CTSHolding = ghidGetCTSHolding(m_hGHID)
        End Get
    End Property

    Public ReadOnly Property DSRHolding() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Property DTREnable() As Boolean
        Get
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Public Property EOFEnable() As Boolean
        Get
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Public Property HandShaking() As HandshakeConstants
        Get
            HandShaking = m_iHandShaking
        End Get
        Set(ByVal Value As HandshakeConstants)
            m_iHandShaking = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads zero when the port is closed; setting it to zero discards buffered input, and any
    ''' other value is ignored.
    ''' </summary>
    Public Property InBufferCount() As Integer
        Get
            If PortOpen Then InBufferCount = ghidBytesToRead(m_hGHID)
        End Get
        Set(ByVal Value As Integer)
            If Value = 0 Then
                If PortOpen Then ghidDiscardReadBuffer(m_hGHID)
            End If
        End Set
    End Property

    Public Property InBufferSize() As Integer
        Get
            ' Capacity of the read buffer rather than its fill level; Input uses it as the largest
            ' single read.
            If PortOpen Then InBufferSize = ghidGetReadBufferSize(m_hGHID)
        End Get
        Set(ByVal Value As Integer)
            If PortOpen Then ghidSetReadBufferSize(m_hGHID, Value)
        End Set
    End Property

    ''' <summary>
    ''' Reads at most the read buffer size, capped further by InputLen when that is nonzero, and
    ''' trims the array to the count read; e.g. size 64, InputLen 16 and 10 bytes read gives a
    ''' 10-byte array. Binary mode returns the array or Nothing; text mode decodes it with the
    ''' default code page, or returns Nothing when nothing was read.
    ''' </summary>
    Public ReadOnly Property Input() As Object
        Get
            Dim bData() As Byte = Nothing
            Dim iSize, iResult As Integer
            Dim vData As Object = Nothing
            iResult = 0
            If PortOpen Then
                iSize = ghidGetReadBufferSize(m_hGHID)
                If iSize > m_iInputLen And m_iInputLen <> 0 Then iSize = m_iInputLen
                If iSize > 0 Then
                    ReDim bData(iSize - 1)
                    iResult = ghidRead(m_hGHID, bData)
                    ' Zero bytes read yields Nothing rather than an empty array.
                    If iResult = 0 Then
                        bData = Nothing
                    ElseIf Not (iResult = iSize) Then
                        ReDim Preserve bData(iResult - 1)
                    End If
                End If
            End If
            If m_iInputMode = InputModeConstants.comInputModeBinary Then
                vData = bData
            Else
                If iResult > 0 Then vData = System.Text.Encoding.Default.GetString(bData)
            End If
            Return vData
        End Get
    End Property

    Public Property InputLen() As Integer
        Get
            InputLen = m_iInputLen
        End Get
        Set(ByVal Value As Integer)
            m_iInputLen = Value
        End Set
    End Property

    Public Property InputMode() As InputModeConstants
        Get
            InputMode = m_iInputMode
        End Get
        Set(ByVal Value As InputModeConstants)
            m_iInputMode = Value
        End Set
    End Property

    Public Property NullDiscard() As Boolean
        Get
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Same rules as InBufferCount, applied to the write buffer.
    ''' </summary>
    Public Property OutBufferCount() As Integer
        Get
            If PortOpen Then OutBufferCount = ghidBytesToWrite(m_hGHID)
        End Get
        Set(ByVal Value As Integer)
            If Value = 0 Then
                If PortOpen Then ghidDiscardWriteBuffer(m_hGHID)
            End If
        End Set
    End Property

    Public Property OutBufferSize() As Integer
        Get
            If PortOpen Then OutBufferSize = ghidGetWriteBufferSize(m_hGHID)
        End Get
        Set(ByVal Value As Integer)
            If PortOpen Then ghidSetWriteBufferSize(m_hGHID, Value)
        End Set
    End Property

    ''' <summary>
    ''' Values that convert to no bytes, and any write while closed, are dropped without error.
    ''' </summary>
    Public WriteOnly Property Output() As Object
        Set(ByVal Value As Object)
            Dim bData() As Byte = VarToBytes(Value)
            Dim iSize As Integer = BytesSize(bData)
            If iSize > 0 Then
                If PortOpen Then ghidWrite(m_hGHID, bData)
            End If
        End Set
    End Property

    Public Property ParityReplace() As String
        Get
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Reads False when no handle exists.
    ''' </summary>
    Public Property PortOpen() As Boolean
        Get
            If m_hGHID Then PortOpen = ghidIsOpen(m_hGHID)
        End Get
        Set(ByVal bIsOpen As Boolean)
            ' A handle is created here only when opening with the library loaded; closing without
            ' a handle does nothing.
            If m_hGHID = 0 Then
                If bIsOpen = True And m_bIsLoadGHIDDLL Then m_hGHID = ghidCreate(GHID_DEFAULT_VID, GHID_DEFAULT_PID)
            Else
                ' Any open device is closed first, also when reopening: the stored routing is
                ' written back, retried once after a 50 ms pause and USB300DiscardBuffer, and the
                ' close is followed by another 50 ms pause.
                If ghidIsOpen(m_hGHID) Then
                    If Not SetUSB300IODirect(m_bSerial, m_bPS2, m_bHIDEx) Then
                        System.Threading.Thread.Sleep(50)
                        USB300DiscardBuffer()
                        SetUSB300IODirect(m_bSerial, m_bPS2, m_bHIDEx)
                    End If
                    ghidClose(m_hGHID)
                    System.Threading.Thread.Sleep(50)
                End If
            End If
            If m_hGHID Then
                If bIsOpen = True Then
                    If ghidOpen(m_hGHID, m_szPortName) Then
                        ' After opening, the callback is registered again, the stored baud rate is
                        ' sent, and the routing is read into the three fields, with one retry
                        ' after a pause and a buffer discard.
                        ghidSetCallBackProc(m_hGHID, m_oGHIDIOCallBackProc, System.Threading.Thread.CurrentThread.ManagedThreadId)
                        SetHIDBaudrate(m_iBaudrate)
                        Dim bIsSuccess As Boolean = GetUSB300IODirect(m_bSerial, m_bPS2, m_bHIDEx)
                        If Not bIsSuccess Then
                            System.Threading.Thread.Sleep(50)
                            USB300DiscardBuffer()
                            bIsSuccess = GetUSB300IODirect(m_bSerial, m_bPS2, m_bHIDEx)
                        End If
                        ' On a successful read the fields are then set to serial-to-keyboard,
                        ' PS2-to-keyboard and HIDEx-to-serial; those are the values the close path
                        ' writes back and the USB300Default properties report.
                        If bIsSuccess Then
                            m_bSerial = USB300SerialDirectConstants.USB300_SERIALTO_KEYBD
                            m_bPS2 = USB300PS2DirectConstants.USB300_PS2TO_KEYBD
                            m_bHIDEx = USB300HIDDirectConstants.USB300_HIDEXTO_SERIAL
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property USB300DefaultSerialTo() As USB300SerialDirectConstants
        Get
            USB300DefaultSerialTo = m_bSerial
        End Get
    End Property

    Public ReadOnly Property USB300DefaultPS2To() As USB300PS2DirectConstants
        Get
            USB300DefaultPS2To = m_bPS2
        End Get
    End Property

    Public ReadOnly Property USB300DefaultHIDExTo() As USB300HIDDirectConstants
        Get
            USB300DefaultHIDExTo = m_bHIDEx
        End Get
    End Property


    ''' <summary>
    ''' A positive value starts the one-shot timer, which checks the buffer once 50 ms later; after
    ''' that only read messages from the callback raise comEvReceive.
    ''' </summary>
    Public Property RThreshold() As Integer
        Get
            RThreshold = m_iRThreshold
        End Get
        Set(ByVal Value As Integer)
            m_iRThreshold = Value
            If m_iRThreshold > 0 Then m_oTimerReceive.Enabled = True
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned only; nothing in this class sends it to the device, and HandShaking is
    ''' kept the same way.
    ''' </summary>
    Public Property RTSEnable() As Boolean
        Get
            RTSEnable = m_bIsRTSEnable
        End Get
        Set(ByVal Value As Boolean)
            m_bIsRTSEnable = Value
        End Set
    End Property

    ''' <summary>
    ''' Always reports no parity, 8 data bits and 1 stop bit; only the baud rate varies.
    ''' </summary>
    Public Property Settings() As String
        Get
            Return m_iBaudrate & ",N,8,1"
        End Get
        Set(ByVal Value As String)
            Dim szTemp As String
            Dim dValue As Double
            Dim i As Integer
            Dim iBaudrate As Integer
            ' Each comma field is sorted: the numbers 1, 1.5, 2 and 4 to 8 count as stop or data
            ' bits and are ignored, any other number becomes the baud rate, and letter fields are
            ' ignored; e.g. "9600,E,7,1" yields 9600. With no such number the rate is zero.
            For Each szTemp In Split(Value, ",")
                If IsNumeric(szTemp) Then
                    dValue = Val(szTemp)
                    Select Case dValue
                        Case 1
                        Case 1.5
                        Case 2
                        Case 4 To 8
                        Case Else
                            iBaudrate = dValue
                    End Select
                Else
                    Select Case UCase(Left(szTemp, 1))
                        Case "E"
                        Case "M"
                        Case "N"
                        Case "O"
                        Case "S"
                    End Select
                End If
            Next
            ' While open, the rate is sent up to three times 50 ms apart and kept only on success;
            ' while closed it is stored and sent by the next open.
            If PortOpen Then
                For i = 1 To 3
                    If SetHIDBaudrate(iBaudrate) Then
                        m_iBaudrate = iBaudrate
                        Exit For
                    Else
                        System.Threading.Thread.Sleep(50)
                    End If
                Next
            Else
                m_iBaudrate = iBaudrate
            End If
        End Set
    End Property

    Public Property SThreshold() As Integer
        Get
            SThreshold = m_iSThreshold
        End Get
        Set(ByVal Value As Integer)
            m_iSThreshold = Value
        End Set
    End Property

    Public ReadOnly Property CommEvent() As CommEventConstants
        Get
            CommEvent = m_iCommEvent
        End Get
    End Property

    ''' <summary>
    ''' Text placed before the device number in the names built in GHIDIOCallBackProc; it is held by
    ''' the library, not by this class.
    ''' </summary>
    Public Property DevicePrefix() As String
        Get
            If m_hGHID Then DevicePrefix = ghidGetDevicePrefix(m_hGHID)
        End Get
        Set(ByVal Value As String)
            If m_hGHID Then ghidSetDevicePrefix(m_hGHID, Value)
        End Set
    End Property

    Public Property AsyncIO() As Boolean
        Get
            If m_hGHID Then AsyncIO = ghidGetAsyncIO(m_hGHID)
        End Get
        Set(ByVal bIsAsync As Boolean)
            If m_hGHID Then ghidSetAsyncIO(m_hGHID, bIsAsync)
        End Set
    End Property

    ''' <summary>
    ''' Runs once per start; a threshold already met by buffered data raises comEvReceive here.
    ''' </summary>
    Private Sub m_oTimerReceive_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles m_oTimerReceive.Tick
        m_oTimerReceive.Enabled = False
        If m_iRThreshold > 0 Then
            If InBufferCount >= m_iRThreshold Then
                m_iCommEvent = CommEventConstants.comEvReceive
                RaiseEvent OnComm(Me, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Accepts a name that starts with DevicePrefix, compared without case, and ends in a number
    ''' from 1 to 256. Also accepts a device path containing, in order, \hid, vid, the vendor ID,
    ''' pid and the product ID, each ID as four hex digits. Any error, such as an overflow in CInt,
    ''' returns False.
    ''' </summary>
    Public Function IsMyCommPort(ByVal szPortName As String) As Boolean
        Dim szTemp As String
        Dim iIndex As Integer
        On Error GoTo ErrHandler
        szTemp = DevicePrefix
        If InStr(szPortName, szTemp, CompareMethod.Text) = 1 Then
            szTemp = Mid(szPortName, Len(szTemp) + 1)
            If IsNumeric(szTemp) Then
                Select Case CInt(szTemp)
                    Case 1 To 256
                        IsMyCommPort = True
                End Select
            End If
        Else
            iIndex = InStr(1, szPortName, "\hid", CompareMethod.Text)
            If iIndex > 0 Then iIndex = InStr(iIndex + 1, szPortName, "vid", CompareMethod.Text)
            ' Adding &H10000 before Hex and keeping the right four digits pads the ID to four
            ' digits; e.g. product ID 5 gives 10005, then 0005.
            If iIndex > 0 Then iIndex = InStr(iIndex + 1, szPortName, Right(Hex(&H10000 + GHID_DEFAULT_VID), 4), CompareMethod.Text)
            If iIndex > 0 Then iIndex = InStr(iIndex + 1, szPortName, "pid", CompareMethod.Text)
            If iIndex > 0 Then iIndex = InStr(iIndex + 1, szPortName, Right(Hex(&H10000 + GHID_DEFAULT_PID), 4), CompareMethod.Text)
            If iIndex > 0 Then IsMyCommPort = True
        End If
ErrExit:
        Exit Function
ErrHandler:
        IsMyCommPort = False
        Resume ErrExit
    End Function

    Public Function NumberOfCommPorts() As Integer
        ' Enumeration creates the handle on demand, so it works before any open as long as the
        ' library loaded; EnumCommPort and both EnumHIDPort overloads do the same.
        If m_hGHID = 0 And m_bIsLoadGHIDDLL Then m_hGHID = ghidCreate(GHID_DEFAULT_VID, GHID_DEFAULT_PID)
        If m_hGHID Then NumberOfCommPorts = ghidNumberOfDevice(m_hGHID)
    End Function

    Public Function EnumCommPort(ByVal Index As Integer) As String
        EnumCommPort = Nothing
        If m_hGHID = 0 And m_bIsLoadGHIDDLL Then m_hGHID = ghidCreate(GHID_DEFAULT_VID, GHID_DEFAULT_PID)
        If m_hGHID Then EnumCommPort = ghidEnumDeviceName(m_hGHID, Index)
    End Function

    Public Function EnumCommPortEx(ByVal Index As Integer) As String
        EnumCommPortEx = GHIDIO_NAME
    End Function
    Public Function EnumCommPortEx(ByRef Index As String) As String
        EnumCommPortEx = GHIDIO_NAME
    End Function

    Public Function EnumHIDPort(ByVal Index As Integer) As String
        EnumHIDPort = Nothing
        If m_hGHID = 0 And m_bIsLoadGHIDDLL Then m_hGHID = ghidCreate(GHID_DEFAULT_VID, GHID_DEFAULT_PID)
        ' Index goes to the library as given; the string overload below turns a one-based name
        ' into this zero-based index.
        If m_hGHID Then EnumHIDPort = ghidEnumDevice(m_hGHID, Index)
    End Function

    ''' <summary>
    ''' Maps a prefixed name to a library index: the number after DevicePrefix, from 1 to 256, minus
    ''' one; e.g. the prefix followed by 3 looks up index 2. Non-matching or non-numeric names
    ''' return Nothing.
    ''' </summary>
    Public Function EnumHIDPort(ByRef Index As String) As String
        Dim iNo As Integer, szPrefix As String
        EnumHIDPort = Nothing
        If m_hGHID = 0 And m_bIsLoadGHIDDLL Then m_hGHID = ghidCreate(GHID_DEFAULT_VID, GHID_DEFAULT_PID)
        If m_hGHID Then
            szPrefix = DevicePrefix
            If InStr(Index, szPrefix, CompareMethod.Text) = 1 Then
                Try
                    iNo = CInt(Mid(Index, Len(szPrefix) + 1))
                    Select Case iNo
                        Case 1 To 256
                            EnumHIDPort = ghidEnumDevice(m_hGHID, iNo - 1)
                    End Select
                Catch oEx As Exception
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Sends one framed command on the control channel and waits for its reply. The frame is the
    ''' command byte, the parameter count, then the parameters. The reply begins with a two-byte
    ''' head: a first byte of 6 makes the result True, and the second gives the payload length. A
    ''' payload of that length is read into bResults. A head that is not 6, no head before the
    ''' deadline, a failed write, a closed port or a command already running all give False.
    ''' </summary>
    Public Function SendHIDCMD(ByVal bCmd As Byte, ByRef bParams() As Byte, ByRef bResults() As Byte) As Boolean
        Dim iSize, iOpCode As Integer
        Dim bCtrl() As Byte
        Dim bCtrlHead(1) As Byte
        Dim bIsFirst, bIsResult As Boolean

        On Error GoTo ErrHandler
        m_iBusy += 1
        bResults = Nothing
        ' A nested call, reached through DoEvents during another command's wait, returns False at
        ' once.
        If Not m_bIsSendCMD And PortOpen Then
            m_bIsSendCMD = True
            bIsResult = True
            iSize = BytesSize(bParams)
            ' Discards stale control data so an old reply is not read as this command's head.
            ghidDiscardReadCtrlBuffer(m_hGHID)
            ' A parameter count above 255 overflows the Byte at index 1 and ends in ErrHandler
            ' with False.
            ReDim bCtrl(iSize + 1)
            bCtrl(0) = bCmd
            bCtrl(1) = iSize
            If iSize > 0 Then
                Array.Copy(bParams, 0, bCtrl, 2, iSize)
            End If
            SendHIDCMD = ghidWriteCtrl(m_hGHID, bCtrl)
            If SendHIDCMD Then
                SendHIDCMD = False
                m_oTimeout.Timeout = 1500
                m_oTimeout.Reset()
                bIsFirst = False
                m_bIsCancel = False
                ' Polls every millisecond and runs DoEvents, so the UI, CancelHIDCommand and
                ' library messages can run during the wait; the 1500 deadline on m_oTimeout
                ' restarts with each control read message.
                While Not m_bIsCancel And Not m_oTimeout.IsTimeout
                    iSize = ghidBytesToReadCtrl(m_hGHID)
                    If iSize > 0 Then
                        If Not bIsFirst Then
                            ' The head is read only once at least two bytes are waiting; a return
                            ' of 2 means a whole head was taken, and a zero length ends the wait
                            ' with no payload.
                            If iSize > 1 Then
                                iOpCode = ghidReadCtrl(m_hGHID, bCtrlHead)
                                If iOpCode = 2 Then bIsFirst = True
                                If bCtrlHead(0) = 6 Then SendHIDCMD = True
                                If bCtrlHead(1) = 0 Then Exit While
                            End If
                        Else
                            ' The payload is read once the waiting count reaches the length from
                            ' the head, and the loop ends when that read returns at least the
                            ' count seen.
                            If iSize >= bCtrlHead(1) Then
                                If ghidReadCtrl(m_hGHID, bResults) >= iSize Then Exit While
                            End If
                        End If
                    End If
                    System.Threading.Thread.Sleep(1)
                    System.Windows.Forms.Application.DoEvents()
                End While
            End If
            m_bIsSendCMD = False
        End If
ErrExit:
        ' Clears the flag also after an error, but only for the call that set it.
        If bIsResult Then m_bIsSendCMD = False
        m_iBusy -= 1
        Exit Function
ErrHandler:
        SendHIDCMD = False
        Resume ErrExit
    End Function

    Public Sub CancelHIDCommand()
        m_bIsCancel = True
    End Sub

    ''' <summary>
    ''' A nonzero m_iBusy converts to True.
    ''' </summary>
    Public Function IsBusy() As Boolean
        Return m_iBusy
    End Function

    ''' <summary>
    ''' Command 4 with no parameters; the reply is decoded as default-code-page text after dropping
    ''' one trailing zero byte, and Nothing is returned on failure or an empty reply.
    ''' </summary>
    Public Function GetHIDVersion() As String
        Dim bParams() As Byte = Nothing
        Dim bResults() As Byte = Nothing
        Dim iSize As Integer
        Dim szResult As String = Nothing
        If SendHIDCMD(&H4, bParams, bResults) Then
            iSize = BytesSize(bResults)
            If iSize > 0 Then
                If bResults(iSize - 1) = 0 Then iSize -= 1
                If iSize > 0 Then
                    szResult = System.Text.Encoding.Default.GetString(bResults, 0, iSize)
                End If
            End If
        End If
        Return szResult
    End Function

    ''' <summary>
    ''' Sends command 1 with the rate as four bytes, most significant first; e.g. 19200, which is
    ''' &amp;H4B00, becomes 0, 0, &amp;H4B, 0. The stored rate changes only on success.
    ''' </summary>
    Public Function SetHIDBaudrate(ByVal iBaudrate As Integer) As Boolean
        Dim bResults() As Byte = Nothing
        Dim bParams(3) As Byte
        Dim i, j As Integer
        Dim bIsResult As Boolean
        i = iBaudrate
        For j = 3 To 0 Step -1
            bParams(j) = i And &HFFS
            i >>= 8
        Next
        bIsResult = SendHIDCMD(&H1, bParams, bResults)
        If bIsResult Then m_iBaudrate = iBaudrate
        SetHIDBaudrate = bIsResult
    End Function

    ''' <summary>
    ''' Command 2 with three parameter bytes in the order shown.
    ''' </summary>
    Public Function SetUSB300KeyCode(ByVal bASCII As Byte, ByVal bKeyCode As Byte, ByVal bShift As Byte) As Boolean
        Dim bResults() As Byte = Nothing
        Dim bParams(2) As Byte
        bParams(0) = bASCII
        bParams(1) = bKeyCode
        bParams(2) = bShift
        Return SendHIDCMD(&H2, bParams, bResults)
    End Function

    ''' <summary>
    ''' Packs the three routing choices into one byte, each masked to its low bit; e.g.
    ''' serial-to-keyboard (0), PS2-to-keyboard (1) and HIDEx-to-serial (1) give 0 + 2 + 4 = 6, sent
    ''' as command 3.
    ''' </summary>
    Public Function SetUSB300IODirect(ByVal bSerial As USB300SerialDirectConstants, ByVal bPS2 As USB300PS2DirectConstants, ByVal bHIDEx As USB300HIDDirectConstants) As Boolean
        Dim bResults() As Byte = Nothing
        Dim bParams(0) As Byte
        bParams(0) = ((bSerial And &H1S)) + ((bPS2 And &H1S) << 1) + ((bHIDEx And &H1S) << 2)
        Return SendHIDCMD(&H3, bParams, bResults)
    End Function

    ''' <summary>
    ''' Command 5. Bit &amp;H10 of the first reply byte sets USB300IsKeyboardExist. When bit &amp;H1
    ''' is set, bits &amp;H2 and &amp;H4 give the PS2 and HIDEx routing; otherwise fixed defaults
    ''' are written. An empty successful reply still returns True and leaves the outputs unchanged.
    ''' </summary>
    Public Function GetUSB300IODirect(ByRef bSerial As USB300SerialDirectConstants, ByRef bPS2 As USB300PS2DirectConstants, ByRef bHIDEx As USB300HIDDirectConstants) As Boolean
        Dim bParams() As Byte = Nothing
        Dim bResults() As Byte = Nothing
        Dim bIsSuccess As Boolean
        bIsSuccess = SendHIDCMD(&H5, bParams, bResults)
        If bIsSuccess Then
            If BytesSize(bResults) > 0 Then
                If bResults(0) And &H10 Then
                    m_bIsKeyboardExist = True
                Else
                    m_bIsKeyboardExist = False
                End If
                If bResults(0) And &H1 Then
                    bSerial = USB300SerialDirectConstants.USB300_SERIALTO_HIDEX
                    If bResults(0) And &H2 Then
                        bPS2 = USB300PS2DirectConstants.USB300_PS2TO_KEYBD
                    Else
                        bPS2 = USB300PS2DirectConstants.USB300_PS2TO_HIDEX
                    End If
                    If bResults(0) And &H4 Then
                        bHIDEx = USB300HIDDirectConstants.USB300_HIDEXTO_SERIAL
                    Else
                        bHIDEx = USB300HIDDirectConstants.USB300_HIDEXTO_PS2
                    End If
                Else
                    bSerial = USB300SerialDirectConstants.USB300_SERIALTO_KEYBD
                    bPS2 = USB300PS2DirectConstants.USB300_PS2TO_KEYBD
                    bHIDEx = USB300HIDDirectConstants.USB300_HIDEXTO_SERIAL
                End If
            End If
        End If
        Return bIsSuccess
    End Function

    ''' <summary>
    ''' Command &amp;HCB, followed by a 50 ms pause whether or not it succeeded.
    ''' </summary>
    Public Function USB300DiscardBuffer() As Boolean
        Dim bParams() As Byte = Nothing
        Dim bResults() As Byte = Nothing
        Dim bSuccess As Boolean
        bSuccess = SendHIDCMD(&HCB, bParams, bResults)
        System.Threading.Thread.Sleep(50)
        Return bSuccess
    End Function

    ''' <summary>
    ''' Reads up to four bytes from a device register into bBuffer at iStart. iSize is ByRef and
    ''' comes back clamped to the room left in the buffer and to four; e.g. a 6-byte buffer, iStart
    ''' 4 and iSize 4 gives 2. An empty or Nothing buffer returns False without sending.
    ''' </summary>
    Public Function USB300GetRegister(ByRef iRegister As Integer, ByRef bBuffer() As Byte, ByRef iStart As Integer, ByRef iSize As Integer) As Boolean
        Dim bParams() As Byte = Nothing
        Dim bResults() As Byte = Nothing
        Dim bSuccess As Boolean
        Dim iMaxSize As Integer
        ReDim bParams(2)
        If Not (bBuffer Is Nothing) Then
            iMaxSize = bBuffer.Length
        Else
            iMaxSize = 0
        End If
        If iMaxSize > 0 Then
            If iStart + iSize > iMaxSize Then iSize = iMaxSize - iStart
            If iSize > 4 Then iSize = 4
            ' The register address goes low byte first; e.g. &H1234 becomes &H34, &H12, then the
            ' size byte, sent as command 9.
            bParams(0) = iRegister And &HFFS
            bParams(1) = (iRegister >> 8) And &HFFS
            bParams(2) = iSize
            bSuccess = SendHIDCMD(&H9, bParams, bResults)
            ' A reply shorter than iSize counts as a failed read.
            If bSuccess Then bSuccess = (BytesSize(bResults) >= iSize)
            If bSuccess Then
                Array.Copy(bResults, 0, bBuffer, iStart, iSize)
            End If
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Writes up to four bytes under the same clamping rules, as command &amp;HA with the address
    ''' low byte first, then the size, then the data bytes.
    ''' </summary>
    Public Function USB300SetRegister(ByRef iRegister As Integer, ByRef bBuffer() As Byte, ByRef iStart As Integer, ByRef iSize As Integer) As Boolean
        Dim bParams() As Byte = Nothing
        Dim bResults() As Byte = Nothing
        Dim bSuccess As Boolean
        Dim iMaxSize As Integer
        If Not (bBuffer Is Nothing) Then
            iMaxSize = bBuffer.Length
        Else
            iMaxSize = 0
        End If
        If iMaxSize > 0 Then
            If iStart + iSize > iMaxSize Then iSize = iMaxSize - iStart
            If iSize > 4 Then iSize = 4
            ReDim bParams(iSize + 2)
            bParams(0) = iRegister And &HFFS
            bParams(1) = (iRegister >> 8) And &HFFS
            bParams(2) = iSize
            Array.Copy(bBuffer, iStart, bParams, 3, iSize)
            bSuccess = SendHIDCMD(&HA, bParams, bResults)
        End If
        Return bSuccess
    End Function

    Public Function USB300EraseFlash(ByRef iFlashPage As Integer) As Boolean
        Dim bSuccess As Boolean
        Dim bParams() As Byte = Nothing
        Dim bResults() As Byte = Nothing
        ReDim bParams(0)
        ' Only the low bit of the page number is sent, so 3 goes out as 1; command &HB.
        bParams(0) = iFlashPage And &H1S
        bSuccess = SendHIDCMD(&HB, bParams, bResults)
        Return bSuccess
    End Function

    Public ReadOnly Property USB300IsKeyboardExist() As Boolean
        Get
            Return m_bIsKeyboardExist
        End Get
    End Property

End Class
