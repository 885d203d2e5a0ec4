''' <summary>
''' Exercises the Mazak CMT exchange on machine 3's port and the checksum routine of RS232Class.
''' Each message sent ends in EOT, and each answer is read up to the next EOT. An upload is p9, p2,
''' then p1 blocks framed by STX and ETX, and a 2000 block ends the file. A download starts with p8,
''' and each p4 fetches one block. Every accepted message is expected to be answered with p00.
''' </summary>
<Collection("Service")>
Public Class MazakTests
    Private ReadOnly F As ServiceFixture
    Private Shared ReadOnly EOT As String = Chr(4), STX As String = Chr(2), ETX As String = Chr(3)

    Public Sub New(ByVal Fixture As ServiceFixture)
        F = Fixture
    End Sub

    <Fact>
    Public Sub Check_Sum_is_the_last_two_hex_digits_of_the_character_sum()
        Dim Rs As New RS232Class
        ' A (65) plus B (66) is 131, which is 83 in hex. 300 A characters sum to 19500, which is
        ' 4C2C in hex, and only the last two digits, 2C, are kept.
        Assert.Equal("83", Rs.Check_Sum(0, "AB"))
        Assert.Equal("2C", Rs.Check_Sum(0, StrDup(300, "A")))
    End Sub

    'Sends one CMT message and returns the machine's reply.
    Private Function Message(ByVal Text As String) As String
        ' Receive stops at the first EOT, so each call returns one reply.
        F.Cnc(3).Send(Text & EOT)
        Return F.Cnc(3).Receive(EOT, 5)
    End Function

    <Fact>
    Public Sub an_upload_is_saved_in_the_receive_folder_when_the_2000_block_arrives()
        Dim Saved As String = ServiceFixture.Root & "/recv/0255.CMT"
        ' Output left over from earlier tests is dropped, so the first reply read answers p9.
        F.Cnc(3).Drain()
        Assert.Equal("p00" & EOT, Message("p9"))
        Assert.Equal("p00" & EOT, Message("p2"))
        Assert.Equal("p00" & EOT, Message("p1" & STX & "3111AB" & ETX & "1A"))
        Assert.Equal("p00" & EOT, Message("p1" & STX & "300000FF" & ETX & "2B"))
        Assert.Equal("p00" & EOT, Message("p1" & STX & "1000DATA" & vbCrLf & "MORE" & ETX & "3C"))
        ' Nothing is saved until the 2000 block ends the upload.
        Assert.False(File.Exists(Saved))
        Assert.Equal("p00" & EOT, Message("p1" & STX & "2000" & ETX & "4D"))
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.Text(Saved) <> ""))
        ' The saved file starts with a p2 header line, then holds each block with its checksum
        ' after an underscore. The line break inside a block is stored as a pipe followed by a
        ' semicolon.
        Assert.Equal("p2  (PC-DNC Plus CMT file)" & vbCrLf & "3111AB_1A" & vbCrLf & "300000FF_2B" & vbCrLf & "1000DATA|;MORE_3C" & vbCrLf & "2000_4D" & vbCrLf, ServiceFixture.Text(Saved))
        'With auto queue on, the next download sends the upload back
        Assert.Equal("p00" & EOT, Message("p8"))
        For Each Block As String In {"3111AB_1A", "300000FF_2B", "1000DATA" & vbCrLf & "MORE_3C", "2000_4D"}
            Assert.StartsWith("p00" & STX & Block & ETX, Message("p4"))
        Next
        ' This p4 reads the reply that carries the line end after the last block. The next p4
        ' closes the file, and its reply is drained unread.
        Message("p4") 'the line end after the last block
        F.Cnc(3).Send("p4" & EOT) 'the end of the file closes it
        F.Cnc(3).Drain()
        'An upload of program 9999 requests the file its 1100 block names
        File.WriteAllLines(ServiceFixture.Root & "/send/REQ1.NC", {"G00"})
        ' The second upload's 1100 block names a file. REQ1.NC, written just above, is expected to
        ' become the head of M3's queue.
        For Each Text As String In {"p9", "p2", "p1" & STX & "3111AB" & ETX & "1A", "p1" & STX & "1100" & StrDup(10, "0") & "270F0000" & "524551312E4E43" & StrDup(20, "0") & ETX & "5E", "p1" & STX & "2000" & ETX & "4D"}
            Assert.Equal("p00" & EOT, Message(Text))
        Next
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.StatusOf("M3").EndsWith("REQ1.NC")))
    End Sub

    <Fact>
    Public Sub a_download_sends_the_queued_file_block_by_block()
        'A file that is not there is refused
        ServiceFixture.SetQueue("M3", ServiceFixture.Root & "/send/GONE.CMT")
        F.Cnc(3).Drain()
        F.Cnc(3).Send("p8" & EOT)
        ' With the queued file missing, p8 is first acknowledged with p00 and then refused with
        ' p01.
        Assert.Equal("p00" & EOT & "p01" & EOT, F.Cnc(3).Receive("p01" & EOT, 5))
        Dim Queued As String = ServiceFixture.Root & "/send/DOWN.CMT"
        File.WriteAllLines(Queued, {"p2  (header)", "1000AAAA_01", "2000_02"})
        ServiceFixture.SetQueue("M3", Queued)
        F.Cnc(3).Drain()
        Assert.Equal("p00" & EOT, Message("p8"))
        For Each Block As String In {"1000AAAA_01", "2000_02"}
            ' Each block is sent framed in STX and ETX, followed by the last two hex digits of the
            ' sum of its character codes and then EOT.
            Assert.Equal("p00" & STX & Block & ETX & Right(Hex(Block.Sum(Function(C) AscW(C))), 2) & EOT, Message("p4"))
        Next
        ' A p4 after the last block ends the transfer, which the activity file records. A later pA
        ' is still acknowledged with p00.
        F.Cnc(3).Send("p4" & EOT)
        Assert.True(ServiceFixture.WaitFor(Function() InStr(ServiceFixture.Text("Activity file for M3"), "Mazak CMT file transmitted") <> 0))
        Assert.Equal("p00" & EOT, Message("pA"))
    End Sub

End Class
