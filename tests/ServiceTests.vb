''' <summary>
''' Integration tests run against the one service instance that the "Service" collection fixture
''' starts, and they drive it as clients and machines do. They write files into the settings folder
''' (client tokens, server commands, queue lists, terminal data) and use the Cnc ends of the pty
''' pairs, then check results by polling status files, the Security log and Exception.log. Because
''' every test shares that service, each one uses its own client numbers and undoes what it sets up,
''' such as deleting tokens, reopening ports and leaving terminal mode. One test instead runs a
''' separate host process on its own folder.
''' </summary>
<Collection("Service")>
Public Class ServiceTests
    ''' <summary>
    ''' xUnit passes the shared fixture through the constructor, so the tests reach the same Cnc
    ''' ends the service is wired to.
    ''' </summary>
    Private ReadOnly F As ServiceFixture

    Public Sub New(ByVal Fixture As ServiceFixture)
        F = Fixture
    End Sub

    ''' <summary>
    ''' The check is a substring match that polls for up to WaitFor's default ten seconds, so a
    ''' matching line written earlier by another test also counts.
    ''' </summary>
    Private Shared Function SecurityLogHas(ByVal Line As String) As Boolean
        Return ServiceFixture.WaitFor(Function() InStr(ServiceFixture.Text("Security log"), Line) <> 0)
    End Function

    <Fact>
    Public Sub the_service_host_starts_and_stops_the_service()
        ' This uses a separate folder so the hosted service never touches the fixture's settings
        ' or logs.
        Dim Data As String = "/tmp/pcdnc-host", Pad As String = Data & "/PC-DNC_Pro"
        If Directory.Exists(Data) Then Directory.Delete(Data, True)
        Directory.CreateDirectory(Pad)
        File.WriteAllText(Pad & "/PC-DNC Plus IO device list", "HOST1" & vbCrLf)
        ' Values go by line position, the same layout WriteSettings builds, and only the first six
        ' lines are given.
        File.WriteAllLines(Pad & "/PC-DNC Plus COM port settings for HOST1", {"COM99", "1", "2", "2/8", "0", "3"})
        File.WriteAllText(Pad & "/Command list for HOST1", "")
        File.WriteAllText(Pad & "/Directory list for HOST1", "")
        ' mono-service runs the assembly in the foreground, with its lock file and working
        ' directory under Data.
        Dim Info As New ProcessStartInfo("mono-service", "--no-daemon -l:" & Data & "/lock -d:" & Data & " " & GetType(Service1).Assembly.Location) With {.UseShellExecute = False}
        ' This is the same variable the fixture sets, so the hosted service finds its settings
        ' under Data.
        Info.EnvironmentVariables("ALLUSERSPROFILE") = Data
        Dim Host As Process = Process.Start(Info)
        Try
            Assert.True(ServiceFixture.WaitFor(Function() File.Exists(Pad & "/Status of HOST1") And File.Exists(Pad & "/Server status"), 20))
            Assert.Contains("PC-DNC Plus Service started", File.ReadAllText(Pad & "/Security log"))
            ' SIGTERM makes the host run the service's normal stop, which the next asserts check
            ' through the terminated log line and the removed Server status file.
            Process.Start("kill", "-TERM " & Host.Id).WaitForExit()
            Assert.True(Host.WaitForExit(15000))
            Assert.Contains("PC-DNC Plus Service terminated", File.ReadAllText(Pad & "/Security log"))
            Assert.False(File.Exists(Pad & "/Server status"))
        Finally
            ' If an assert fails, this keeps the host process from outliving the test.
            If Not Host.HasExited Then Host.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub without_a_key_the_service_runs_in_demo_mode_with_its_ports_open()
        ' The scratch folder has no key, so the exception log names Customer.key, and StartsWith
        ' allows a status that also carries a queue suffix.
        Assert.True(ServiceFixture.WaitFor(Function() InStr(ServiceFixture.Text("Exception.log"), "Customer.key") <> 0))
        Assert.StartsWith("Idle", ServiceFixture.StatusOf("M1"))
    End Sub

    ''' <summary>
    ''' The client number comes from the token file's name and the PC name from its content, so
    ''' token N with PCN logs on as client #N.
    ''' </summary>
    Private Shared Sub LogOn(ByVal N As Integer)
        File.WriteAllText(ServiceFixture.Pad & "/Client token " & N, "Client on: PC" & N & vbCrLf)
        Assert.True(SecurityLogHas("Client from PC" & N & " has logged on to server as client #" & N))
    End Sub

    <Fact>
    Public Sub a_client_token_logs_the_client_on_and_its_deletion_logs_it_off()
        'Four clients take every place; the place a logoff frees takes a new client
        For Each N As Integer In {2, 6, 7, 8}
            LogOn(N)
        Next
        ' The confirmation file is the service's answer to a token.
        Assert.True(File.Exists(ServiceFixture.Pad & "/Client 2 confirmation"))
        ' Deleting the token is how a client logs off.
        File.Delete(ServiceFixture.Pad & "/Client token 2")
        Assert.True(SecurityLogHas("Client #2 on PC2 logged off"))
        LogOn(10)
        'All four at once: each logoff reaches the Security log
        For Each N As Integer In {6, 7, 8, 10}
            File.Delete(ServiceFixture.Pad & "/Client token " & N)
        Next
        For Each N As Integer In {6, 7, 8, 10}
            Assert.True(SecurityLogHas("Client #" & N & " on PC" & N & " logged off"), "client " & N)
        Next
    End Sub

    <Fact>
    Public Sub a_client_that_stops_renewing_is_logged_off_while_a_renewing_one_stays()
        ' The lambda recreates this file whenever the service has removed it, about every 100 ms,
        ' so client 5 keeps renewing while client 4 gets no renewal.
        Dim Renewal As String = ServiceFixture.Pad & "/Client token 5 renewal"
        File.WriteAllText(ServiceFixture.Pad & "/Client token 4", "Client on: PC4" & vbCrLf)
        Assert.True(SecurityLogHas("Client from PC4 has logged on to server as client #4"))
        File.WriteAllText(ServiceFixture.Pad & "/Client token 5", "Client on: PC5" & vbCrLf)
        Assert.True(SecurityLogHas("Client from PC5 has logged on to server as client #5"))
        Assert.True(ServiceFixture.WaitFor(Function()
                                               If Not File.Exists(Renewal) Then File.WriteAllText(Renewal, "")
                                               Return InStr(ServiceFixture.Text("Security log"), "Client #4 on PC4 logged off by server") <> 0
                                           End Function, 75))
        Assert.DoesNotContain("Client #5 on PC5 logged off", ServiceFixture.Text("Security log"))
        Assert.True(File.Exists(ServiceFixture.Pad & "/Client 5 confirmation"))
        ' When the server logs a client off, it deletes that client's token.
        Assert.False(File.Exists(ServiceFixture.Pad & "/Client token 4"))
        File.Delete(ServiceFixture.Pad & "/Client token 5")
    End Sub

    <Fact>
    Public Sub server_commands_close_and_open_a_machine_port()
        ' The log reports M2 by port number 1 as well as by name.
        ServiceFixture.ServerCommand("close M2")
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.StatusOf("M2") = "Serial port closed - Thread still running"))
        Assert.True(SecurityLogHas("'Close port  1' (M2) command from user: tester on testhost"))
        ServiceFixture.ServerCommand("open M2")
        ' Reopening brings M2 back to Idle for the other tests.
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.StatusOf("M2") = "Idle"))
    End Sub

    <Fact>
    Public Sub reboot_tells_the_logged_on_clients_and_restarts_through_the_host()
        ' Client number 3 comes from the file name and PC9 from the content, as the expected log
        ' line shows.
        File.WriteAllText(ServiceFixture.Pad & "/Client token 3", "Client on: PC9" & vbCrLf)
        Assert.True(SecurityLogHas("Client from PC9 has logged on to server as client #3"))
        ServiceFixture.ServerCommand("reboot all")
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.Text("Message for client 3").StartsWith("Your PC-DNC Plus Server is rebooting")))
        Assert.True(SecurityLogHas("'Reboot Server' command from user: tester on testhost"))
        ' The test removes its token without waiting for the restart to finish.
        File.Delete(ServiceFixture.Pad & "/Client token 3")
    End Sub

    <Fact>
    Public Sub a_queue_list_replaces_the_queue_and_service_changes_are_written_back()
        ' SetQueue returns only once the status shows /x/A.NC ready to send.
        ServiceFixture.SetQueue("M1", "/x/A.NC", "/x/B.NC")
        ServiceFixture.ServerCommand("loadfromqueue M1")
        ' The service takes the first entry and writes the rest back, so [A, B] becomes the single
        ' line "/x/B.NC" with Environment.NewLine.
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.Text("Queue list for M1") = "/x/B.NC" & Environment.NewLine))
        Assert.Equal("Idle - ready to send: /x/B.NC", ServiceFixture.StatusOf("M1"))
    End Sub

    <Fact>
    Public Sub terminal_mode_sends_client_text_and_returns_machine_text()
        ServiceFixture.ServerCommand("terminal M1")
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.StatusOf("M1") = "Terminal mode"))
        File.WriteAllText(ServiceFixture.Pad & "/Terminal TX data for M1", "HELLO")
        ' Receive returns everything up to HELLO, and EndsWith shows nothing else followed it.
        Assert.EndsWith("HELLO", F.Cnc(1).Receive("HELLO"))
        F.Cnc(1).Send("READY")
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.Text("Terminal RX data for M1") = "READY"))
        ServiceFixture.ServerCommand("exitterminal M1")
        ' Leaving terminal mode keeps M1 usable for the other tests.
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.StatusOf("M1") <> "Terminal mode"))
    End Sub

    <Fact>
    Public Sub a_client_event_is_written_to_the_security_log()
        ' Line one is the event text and line two the PC, and the log line joins them as "<event>
        ' from client on: <PC>".
        File.WriteAllText(ServiceFixture.Pad & "/Client event 9", "O1000 edited" & vbCrLf & "PC8" & vbCrLf)
        Assert.True(SecurityLogHas("O1000 edited from client on: PC8"))
    End Sub

    <Fact>
    Public Sub an_exception_in_a_machine_thread_reaches_the_exception_log()
        F.Cnc(1).Send("APPEND-Q:\NO\LOG.TXT" & vbCrLf)
        ' The pause lets M1 enter the append before the data line arrives.
        Thread.Sleep(500)
        F.Cnc(1).Send("LINE1" & vbCrLf)
        Assert.True(ServiceFixture.WaitFor(Function() InStr(ServiceFixture.Text("Exception.log"), "Function: Append_to_file") <> 0))
        ' The test expects writing LINE1 to fail and be logged under Append_to_file; APPEND-CANCEL
        ' then ends the append so M1 goes back to normal.
        F.Cnc(1).Send("APPEND-CANCEL" & vbCrLf)
    End Sub

    <Fact>
    Public Sub the_installer_registers_the_service_as_ProServer()
        'The install tool runs every installer class marked RunInstaller(True)
        Dim Marked = GetType(Service1).Assembly.GetTypes().Where(Function(T) ComponentModel.TypeDescriptor.GetAttributes(T).Contains(ComponentModel.RunInstallerAttribute.Yes))
        ' Single makes the test fail unless exactly one class is marked.
        Dim Installer As Configuration.Install.Installer = Activator.CreateInstance(Marked.Single())
        Assert.Equal({"ProServer"}, Installer.Installers.OfType(Of ServiceProcess.ServiceInstaller).Select(Function(I) I.ServiceName))
    End Sub

End Class
