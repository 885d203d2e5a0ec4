''' <summary>
''' Drives the running service through simulated machine ports and its server command channel, then
''' checks the text files the service writes. Each test sends lines on a machine's port through
''' F.Cnc(n) and then polls log, monitor or status files until the expected text shows up. All test
''' classes of the "Service" collection share one service. Tests that read a status line empty the
''' machine's queue with SetQueue first, so the status report they queue is the one checked. Pauses
''' between sends give a mode-changing command such as REDIR or APPEND time to take effect before
''' the next line arrives.
''' </summary>
<Collection("Service")>
Public Class CommandTests
    Private ReadOnly F As ServiceFixture

    Public Sub New(ByVal Fixture As ServiceFixture)
        F = Fixture
    End Sub

    ''' <summary>
    ''' Name is passed to ServiceFixture.Text unchanged, so it can be a bare file name or a full
    ''' path, as in the log copy test. InStr returns 0 only when the text is absent, so the lambda
    ''' turns true once the text appears.
    ''' </summary>
    Private Shared Function FileHas(ByVal Name As String, ByVal Text As String) As Boolean
        Return ServiceFixture.WaitFor(Function() InStr(ServiceFixture.Text(Name), Text) <> 0)
    End Function

    <Fact>
    Public Sub barcode_and_tool_wear_reports_are_recorded_for_their_machine()
        ' The tool wear line carries a four-digit tool number and a time, which the activity log
        ' restates as tool#0005 and 12.5 minutes.
        F.Cnc(1).Send("-TLW-0005-12.5" & vbCrLf)
        Assert.True(FileHas("Monitor file for M1", "-TLW-0005-12.5"))
        Assert.True(FileHas("Activity file for M1", "Tool wear report received for tool#0005: 12.5 minutes"))
        ' A BCM barcode names another machine, so the raw line goes to MILL7's monitor file while
        ' the activity entry stays in M1's file.
        F.Cnc(1).Send("-BCM-MILL7-T001" & vbCrLf)
        Assert.True(FileHas("Monitor file for MILL7", "-BCM-MILL7-T001"))
        Assert.True(FileHas("Activity file for M1", "Barcode received from placard for machine MILL7 Tool position#T001"))
        ' A BCT line carries no machine name, yet it is expected in MILL7's monitor file, the
        ' machine named by the preceding BCM line.
        F.Cnc(1).Send("-BCT-TAG9" & vbCrLf)
        Assert.True(FileHas("Monitor file for MILL7", "-BCT-TAG9"))
        Assert.True(FileHas("FactoryWizfile", "|-BCT-TAG9"))
    End Sub

    <Fact>
    Public Sub the_activity_log_is_trimmed_to_its_limit_and_copied_whole_to_its_folder()
        ' Twenty lines, a quarter second apart, grow the activity log past the 2048-byte limit
        ' that the assertions below check, with 200 bytes of slack.
        For J As Integer = 1 To 20
            F.Cnc(1).Send("NOISE" & J & vbCrLf)
            Thread.Sleep(250)
        Next
        Dim Copy As String = ServiceFixture.Root & "/logs/Activity file for M1"
        Assert.True(FileHas(Copy, "ASCII command received: <NOISE20>"))
        Assert.True(FileHas("Activity file for M1", "ASCII command received: <NOISE20>"))
        ' The copy in logs must still hold the first line, so it keeps every entry while the pad
        ' file is cut back.
        Assert.Contains("<NOISE1>", ServiceFixture.Text(Copy))
        ' The pad file must be non-empty and at most 2248 bytes, while the copy must be at least
        ' 2248 bytes, which shows the copy was not trimmed.
        Assert.InRange(New FileInfo(ServiceFixture.Pad & "/Activity file for M1").Length, 1, 2048 + 200)
        Assert.InRange(New FileInfo(Copy).Length, 2048 + 200, Long.MaxValue)
    End Sub

    <Fact>
    Public Sub a_file_request_lands_in_the_condensed_activity_log()
        F.Cnc(1).Send("GET:CONDENSED.NC" & vbCrLf)
        Assert.True(FileHas("Condensed activity file for M1", "Request for file CONDENSED.NC"))
    End Sub

    <Fact>
    Public Sub a_halt_and_reset_closes_and_reopens_the_port()
        ' The crash server command is expected to log a Halt/Reset for port 1 in the security log
        ' and restart M2's port thread. The closing of M2's output window is also recorded in its
        ' activity file.
        ServiceFixture.ServerCommand("crash M2")
        Assert.True(FileHas("Security log", "'Halt/Reset port  1' (M2)"))
        Assert.True(ServiceFixture.Restarted("M2"))
        Assert.Contains("PC-DNC output window closed", ServiceFixture.Text("Activity file for M2"))
    End Sub

    <Fact>
    Public Sub monitor_commands_write_the_FactoryWiz_and_monitor_files()
        ' The hour is read before the cycle starts. The FactoryWiz line is expected to hold the
        ' machine name, a pipe, then the date and hour.
        Dim Hour As String = Format(Now, "yyyy-MM-dd HH")
        F.Cnc(1).Send("CYCLE START" & vbCrLf)
        Assert.True(FileHas("Monitor file for M1", "Beginning of cycle :"))
        'The time is on the 24-hour clock
        Assert.True(FileHas("FactoryWizfile", "M1|" & Hour) OrElse FileHas("FactoryWizfile", "M1|" & Format(Now, "yyyy-MM-dd HH")))
        F.Cnc(1).Send("PROGRAM=O77" & vbCrLf)
        Assert.True(FileHas("Monitor file for M1", "Program ID: O77"))
        F.Cnc(1).Send("CYCLE END" & vbCrLf)
        Assert.True(FileHas("Monitor file for M1", "Finish of cycle :"))
        ' The end of the cycle is recorded as an Idle state in the FactoryWiz file.
        Assert.True(FileHas("FactoryWizfile", "|Idle"))
    End Sub

    <Fact>
    Public Sub operator_and_mode_reports_are_recorded_as_monitor_data()
        For Each Report As String In {"MODE-AUTO", "IDLE-SETUP", "IDLE-LUNCH", "PAUSED-X", "RESUME-"}
            F.Cnc(1).Send(Report & vbCrLf)
        Next
        ' OPERATOR- has nothing after its dash, and after a pause a separate line follows. The
        ' expected entry OPERATOR-JOB 12 joins the two lines.
        F.Cnc(1).Send("OPERATOR-" & vbCrLf)
        Thread.Sleep(500)
        F.Cnc(1).Send("JOB 12" & vbCrLf)
        ' IDLE-SETUP is expected back as IDLE-Setup, while IDLE-LUNCH keeps its case.
        For Each Recorded As String In {"|MODE-AUTO", "|IDLE-Setup", "|IDLE-LUNCH", "|PAUSED-X", "|RESUME-", "|OPERATOR-JOB 12"}
            Assert.True(FileHas("FactoryWizfile", Recorded), Recorded)
        Next
    End Sub

    <Fact>
    Public Sub a_Haas_machine_is_polled_with_Q500_and_its_reply_is_recorded()
        'Like a machine, reply only after a fresh poll has arrived whole: polls left unread are dropped
        F.Cnc(5).Drain()
        ' Receive reads up to a full Q500 line. The Drain before it throws away polls sent
        ' earlier, so the reply below answers a fresh poll.
        Assert.Contains("Q500" & vbCrLf, F.Cnc(5).Receive("Q500" & vbCrLf, 10))
        ' The reply is framed by STX and ETB characters. BUSY is expected to be recorded as
        ' RUNNING in a line for M5.
        F.Cnc(5).Send(Chr(2) & "STATUS, BUSY" & Chr(23) & vbCrLf)
        Assert.True(FileHas("FactoryWizfile", "|RUNNING"))
        Assert.True(FileHas("FactoryWizfile", "M5|"))
    End Sub

    <Fact>
    Public Sub redirected_commands_are_processed_by_the_other_machine_until_cancelled()
        ' Both queues are emptied so that each STATUS- report can be read at the end of the right
        ' machine's status.
        ServiceFixture.SetQueue("M1")
        ServiceFixture.SetQueue("M2")
        F.Cnc(1).Send("REDIR-M2" & vbCrLf)
        Thread.Sleep(500)
        F.Cnc(1).Send("STATUS-" & vbCrLf)
        ' After REDIR-M2, the report sent from M1's port lands on M2 and names thread 1 rather
        ' than M1's thread 0.
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.StatusOf("M2").EndsWith("Version and status of thread  1")))
        F.Cnc(1).Send("REDIR-CANCEL" & vbCrLf)
        Thread.Sleep(500)
        F.Cnc(1).Send("STATUS-" & vbCrLf)
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.StatusOf("M1").EndsWith("Version and status of thread  0")))
        'The first machine of the list can be named too, also after a cancel
        ServiceFixture.SetQueue("M1")
        ' Sent from M4: a cancel with nothing redirected, a redirect to M1 (the first machine of
        ' the list), a status request, then a cancel. The status report must end up on M1.
        For Each Line As String In {"REDIR-CANCEL", "REDIR-M1", "STATUS-", "REDIR-CANCEL"}
            F.Cnc(4).Send(Line & vbCrLf)
            Thread.Sleep(500)
        Next
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.StatusOf("M1").EndsWith("Version and status of thread  0")))
        'A machine that is not in the list: the commands stay with this one
        ServiceFixture.SetQueue("M4")
        For Each Line As String In {"REDIR-NOSUCH", "STATUS-", "REDIR-CANCEL"}
            F.Cnc(4).Send(Line & vbCrLf)
            Thread.Sleep(500)
        Next
        ' An unknown machine name leaves the commands with M4, whose report names thread 3.
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.StatusOf("M4").EndsWith("Version and status of thread  3")))
    End Sub

    <Fact>
    Public Sub lines_after_APPEND_are_appended_to_the_file_until_CANCEL()
        Dim Appended As String = ServiceFixture.Root & "/recv/APPENDED.TXT"
        ' Lines between APPEND- and APPEND-CANCEL are written to the named file in recv.
        F.Cnc(1).Send("APPEND-APPENDED.TXT" & vbCrLf)
        Thread.Sleep(500)
        F.Cnc(1).Send("FIRST" & vbCrLf)
        Thread.Sleep(500)
        F.Cnc(1).Send("APPEND-CANCEL" & vbCrLf)
        Thread.Sleep(500)
        F.Cnc(1).Send("AFTER" & vbCrLf)
        Assert.True(FileHas("Activity file for M1", "<AFTER>"))
        ' The file holds a leading line break, then FIRST. Neither the cancel line nor AFTER is
        ' written to it.
        Assert.Equal(Environment.NewLine & "FIRST" & Environment.NewLine, ServiceFixture.Text(Appended))
        'APPEND-T- puts the time on each line
        Dim Stamped As String = ServiceFixture.Root & "/recv/STAMPED.TXT"
        F.Cnc(1).Send("APPEND-T-STAMPED.TXT" & vbCrLf)
        Thread.Sleep(500)
        F.Cnc(1).Send("SPINDLE WARM" & vbCrLf)
        Thread.Sleep(500)
        F.Cnc(1).Send("APPEND-T-CANCEL" & vbCrLf)
        Assert.True(FileHas(Stamped, "SPINDLE WARM"))
        ' A stamped line is expected as the date, the 24-hour time, a pipe and then the text,
        ' after the same leading line break.
        Assert.Matches("^\r?\n\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\|SPINDLE WARM\r?\n$", ServiceFixture.Text(Stamped))
    End Sub

    <Fact>
    Public Sub STATUS_queues_the_version_and_port_report()
        ServiceFixture.SetQueue("M1")
        F.Cnc(1).Send("STATUS-" & vbCrLf)
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.StatusOf("M1").EndsWith("Version and status of thread  0")))
        ' Drain drops any earlier output. DC1 then makes the service transmit the queued report,
        ' which begins with the version, the machine and its port settings.
        F.Cnc(1).Drain()
        F.Cnc(1).Send(Chr(17))
        Assert.Contains("PC-DNC PRO VERSION 2.3.0" & vbCrLf & "MACHINE: M1" & vbCrLf & "COM52: 9600,N,8,1 (ASCII/ISO)", F.Cnc(1).Receive("(ASCII/ISO)"))
    End Sub

End Class
