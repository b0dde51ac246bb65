Imports RFIDConfigure

''' <summary>
''' The reader protocol: clsGNet's framing and frmMain's register commands and dump rules.
''' </summary>
Public Class ProtocolTests

    <Fact>
    Public Sub SendGNetCMDFramesAndChecksCommands()
        ' The short Timeout keeps the unanswered cases below quick. Each call that sends adds one
        ' frame to oFake.Sent.
        Dim oGNet As New clsGNet With {.Timeout = 100}
        Dim oFake As FakeComm = FakeComm.Attach(oGNet)
        ' The reply is taken from the last STX before the CR, so leading noise and an earlier
        ' stray STX are skipped, and bytes after the CR are ignored.
        oFake.Replies.Add(Text.Encoding.ASCII.GetBytes("noise" & Chr(2) & "xx" & Chr(2) & "A,1" & vbCr & "tail"))
        Assert.Equal("A,1", oGNet.SendGNetCMD("V", False, False))
        Assert.Equal(FakeComm.Frame("V"), oFake.Sent(0))

        oFake.Replies(0) = FakeComm.Frame("AB83")
        ' With the checksum flags set, 83 is the low byte of the ASCII sum of A and B (0x41 +
        ' 0x42). It is appended when sending, then checked and stripped on the reply; a wrong sum
        ' (84) or non-hex digits give Nothing.
        Assert.Equal("AB", oGNet.SendGNetCMD("AB", True, True))
        Assert.Equal(FakeComm.Frame("AB83"), oFake.Sent(1))
        oFake.Replies(0) = FakeComm.Frame("AB84")
        Assert.Null(oGNet.SendGNetCMD("AB", True, True))
        oFake.Replies(0) = FakeComm.Frame("ABZZ")
        Assert.Null(oGNet.SendGNetCMD("AB", True, True))
        ' A frame with no CR is never complete, so the call times out with Nothing.
        oFake.Replies(0) = Text.Encoding.ASCII.GetBytes(Chr(2) & "A")
        Assert.Null(oGNet.SendGNetCMD("V"))

        ' With the port closed nothing is sent, so the count stays at the five frames from the
        ' calls above.
        oGNet.PortOpen = False
        Assert.Null(oGNet.SendGNetCMD("V"))
        Assert.Equal(5, oFake.Sent.Count)
    End Sub

    <Fact>
    Public Sub SetRegisterSendsHexCommandAndRetries()
        Ui.Run(Sub()
                   NewMachine()
                   WithMain(Sub(oForm)
                       Dim oFake As FakeComm = FakeComm.Attach(Member(oForm, "m_oGNet"))
                       oFake.Replies.Add(FakeComm.Frame("Z"))
                       oFake.Replies.Add(FakeComm.Frame("A"))
                       ' Register 300 is 0x12C and value 10 is 0A. B6 is the low byte of the ASCII
                       ' sum of "C012C,0A" (0x1B6). The Z reply is refused and the command resent,
                       ' and the A reply then succeeds.
                       Assert.True(Invoke(oForm, "SetRegister", 300, CByte(10)))
                       Assert.Equal(FakeComm.Frame("C012C,0A" & "B6"), oFake.Sent(0))
                       Assert.Equal(2, oFake.Sent.Count)

                       oFake.Sent.Clear()
                       oFake.Replies.Clear()
                       oFake.Replies.Add(FakeComm.Frame("N"))
                       ' An N reply is expected to make SetRegister return False after two sends.
                       ' Register 5 goes out as 05, and the sum of "C05,0A" is 0x145, hence 45.
                       Assert.False(Invoke(oForm, "SetRegister", 5, CByte(&HA)))
                       Assert.Equal(FakeComm.Frame("C05,0A" & "45"), oFake.Sent(0))
                       Assert.Equal(2, oFake.Sent.Count)
                   End Sub)
               End Sub)
    End Sub

    <Fact>
    Public Sub DumpCountsOnlyTwoMatchingReadsOfWhole256Blocks()
        Ui.Run(Sub()
                   NewMachine()
                   WithMain(Sub(oForm)
                       Dim oFake As FakeComm = FakeComm.Attach(Member(oForm, "m_oGNet"))
                       Dim bBlock(255) As Byte
                       bBlock(9) = 9
                       ' With one 256-byte block in the replies the dump succeeds, and the block
                       ' comes back through the ByRef argument into oArgs(0).
                       oFake.Replies.Add(bBlock)
                       Dim oArgs() As Object = {Nothing}
                       Assert.True(Invoke(oForm, "DumpToReadEx", oArgs))
                       Assert.Equal(bBlock, oArgs(0))
                       Assert.Equal(FakeComm.Frame("Y"), oFake.Sent(0))

                       ' A 500-byte reply is not a whole block, so the dump fails and leaves the
                       ' argument Nothing.
                       oFake.Replies(0) = New Byte(499) {}
                       oArgs(0) = Nothing
                       Assert.False(Invoke(oForm, "DumpToReadEx", oArgs))
                       Assert.Null(oArgs(0))

                       oFake.Replies.Clear()
                       oFake.Sent.Clear()
                       ' Alternating zero and bBlock replies mean no two reads agree, and the dump
                       ' is expected to give up after four Y commands.
                       For i As Integer = 1 To 4
                           oFake.Replies.Add(New Byte(255) {})
                           oFake.Replies.Add(bBlock)
                       Next
                       Assert.False(Invoke(oForm, "DumpToReadEx", oArgs))
                       Assert.Equal(4, oFake.Sent.Count)
                   End Sub)
               End Sub)
    End Sub

End Class
