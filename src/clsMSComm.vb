' Adapts the GNetPlus serial port object to clsIMSComm so clsGNet can use it as one of its
' backends. Most members pass straight through. Enumerated values are converted between the two
' enum types by their numeric value, so those enums must keep matching values. Port names are
' shown as "COMn" and IsMyCommPort claims COM1 to COM256. The wrapped object's events are
' forwarded, and a frame error on an open port first closes and reopens it.
Option Strict On
Option Explicit On

Imports GIGATMS.NF

Friend Class clsMSComm
  Implements clsIMSComm
  Public Event OnComm() Implements clsIMSComm.OnComm
  Public Event OnPort(ByVal iAction As clsIMSComm.CommPortEventConstants, ByRef CommPort As String) Implements clsIMSComm.OnPort
  ''' <summary>
  ''' WithEvents wires the wrapped object's OnComm and OnPort to the two handlers at the end of the
  ''' class.
  ''' </summary>
  Private WithEvents m_oMSComm As New GIGATMS.NF.GNetPlus

  Public Sub New()
    MyBase.New()
    Me.m_oMSComm.GNetEvent = CType(0, GIGATMS.NF.GNetPlus.GNetEventConstants)
  End Sub
  Public Property Break() As Boolean Implements clsIMSComm.Break
    Get
      Break = Me.m_oMSComm.Break
    End Get
    Set(ByVal Value As Boolean)
      Me.m_oMSComm.Break = Value
    End Set
  End Property
  Public ReadOnly Property CDHolding() As Boolean Implements clsIMSComm.CDHolding
    Get
      CDHolding = Me.m_oMSComm.CDHolding
    End Get
  End Property
  Public Property CommPort() As String Implements clsIMSComm.CommPort
    Get
      ' The wrapped object holds only a number, so 3 reads back as "COM3".
      CommPort = "COM" & CStr(Me.m_oMSComm.CommPort)
    End Get
    Set(ByVal Value As String)
      ' Any error while converting or setting is swallowed, for example "COM99999" overflowing
      ' Short. In the "COM" branch the port has already been closed by then.
      On Error GoTo ErrHandler
      ' A plain number sets the port without closing an open port, while "COM" in any case plus
      ' a number closes it first. Val and Math.Round take the leading number, so "COM3" gives 3
      ' and "2.6" gives 3. Any other text is ignored.
      If IsNumeric(Value) Then
        Me.m_oMSComm.CommPort = CType(Math.Round(Val(Value)), Short)
      ElseIf UCase(Left(Value, 3)) = "COM" Then
        With Me.m_oMSComm
          If .PortOpen Then
            Me.PortOpen = False
          End If
          .CommPort = CType(Math.Round(Val(Mid(Value, 4))), Short)
        End With
      End If
ErrExit:
      Exit Property
ErrHandler:
      Resume ErrExit
    End Set
  End Property
  Public ReadOnly Property CTSHolding() As Boolean Implements clsIMSComm.CTSHolding
    Get
      CTSHolding = Me.m_oMSComm.CTSHolding
    End Get
  End Property
  Public ReadOnly Property DSRHolding() As Boolean Implements clsIMSComm.DSRHolding
    Get
      DSRHolding = Me.m_oMSComm.DSRHolding
    End Get
  End Property
  Public Property DTREnable() As Boolean Implements clsIMSComm.DTREnable
    Get
      DTREnable = Me.m_oMSComm.DTREnable
    End Get
    Set(ByVal Value As Boolean)
      Me.m_oMSComm.DTREnable = Value
    End Set
  End Property
  ''' <summary>
  ''' Reads always give False and writes are dropped, and nothing reaches the wrapped object.
  ''' </summary>
  Public Property EOFEnable() As Boolean Implements clsIMSComm.EOFEnable
    Get
      EOFEnable = False
    End Get
    Set(ByVal Value As Boolean)
    End Set
  End Property
  Public Property HandShaking() As clsIMSComm.HandshakeConstants Implements clsIMSComm.HandShaking
    Get
      HandShaking = CType(Me.m_oMSComm.Handshaking, clsIMSComm.HandshakeConstants)
    End Get
    Set(ByVal Value As clsIMSComm.HandshakeConstants)
      Me.m_oMSComm.Handshaking = CType(Value, GIGATMS.NF.GNetPlus.HandshakeConstants)
    End Set
  End Property
  Public Property InBufferCount() As Integer Implements clsIMSComm.InBufferCount
    Get
      InBufferCount = Me.m_oMSComm.InBufferCount
    End Get
    Set(ByVal Value As Integer)
      Me.m_oMSComm.InBufferCount = Value
    End Set
  End Property
  Public Property InBufferSize() As Integer Implements clsIMSComm.InBufferSize
    Get
      InBufferSize = Me.m_oMSComm.InBufferSize
    End Get
    Set(ByVal Value As Integer)
      Me.m_oMSComm.InBufferSize = Value
    End Set
  End Property
  Public ReadOnly Property Input() As Object Implements clsIMSComm.Input
    Get
      Input = Me.m_oMSComm.Input
    End Get
  End Property
  Public Property InputLen() As Integer Implements clsIMSComm.InputLen
    Get
      InputLen = Me.m_oMSComm.InputLen
    End Get
    Set(ByVal Value As Integer)
      Me.m_oMSComm.InputLen = Value
    End Set
  End Property
  Public Property InputMode() As clsIMSComm.InputModeConstants Implements clsIMSComm.InputMode
    Get
      InputMode = CType(Me.m_oMSComm.InputMode, clsIMSComm.InputModeConstants)
    End Get
    Set(ByVal Value As clsIMSComm.InputModeConstants)
      Me.m_oMSComm.InputMode = CType(Value, GIGATMS.NF.GNetPlus.InputModeConstants)
    End Set
  End Property
  Public Property NullDiscard() As Boolean Implements clsIMSComm.NullDiscard
    Get
      NullDiscard = Me.m_oMSComm.NullDiscard
    End Get
    Set(ByVal Value As Boolean)
      Me.m_oMSComm.NullDiscard = Value
    End Set
  End Property
  Public Property OutBufferCount() As Integer Implements clsIMSComm.OutBufferCount
    Get
      OutBufferCount = Me.m_oMSComm.OutBufferCount
    End Get
    Set(ByVal Value As Integer)
      Me.m_oMSComm.OutBufferCount = Value
    End Set
  End Property
  Public Property OutBufferSize() As Integer Implements clsIMSComm.OutBufferSize
    Get
      OutBufferSize = Me.m_oMSComm.OutBufferSize
    End Get
    Set(ByVal Value As Integer)
      Me.m_oMSComm.OutBufferSize = Value
    End Set
  End Property
  WriteOnly Property Output() As Object Implements clsIMSComm.Output
    Set(ByVal Value As Object)
      Me.m_oMSComm.Output = Value
    End Set
  End Property
  Public Property ParityReplace() As String Implements clsIMSComm.ParityReplace
    Get
      ' Only the first character of a set string is kept.
      ParityReplace = CStr(Me.m_oMSComm.ParityReplace)
    End Get
    Set(ByVal Value As String)
      Me.m_oMSComm.ParityReplace = CChar(Value)
    End Set
  End Property
  Public Property PortOpen() As Boolean Implements clsIMSComm.PortOpen
    Get
      PortOpen = Me.m_oMSComm.PortOpen
    End Get
    Set(ByVal Value As Boolean)
      Me.m_oMSComm.PortOpen = Value
    End Set
  End Property
  Public Property RThreshold() As Integer Implements clsIMSComm.RThreshold
    Get
      RThreshold = Me.m_oMSComm.RThreshold
    End Get
    Set(ByVal Value As Integer)
      Me.m_oMSComm.RThreshold = Value
    End Set
  End Property
  Public Property RTSEnable() As Boolean Implements clsIMSComm.RTSEnable
    Get
      RTSEnable = Me.m_oMSComm.RTSEnable
    End Get
    Set(ByVal Value As Boolean)
      Me.m_oMSComm.RTSEnable = Value
    End Set
  End Property
  Public Property Settings() As String Implements clsIMSComm.Settings
    Get
      Settings = Me.m_oMSComm.Settings
    End Get
    Set(ByVal Value As String)
      Me.m_oMSComm.Settings = Value
    End Set
  End Property
  Public Property SThreshold() As Integer Implements clsIMSComm.SThreshold
    Get
      SThreshold = Me.m_oMSComm.SThreshold
    End Get
    Set(ByVal Value As Integer)
      Me.m_oMSComm.SThreshold = Value
    End Set
  End Property

  Public ReadOnly Property CommEvent() As clsIMSComm.CommEventConstants Implements clsIMSComm.CommEvent
    Get
      CommEvent = CType(Me.m_oMSComm.CommEvent, clsIMSComm.CommEventConstants)
    End Get
  End Property

  ''' <summary>
  ''' Decides which names clsGNet's CommPort setter routes to this backend: "COM" in any case
  ''' followed by a number that CInt puts in 1 to 256. "com12" is claimed, while "COM0", "COM257"
  ''' and "COMX" are not. A number too big for CInt raises an error that the handler turns into
  ''' False.
  ''' </summary>
  Public Function IsMyCommPort(ByVal szPortName As String) As Boolean Implements clsIMSComm.IsMyCommPort
    Dim blnRet As Boolean
    On Error GoTo ErrHandler
    If UCase(Left(szPortName, 3)) = "COM" Then
      Dim szPort As String = Mid(szPortName, 4)
      If IsNumeric(szPort) Then
        Select Case CInt(szPort)
          Case 1 To 256
            blnRet = True
        End Select
      End If
    End If
ErrExit:
    IsMyCommPort = blnRet
    Exit Function
ErrHandler:
    blnRet = False
    Resume ErrExit
  End Function

  Public Function NumberOfCommPorts() As Integer Implements clsIMSComm.NumberOfCommPorts
    Return Me.m_oMSComm.NumOfPorts()
  End Function

  Public Function EnumCommPort(ByVal Index As Integer) As String Implements clsIMSComm.EnumCommPort
    Return Me.m_oMSComm.EnumCommPort(Index)
  End Function

  Public Function EnumCommPortEx(ByVal Index As Integer) As String Implements clsIMSComm.EnumCommPortEx
    Return Me.m_oMSComm.CommPortClass(Index)
  End Function

  ''' <summary>
  ''' clsGNet calls this string overload with a port name while merging lists, and the name goes to
  ''' the wrapped object unchanged.
  ''' </summary>
  Public Function EnumCommPortEx(ByRef Index As String) As String Implements clsIMSComm.EnumCommPortEx
    Return Me.m_oMSComm.CommPortClass(Index)
  End Function

  ''' <summary>
  ''' On comEventFrame an open port is closed and reopened before the event is forwarded, so
  ''' listeners see the port already open again. Other events are forwarded unchanged.
  ''' </summary>
  Private Sub m_oMSComm_OnComm() Handles m_oMSComm.OnComm
    With Me.m_oMSComm
      If .PortOpen Then
        ' The wrapped object's event value is compared as a number against the clsIMSComm
        ' constant.
        If CInt(.CommEvent) = clsIMSComm.CommEventConstants.comEventFrame Then
          .PortOpen = False
          .PortOpen = True
        End If
      End If
    End With
    RaiseEvent OnComm()
  End Sub

  ''' <summary>
  ''' CommPort arrives by value, so a listener that changes the ByRef event argument only changes
  ''' this local copy, and the wrapped object never sees it.
  ''' </summary>
  Private Sub m_oMSComm_OnPort(ByVal iAction As GIGATMS.NF.GNetPlus.CommPortEventConstants, ByVal CommPort As String) Handles m_oMSComm.OnPort
    RaiseEvent OnPort(CType(iAction, clsIMSComm.CommPortEventConstants), CommPort)
  End Sub
End Class
