''' <summary>
''' Checks how the service stores programs uploaded from a machine. A file is named after a PUT
''' command, a program ID or a counter. Revision and backup rules apply to names already in use, and
''' manual receives are started through server commands. Upload waits until the machine is not
''' receiving, sends the command line, and waits for the status to show a receive in progress. Only
''' then does it send the program lines, so they follow the switch to receiving. Saved polls until a
''' file's whole text equals the expected text.
''' </summary>
<Collection("Service")>
Public Class ReceiveTests
    Private ReadOnly F As ServiceFixture
    Private Const Recv As String = ServiceFixture.Root & "/recv/"

    Public Sub New(ByVal Fixture As ServiceFixture)
        F = Fixture
    End Sub

    'A command line, then, once the service receives, the program lines.
    Private Sub Upload(ByVal N As Integer, ByVal Command As String, ParamArray Lines() As String)
        Dim Receiving As Func(Of Boolean) = Function() ServiceFixture.StatusOf("M" & N).StartsWith("Receiving file: ")
        Assert.True(ServiceFixture.WaitFor(Function() Not Receiving()))
        F.Cnc(N).Send(Command & vbCrLf)
        Assert.True(ServiceFixture.WaitFor(Receiving))
        Thread.Sleep(300)
        F.Cnc(N).Send(String.Join(vbCrLf, Lines) & vbCrLf)
    End Sub

    Private Shared Function Saved(ByVal Name As String, ByVal Text As String) As Boolean
        Return ServiceFixture.WaitFor(Function() ServiceFixture.Text(Name) = Text)
    End Function

    <Fact>
    Public Sub the_receive_command_stores_the_program_and_queues_a_confirmation()
        ServiceFixture.SetQueue("M1")
        Upload(1, "PUT:P3000.NC", "G01 X1", "M30")
        ' The lines arrive with CR LF, but the saved file is compared with the platform line
        ' ending.
        Assert.True(Saved(Recv & "P3000.NC", "G01 X1" & Environment.NewLine & "M30" & Environment.NewLine))
        ' A PUT upload also queues a confirmation, which the status of M1's emptied queue reports
        ' for thread 0.
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.StatusOf("M1").EndsWith("Received file confirmation for thread  0")))
    End Sub

    <Fact>
    Public Sub a_second_program_of_the_same_name_gets_a_REV_number()
        Upload(1, "PUT-P4000.NC", "G01 X1")
        Assert.True(Saved(Recv & "P4000.NC", "G01 X1" & Environment.NewLine))
        ' The second upload under the same name is saved as P4000 (REV. 1).NC.
        Upload(1, "PUT-P4000.NC", "G01 X2")
        Assert.True(Saved(Recv & "P4000 (REV. 1).NC", "G01 X2" & Environment.NewLine))
    End Sub

    <Fact>
    Public Sub a_program_ID_stores_the_program_under_its_number_with_the_ID_line()
        ' With no PUT command, the PO line is taken as a program ID. The program is saved as
        ' O7000, the text after the P, and keeps the ID line.
        Upload(1, "PO7000", "G01 X7")
        Assert.True(Saved(Recv & "O7000", "PO7000" & Environment.NewLine & "G01 X7" & Environment.NewLine))
    End Sub

    <Fact>
    Public Sub a_machine_with_no_ID_and_no_receive_command_stores_numbered_files()
        ' On machine 3, lines with no ID and no command are saved under the next five-digit number
        ' with an NCP extension: 00001, then 00002.
        Upload(3, "G00 X3", "M30")
        Assert.True(Saved(Recv & "00001.NCP", "G00 X3" & Environment.NewLine & "M30" & Environment.NewLine))
        Upload(3, "G00 X4")
        Assert.True(Saved(Recv & "00002.NCP", "G00 X4" & Environment.NewLine))
    End Sub

    <Fact>
    Public Sub the_old_program_is_kept_as_BAK_and_IDs_separate_the_received_programs()
        Dim Folder As String = ServiceFixture.Root & "/recv4/"
        Upload(4, "PUT:BOTH.NC", "PO1A", "G1")
        ' Machine 4 saves the whole upload under the PUT name and also saves each program under
        ' its ID, here 1A.
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.Text(Folder & "BOTH.NC").Contains("G1") And File.Exists(Folder & "1A")))
        Upload(4, "PUT:BOTH.NC", "PO1A", "G1", "PO2B", "G2")
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.Text(Folder & "2B").Contains("G2")))
        ' The repeat upload moves the old BOTH.NC to BOTH.BAK. The ID file is checked for the CR
        ' LF line ends the machine sent.
        Assert.Equal("PO1A" & Environment.NewLine & "G1" & Environment.NewLine, ServiceFixture.Text(Folder & "BOTH.BAK"))
        Assert.Contains("PO1A" & vbCrLf & "G1", ServiceFixture.Text(Folder & "1A"))
        'A name with two dots keeps both parts in its backup
        Upload(4, "PUT:A.B.NC", "PO3C", "G3")
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.Text(Folder & "A.B.NC").Contains("G3")))
        ' Only the last extension is replaced, so A.B.NC is backed up as A.B.BAK.
        Upload(4, "PUT:A.B.NC", "PO3C", "G4")
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.Text(Folder & "A.B.BAK").Contains("G3")))
    End Sub

    <Fact>
    Public Sub auto_rename_moves_each_older_program_up_one_REV_number()
        Dim Folder As String = ServiceFixture.Root & "/recv6/"
        ' On machine 6, a repeat name moves the old program to REV. 1. The REV tag goes before the
        ' last extension, or at the end of a name with no extension.
        For Each Name As String In {"Q.V2.NC", "NOEXT"}
            Upload(6, "PUT:" & Name, "G1")
            Assert.True(Saved(Folder & Name, "G1" & Environment.NewLine))
            Upload(6, "PUT:" & Name, "G2")
            Assert.True(Saved(Folder & Name, "G2" & Environment.NewLine))
        Next
        Assert.Equal("G1" & Environment.NewLine, ServiceFixture.Text(Folder & "Q.V2 (REV. 1).NC"))
        Assert.Equal("G1" & Environment.NewLine, ServiceFixture.Text(Folder & "NOEXT (REV. 1)"))
        'The highest revision replaces the one above it
        File.WriteAllText(Folder & "R.NC", "OLD")
        File.WriteAllText(Folder & "R (REV. 128).NC", "128")
        File.WriteAllText(Folder & "R (REV. 129).NC", "129")
        Upload(6, "PUT:R.NC", "NEW")
        Assert.True(Saved(Folder & "R.NC", "NEW" & Environment.NewLine))
        Assert.Equal("OLD", ServiceFixture.Text(Folder & "R (REV. 1).NC"))
        Assert.Equal("128", ServiceFixture.Text(Folder & "R (REV. 129).NC"))
    End Sub

    <Fact>
    Public Sub manual_receives_end_on_silence_on_percent_and_on_reset()
        ' This receive ends once the line goes quiet. The pauses let it start before any data is
        ' sent and let the silence end it.
        ServiceFixture.ServerCommand("receiveuntiltimeout M1|" & Recv & "MAN1.NC")
        Thread.Sleep(1500)
        F.Cnc(1).Send("G1" & vbCrLf & vbCrLf & "G2" & vbCrLf)
        ' A manual receive keeps the lines exactly as sent, including CR LF and the empty line.
        Assert.True(Saved(Recv & "MAN1.NC", "G1" & vbCrLf & vbCrLf & "G2" & vbCrLf))
        Thread.Sleep(1500)
        ServiceFixture.ServerCommand("receiveuntilpercent M1|" & Recv & "MAN2.NC")
        Thread.Sleep(1500)
        F.Cnc(1).Send("%" & vbCrLf & "G3" & vbCrLf & "%")
        ' An until-percent receive keeps both percent signs and ends on the second one, with no
        ' line break after it.
        Assert.True(Saved(Recv & "MAN2.NC", "%" & vbCrLf & "G3" & vbCrLf & "%"))
        Thread.Sleep(1500)
        ServiceFixture.ServerCommand("receiveuntilreset M1|" & Recv & "MAN3.NC")
        Thread.Sleep(1500)
        F.Cnc(1).Send("G4" & vbCrLf)
        Thread.Sleep(2000)
        ' Two seconds after the data, an until-reset receive has still not written its file. Only
        ' the reset command saves it.
        Assert.False(File.Exists(Recv & "MAN3.NC"))
        ServiceFixture.ServerCommand("reset M1")
        Assert.True(Saved(Recv & "MAN3.NC", "G4" & vbCrLf))
        'After a reset, "/R" applies the receive rules to a file in a folder whose name starts with R
        Dim Rules As String = ServiceFixture.Root & "/Rules/MAN4.NC"
        Directory.CreateDirectory(ServiceFixture.Root & "/Rules")
        Thread.Sleep(1500)
        ' With /R, the HEADER line and the closing percent are expected to be left out of the
        ' saved file.
        ServiceFixture.ServerCommand("receiveuntilpercent M1|" & Rules & "/R")
        Thread.Sleep(1500)
        F.Cnc(1).Send("HEADER" & vbCrLf & "G1 X1" & vbCrLf & "G2 X2" & vbCrLf & "%")
        Assert.True(Saved(Rules, "G1 X1" & vbCrLf & "G2 X2" & vbCrLf))
    End Sub

    <Fact>
    Public Sub CONFIRM_queues_the_confirmation_of_the_last_received_program()
        Upload(1, "PUT:P5000.NC", "G01 X5")
        Assert.True(Saved(Recv & "P5000.NC", "G01 X5" & Environment.NewLine))
        ServiceFixture.SetQueue("M1")
        F.Cnc(1).Send("CONFIRM-" & vbCrLf)
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.StatusOf("M1").EndsWith("Received file confirmation for thread  0")))
        F.Cnc(1).Drain()
        F.Cnc(1).Send(Chr(17))
        ' After DC1, the confirmation is expected to name the upper-cased path, with backslashes
        ' turned into slashes, and the last line received.
        Assert.Contains("(PROGRAM: " & UCase(Recv) & "P5000.NC RECEIVED)", Replace(F.Cnc(1).Receive("(LAST LINE RECEIVED: G01 X5)"), "\", "/"))
    End Sub

End Class
