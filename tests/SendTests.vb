''' <summary>
''' Checks what the service sends when it transmits a queued file, and how file and directory
''' requests fill the queue. Transmit tests put files in the send folder, set a machine's queue,
''' drain its port and send DC1, then read what arrives up to an expected ending. Request tests
''' instead wait for HeadOfQueue to show the expected entry. HeadOfQueue upper-cases the status
''' before comparing its end, so the expected endings are written in capitals. Paths below the send
''' folder are expected with a backslash.
''' </summary>
<Collection("Service")>
Public Class SendTests
    Private ReadOnly F As ServiceFixture
    Private Const Send As String = ServiceFixture.Root & "/send/"

    Public Sub New(ByVal Fixture As ServiceFixture)
        F = Fixture
    End Sub

    Private Shared Function HeadOfQueue(ByVal Name As String, ByVal Ending As String) As Boolean
        Return ServiceFixture.WaitFor(Function() ServiceFixture.StatusOf(Name).StartsWith("Idle - ready to send: ") And ServiceFixture.StatusOf(Name).ToUpper().EndsWith(Ending))
    End Function

    <Fact>
    Public Sub DC1_sends_the_head_of_the_queue_by_the_send_rules_then_advances_the_queue()
        ' The send rules are expected to upper-case each line, leave out the line holding (SKIP),
        ' drop the trailing #, and wrap the program in percent lines.
        File.WriteAllLines(Send & "D1.NC", {"o100 (first)", "G01 X1 (SKIP)", "g02 y2#"})
        ServiceFixture.SetQueue("M1", Send & "D1.NC", Send & "NEXT.NC")
        F.Cnc(1).Drain()
        F.Cnc(1).Send(Chr(17) & "X") 'what follows DC1 in the same read is dropped
        Assert.Equal("%" & vbCrLf & "O100 (FIRST)" & vbCrLf & "G02 Y2" & vbCrLf & "%" & vbCrLf, F.Cnc(1).Receive("Y2" & vbCrLf & "%" & vbCrLf))
        ' After the send the queue moves on, so NEXT.NC becomes the head.
        Assert.True(HeadOfQueue("M1", "NEXT.NC"))
        F.Cnc(1).Send("STATUS-" & vbCrLf) 'the machine's thread goes on
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.StatusOf("M1").EndsWith("Version and status of thread  0")))
        ' Emptying the queue keeps NEXT.NC from being sent to the next test that sends DC1 to M1.
        ServiceFixture.SetQueue("M1")
    End Sub

    <Fact>
    Public Sub a_custom_EOB_string_ends_each_line_and_a_halt_ends_the_Moxa_wait()
        File.WriteAllLines(Send & "EOB.NC", {"G1", "G2"})
        ServiceFixture.SetQueue("M6", Send & "EOB.NC")
        F.Cnc(6).Drain()
        F.Cnc(6).Send(Chr(18) & "X") 'RS491: DC2 is answered with DC1
        Assert.Equal(Chr(17), F.Cnc(6).Receive(Chr(17)))
        F.Cnc(6).Send(Chr(17))
        ' Machine 6 ends each line with its configured EOB, here CR followed by CR LF.
        Assert.Equal("G1" & vbCr & vbCrLf & "G2" & vbCr & vbCrLf, F.Cnc(6).Receive("G2" & vbCr & vbCrLf))
        'CTS and DSR stay on here, so only a halt/reset ends the wait for them to turn off
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.StatusOf("M6") = "Waiting for CTS or DSR signal to turn off"))
        ' The serial connection always reports CTS and DSR as on, so only the crash command ends
        ' this wait.
        ServiceFixture.ServerCommand("crash M6")
        Assert.True(ServiceFixture.Restarted("M6"))
    End Sub

    <Fact>
    Public Sub an_EIA_machine_gets_each_character_in_EIA_code()
        File.WriteAllLines(Send & "EIA.NC", {"G1 X2"})
        ServiceFixture.SetQueue("M2", Send & "EIA.NC")
        F.Cnc(2).Drain()
        F.Cnc(2).Send(Chr(17))
        ' The line is expected back in EIA code, read up to its last two bytes.
        Assert.Equal(Chr(&H67) & Chr(1) & Chr(&H10) & Chr(&H37) & Chr(2) & Chr(&H80), F.Cnc(2).Receive(Chr(2) & Chr(&H80)))
    End Sub

    <Fact>
    Public Sub a_CALL_statement_sends_the_called_file_in_its_place()
        File.WriteAllLines(Send & "MAIN.NC", {"O200", "CALL SUB.NC", "M30"})
        File.WriteAllLines(Send & "SUB.NC", {"G04 P1"})
        ServiceFixture.SetQueue("M1", Send & "MAIN.NC")
        F.Cnc(1).Drain()
        F.Cnc(1).Send(Chr(17))
        ' The CALL line is replaced by the called file's lines and an empty line, and the main
        ' file then goes on with M30.
        Assert.Equal("%" & vbCrLf & "O200" & vbCrLf & "G04 P1" & vbCrLf & vbCrLf & "M30" & vbCrLf & "%" & vbCrLf, F.Cnc(1).Receive("M30" & vbCrLf & "%" & vbCrLf))
    End Sub

    <Fact>
    Public Sub a_drip_feed_entry_is_sent_and_stays_at_the_head_of_the_queue()
        File.WriteAllLines(Send & "DRIP.NC", {"G01 X9"})
        ServiceFixture.SetQueue("M1", Send & "DRIP.NC (DRIP FEED)", Send & "NEXT.NC")
        F.Cnc(1).Drain()
        F.Cnc(1).Send(Chr(17))
        Assert.Contains("G01 X9", F.Cnc(1).Receive("X9" & vbCrLf & "%" & vbCrLf))
        Thread.Sleep(1500)
        ' After the send, the drip-feed entry is expected to stay at the head of the queue instead
        ' of NEXT.NC.
        Assert.True(HeadOfQueue("M1", "DRIP.NC (DRIP FEED)"))
    End Sub

    <Fact>
    Public Sub send_now_sends_without_Xon_then_resets_the_machine()
        File.WriteAllLines(Send & "NOW.NC", {"G01 Z5"})
        ServiceFixture.SetQueue("M1", Send & "NOW.NC")
        F.Cnc(1).Drain()
        ' sendnow transmits with no DC1 from the machine, after which M1's port thread is expected
        ' to restart.
        ServiceFixture.ServerCommand("sendnow M1")
        Assert.Contains("G01 Z5", F.Cnc(1).Receive("Z5" & vbCrLf & "%" & vbCrLf))
        Assert.True(ServiceFixture.Restarted("M1"))
    End Sub

    <Fact>
    Public Sub progress_is_shown_and_an_Xoff_that_outlasts_the_safety_timeout_ends_the_send()
        ' 300 lines make the send long enough for the status file to show percent progress before
        ' it ends.
        File.WriteAllLines(Send & "LONG.NC", Enumerable.Range(1, 300).Select(Function(N) "G01 X" & N).ToArray())
        ServiceFixture.SetQueue("M2", Send & "LONG.NC")
        F.Cnc(2).Drain()
        F.Cnc(2).Send(Chr(17))
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.Text("Status of M2").Contains("% completed")), "no progress shown")
        Dim Got As String = F.Cnc(2).Receive(Chr(&H67))
        ' DC3 (Xoff) is sent once some output has arrived. The send is expected to end and be
        ' logged as transmitted after the safety timeout.
        F.Cnc(2).Send(Chr(19))
        Assert.True(ServiceFixture.WaitFor(Function() InStr(ServiceFixture.Text("Activity file for M2"), "LONG.NC transmitted") <> 0))
        ' The marker text never appears in the output, so this call gathers whatever else was sent
        ' after the Xoff.
        Got &= F.Cnc(2).Receive("nothing more", 1)
        ' The byte run checked here must not appear, which shows the send stopped before reaching
        ' that point.
        Assert.DoesNotContain(Chr(&H37) & Chr(&H13) & Chr(&H20) & Chr(&H20) & Chr(&H80), Got)
    End Sub

    <Fact>
    Public Sub a_file_request_finds_the_file_in_a_child_folder()
        File.WriteAllLines(Send & "child/CHILD1.NC", {"G00"})
        ServiceFixture.SetQueue("M1")
        F.Cnc(1).Send("GET:CHILD1.NC" & vbCrLf)
        ' A request by bare name finds the file in a child folder, and the queued path includes
        ' that folder.
        Assert.True(HeadOfQueue("M1", "CHILD\CHILD1.NC"))
    End Sub

    <Fact>
    Public Sub the_key_word_search_finds_a_file_whose_path_holds_every_word()
        File.WriteAllLines(Send & "BRACKET OP10 REV B.NC", {"G00"})
        ServiceFixture.SetQueue("M1")
        ' The request's words only need to appear somewhere in the path. REV B and the extension
        ' are not part of the request.
        F.Cnc(1).Send("GET:BRACKET OP10" & vbCrLf)
        Assert.True(HeadOfQueue("M1", "BRACKET OP10 REV B.NC"))
    End Sub

    <Fact>
    Public Sub the_search_within_files_finds_the_file_that_holds_the_requested_ID()
        File.WriteAllLines(Send & "child/PART77.NC", {"%", "O7717 (PART 77)", "G00"})
        ServiceFixture.SetQueue("M1")
        ' O7717 is not a file name. The file is found by the ID line inside it.
        F.Cnc(1).Send("GET:O7717" & vbCrLf)
        Assert.True(HeadOfQueue("M1", "PART77.NC"))
    End Sub

    <Fact>
    Public Sub a_file_that_is_not_found_queues_the_file_not_found_message()
        ServiceFixture.SetQueue("M1")
        F.Cnc(1).Send("GET-NOPE.NC" & vbCrLf)
        ' A missing file queues FILENOTFOUND.TXT, whose text, sent on DC1, holds (NOT FOUND).
        Assert.True(HeadOfQueue("M1", "FILENOTFOUND.TXT"))
        F.Cnc(1).Drain()
        F.Cnc(1).Send(Chr(17))
        Assert.Contains("(NOT FOUND)", F.Cnc(1).Receive("(NOT FOUND)"))
    End Sub

    <Fact>
    Public Sub a_directory_request_queues_a_listing_of_the_send_folder()
        File.WriteAllLines(Send & "D3LIST.NC", {"G00"})
        ServiceFixture.SetQueue("M1")
        F.Cnc(1).Send("DIR:" & vbCrLf)
        Assert.True(HeadOfQueue("M1", "FILE DIRECTORY FOR M1"))
        F.Cnc(1).Drain()
        F.Cnc(1).Send(Chr(17))
        ' DIR: queues a listing in which each file name stands on its own line in parentheses.
        Assert.Contains(vbCrLf & "(D3LIST.NC)" & vbCrLf, F.Cnc(1).Receive("(D3LIST.NC)"))
    End Sub

    <Fact>
    Public Sub a_file_dropped_in_the_auto_queue_folder_is_moved_and_queued()
        Dim Folder As String = ServiceFixture.Root & "/aq/"
        ServiceFixture.SetQueue("M1")
        File.WriteAllLines(Folder & "AQ1.NC", {"G00"})
        ' The dropped file is moved into the Queued files folder under aq and queued from there.
        ' The queue list file keeps the folder name's original case.
        Assert.True(HeadOfQueue("M1", "QUEUED FILES\AQ1.NC"))
        Assert.True(File.Exists(Folder & "Queued files/AQ1.NC"))
        Assert.True(ServiceFixture.WaitFor(Function() Not File.Exists(Folder & "AQ1.NC")))
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.Text("Queue list for M1").Contains("Queued files\AQ1.NC")))
    End Sub

End Class
