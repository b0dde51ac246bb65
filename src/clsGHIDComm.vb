''' <summary>
''' Presents a GHIDIO device through the clsIMSComm serial-port interface, so code written against
''' that interface can drive it. Nearly every property and method passes straight to the single
''' GHIDIO instance in m_oGHIDComm, and its OnComm and OnDevice events are re-raised as OnComm and
''' OnPort. RTS has a different meaning here. Enabling RTS runs SetRTSEnable, which reroutes the
''' device's serial, PS/2 and HID channels, and disabling it restores the device defaults. Opening
''' the port reapplies the routing for the current RTS state, and writing Output turns RTS on first,
''' so routing is always attempted before data goes out.
''' </summary>
Friend Class clsGHIDComm
    Implements clsIMSComm

    Public Event OnComm() Implements clsIMSComm.OnComm
    Public Event OnPort(lEvent As clsIMSComm.CommPortEventConstants, ByRef szDeviceName As String) Implements clsIMSComm.OnPort

    ''' <summary>
    ''' Exposes the wrapped device object itself, so callers can reach GHIDIO members that
    ''' clsIMSComm lacks. Changing RTSEnable through it skips the channel rerouting done by this
    ''' class.
    ''' </summary>
    Public ReadOnly Property GHIDIO() As GHIDIO
        Get
            Return m_oGHIDComm
        End Get
    End Property

    ''' <summary>
    ''' Created with the wrapper and never replaced; WithEvents lets the Handles clauses below
    ''' forward its events.
    ''' </summary>
    Private WithEvents m_oGHIDComm As New GHIDIO
    ''' <summary>
    ''' Set by SetRTSEnable to record whether the requested routing sends the HID channel to the
    ''' PS/2 side, either because a keyboard was found or because the device default already routes
    ''' there.
    ''' </summary>
    Private m_bIsCommInPS2 As Boolean
    ''' <summary>
    ''' Holds the settings string last assigned, or the value read back from the device while it was
    ''' still empty.
    ''' </summary>
    Private m_szSettings As String

    Public Property Break() As Boolean Implements clsIMSComm.Break
        Get
            Return m_oGHIDComm.Break
        End Get
        Set(ByVal value As Boolean)
            m_oGHIDComm.Break = value
        End Set
    End Property

    Public ReadOnly Property CDHolding() As Boolean Implements clsIMSComm.CDHolding
        Get
            Return m_oGHIDComm.CDHolding
        End Get
    End Property

    Public Property CommPort() As String Implements clsIMSComm.CommPort
        Get
            Return m_oGHIDComm.CommPort
        End Get
        Set(ByVal value As String)
            m_oGHIDComm.CommPort = value
        End Set
    End Property

    Public ReadOnly Property CTSHolding() As Boolean Implements clsIMSComm.CTSHolding
        Get
            Return m_oGHIDComm.CTSHolding
        End Get
    End Property

    Public ReadOnly Property DSRHolding() As Boolean Implements clsIMSComm.DSRHolding
        Get
            Return m_oGHIDComm.DSRHolding
        End Get
    End Property

    Public Property DTREnable() As Boolean Implements clsIMSComm.DTREnable
        Get
            Return m_oGHIDComm.DTREnable
        End Get
        Set(ByVal value As Boolean)
            m_oGHIDComm.DTREnable = value
        End Set
    End Property

    Public Property EOFEnable() As Boolean Implements clsIMSComm.EOFEnable
        Get
            Return m_oGHIDComm.EOFEnable
        End Get
        Set(ByVal value As Boolean)
            m_oGHIDComm.EOFEnable = value
        End Set
    End Property

    Public Property HandShaking() As clsIMSComm.HandshakeConstants Implements clsIMSComm.HandShaking
        Get
            Return m_oGHIDComm.HandShaking
        End Get
        Set(ByVal value As clsIMSComm.HandshakeConstants)
            m_oGHIDComm.HandShaking = value
        End Set
    End Property

    Public Property InBufferCount() As Integer Implements clsIMSComm.InBufferCount
        Get
            Return m_oGHIDComm.InBufferCount
        End Get
        Set(ByVal value As Integer)
            m_oGHIDComm.InBufferCount = value
        End Set
    End Property

    Public Property InBufferSize() As Integer Implements clsIMSComm.InBufferSize
        Get
            Return m_oGHIDComm.InBufferSize
        End Get
        Set(ByVal value As Integer)
            m_oGHIDComm.InBufferSize = value
        End Set
    End Property

    Public ReadOnly Property Input() As Object Implements clsIMSComm.Input
        Get
            Return m_oGHIDComm.Input
        End Get
    End Property

    Public Property InputLen() As Integer Implements clsIMSComm.InputLen
        Get
            Return m_oGHIDComm.InputLen
        End Get
        Set(ByVal value As Integer)
            m_oGHIDComm.InputLen = value
        End Set
    End Property

    Public Property InputMode() As clsIMSComm.InputModeConstants Implements clsIMSComm.InputMode
        Get
            Return m_oGHIDComm.InputMode
        End Get
        Set(ByVal value As clsIMSComm.InputModeConstants)
            m_oGHIDComm.InputMode = value
        End Set
    End Property

    Public Property NullDiscard() As Boolean Implements clsIMSComm.NullDiscard
        Get
            Return m_oGHIDComm.NullDiscard
        End Get
        Set(ByVal value As Boolean)
            m_oGHIDComm.NullDiscard = value
        End Set
    End Property

    Public Property OutBufferCount() As Integer Implements clsIMSComm.OutBufferCount
        Get
            Return m_oGHIDComm.OutBufferCount
        End Get
        Set(ByVal value As Integer)
            m_oGHIDComm.OutBufferCount = value
        End Set
    End Property

    Public Property OutBufferSize() As Integer Implements clsIMSComm.OutBufferSize
        Get
            Return m_oGHIDComm.OutBufferSize
        End Get
        Set(ByVal value As Integer)
            m_oGHIDComm.OutBufferSize = value
        End Set
    End Property

    ''' <summary>
    ''' Forcing RTS on goes through the RTSEnable setter and so reroutes the channels. If that
    ''' rerouting fails, the RTS flag stays off, but the data below is still written.
    ''' </summary>
    Public WriteOnly Property Output() As Object Implements clsIMSComm.Output
        Set(ByVal value As Object)
            If Not RTSEnable Then
                RTSEnable = True
            End If
            m_oGHIDComm.Output = value
        End Set
    End Property

    Public Property ParityReplace() As String Implements clsIMSComm.ParityReplace
        Get
            Return m_oGHIDComm.ParityReplace
        End Get
        Set(ByVal value As String)
            m_oGHIDComm.ParityReplace = value
        End Set
    End Property

    ''' <summary>
    ''' Reroutes the device's channels and returns whether the device accepted the change. When
    ''' enabling, serial and PS/2 go to the HID channel, and the HID channel goes to serial, or to
    ''' PS/2 when a keyboard is present. When disabling, the device's default routes are restored. A
    ''' failed call is repeated up to three times, with the buffer discarded and a 100 ms wait after
    ''' each failure, so a run that fails completely takes at least 300 ms.
    ''' </summary>
    Private Function SetRTSEnable(bIsEnable As Boolean) As Boolean

        Dim bBreak As Boolean, bRet As Boolean, i As Integer
        Dim lSerial As GHIDIO.USB300SerialDirectConstants
        Dim lPS2 As GHIDIO.USB300PS2DirectConstants
        Dim lHIDEx As GHIDIO.USB300HIDDirectConstants

        With m_oGHIDComm
            ' Break is saved and lifted for the routing change, then put back at the end whether
            ' or not the change succeeded.
            bBreak = .Break
            .Break = False
            If bIsEnable Then
                lSerial = GHIDIO.USB300SerialDirectConstants.USB300_SERIALTO_HIDEX
                lPS2 = GHIDIO.USB300PS2DirectConstants.USB300_PS2TO_HIDEX
                lHIDEx = GHIDIO.USB300HIDDirectConstants.USB300_HIDEXTO_SERIAL
                If .USB300IsKeyboardExist Then
                    lHIDEx = GHIDIO.USB300HIDDirectConstants.USB300_HIDEXTO_PS2
                End If
            Else
                lSerial = .USB300DefaultSerialTo
                lPS2 = .USB300DefaultPS2To
                lHIDEx = .USB300DefaultHIDExTo
            End If
            ' bRet keeps the result of the last attempt, so False is returned only when all three
            ' attempts fail.
            For i = 1 To 3
                bRet = .SetUSB300IODirect(lSerial, lPS2, lHIDEx)
                If bRet Then
                    Exit For
                End If
                .USB300DiscardBuffer()
                System.Threading.Thread.Sleep(100)
            Next
            ' The PS/2 flag is recomputed from the requested routing after the attempts,
            ' regardless of bRet.
            m_bIsCommInPS2 = False
            If bIsEnable Then
                If .USB300IsKeyboardExist Then
                    m_bIsCommInPS2 = True
                End If
            Else
                If .USB300IsKeyboardExist _
                    OrElse .USB300DefaultHIDExTo = GHIDIO.USB300HIDDirectConstants.USB300_HIDEXTO_PS2 Then
                    m_bIsCommInPS2 = True
                End If
            End If
            .Break = bBreak
        End With

        Return bRet

    End Function

    Public Property PortOpen() As Boolean Implements clsIMSComm.PortOpen
        Get
            Return m_oGHIDComm.PortOpen
        End Get
        Set(ByVal value As Boolean)
            ' Closing is passed on only when the device is open, so assigning False to a closed
            ' port does nothing.
            If Not value AndAlso m_oGHIDComm.PortOpen Then
                m_oGHIDComm.PortOpen = False
            End If
            If value Then
                ' Each open reapplies the routing that matches the stored RTS state: a port
                ' reopened with RTS on is rerouted again, and one with RTS off gets the device
                ' defaults. The result of SetRTSEnable is ignored here.
                m_oGHIDComm.PortOpen = True
                SetRTSEnable(RTSEnable)
            End If

        End Set
    End Property

    Public Property RThreshold() As Integer Implements clsIMSComm.RThreshold
        Get
            Return m_oGHIDComm.RThreshold
        End Get
        Set(ByVal value As Integer)
            m_oGHIDComm.RThreshold = value
        End Set
    End Property

    Public Property RTSEnable() As Boolean Implements clsIMSComm.RTSEnable
        Get
            Return m_oGHIDComm.RTSEnable
        End Get
        Set(ByVal value As Boolean)
            With m_oGHIDComm
                ' Routing changes only when the requested state differs from the current one. The
                ' device's RTS flag is updated only if SetRTSEnable succeeded, so after a failure
                ' it keeps its old value and a later assignment of the same value tries again.
                If .RTSEnable <> value Then
                    If SetRTSEnable(value) Then
                        .RTSEnable = value
                    End If
                End If
            End With
        End Set
    End Property

    Public Property Settings() As String Implements clsIMSComm.Settings
        Get
            ' The cached copy is filled from the device only while it is empty; the getter returns
            ' the device's current value, not the cache.
            If Len(m_szSettings) = 0 Then
                m_szSettings = m_oGHIDComm.Settings
            End If
            Return m_oGHIDComm.Settings
        End Get
        Set(ByVal value As String)
            m_oGHIDComm.Settings = value
            m_szSettings = value
        End Set
    End Property

    Public Property SThreshold() As Integer Implements clsIMSComm.SThreshold
        Get
            Return m_oGHIDComm.SThreshold
        End Get
        Set(ByVal value As Integer)
            m_oGHIDComm.SThreshold = value
        End Set
    End Property

    Public ReadOnly Property CommEvent() As clsIMSComm.CommEventConstants Implements clsIMSComm.CommEvent
        Get
            Return m_oGHIDComm.CommEvent
        End Get
    End Property

    Public Function IsMyCommPort(szPortName As String) As Boolean Implements clsIMSComm.IsMyCommPort
        Return m_oGHIDComm.IsMyCommPort(szPortName)
    End Function

    Public Function NumberOfCommPorts() As Integer Implements clsIMSComm.NumberOfCommPorts
        Return m_oGHIDComm.NumberOfCommPorts()
    End Function

    Public Function EnumCommPort(Index As Integer) As String Implements clsIMSComm.EnumCommPort
        Return m_oGHIDComm.EnumCommPort(Index)
    End Function

    Public Function EnumCommPortEx(Index As Integer) As String Implements clsIMSComm.EnumCommPortEx
        Return m_oGHIDComm.EnumCommPortEx(Index)
    End Function

    Public Function EnumCommPortEx(ByRef Index As String) As String Implements clsIMSComm.EnumCommPortEx
        Return m_oGHIDComm.EnumCommPortEx(Index)
    End Function

    Private Sub m_oGHIDComm_OnComm(Sender As Object, e As EventArgs) Handles m_oGHIDComm.OnComm
        RaiseEvent OnComm()
    End Sub

    Private Sub m_oGHIDComm_OnDevice(Sender As Object, e As GHIDIO.OnDeviceEventArgs) Handles m_oGHIDComm.OnDevice
        ' Only these three device events become OnPort notifications; any other event value raises
        ' nothing.
        Select Case e.lEvent
            Case GHIDIO.DeviceEventConstants.DevicePlugin
                RaiseEvent OnPort(clsIMSComm.CommPortEventConstants.comEvPlugin, e.szDeviceName)
            Case GHIDIO.DeviceEventConstants.DeviceRemove
                RaiseEvent OnPort(clsIMSComm.CommPortEventConstants.comEvRemove, e.szDeviceName)
            Case GHIDIO.DeviceEventConstants.DeviceRemoveClosed
                RaiseEvent OnPort(clsIMSComm.CommPortEventConstants.comEvRemoveClosed, e.szDeviceName)
        End Select

    End Sub

End Class
