' Stand-in for the GIGATMS.NF.GNetPlus serial-port control, which is the maker's and is not to be
' had; it holds only the members that clsMSComm uses. Mono cannot open a serial line with modem
' signals here, so each COM port's bytes travel over TCP on loopback instead: the ports file lists
' the machine's ports, one line "COM<n>=<host>:<port>", and its path is the GNETPLUS_PORTS
' environment variable, else gnetplus-ports.txt in the temp folder. TCP carries no modem lines, so
' the holdings read False. Events come on the UI thread from a WinForms timer: OnComm when bytes
' arrive, OnPort when a line appears in or leaves the ports file.
Imports System.IO
Imports System.Net.Sockets

Namespace GIGATMS.NF

    Public Class GNetPlus

        ''' <summary>
        ''' 0 leaves the GNet protocol events off, so the control acts as a plain serial port.
        ''' </summary>
        Public Enum GNetEventConstants
            gnetEventNone = 0
        End Enum

        Public Enum HandshakeConstants
            comNone = 0
        End Enum

        Public Enum InputModeConstants
            comInputModeText = 0
            comInputModeBinary = 1
        End Enum

        ''' <summary>
        ''' MSComm's event numbers.
        ''' </summary>
        Public Enum CommEventConstants
            comEvReceive = 2
        End Enum

        Public Enum CommPortEventConstants
            comEvRemove = 0
            comEvPlugin = 1
            comEvRemoveClosed = 2
        End Enum

        Public Event OnComm()
        Public Event OnPort(ByVal iAction As CommPortEventConstants, ByVal CommPort As String)

        Private WithEvents m_oTimer As New Timer With {.Interval = 100, .Enabled = True}
        Private m_oClient As TcpClient = Nothing
        Private m_oBuffer As New List(Of Byte)
        Private m_bIsReceived As Boolean
        Private m_iCommEvent As CommEventConstants
        Private m_szPortNames As List(Of String) = ReadPorts().ConvertAll(Function(szLine) PortName(szLine))

        Public Property GNetEvent As GNetEventConstants
        Public Property Break As Boolean
        Public Property DTREnable As Boolean
        Public Property RTSEnable As Boolean
        Public Property NullDiscard As Boolean
        Public Property Handshaking As HandshakeConstants = HandshakeConstants.comNone
        Public Property InBufferSize As Integer = 1024
        Public Property OutBufferSize As Integer = 512
        Public Property InputLen As Integer
        Public Property InputMode As InputModeConstants = InputModeConstants.comInputModeBinary
        Public Property ParityReplace As Char = "?"c
        Public Property RThreshold As Integer = 1
        Public Property SThreshold As Integer
        Public Property Settings As String = "9600,N,8,1"
        Public Property CommPort As Short = 1

        Public ReadOnly Property CDHolding As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CTSHolding As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property DSRHolding As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CommEvent As CommEventConstants
            Get
                Return m_iCommEvent
            End Get
        End Property

        Public Shared ReadOnly Property PortsFile As String
            Get
                Dim szPath As String = Environment.GetEnvironmentVariable("GNETPLUS_PORTS")
                If String.IsNullOrEmpty(szPath) Then szPath = Path.Combine(Path.GetTempPath(), "gnetplus-ports.txt")
                Return szPath
            End Get
        End Property

        ''' <summary>
        ''' The lines of the ports file that name a COM port and an endpoint; none when it is
        ''' missing.
        ''' </summary>
        Private Shared Function ReadPorts() As List(Of String)
            Dim szLines As New List(Of String)
            Try
                For Each szLine As String In File.ReadAllLines(PortsFile)
                    szLine = szLine.Trim()
                    If szLine.StartsWith("COM", StringComparison.OrdinalIgnoreCase) AndAlso szLine.IndexOf("="c) > 3 Then szLines.Add(szLine)
                Next
            Catch ex As IOException
            End Try
            Return szLines
        End Function

        Private Shared Function PortName(ByVal szLine As String) As String
            Return szLine.Substring(0, szLine.IndexOf("="c)).Trim().ToUpperInvariant()
        End Function

        Private Shared Function Endpoint(ByVal szLine As String) As String
            Return szLine.Substring(szLine.IndexOf("="c) + 1).Trim()
        End Function

        Public Function NumOfPorts() As Integer
            Return ReadPorts().Count
        End Function

        Public Function EnumCommPort(ByVal Index As Integer) As String
            Dim szLines As List(Of String) = ReadPorts()
            If (Index < 0) OrElse (Index >= szLines.Count) Then Return Nothing
            Return PortName(szLines(Index))
        End Function

        ''' <summary>
        ''' The port's endpoint, by index or by name.
        ''' </summary>
        Public Function CommPortClass(ByVal Index As Integer) As String
            Dim szLines As List(Of String) = ReadPorts()
            If (Index < 0) OrElse (Index >= szLines.Count) Then Return Nothing
            Return Endpoint(szLines(Index))
        End Function

        Public Function CommPortClass(ByVal szPort As String) As String
            For Each szLine As String In ReadPorts()
                If String.Equals(PortName(szLine), szPort, StringComparison.OrdinalIgnoreCase) Then Return Endpoint(szLine)
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Opening connects to the endpoint the ports file gives COM&lt;CommPort&gt;; it stays
        ''' False when the port is not listed or nothing listens there.
        ''' </summary>
        Public Property PortOpen As Boolean
            Get
                Return Not (m_oClient Is Nothing)
            End Get
            Set(ByVal bValue As Boolean)
                If bValue = PortOpen Then Return
                m_oBuffer.Clear()
                If Not bValue Then
                    m_oClient.Close()
                    m_oClient = Nothing
                    Return
                End If
                Dim szEndpoint As String = CommPortClass("COM" & CommPort)
                If szEndpoint Is Nothing OrElse szEndpoint.LastIndexOf(":"c) < 1 Then Return
                Dim oClient As New TcpClient
                Try
                    Dim iColon As Integer = szEndpoint.LastIndexOf(":"c)
                    If oClient.ConnectAsync(szEndpoint.Substring(0, iColon), Integer.Parse(szEndpoint.Substring(iColon + 1))).Wait(1000) Then
                        m_oClient = oClient
                    End If
                Catch ex As Exception
                End Try
                If m_oClient Is Nothing Then oClient.Close()
            End Set
        End Property

        ''' <summary>
        ''' Moves what the line has delivered into the input buffer, dropping NUL bytes under
        ''' NullDiscard.
        ''' </summary>
        Private Sub Receive()
            If m_oClient Is Nothing Then Return
            Try
                Dim oSocket As Socket = m_oClient.Client
                Do While oSocket.Available > 0
                    Dim bData(oSocket.Available - 1) As Byte
                    Dim iCount As Integer = oSocket.Receive(bData)
                    For i As Integer = 0 To iCount - 1
                        If Not (NullDiscard AndAlso bData(i) = 0) Then m_oBuffer.Add(bData(i))
                    Next
                    m_bIsReceived = m_bIsReceived OrElse iCount > 0
                Loop
            Catch ex As SocketException
            End Try
        End Sub

        ''' <summary>
        ''' Bytes waiting to be read. Setting 0 discards them.
        ''' </summary>
        Public Property InBufferCount As Integer
            Get
                Receive()
                Return m_oBuffer.Count
            End Get
            Set(ByVal iValue As Integer)
                Receive()
                If iValue = 0 Then m_oBuffer.Clear()
            End Set
        End Property

        Public Property OutBufferCount As Integer
            Get
                Return 0
            End Get
            Set(ByVal iValue As Integer)
            End Set
        End Property

        ''' <summary>
        ''' Takes InputLen bytes from the input buffer, or all of them when InputLen is 0: a Byte()
        ''' in binary mode, a String in the ANSI code page in text mode.
        ''' </summary>
        Public ReadOnly Property Input As Object
            Get
                Receive()
                Dim iCount As Integer = m_oBuffer.Count
                If (InputLen > 0) AndAlso (InputLen < iCount) Then iCount = InputLen
                Dim bData() As Byte = m_oBuffer.GetRange(0, iCount).ToArray()
                m_oBuffer.RemoveRange(0, iCount)
                If InputMode = InputModeConstants.comInputModeText Then Return System.Text.Encoding.Default.GetString(bData)
                Return bData
            End Get
        End Property

        ''' <summary>
        ''' Sends a String in the ANSI code page or a Byte(); nothing is sent while the port is
        ''' closed.
        ''' </summary>
        Public WriteOnly Property Output As Object
            Set(ByVal oValue As Object)
                Dim bData() As Byte = TryCast(oValue, Byte())
                If bData Is Nothing Then bData = System.Text.Encoding.Default.GetBytes(CStr(oValue))
                If m_oClient Is Nothing Then Return
                Try
                    m_oClient.GetStream().Write(bData, 0, bData.Length)
                Catch ex As IOException
                End Try
            End Set
        End Property

        Private Sub m_oTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_oTimer.Tick
            Receive()
            If m_bIsReceived Then
                m_bIsReceived = False
                If (RThreshold > 0) AndAlso (m_oBuffer.Count >= RThreshold) Then
                    m_iCommEvent = CommEventConstants.comEvReceive
                    RaiseEvent OnComm()
                End If
            End If

            Dim szNames As List(Of String) = ReadPorts().ConvertAll(Function(szLine) PortName(szLine))
            Dim szOldNames As List(Of String) = m_szPortNames
            m_szPortNames = szNames
            For Each szName As String In szNames
                If Not szOldNames.Contains(szName) Then RaiseEvent OnPort(CommPortEventConstants.comEvPlugin, szName)
            Next
            For Each szName As String In szOldNames
                If szNames.Contains(szName) Then Continue For
                If PortOpen AndAlso szName = "COM" & CommPort Then
                    PortOpen = False
                    RaiseEvent OnPort(CommPortEventConstants.comEvRemoveClosed, szName)
                Else
                    RaiseEvent OnPort(CommPortEventConstants.comEvRemove, szName)
                End If
            Next
        End Sub

    End Class

End Namespace
