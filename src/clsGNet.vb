' Combines several clsIMSComm backends behind one clsIMSComm and adds a framed command exchange on
' top. Backends are registered with AddMSComm and one of them is active; almost every member
' passes straight through to the active one, so AddMSComm must run first. Setting CommPort
' switches to whichever backend claims the name, and port enumeration merges all backends' lists
' into one cached index. SendGNetCMD writes an STX...CR command and polls the active backend until
' one of three things happens: a framed reply arrives, input pauses longer than Timeout, or
' GNetCancel is called.
Option Explicit On

Imports System.IO.Ports

Friend Class clsGNet : Implements clsIMSComm

  ''' <summary>
  ''' A reply counts from its last GNET_STX up to the next GNET_CR, and both delimiters also wrap
  ''' every sent command.
  ''' </summary>
  Const GNET_STX As Byte = &H2
  Const GNET_CR As Byte = &HD

  Public Event OnComm() Implements clsIMSComm.OnComm
  Public Event OnPort(ByVal iAction As clsIMSComm.CommPortEventConstants, ByRef CommPort As String) Implements clsIMSComm.OnPort


  ''' <summary>
  ''' Being WithEvents, its OnComm goes to m_oMSComm_OnComm, and reassigning it in the CommPort
  ''' setter moves that handler to the new backend.
  ''' </summary>
  Private WithEvents m_oMSComm As clsIMSComm
  Private m_oMSComms() As clsIMSComm
  Private m_iMSCommCount As Integer
  ''' <summary>
  ''' NumberOfCommPorts fills these as parallel lists: m_szPortClasss(i) belongs to port
  ''' m_szPorts(i), and only the first m_iPortCount entries count.
  ''' </summary>
  Private m_szPorts() As String
  Private m_szPortClasss() As String
  Private m_iPortCount As Integer
  Private m_iPortListTickCount As Integer
  ''' <summary>
  ''' True while SendGNetCMD owns the port. It turns away nested sends and holds back receive
  ''' events, since SendGNetCMD reads the input itself.
  ''' </summary>
  Private m_bIsSendCMD As Boolean
  Private m_iBusy As Integer
  ''' <summary>
  ''' Cleared at the start of every send, so GNetCancel only ends a send that is already waiting for
  ''' its reply.
  ''' </summary>
  Private m_bIsCancel As Boolean
  Private m_iTimeout As Integer = 1000

  Public Sub GNetCancel()
    Me.m_bIsCancel = True
  End Sub

  Private Sub m_oMSComm_OnComm() Handles m_oMSComm.OnComm
    ' Only receive events are held back during a send, and all other event types pass straight
    ' through.
    If Me.m_oMSComm.CommEvent = clsIMSComm.CommEventConstants.comEvReceive Then
      If Not Me.m_bIsSendCMD Then
        RaiseEvent OnComm()
      End If
    Else
      RaiseEvent OnComm()
    End If
  End Sub

  Private Sub m_oMSComms_OnPort(ByVal iAction As clsIMSComm.CommPortEventConstants, ByRef CommPort As String)
    RaiseEvent OnPort(iAction, CommPort)
  End Sub
  ''' <summary>
  ''' The first call makes a two-slot array, and later calls grow it when full. For example, with
  ''' backends in slots 0 and 1 the third call resizes it to four slots. The first backend
  ''' registered becomes the active one.
  ''' </summary>
  Public Sub AddMSComm(ByRef oMSComm As clsIMSComm)
    If Me.m_oMSComms Is Nothing Then
      ReDim Me.m_oMSComms(1)
      Me.m_oMSComms(0) = oMSComm
      Me.m_iMSCommCount = 1
    Else
      If Me.m_iMSCommCount > UBound(Me.m_oMSComms) Then
        ReDim Preserve Me.m_oMSComms(Me.m_iMSCommCount + 1)
      End If
      Me.m_oMSComms(Me.m_iMSCommCount) = oMSComm
      Me.m_iMSCommCount += 1
    End If
    AddHandler oMSComm.OnPort, AddressOf m_oMSComms_OnPort
    If Me.m_oMSComm Is Nothing Then Me.m_oMSComm = oMSComm
  End Sub

  Public Property Break() As Boolean Implements clsIMSComm.Break
    Get
      Return Me.m_oMSComm.Break
    End Get
    Set(ByVal value As Boolean)
      Me.m_oMSComm.Break = value
    End Set
  End Property

  Public ReadOnly Property CDHolding() As Boolean Implements clsIMSComm.CDHolding
    Get
      CDHolding = Me.m_oMSComm.CDHolding
    End Get
  End Property

  Public ReadOnly Property CommEvent() As clsIMSComm.CommEventConstants Implements clsIMSComm.CommEvent
    Get
      CommEvent = Me.m_oMSComm.CommEvent
    End Get
  End Property

  Public Property CommPort() As String Implements clsIMSComm.CommPort
    Get
      CommPort = Me.m_oMSComm.CommPort
    End Get
    Set(ByVal value As String)
      ' When the active backend doesn't claim the name, its port is closed, 150 ms pass, and the
      ' first registered backend that claims the name takes over. If none does, the old backend
      ' stays active and still gets the name.
      With Me.m_oMSComm
        If Not .IsMyCommPort(value) Then
          If .PortOpen Then
            .PortOpen = False
            System.Threading.Thread.Sleep(150)
          End If
          For i As Integer = 0 To Me.m_iMSCommCount - 1
            If Me.m_oMSComms(i).IsMyCommPort(value) Then
              Me.m_oMSComm = Me.m_oMSComms(i)
              Exit For
            End If
          Next
        End If
      End With
      Me.m_oMSComm.CommPort = value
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
    Set(ByVal value As Boolean)
      Me.m_oMSComm.DTREnable = value
    End Set
  End Property

  ''' <summary>
  ''' Index 0 rebuilds the merged list when it is over 100 ms old, so a loop counting up from 0
  ''' reads one snapshot. An index past the end gives Nothing.
  ''' </summary>
  Public Function EnumCommPort(ByVal Index As Integer) As String Implements clsIMSComm.EnumCommPort
    Dim szRet As String = Nothing
    If Index = 0 Then
      If Math.Abs(Environment.TickCount - Me.m_iPortListTickCount) > 100 Then
        Me.NumberOfCommPorts()
      End If
    End If
    If Index < Me.m_iPortCount Then
      szRet = Me.m_szPorts(Index)
    End If
    Return szRet
  End Function

  Public Function EnumCommPortEx(ByVal Index As Integer) As String Implements clsIMSComm.EnumCommPortEx
    Dim szRet As String = Nothing
    If Index = 0 Then
      If Math.Abs(Environment.TickCount - Me.m_iPortListTickCount) > 100 Then
        Me.NumberOfCommPorts()
      End If
    End If
    If Index < Me.m_iPortCount Then
      szRet = Me.m_szPortClasss(Index)
    End If
    Return szRet
  End Function

  ''' <summary>
  ''' A numeric string is used as an index. Any other text is matched case-insensitively against the
  ''' cached names without refreshing them, so "com3" finds "COM3".
  ''' </summary>
  Public Function EnumCommPortEx(ByRef Index As String) As String Implements clsIMSComm.EnumCommPortEx
    Dim szRet As String = Nothing
    If IsNumeric(Index) Then
      szRet = EnumCommPortEx(CInt(Index))
    Else
      For i As Integer = 0 To Me.m_iPortCount - 1
        If StrComp(Me.m_szPorts(i), Index, CompareMethod.Text) = 0 Then
          szRet = Me.m_szPortClasss(i)
          Exit For
        End If
      Next
    End If
    Return szRet
  End Function

  Public Property EOFEnable() As Boolean Implements clsIMSComm.EOFEnable
    Get
      EOFEnable = Me.m_oMSComm.EOFEnable
    End Get
    Set(ByVal value As Boolean)
      Me.m_oMSComm.EOFEnable = value
    End Set
  End Property

  Public Property HandShaking() As clsIMSComm.HandshakeConstants Implements clsIMSComm.HandShaking
    Get
      HandShaking = Me.m_oMSComm.HandShaking
    End Get
    Set(ByVal value As clsIMSComm.HandshakeConstants)
      Me.m_oMSComm.HandShaking = value
    End Set
  End Property

  Public Property InBufferCount() As Integer Implements clsIMSComm.InBufferCount
    Get
      InBufferCount = Me.m_oMSComm.InBufferCount
    End Get
    Set(ByVal value As Integer)
      Me.m_oMSComm.InBufferCount = value
    End Set
  End Property

  Public Property InBufferSize() As Integer Implements clsIMSComm.InBufferSize
    Get
      InBufferSize = Me.m_oMSComm.InBufferSize
    End Get
    Set(ByVal value As Integer)
      Me.m_oMSComm.InBufferSize = value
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
    Set(ByVal value As Integer)
      Me.m_oMSComm.InputLen = value
    End Set
  End Property

  Public Property InputMode() As clsIMSComm.InputModeConstants Implements clsIMSComm.InputMode
    Get
      InputMode = Me.m_oMSComm.InputMode
    End Get
    Set(ByVal value As clsIMSComm.InputModeConstants)
      Me.m_oMSComm.InputMode = value
    End Set
  End Property

  Public Function IsMyCommPort(ByVal szPortName As String) As Boolean Implements clsIMSComm.IsMyCommPort
    Return Me.m_oMSComm.IsMyCommPort(szPortName)
  End Function

  Public Property NullDiscard() As Boolean Implements clsIMSComm.NullDiscard
    Get
      NullDiscard = Me.m_oMSComm.NullDiscard
    End Get
    Set(ByVal value As Boolean)
      Me.m_oMSComm.NullDiscard = value
    End Set
  End Property

  ''' <summary>
  ''' Asks each backend in registration order and joins names and classes with null characters
  ''' before splitting them, so both lists keep the same index. For example, COM1 and COM3 from one
  ''' backend plus one port from the next give three entries.
  ''' </summary>
  Public Function NumberOfCommPorts() As Integer Implements clsIMSComm.NumberOfCommPorts
    Dim szPorts As New System.Text.StringBuilder
    Dim szPortClasss As New System.Text.StringBuilder
    Me.m_iPortCount = 0
    For i As Integer = 0 To Me.m_iMSCommCount - 1
      With Me.m_oMSComms(i)
        Dim iCount As Integer = .NumberOfCommPorts
        For j As Integer = 0 To iCount - 1
          If szPorts.Length > 0 Then
            szPorts.Append(vbNullChar)
            szPortClasss.Append(vbNullChar)
          End If
          Dim szPort As String = .EnumCommPort(j)
          szPorts.Append(szPort)
          szPortClasss.Append(.EnumCommPortEx(szPort))
        Next
      End With
    Next
    If szPorts.Length > 0 Then
      Me.m_szPorts = Split(szPorts.ToString, vbNullChar)
      Me.m_szPortClasss = Split(szPortClasss.ToString, vbNullChar)
      Me.m_iPortCount = m_szPorts.Length
    End If
    ' Stamped even when nothing was found, so an empty list is cached too.
    Me.m_iPortListTickCount = Environment.TickCount
    Return Me.m_iPortCount
  End Function

  Public Property OutBufferCount() As Integer Implements clsIMSComm.OutBufferCount
    Get
      OutBufferCount = Me.m_oMSComm.OutBufferCount
    End Get
    Set(ByVal value As Integer)
      Me.m_oMSComm.OutBufferCount = value
    End Set
  End Property

  Public Property OutBufferSize() As Integer Implements clsIMSComm.OutBufferSize
    Get
      OutBufferSize = Me.m_oMSComm.OutBufferSize
    End Get
    Set(ByVal value As Integer)
      Me.m_oMSComm.OutBufferSize = value
    End Set
  End Property

  WriteOnly Property Output() As Object Implements clsIMSComm.Output
    Set(ByVal value As Object)
      Me.m_oMSComm.Output = value
    End Set
  End Property

  Public Property ParityReplace() As String Implements clsIMSComm.ParityReplace
    Get
      ParityReplace = Me.m_oMSComm.ParityReplace
    End Get
    Set(ByVal value As String)
      Me.m_oMSComm.ParityReplace = value
    End Set
  End Property

  Public Property PortOpen() As Boolean Implements clsIMSComm.PortOpen
    Get
      PortOpen = Me.m_oMSComm.PortOpen
    End Get
    Set(ByVal value As Boolean)
      Me.m_oMSComm.PortOpen = value
    End Set
  End Property

  Public Property RThreshold() As Integer Implements clsIMSComm.RThreshold
    Get
      RThreshold = Me.m_oMSComm.RThreshold
    End Get
    Set(ByVal value As Integer)
      Me.m_oMSComm.RThreshold = value
    End Set
  End Property

  Public Property RTSEnable() As Boolean Implements clsIMSComm.RTSEnable
    Get
      RTSEnable = Me.m_oMSComm.RTSEnable
    End Get
    Set(ByVal value As Boolean)
      Me.m_oMSComm.RTSEnable = value
    End Set
  End Property

  Public Property Settings() As String Implements clsIMSComm.Settings
    Get
      Settings = Me.m_oMSComm.Settings
    End Get
    Set(ByVal value As String)
      Me.m_oMSComm.Settings = value
    End Set
  End Property

  Public Property SThreshold() As Integer Implements clsIMSComm.SThreshold
    Get
      SThreshold = Me.m_oMSComm.SThreshold
    End Get
    Set(ByVal value As Integer)
      Me.m_oMSComm.SThreshold = value
    End Set
  End Property
  Public Property Timeout As Integer
    Get
      Timeout = Me.m_iTimeout
    End Get
    Set(ByVal value As Integer)
      Me.m_iTimeout = value
    End Set
  End Property

  ''' <summary>
  ''' Returns the reply payload, or Nothing on an empty command, a closed port, a nested call, a
  ''' timeout, a cancel or a bad reply checksum. An empty payload gives an empty string rather than
  ''' Nothing.
  ''' </summary>
  Public Function SendGNetCMD(ByRef szCMD As String, Optional ByVal bIsRxChkSum As Boolean = False, Optional ByVal bIsTxChkSum As Boolean = False) As String
    Dim szRet As String = Nothing
    Dim iSum As Integer
    Dim lLen As Integer
    Dim bOutCMD() As Byte
    Dim bOK As Boolean
    Dim bTarget() As Byte
    Dim bCMD() As Byte
    Dim lIndex As Integer
    Dim lCMDLen As Integer
    Dim oTimeout As New clsTimeout
    bOK = False
    Me.m_iBusy += 1
    ' A call made during another send, such as from an event run by DoEvents in WaitTimeout,
    ' returns Nothing without sending.
    If Not Me.m_bIsSendCMD Then
      Me.m_bIsSendCMD = True
      Me.m_bIsCancel = False
      If Not szCMD Is Nothing Then lLen = Len(szCMD)
      If lLen > 0 Then
        bTarget = System.Text.Encoding.Default.GetBytes(szCMD)
        lLen = bTarget.Length
        ' The frame is STX, the command bytes, two checksum characters when bIsTxChkSum is set,
        ' then CR. A 2-byte command makes 6 bytes with the checksum and 4 without.
        If bIsTxChkSum Then
          ReDim bOutCMD(lLen + 3)
        Else
          ReDim bOutCMD(lLen + 1)
        End If
        Array.Copy(bTarget, 0, bOutCMD, 1, lLen)
        bOutCMD(0) = GNET_STX
        If bIsTxChkSum Then
          ' The checksum is the command's byte sum modulo 256, sent as two uppercase hex
          ' characters: +48 gives '0'-'9' and +55 gives 'A'-'F'. For example, "Z1" sums 0x5A+0x31
          ' = 0x8B and sends '8' then 'B'.
          For lIndex = 0 To UBound(bTarget)
            iSum = (iSum + bTarget(lIndex)) And &HFF
          Next
          bOutCMD(lLen + 1) = CByte(iSum >> 4)
          bOutCMD(lLen + 2) = CByte(iSum And &HF)
          For lIndex = lLen + 1 To lLen + 2
            If bOutCMD(lIndex) > 9 Then
              bOutCMD(lIndex) = CByte(bOutCMD(lIndex) + 55)
            Else
              bOutCMD(lIndex) = CByte(bOutCMD(lIndex) + 48)
            End If
          Next
        End If
        bOutCMD(UBound(bOutCMD)) = GNET_CR
        ReDim bCMD(15)
        lCMDLen = 0
        bTarget = Nothing
        With Me.m_oMSComm
          If .PortOpen Then
            .Output = bOutCMD
            ' Reset after each chunk restarts the countdown, so m_iTimeout limits the gap between
            ' chunks rather than the whole wait.
            oTimeout.Timeout = Me.m_iTimeout
            Do Until oTimeout.WaitTimeout OrElse Me.m_bIsCancel
              If .InBufferCount > 0 Then
                ' The cast needs the active backend to deliver Input as a Byte array.
                bTarget = CType(.Input, Byte())
                For lIndex = 0 To UBound(bTarget)
                  If lCMDLen > UBound(bCMD) Then
                    ReDim Preserve bCMD(lCMDLen + 15 + 1)
                  End If
                  ' STX restarts the frame and drops earlier partial data, and bytes before any
                  ' STX are ignored. CR ends the frame without being stored and drops the rest of
                  ' the chunk.
                  Select Case bTarget(lIndex)
                    Case GNET_STX
                      bCMD(0) = bTarget(lIndex)
                      lCMDLen = 1
                    Case GNET_CR
                      If lCMDLen > 0 AndAlso bCMD(0) = GNET_STX Then
                        bOK = True
                        Exit Do
                      End If
                    Case Else
                      If lCMDLen > 0 AndAlso bCMD(0) = GNET_STX Then
                        bCMD(lCMDLen) = bTarget(lIndex)
                        lCMDLen += 1
                      End If
                  End Select
                Next
                oTimeout.Reset()
              End If
            Loop
          End If
        End With
      End If
      If bOK AndAlso lCMDLen > 0 Then
        If bIsRxChkSum Then
          bOK = False
          iSum = 0
          ' The last two stored bytes are the hex checksum of the bytes before them, and after the
          ' loop lIndex points at the first digit. For example, STX 'A' 'B' '8' '3' gives lCMDLen
          ' 5, sum 0x83 and szSum "&H83", so "AB" is returned. A reply with fewer than two bytes
          ' after STX fails.
          If lCMDLen > 2 Then
            For lIndex = 1 To lCMDLen - 3
              iSum = (iSum + bCMD(lIndex)) And &HFF
            Next
            ' Digits that are not hex fail the check like a wrong sum.
            Dim szSum As String = "&H" & Chr(bCMD(lIndex)) & Chr(bCMD(lIndex + 1))
            If IsNumeric(szSum) AndAlso iSum = Int(szSum) Then
              szRet = System.Text.Encoding.Default.GetString(bCMD, 1, lCMDLen - 3)
              bOK = True
            End If
          End If
        Else
          szRet = System.Text.Encoding.Default.GetString(bCMD, 1, lCMDLen - 1)
        End If
      End If
      Me.m_bIsSendCMD = False
    End If
    Me.m_iBusy -= 1
    Return szRet
  End Function

End Class
