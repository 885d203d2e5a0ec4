'Stand-in for the CommStudio serial library, which no package registry serves. It holds only the
'members that PC-DNC Pro calls, and does the real I/O on the machine's serial device through the
'C library (open, read, write, ioctl), because Mono's SerialPort cannot open a pseudo-terminal.
'"COMn" opens the device Linux names for it, /dev/ttyS(n-1). Line settings (baud, parity, data
'and stop bits, flow control) are handed to the device with stty. Modem lines cannot be read from
'such a device: Cts and Dsr always read as on, and EnableRts/EnableDtr are not applied.

Namespace Connections

    Public Enum Parity
        None
        Odd
        Even
    End Enum

    Public Enum CommStopBits
        One
        Two
    End Enum

    'A structure, so that assigning one options set to another copies it.
    Public Structure SerialOptions
        Public PortName As String
        Public BaudRate As Integer
        Public Parity As Parity
        Public DataBits As Integer
        Public StopBits As CommStopBits
        Public EnableRts As Boolean
        Public EnableDtr As Boolean
        Public FlowControlCtsRts As Boolean
        Public FlowControlDsrDtr As Boolean
        Public FlowControlRs485 As Boolean
        Public FlowControlXonXoff As Boolean
    End Structure

    Public Class SerialConnection
        Private Const O_RDWR As Integer = 2, O_NOCTTY As Integer = &H100, O_NONBLOCK As Integer = &H800
        Private Const FIONREAD As Integer = &H541B, TIOCOUTQ As Integer = &H5411, TCFLSH As Integer = &H540B
        Private fd As Integer = -1
        Private Device As String = ""
        Public Options As SerialOptions
        Public Xon As Boolean = True

        <DllImport("libc", SetLastError:=True)> Private Shared Function open(ByVal path As String, ByVal flags As Integer) As Integer
        End Function
        <DllImport("libc")> Private Shared Function close(ByVal fd As Integer) As Integer
        End Function
        <DllImport("libc")> Private Shared Function read(ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
        End Function
        <DllImport("libc")> Private Shared Function write(ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
        End Function
        <DllImport("libc")> Private Shared Function ioctl(ByVal fd As Integer, ByVal request As Integer, ByRef arg As Integer) As Integer
        End Function
        <DllImport("libc", EntryPoint:="ioctl")> Private Shared Function ioctl_value(ByVal fd As Integer, ByVal request As Integer, ByVal arg As Integer) As Integer
        End Function

        Public Sub Open()
            Device = Options.PortName
            If UCase(Left(Device, 3)) = "COM" Then Device = "/dev/ttyS" & (Val(Mid(Device, 4)) - 1)
            fd = open(Device, O_RDWR Or O_NOCTTY Or O_NONBLOCK)
            If fd < 0 Then Throw New System.IO.IOException("Could not open " & Device & " (error " & Marshal.GetLastWin32Error() & ")")
            SetOptions(Options)
        End Sub

        Public Sub Close()
            If fd >= 0 Then close(fd)
            fd = -1
        End Sub

        Public ReadOnly Property IsOpen() As Boolean
            Get
                Return fd >= 0
            End Get
        End Property

        'Hands the line settings to the device; a setting the device refuses is left as it was.
        Public Sub SetOptions(ByVal NewOptions As SerialOptions)
            Dim Args As String
            Options = NewOptions
            If fd < 0 Then Exit Sub
            Args = "-F " & Device & " " & Options.BaudRate & " cs" & Options.DataBits & " raw -echo clocal"
            Args &= IIf(Options.Parity = Parity.None, " -parenb", " parenb") & IIf(Options.Parity = Parity.Odd, " parodd", " -parodd")
            Args &= IIf(Options.StopBits = CommStopBits.Two, " cstopb", " -cstopb")
            Args &= IIf(Options.FlowControlCtsRts, " crtscts", " -crtscts") & IIf(Options.FlowControlXonXoff, " ixon", " -ixon")
            Try
                Dim Stty As Process = Process.Start(New ProcessStartInfo("stty", Args) With {.UseShellExecute = False, .RedirectStandardError = True})
                Stty.StandardError.ReadToEnd()
                Stty.WaitForExit()
            Catch ex As System.ComponentModel.Win32Exception
            End Try
        End Sub

        Public ReadOnly Property Available() As Integer
            Get
                Dim n As Integer = 0
                If ioctl(fd, FIONREAD, n) < 0 Then Throw New System.IO.IOException(Device & " is not open")
                Return n
            End Get
        End Property

        'Bytes written but not yet sent by the device.
        Public ReadOnly Property Unwritten() As Integer
            Get
                Dim n As Integer = 0
                If ioctl(fd, TIOCOUTQ, n) < 0 Then Return 0
                Return n
            End Get
        End Property

        'One byte, or -1 when none is waiting.
        Public Function Read() As Integer
            Dim b(0) As Byte
            If read(fd, b, New IntPtr(1)).ToInt32() <> 1 Then Return -1
            Return b(0)
        End Function

        'Up to count waiting bytes as text, one character per byte.
        Public Function Read(ByVal count As Integer) As String
            Dim b(Math.Max(count, 1) - 1) As Byte, n As Integer, Text As String = ""
            If count <= 0 Then Return ""
            n = read(fd, b, New IntPtr(count)).ToInt32()
            For i As Integer = 0 To n - 1
                Text &= Chr(b(i))
            Next
            Return Text
        End Function

        'Each character goes out as the byte that Chr gave it.
        Public Sub Write(ByVal Text As String)
            Dim b(Len(Text) - 1) As Byte, Done As Integer = 0, n As Integer
            For i As Integer = 1 To Len(Text)
                b(i - 1) = CByte(Asc(Mid(Text, i, 1)) And &HFF)
            Next
            Do While Done < b.Length
                Dim Rest(b.Length - Done - 1) As Byte
                Array.Copy(b, Done, Rest, 0, Rest.Length)
                n = write(fd, Rest, New IntPtr(Rest.Length)).ToInt32()
                If n < 0 And fd < 0 Then Throw New System.IO.IOException("The port is closed.")
                If n > 0 Then Done += n Else Threading.Thread.Sleep(10)
            Loop
        End Sub

        Public ReadOnly Property Cts() As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Dsr() As Boolean
            Get
                Return True
            End Get
        End Property

        'Discards output that has not been sent yet.
        Public Sub Flush()
            If fd >= 0 Then ioctl_value(fd, TCFLSH, 1)
        End Sub

    End Class

End Namespace
