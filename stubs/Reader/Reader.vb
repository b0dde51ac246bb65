' Stand-in for the RFID reader, a device that is not rebuilt here: a console program that answers
' the framed commands of frmMain over the GNetPlus stand-in's TCP transport, so that the program's
' own code runs end to end on this machine.
'   Reader COM<n> <tcp port, 0 for any free one> <firmware identity> <device name> <version> [file]
' The optional file gives the registers in hex under "Registers =" keys, as Save writes them; else
' all 512 registers hold FF. While it runs, its line "COM<n>=127.0.0.1:<port>" stands in the
' GNetPlus ports file, so starting and ending it plugs the device in and removes it. Each line
' typed on its standard input goes to the program as card data, ended by CR LF; the end of the
' input (Ctrl+D) or Ctrl+C ends it.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports GIGATMS.NF

Module Reader

    Private ReadOnly m_bRegisters(511) As Byte
    Private m_szIdentity As String
    Private m_szDeviceName As String
    Private m_szVersion As String
    Private m_szPortLine As String
    Private m_oStream As NetworkStream
    Private ReadOnly m_oLock As New Object

    Function Main(ByVal szArgs() As String) As Integer
        If szArgs.Length < 5 Then
            Console.Error.WriteLine("usage: Reader COM<n> <tcp port> <firmware identity> <device name> <version> [registers file]")
            Return 2
        End If
        m_szIdentity = szArgs(2)
        m_szDeviceName = szArgs(3)
        m_szVersion = szArgs(4)
        For i As Integer = 0 To 511
            m_bRegisters(i) = &HFF
        Next
        If szArgs.Length > 5 Then LoadRegisters(szArgs(5))

        Dim oListener As New TcpListener(IPAddress.Loopback, CInt(szArgs(1)))
        oListener.Start()
        m_szPortLine = szArgs(0).ToUpperInvariant() & "=127.0.0.1:" & CType(oListener.LocalEndpoint, IPEndPoint).Port
        File.AppendAllText(GNetPlus.PortsFile, m_szPortLine & vbLf)
        AddHandler Console.CancelKeyPress, Sub(oSender, e) RemovePort()
        Dim oServer As New Thread(Sub() Serve(oListener)) With {.IsBackground = True}
        oServer.Start()
        Console.WriteLine("Listening as " & m_szPortLine)

        Dim szLine As String = Console.ReadLine()
        Do Until szLine Is Nothing
            SyncLock m_oLock
                If m_oStream Is Nothing Then
                    Console.WriteLine("Not connected: card data dropped")
                Else
                    Dim bData() As Byte = Encoding.Default.GetBytes(szLine & vbCrLf)
                    m_oStream.Write(bData, 0, bData.Length)
                End If
            End SyncLock
            szLine = Console.ReadLine()
        Loop
        RemovePort()
        Return 0
    End Function

    Private Sub RemovePort()
        Dim szLines As New List(Of String)(File.ReadAllLines(GNetPlus.PortsFile))
        szLines.Remove(m_szPortLine)
        File.WriteAllLines(GNetPlus.PortsFile, szLines)
    End Sub

    Private Sub LoadRegisters(ByVal szPath As String)
        Dim sbHex As New StringBuilder
        For Each szLine As String In File.ReadAllLines(szPath)
            Dim iIndex As Integer = szLine.IndexOf("="c)
            If iIndex > 0 AndAlso String.Equals(szLine.Substring(0, iIndex).Trim(), "Registers", StringComparison.OrdinalIgnoreCase) Then
                sbHex.Append(szLine.Substring(iIndex + 1).Trim())
            End If
        Next
        For i As Integer = 0 To Math.Min(511, sbHex.Length \ 2 - 1)
            m_bRegisters(i) = Convert.ToByte(sbHex.ToString(i * 2, 2), 16)
        Next
    End Sub

    ''' <summary>
    ''' Serves one connection at a time, as a serial line has one peer: each opening of the port
    ''' is a new connection.
    ''' </summary>
    Private Sub Serve(ByVal oListener As TcpListener)
        Do
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            Dim oFrame As New List(Of Byte)
            Dim bIsInFrame As Boolean = False
            SyncLock m_oLock
                m_oStream = oClient.GetStream()
            End SyncLock
            Try
                Dim iByte As Integer = m_oStream.ReadByte()
                Do Until iByte < 0
                    If iByte = 2 Then
                        oFrame.Clear()
                        bIsInFrame = True
                    ElseIf iByte = 13 AndAlso bIsInFrame Then
                        bIsInFrame = False
                        Dim bReply() As Byte = Answer(Encoding.ASCII.GetString(oFrame.ToArray()))
                        SyncLock m_oLock
                            m_oStream.Write(bReply, 0, bReply.Length)
                        End SyncLock
                    ElseIf bIsInFrame Then
                        oFrame.Add(CByte(iByte))
                    End If
                    iByte = m_oStream.ReadByte()
                Loop
            Catch ex As IOException
            End Try
            SyncLock m_oLock
                m_oStream = Nothing
            End SyncLock
            oClient.Close()
        Loop
    End Sub

    Private Function Frame(ByVal szText As String) As Byte()
        Return Encoding.ASCII.GetBytes(ChrW(2) & szText & vbCr)
    End Function

    Private Function Answer(ByVal szCommand As String) As Byte()
        Console.WriteLine("Command: " & szCommand)
        Select Case szCommand
            Case "V"
                Return Frame("A," & m_szIdentity & "," & m_szVersion)
            Case "D"
                Return Frame("A," & m_szDeviceName)
            Case "Y"
                Return CType(m_bRegisters.Clone(), Byte())
        End Select
        If szCommand.StartsWith("C") AndAlso SetRegister(szCommand) Then Return Frame("A")
        Return Frame("N")
    End Function

    ''' <summary>
    ''' "C&lt;register&gt;,&lt;value&gt;&lt;checksum&gt;" in hex, the checksum being the byte sum of
    ''' the text before it, as clsGNet makes it.
    ''' </summary>
    Private Function SetRegister(ByVal szCommand As String) As Boolean
        Dim szBody As String = szCommand.Substring(0, Math.Max(0, szCommand.Length - 2))
        Dim iComma As Integer = szBody.IndexOf(","c)
        Dim iSum As Integer = 0
        For Each bChar As Byte In Encoding.ASCII.GetBytes(szBody)
            iSum = (iSum + bChar) And &HFF
        Next
        Try
            If (iComma < 2) OrElse (iSum <> Convert.ToInt32(szCommand.Substring(szBody.Length), 16)) Then Return False
            Dim iRegister As Integer = Convert.ToInt32(szBody.Substring(1, iComma - 1), 16)
            Dim iValue As Integer = Convert.ToInt32(szBody.Substring(iComma + 1), 16)
            If (iRegister > 511) OrElse (iValue > 255) Then Return False
            Console.WriteLine("Register {0}: {1:X2} -> {2:X2}", iRegister, m_bRegisters(iRegister), iValue)
            m_bRegisters(iRegister) = CByte(iValue)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException
            Return False
        End Try
        Return True
    End Function

End Module
