Imports RFIDConfigure

''' <summary>
''' A port back-end of the tests' own, claiming the port "FAKE": it keeps what is sent, answers each
''' frame the program sends from a script, and raises line events on demand.
''' </summary>
Friend Class FakeComm
    Implements clsIMSComm

    Public Event OnComm() Implements clsIMSComm.OnComm
    Public Event OnPort(ByVal iAction As clsIMSComm.CommPortEventConstants, ByRef CommPort As String) Implements clsIMSComm.OnPort

    ''' <summary>
    ''' Every Output, as bytes.
    ''' </summary>
    Public ReadOnly Sent As New List(Of Byte())
    ''' <summary>
    ''' The answers to the frames sent, in order; past the end, the last one again. Nothing answers
    ''' nothing.
    ''' </summary>
    Public ReadOnly Replies As New List(Of Byte())
    ''' <summary>
    ''' Reply bytes that Output queues and that Input takes; setting InBufferCount to 0 also empties
    ''' it.
    ''' </summary>
    Private m_oInput As New List(Of Byte)
    ''' <summary>
    ''' Set only by RaiseLineEvent, so CommEvent keeps the last line event raised, or 0 before any.
    ''' </summary>
    Private m_iCommEvent As clsIMSComm.CommEventConstants

    ''' <summary>
    ''' These only hold what they are set to; opening the port here connects to nothing and changes
    ''' nothing else.
    ''' </summary>
    Public Property PortOpen As Boolean Implements clsIMSComm.PortOpen
    Public Property CommPort As String Implements clsIMSComm.CommPort
    Public Property Settings As String Implements clsIMSComm.Settings
    Public Property Break As Boolean Implements clsIMSComm.Break
    Public Property DTREnable As Boolean Implements clsIMSComm.DTREnable
    Public Property EOFEnable As Boolean Implements clsIMSComm.EOFEnable
    Public Property HandShaking As clsIMSComm.HandshakeConstants Implements clsIMSComm.HandShaking
    Public Property InBufferSize As Integer Implements clsIMSComm.InBufferSize
    Public Property InputLen As Integer Implements clsIMSComm.InputLen
    Public Property InputMode As clsIMSComm.InputModeConstants Implements clsIMSComm.InputMode
    Public Property NullDiscard As Boolean Implements clsIMSComm.NullDiscard
    Public Property OutBufferCount As Integer Implements clsIMSComm.OutBufferCount
    Public Property OutBufferSize As Integer Implements clsIMSComm.OutBufferSize
    Public Property ParityReplace As String Implements clsIMSComm.ParityReplace
    Public Property RThreshold As Integer Implements clsIMSComm.RThreshold
    Public Property RTSEnable As Boolean Implements clsIMSComm.RTSEnable
    Public Property SThreshold As Integer Implements clsIMSComm.SThreshold

    ''' <summary>
    ''' Wraps the text between STX (2) and CR, so Frame("A") gives the three bytes 02 41 0D.
    ''' </summary>
    Public Shared Function Frame(ByVal szText As String) As Byte()
        Return Text.Encoding.ASCII.GetBytes(Chr(2) & szText & vbCr)
    End Function

    ''' <summary>
    ''' Raises OnComm with a line event, as a Wiegand or track reader's output arrives.
    ''' </summary>
    Public Sub RaiseLineEvent(ByVal iEvent As clsIMSComm.CommEventConstants)
        ' Stored before the event is raised, so a handler that reads CommEvent sees this event.
        m_iCommEvent = iEvent
        RaiseEvent OnComm()
    End Sub

    Public ReadOnly Property CommEvent As clsIMSComm.CommEventConstants Implements clsIMSComm.CommEvent
        Get
            Return m_iCommEvent
        End Get
    End Property

    Public WriteOnly Property Output As Object Implements clsIMSComm.Output
        Set(ByVal oValue As Object)
            Dim bData() As Byte = TryCast(oValue, Byte())
            ' Anything else goes through CStr and then ASCII, where a character above 127 becomes
            ' "?".
            If bData Is Nothing Then bData = Text.Encoding.ASCII.GetBytes(CStr(oValue))
            Sent.Add(bData)
            If Replies.Count > 0 Then
                ' Sent already counts this send, so its index picks the matching reply. With two
                ' replies, sends 1 and 2 take Replies(0) and Replies(1), and send 3 takes
                ' Replies(Min(3, 2) - 1) = Replies(1) again.
                Dim bReply() As Byte = Replies(Math.Min(Sent.Count, Replies.Count) - 1)
                ' A Nothing entry leaves that send unanswered. Replies are appended to any unread
                ' input, so answers pile up until Input or InBufferCount = 0 takes them.
                If bReply IsNot Nothing Then m_oInput.AddRange(bReply)
            End If
        End Set
    End Property

    Public Property InBufferCount As Integer Implements clsIMSComm.InBufferCount
        Get
            Return m_oInput.Count
        End Get
        Set(ByVal iValue As Integer)
            ' Only 0 has an effect; any other value leaves the input as it is.
            If iValue = 0 Then m_oInput.Clear()
        End Set
    End Property

    Public ReadOnly Property Input As Object Implements clsIMSComm.Input
        Get
            ' Takes every queued byte as a Byte(), whatever InputLen and InputMode say.
            Dim bData() As Byte = m_oInput.ToArray()
            m_oInput.Clear()
            Return bData
        End Get
    End Property

    ''' <summary>
    ''' Never assigned, so all three read False.
    ''' </summary>
    Public ReadOnly Property CDHolding As Boolean Implements clsIMSComm.CDHolding
    Public ReadOnly Property CTSHolding As Boolean Implements clsIMSComm.CTSHolding
    Public ReadOnly Property DSRHolding As Boolean Implements clsIMSComm.DSRHolding

    Public Function IsMyCommPort(ByVal szPortName As String) As Boolean Implements clsIMSComm.IsMyCommPort
        ' Matches "FAKE" exactly, case included, the name Attach sets.
        Return szPortName = "FAKE"
    End Function

    Public Function NumberOfCommPorts() As Integer Implements clsIMSComm.NumberOfCommPorts
        Return 1
    End Function

    ''' <summary>
    ''' Index is not checked, so every index gives "FAKE", though NumberOfCommPorts says 1.
    ''' </summary>
    Public Function EnumCommPort(ByVal Index As Integer) As String Implements clsIMSComm.EnumCommPort
        Return "FAKE"
    End Function

    Public Function EnumCommPortEx(ByVal Index As Integer) As String Implements clsIMSComm.EnumCommPortEx
        Return "test"
    End Function

    Public Function EnumCommPortEx(ByRef Index As String) As String Implements clsIMSComm.EnumCommPortEx
        Return "test"
    End Function

    ''' <summary>
    ''' A clsGNet whose active back-end is a new FakeComm, with its port open.
    ''' </summary>
    Public Shared Function Attach(ByVal oGNet As clsGNet) As FakeComm
        Dim oFake As New FakeComm
        ' The fake is added to the clsGNet before CommPort is set to "FAKE", the one name its
        ' IsMyCommPort accepts. The port is opened last.
        oGNet.AddMSComm(oFake)
        oGNet.CommPort = "FAKE"
        oGNet.PortOpen = True
        Return oFake
    End Function

End Class
