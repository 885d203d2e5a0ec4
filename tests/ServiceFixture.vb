''' <summary>
''' Starts the service once, in this process, on a scratch folder with six machines. Each
''' machine's port is one end of a socat pty pair; a Cnc on the other end plays the machine.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    Public Const Root As String = "/tmp/pcdnc-test"
    Public Const Pad As String = Root & "/PC-DNC_Pro"
    Public ReadOnly Cnc(6) As Cnc
    Private ReadOnly Links As New List(Of Process)

    Public Sub New()
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
        For Each Folder As String In {"PC-DNC_Pro", "send/child", "recv", "recv4", "recv6", "aq", "logs"}
            Directory.CreateDirectory(Root & "/" & Folder)
        Next
        'GHOST has no settings files: the machines after it are read all the same
        File.WriteAllText(Pad & "/PC-DNC Plus IO device list", "M1" & vbCrLf & "M2" & vbCrLf & "M3" & vbCrLf & "M4" & vbCrLf & "GHOST" & vbCrLf & "M5" & vbCrLf & "M6" & vbCrLf)
        File.WriteAllText(Pad & "/FileNotFound.txt", "(NOT FOUND)" & vbCrLf)
        'M1: ASCII, CALL statements, skip rule, upper case, mask, searches, REV renames, monitoring
        Machine(1, {"3=2/8", "6=%CRLF", "7=%CRLF", "16=1", "21=1", "27=(SKIP)", "34=1"},
                {"0=PO", "2=GET:", "3=DIR:", "4=PUT:", "5=CYCLE START", "6=CYCLE END", "7=PROGRAM=", "15=2", "20=1", "36=1"},
                {"1=" & Root & "/recv", "2=" & Root & "/send", "4=(CONFIRM)", "7=#", "9=1", "10=1", "12=1", "16=" & Root & "/aq", "29=" & Root & "/logs"})
        'M2: EIA code, one character a millisecond, a three-second safety timeout that resets the send
        Machine(2, {"3=3/8", "5=0", "15=3", "19=1", "32=1"}, {"15=100"}, {"2=" & Root & "/send", "10=0"})
        'M3: Mazak CMT, auto-queued uploads, a receive extension, program 9999 requests a file
        Machine(3, {"3=2/8", "47=1"}, {"11=9999", "15=100", "31=1"}, {"1=" & Root & "/recv", "2=" & Root & "/send", "5=.NCP", "10=0", "21=.CMT"})
        'M4: .BAK renames, separate files by IDs
        Machine(4, {"3=2/8", "16=1", "29=1"}, {"0=PO", "4=PUT:", "15=100"}, {"1=" & Root & "/recv4", "10=3"})
        'M5: Haas monitoring
        Machine(5, {"3=2/8"}, {"15=100", "20=4"}, {"10=0"})
        'M6: a custom EOB, RS491, the Moxa handshake, renames that move older programs up one REV number
        Machine(6, {"3=2/8", "5=CRCRLF", "50=1", "72=1"}, {"4=PUT:", "15=100"}, {"1=" & Root & "/recv6", "2=" & Root & "/send", "10=2"})
        Environment.SetEnvironmentVariable("ALLUSERSPROFILE", Root)
        Service = New TestService
        Service.Start()
        For J As Integer = 1 To 6
            Cnc(J) = New Cnc(Root & "/cnc" & J)
            Assert.True(WaitFor(Function() StatusOf("M" & J) = "Idle", 30), "M" & J & " did not open its port")
        Next
    End Sub

    Public ReadOnly Service As TestService

    'Writes one machine's three settings files; each item is "line=value".
    Private Sub Machine(ByVal N As Integer, ByVal Com() As String, ByVal Commands() As String, ByVal Dirs() As String)
        Dim Name As String = "M" & N
        File.Delete("/dev/ttyS" & (50 + N)) 'a link left by an earlier run
        Links.Add(Process.Start("socat", "pty,link=/dev/ttyS" & (50 + N) & ",raw,echo=0 pty,link=" & Root & "/cnc" & N & ",raw,echo=0"))
        WriteSettings("PC-DNC Plus COM port settings for " & Name, {"0=COM" & (51 + N), "1=1", "2=2", "4=0", "5=3", "8=YES", "9=YES"}.Concat(Com).ToArray())
        WriteSettings("Command list for " & Name, {"14=YES"}.Concat(Commands).ToArray())
        WriteSettings("Directory list for " & Name, Dirs)
        WaitFor(Function() File.Exists("/dev/ttyS" & (50 + N)) And File.Exists(Root & "/cnc" & N), 5)
    End Sub

    Private Sub WriteSettings(ByVal Name As String, ByVal Items() As String)
        Dim Lines(79) As String
        For Each Item As String In Items
            Lines(CInt(Left(Item, InStr(Item, "=") - 1))) = Mid(Item, InStr(Item, "=") + 1)
        Next
        File.WriteAllLines(Pad & "/" & Name, Lines)
    End Sub

    Public Shared Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 10) As Boolean
        Dim Until As Date = Now.AddSeconds(Seconds)
        Do
            If Condition() Then Return True
            Thread.Sleep(100)
        Loop While Now < Until
        Return False
    End Function

    Public Shared Function Text(ByVal Name As String) As String
        Try
            'Shared for writing, so that reading never makes one of the service's writes fail
            Using Reader As New StreamReader(New FileStream(IIf(Left(Name, 1) = "/", Name, Pad & "/" & Name), FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
                Return Reader.ReadToEnd()
            End Using
        Catch ex As IOException
            Return ""
        End Try
    End Function

    'The thread status line of a machine's status file.
    Public Shared Function StatusOf(ByVal Name As String) As String
        Return Split(Replace(Text("Status of " & Name), vbCr, ""), vbLf)(0)
    End Function

    'A halt/reset clears the queue (status "Idle"), then reopens the port (status "Idle" again).
    Public Shared Function Restarted(ByVal Name As String) As Boolean
        Return WaitFor(Function() StatusOf(Name) = "Waiting to open serial port", 20) AndAlso WaitFor(Function() StatusOf(Name) = "Idle", 20)
    End Function

    Public Shared Sub ServerCommand(ByVal Command As String)
        File.WriteAllText(Pad & "/Server command " & Guid.NewGuid().ToString("N"), Command & vbCrLf & "tester" & vbCrLf & "testhost" & vbCrLf)
    End Sub

    'Replaces a machine's queue the way a client does, and waits until the machine shows it.
    Public Shared Sub SetQueue(ByVal Name As String, ParamArray Files() As String)
        Dim Expected As String = If(Files.Length = 0, "Idle", "Idle - ready to send: " & Files(0))
        'The service does not watch the file while it writes it itself, so a write may be missed.
        For Attempt As Integer = 1 To 3
            Try
                File.WriteAllLines(Pad & "/Queue list for " & Name, Files)
            Catch ex As IOException 'the service has the file open
            End Try
            If WaitFor(Function() StatusOf(Name) = Expected, 4) Then Exit Sub
        Next
        Assert.Equal(Expected, StatusOf(Name))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Link As Process In Links
            Link.Kill()
        Next
    End Sub

End Class

<CollectionDefinition("Service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class

Public Class TestService
    Inherits Service1
    Public Sub Start()
        OnStart(Nothing)
    End Sub
End Class

''' <summary>
''' The machine's end of a pty pair.
''' </summary>
Public Class Cnc
    Private ReadOnly Port As New CommStudio.Connections.SerialConnection

    Public Sub New(ByVal Device As String)
        Port.Options = New CommStudio.Connections.SerialOptions With {.PortName = Device, .BaudRate = 9600, .DataBits = 8}
        Port.Open()
    End Sub

    Public Sub Send(ByVal Data As String)
        Port.Write(Data)
    End Sub

    'Everything the service sends until Expected has arrived or the time is up.
    Public Function Receive(ByVal Expected As String, Optional ByVal Seconds As Integer = 10) As String
        Dim Got As String = ""
        ServiceFixture.WaitFor(Function()
                                   Got &= Port.Read(Port.Available)
                                   Return InStr(Got, Expected) <> 0
                               End Function, Seconds)
        Return Got
    End Function

    Public Sub Drain()
        Thread.Sleep(300)
        Port.Read(Port.Available)
    End Sub
End Class
