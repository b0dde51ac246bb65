''' <summary>
''' The serial-port surface that clsGNet, clsMSComm and clsGHIDComm share, in the shape of the
''' MSComm control. The enum values are those of GHIDIO and of the GNetPlus control, so the
''' back-ends pass their own values through.
''' </summary>
Friend Interface clsIMSComm

    ''' <summary>
    ''' Error events are numbered from 1001 to 1010, ordinary line and buffer events from 1 to 7,
    ''' and comEvPower stands apart at 256.
    ''' </summary>
    Enum CommEventConstants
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

    Enum HandshakeConstants
        comNone = 0
        comXonXoff = 1
        comRtsCts = 2
        comBoth = 3
    End Enum

    Enum InputModeConstants
        comInputModeText = 0
        comInputModeBinary = 1
    End Enum

    ''' <summary>
    ''' Passed as iAction in OnPort and kept apart from CommEventConstants, which OnComm reports
    ''' through CommEvent.
    ''' </summary>
    Enum CommPortEventConstants
        comEvRemove = 0
        comEvPlugin = 1
        comEvRemoveClosed = 2
    End Enum

    Event OnComm()
    ''' <summary>
    ''' CommPort is ByRef, so a handler can assign to it and change the variable the raising
    ''' back-end passed in.
    ''' </summary>
    Event OnPort(ByVal iAction As CommPortEventConstants, ByRef CommPort As String)

    Property Break() As Boolean
    ReadOnly Property CDHolding() As Boolean
    ReadOnly Property CommEvent() As CommEventConstants
    Property CommPort() As String
    ReadOnly Property CTSHolding() As Boolean
    ReadOnly Property DSRHolding() As Boolean
    Property DTREnable() As Boolean
    Function EnumCommPort(ByVal Index As Integer) As String
    Function EnumCommPortEx(ByVal Index As Integer) As String
    ''' <summary>
    ''' The overloads differ by parameter type. An Integer argument selects the ByVal overload, and
    ''' a String argument selects this ByRef one, whose variable an implementation may write to.
    ''' </summary>
    Function EnumCommPortEx(ByRef Index As String) As String
    Property EOFEnable() As Boolean
    Property HandShaking() As HandshakeConstants
    Property InBufferCount() As Integer
    Property InBufferSize() As Integer
    ''' <summary>
    ''' Input is typed as Object, and Output below as well, so one property can carry text or binary
    ''' data, as InputMode selects.
    ''' </summary>
    ReadOnly Property Input() As Object
    Property InputLen() As Integer
    Property InputMode() As InputModeConstants
    Function IsMyCommPort(ByVal szPortName As String) As Boolean
    Property NullDiscard() As Boolean
    Function NumberOfCommPorts() As Integer
    Property OutBufferCount() As Integer
    Property OutBufferSize() As Integer
    WriteOnly Property Output() As Object
    Property ParityReplace() As String
    Property PortOpen() As Boolean
    Property RThreshold() As Integer
    Property RTSEnable() As Boolean
    Property Settings() As String
    Property SThreshold() As Integer

End Interface
