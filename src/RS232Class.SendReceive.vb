' Serial file transfer for each port-handling thread. Send_file reads a text file line by line,
' expands CALL references, applies the configured skip and trim filters and passes each line to
' Serial_send. Serial_send either writes the whole string at once or hands it to Serial_send2,
' which sends one character at a time under XON/XOFF and optional CTS control. Receive_file and
' Receive_file2 collect incoming bytes until a quiet period runs out, then write them to disk. All
' four share per-thread arrays indexed by the thread number; the HaltResetThread and ResetFile
' flags in Thread_command are polled throughout and stop any transfer in progress.
Imports System.Runtime.InteropServices
Imports System.IO
Imports CommStudio.Connections.SerialConnection
Imports CommStudio.Connections
Imports Microsoft.Win32
Imports System.Threading

Partial Public Class RS232Class

    ''' <summary>
    ''' Sends one file on the given thread. A watchdog deadline is pushed forward in TimerKickMe
    ''' before each line. The port runs under the handshake option string for the whole send, and
    ''' the normal options are put back near the end.
    ''' </summary>
    Private Sub Send_file(ByVal CurrentThread As UInteger, ByVal Fname As String)
        Dim s As String = ""
        Dim l As Long
        Dim value As UInteger
        Dim slen As UInteger
        Dim ProgressStep As UInteger
        Dim Blocked_on_CTS As Boolean
        Dim Blocked_on_DSR As Boolean
        Dim SkipThisLine As Boolean = False
        Dim Templn As Long = 0
        Dim LastProgress As Long = 0
        Dim Percent As String = ""
        Dim LastPercent As String = ""
        Dim SendingAllowed As Boolean = True
        Dim FileReadBreak As Boolean = False
        Dim KickInterval As UInteger = 0
        Dim CallLine As String
        Dim CallLine2 As String

        FileName(CurrentThread) = Fname
        'set the watchdog timer kick interval to a non-zero value
        KickInterval = SerialConfigs_Internal(CurrentThread).SafetyTimoutSeconds
        ' A zero safety timeout would make every watchdog deadline equal to the current count, so
        ' seven counts are used instead.
        If KickInterval = 0 Then
            KickInterval = 7
        End If

        MyThreadStatus(CurrentThread) = Status_Captions_internal(3) & Fname
        Write_status_files(CurrentThread, MyThreadStatus(CurrentThread))

        ' CTS and DSR are sampled before sending. The Moxa wait below ends when a line that was
        ' high here goes low, at once when neither was high, or on a halt/reset.
        Blocked_on_CTS = SerialComm(CurrentThread).Cts
        Blocked_on_DSR = SerialComm(CurrentThread).Dsr
        ' The handshake option string stays in force until SetOptions is called with
        ' SerialConfigString after the send.
        SerialComm(CurrentThread).SetOptions(SerialConfigStringHS(CurrentThread))

        If SerialConfigs_Internal(CurrentThread).MemoryProtectKeyControl Then
            ' The unlock options go out before the leader, and the 200 ms pause gives them time to
            ' take effect first.
            SerialComm(CurrentThread).SetOptions(serialConfigStringUnlock(CurrentThread))
            Thread.Sleep(200)
        End If

        ' When SkipDataUpto is set, sending starts disabled.
        If SerialConfigs_Internal(CurrentThread).SkipDataUpto <> "" Then
            ' SendingAllowed is turned back on below only after a line containing the SkipDataUpto
            ' marker has been processed, so the marker line itself is never sent.
            SendingAllowed = False
        End If
        Try
            l = FileLen(Fname)
            ' Progress is reported about every 1/40 of the file, with a floor of 1000 characters.
            ' For example, a 20000-byte file gives 500, which is raised to 1000; a 400000-byte
            ' file gives 10000.
            ProgressStep = CUInt(l / 40)
            ' if the number is too small, there would be too much IO done to update the progress - Modified V2.2.9 July 9, 2008
            If ProgressStep < 1000 Then
                ProgressStep = 1000
            End If
            ' Column 0 holds the total length and column 1 the running count, so other code can
            ' read how far the send has got.
            FileSendStatus(CurrentThread, 0) = l
            TempReader(CurrentThread) = My.Computer.FileSystem.OpenTextFileReader(Fname)
            ' Both flags are cleared before the loop tests them, so a stale request cannot end
            ' this send before the first line.
            Thread_command(CurrentThread).ResetFile = False
            Thread_command(CurrentThread).HaltResetThread = False
            Serial_send(CurrentThread, Parse_string(CurrentThread, SerialConfigs_Internal(CurrentThread).Leader))
            ' The loop stops at end of file, on a halt, or when FileReadBreak is set because a
            ' reset was seen after a send.
            Do While (Not TempReader(CurrentThread).EndOfStream) And (Not Thread_command(CurrentThread).HaltResetThread) And (Not FileReadBreak)

                s = TempReader(CurrentThread).ReadLine

                If SerialConfigs_Internal(CurrentThread).Use_CALL_statements Then
                    'Inside a line containing CALL statement ?
                    value = InStr(s, "CALL ")
                    If value <> 0 Then
                        ' The text after "CALL " is resolved against the calling file's path. For
                        ' example, "CALL SUB1" passes "SUB1".
                        CallLine = Get_CALLed_Filename(Fname, Mid(s, value + 5, Len(s)))

                        ' CALL files can themselves call other files
                        If My.Computer.FileSystem.FileExists(CallLine) Then
                            TempReader2(CurrentThread) = My.Computer.FileSystem.OpenTextFileReader(CallLine)
                            Do While (Not TempReader2(CurrentThread).EndOfStream) And (Not Thread_command(CurrentThread).HaltResetThread) And (Not FileReadBreak)
                                s = TempReader2(CurrentThread).ReadLine
                                ' Called-file lines skip the filters below, so the end-of-block
                                ' string is added here and the line is sent directly.
                                s = s & Parse_string(CurrentThread, SerialConfigs_Internal(CurrentThread).EOBstring)
                                TimerKickMe(CurrentThread) = TimerCount + KickInterval ' Thread safe - Modified V2.3.3 Aug 19, 2011

                                value = InStr(s, "CALL ")
                                If value <> 0 Then
                                    CallLine2 = Get_CALLed_Filename(CallLine, Mid(s, value + 5, Len(s)))
                                    If My.Computer.FileSystem.FileExists(CallLine2) Then
                                        TempReader3(CurrentThread) = My.Computer.FileSystem.OpenTextFileReader(CallLine2)
                                        Do While (Not TempReader3(CurrentThread).EndOfStream) And (Not Thread_command(CurrentThread).HaltResetThread) And (Not FileReadBreak)
                                            s = TempReader3(CurrentThread).ReadLine
                                            s = s & Parse_string(CurrentThread, SerialConfigs_Internal(CurrentThread).EOBstring)
                                            TimerKickMe(CurrentThread) = TimerCount + KickInterval ' Thread safe - Modified V2.3.3 Aug 19, 2011

                                            ' A line is sent unless it contains M30 or M02 while
                                            ' the skip option is on, so a called file's program
                                            ' end does not end the main program.
                                            If (InStr(s, "M30") = 0 And InStr(s, "M02") = 0) Or (Not SerialConfigs_Internal(CurrentThread).Skip_M02_M30_in_CALL_statements) Then
                                                Serial_send(CurrentThread, s)
                                                s = ""
                                            Else
                                                s = ""
                                            End If
                                        Loop
                                        TempReader3(CurrentThread).Close()
                                    End If
                                End If
                                ' After a nested file has been expanded, s was emptied by the
                                ' inner loop and an empty string is sent; otherwise the level-two
                                ' line, EOB included, goes out.
                                If (InStr(s, "M30") = 0 And InStr(s, "M02") = 0) Or (Not SerialConfigs_Internal(CurrentThread).Skip_M02_M30_in_CALL_statements) Then
                                    Serial_send(CurrentThread, s)
                                    s = ""
                                Else
                                    s = ""
                                End If
                            Loop
                            TempReader2(CurrentThread).Close()
                        Else
                            ' A missing called file is replaced by an M30 line carrying a message.
                            ' This line then goes through the normal filters and is sent.
                            s = "M30 (FILE IN CALL COMMAND NOT FOUND)"
                        End If
                    End If
                End If

                ' ReadLine strips the line ending, so 2 is added for it. For example, a
                ' 10-character line adds 12. After a CALL expansion s is usually empty, so only
                ' the 2 is counted.
                Templn = Templn + Len(s) + 2
                FileSendStatus(CurrentThread, 1) = Templn

                'Does this line contain a line to skip ?
                value = Len(SerialConfigs_Internal(CurrentThread).SkipLinesThatContain)
                If value <> 0 Then
                    ' Matches the text anywhere in the line; the line is still counted for
                    ' progress and still checked for the section markers below.
                    If InStr(s, SerialConfigs_Internal(CurrentThread).SkipLinesThatContain) Then
                        SkipThisLine = True
                    End If
                End If

                'Does this line start with a string that indicate that it needs to be skipped ?
                value = Len(SerialConfigs_Internal(CurrentThread).SkipLinesThatStartWith)
                If value <> 0 Then
                    ' Length must be strictly greater. For example, with prefix "(" a line that is
                    ' just "(" is not skipped.
                    If Len(s) > value Then
                        If Left(s, value) = SerialConfigs_Internal(CurrentThread).SkipLinesThatStartWith Then
                            SkipThisLine = True
                        End If
                    End If
                End If

                'Does this line contain characters to skip from this point on ?
                value = Len(SerialConfigs_Internal(CurrentThread).SkipCharactersAfter)
                If value <> 0 Then
                    ' Cuts the line before the first occurrence. For example, ";" turns "G01
                    ' X1;note" into "G01 X1". This runs after both skip checks, so they saw the
                    ' full line.
                    slen = InStr(s, SerialConfigs_Internal(CurrentThread).SkipCharactersAfter)
                    If slen <> 0 Then
                        s = Left(s, slen - 1)
                    End If
                End If

                'Are we allowed to send blank lines ?
                If SerialConfigs_Internal(CurrentThread).SendBlankLines = True Or Len(s) > 0 Then
                    'Are we in a section where we are allowed to send lines ?
                    If SendingAllowed = True Then
                        If Not SkipThisLine Then
                            s = s & Parse_string(CurrentThread, SerialConfigs_Internal(CurrentThread).EOBstring)
                            TimerKickMe(CurrentThread) = (TimerCount + KickInterval) ' Thread safe - Modified V2.3.3 Aug 19, 2011

                            Serial_send(CurrentThread, s)

                            ' Serial_send2 can set ResetFile on an XOFF timeout, and that ends the
                            ' read loop after this line.
                            If Thread_command(CurrentThread).ResetFile Then
                                FileReadBreak = True
                            End If
                            If Templn > (LastProgress + ProgressStep) Then
                                ' For example, with l = 100000 and a step of 2500, Templn = 2600
                                ' gives "3". The status files are rewritten only when the rounded
                                ' figure changes.
                                Percent = FormatNumber(Templn / l * 100, 0)

                                If Percent <> LastPercent Then
                                    MyMachineStatus(CurrentThread) = Percent & "%" & Status_Captions_internal(19)
                                    Write_status_files(CurrentThread, MyThreadStatus(CurrentThread))
                                End If
                                LastProgress = Templn
                            End If
                        End If
                    End If
                End If
                ' The skip decision covers one line only.
                SkipThisLine = False
                ' The marker is searched for in the line after truncation, so a marker inside the
                ' trimmed part is not found. Lines start going out with the line after the marker.
                If SerialConfigs_Internal(CurrentThread).SkipDataUpto <> "" Then
                    If (Not SendingAllowed) Then
                        value = InStr(s, SerialConfigs_Internal(CurrentThread).SkipDataUpto)
                        If value <> 0 Then
                            SendingAllowed = True
                        End If
                    End If
                End If
                If SerialConfigs_Internal(CurrentThread).SkipLinesAfter <> "" Then
                    ' The line holding this marker has already been sent; only the lines after it
                    ' are held back, until a SkipDataUpto marker turns sending on again.
                    value = InStr(s, SerialConfigs_Internal(CurrentThread).SkipLinesAfter)
                    If value <> 0 Then
                        SendingAllowed = False
                    End If
                End If
            Loop
            TempReader(CurrentThread).Close()
            TimerKickMe(CurrentThread) = (TimerCount + KickInterval)
            ' The trailer goes out even after a halt or reset has ended the loop.
            Serial_send(CurrentThread, Parse_string(CurrentThread, SerialConfigs_Internal(CurrentThread).Trailer))

            ' wait until all data is transferred, unless the thread has been asked to stop
            If (Not Thread_command(CurrentThread).HaltResetThread) And (Not FileReadBreak) And (Not Thread_command(CurrentThread).ResetFile) Then
                ' On normal completion this waits, polling every 200 ms, until the port reports no
                ' unwritten bytes. After a halt or reset it calls Flush instead.
                Do While SerialComm(CurrentThread).Unwritten <> 0
                    Thread.Sleep(200)
                Loop
            Else
                SerialComm(CurrentThread).Flush()
            End If

            If SerialConfigs_Internal(CurrentThread).MoxaHandshakeMethod And (Not Thread_command(CurrentThread).HaltResetThread) Then
                Thread.Sleep(1000)
                MyThreadStatus(CurrentThread) = Status_Captions_internal(6)
                Write_status_files(CurrentThread, MyThreadStatus(CurrentThread))
                ' Ends when a line that was high before sending has gone low, at once when neither
                ' was high, or on a halt. It polls every 500 ms.
                Do Until (Blocked_on_CTS = True And SerialComm(CurrentThread).Cts = False) Or (Blocked_on_DSR = True And SerialComm(CurrentThread).Dsr = False) Or Not (Blocked_on_CTS Or Blocked_on_DSR) Or Thread_command(CurrentThread).HaltResetThread
                    Thread.Sleep(500)
                Loop
            End If

            update_activity(CurrentThread, 1) ' file sent successfully
            If SerialConfigs_Internal(CurrentThread).TimeDelayAfterFileSend > 0 Then
                MyThreadStatus(CurrentThread) = Status_Captions_internal(25)
                Write_status_files(CurrentThread, MyThreadStatus(CurrentThread))

                ' The setting is in seconds; Sleep takes milliseconds.
                Thread.Sleep(SerialConfigs_Internal(CurrentThread).TimeDelayAfterFileSend * 1000)
            End If
            ' restore comm configuration after a file send - Modified V2.3.3 Aug 19, 2011
            SerialComm(CurrentThread).SetOptions(SerialConfigString(CurrentThread))


            If RemoteCmds_Internal(CurrentThread).LoadFromQueueAfterOneCycle Then
                Advance_queue(CurrentThread)
            End If
            Thread.Sleep(1000)
            'new queue check - Modified V2.3.3 Aug 19, 2011
            MyThreadStatus(CurrentThread) = Status_Captions_internal(4)
            ' The status shows the next queued file if there is one, otherwise the idle caption.
            If Queue(CurrentThread, 0) <> "" Then
                MyThreadStatus(CurrentThread) = Status_Captions_internal(5) & Queue(CurrentThread, 0)
            End If
            MyMachineStatus(CurrentThread) = ""
            Write_status_files(CurrentThread, MyThreadStatus(CurrentThread))
        Catch ex As Exception
            ' Only readers that exist are closed. The event reports the error, and the exception
            ' is not rethrown to the caller.
            If TempReader(CurrentThread) IsNot Nothing Then TempReader(CurrentThread).Close()
            If TempReader2(CurrentThread) IsNot Nothing Then TempReader2(CurrentThread).Close()
            If TempReader3(CurrentThread) IsNot Nothing Then TempReader3(CurrentThread).Close()
            RaiseEvent ExceptionThrown(CurrentThread, "Send_file", ex)
        End Try

    End Sub

    ''' <summary>
    ''' With driver handshaking the whole string is converted and written in one Write, leaving flow
    ''' control to the port driver; otherwise Serial_send2 paces it. Both paths convert to
    ''' uppercase, then mask, then EIA-encode, in that order.
    ''' </summary>
    Private Sub Serial_send(ByVal currentthread As UInt16, ByVal em As String)
        If Not SerialConfigs_Internal(currentthread).DeviceDriverHandshaking Then
            Serial_send2(currentthread, em)
        Else
            Try
                If SerialConfigs_Internal(currentthread).ForceUpperCase Then
                    em = UCase(em) ' forcing uppercase letter
                End If
                em = Mask_On_TX(currentthread, em)

                If SerialConfigs_Internal(currentthread).SendCode = CodeTypeOptions.EIA Then
                    em = Code_convert_EIA_TX(currentthread, em)
                End If
                SerialComm(currentthread).Write(em)
            Catch ex As Exception
                RaiseEvent ExceptionThrown(currentthread, "Serial_send", ex)
                ' The timeout is recognised by its message text only, and then the thread is
                ' halted and reset.
                If ex.Message = "The write timed out." Then
                    Auto_Halt_Reset(currentthread)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends a string one character at a time, keeping at most one character waiting in the port,
    ''' and honours XON/XOFF and CTS before each character.
    ''' </summary>
    Private Sub Serial_send2(ByVal currentthread As UInt16, ByVal em As String)
        Dim InBuffer As UInteger = 0
        Dim CharToSend As String = ""
        Dim t As UInteger = 0
        Dim t2 As UInteger = 0
        Dim b As Byte
        Dim RcvdXoff As Boolean = False
        Dim XoffWait As UInteger = 0
        Try
            If SerialConfigs_Internal(currentthread).ForceUpperCase Then
                em = UCase(em) ' forcing uppercase letter
            End If
            em = Mask_On_TX(currentthread, em)

            If SerialConfigs_Internal(currentthread).SendCode = CodeTypeOptions.EIA Then
                em = Code_convert_EIA_TX(currentthread, em)
            End If
            For t = 1 To Len(em) ' iterate for every character
                CharToSend = Mid(em, t, 1)

                ' Busy-waits with no sleep until at most one byte is still unwritten.
                Do
                Loop While SerialComm(currentthread).Unwritten > 1 ' allow some room for one more character

                Do
                    ' A halt or reset drops the rest of the string at once.
                    If Thread_command(currentthread).HaltResetThread Or Thread_command(currentthread).ResetFile Then
                        Exit Sub
                    End If
                    InBuffer = SerialComm(currentthread).Available

                    If InBuffer <> 0 Then
                        ' check received characters for XON / XOFF
                        For t2 = 1 To InBuffer
                            ' Every byte waiting in the port is read and thrown away, except that
                            ' it is checked for flow-control codes. The parity bit is cleared
                            ' first. DC1 (&H11) resumes and DC3 (&H13) pauses, and the last one in
                            ' a batch wins.
                            b = SerialComm(currentthread).Read()
                            b = b And &H7F
                            If b = &H11 Then
                                RcvdXoff = False
                            End If

                            If b = &H13 Then
                                RcvdXoff = True
                            End If
                        Next
                    End If
                    If SerialConfigs_Internal(currentthread).HandShake = HandshakeTypeOptions.RtsCts Then
                        If Not SerialComm(currentthread).Cts Then
                            ' While CTS is low, this loops again with no sleep and no XoffWait
                            ' count, so only a halt or reset ends that wait.
                            Continue Do
                        End If
                    End If
                    If Not RcvdXoff Then
                        Exit Do
                    End If
                    Thread.Sleep(100)
                    XoffWait += 1
                    ' XoffWait counts 100 ms polls. For example, a 7-second safety timeout allows
                    ' 70 polls. Past that, and only with ResetOnSafetyTimout on, the file is reset
                    ' and activity 3 is logged.
                    If (XoffWait > (SerialConfigs_Internal(currentthread).SafetyTimoutSeconds * 10)) And SerialConfigs_Internal(currentthread).ResetOnSafetyTimout Then
                        Thread_command(currentthread).ResetFile = True
                        update_activity(currentthread, 3)
                        Exit Sub
                    End If
                Loop
                XoffWait = 0
                SerialComm(currentthread).Write(CharToSend)
                ' The character delay follows each character; the block delay below follows each
                ' call, which Send_file makes once per line.
                Thread.Sleep(SerialConfigs_Internal(currentthread).TimeDelayBetweenCharactersMS)
            Next
            Thread.Sleep(SerialConfigs_Internal(currentthread).TimeDelayBetweenBlocksMS)
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Serial_send2", ex)
            If ex.Message = "The write timed out." Then
                Auto_Halt_Reset(currentthread)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Receives into Fname line by line. A line is written each time the end-of-block code arrives,
    ''' until no data has come for the configured timeout.
    ''' </summary>
    Private Sub Receive_file(ByVal Currentthread As UInt16, ByVal Fname As String)
        Dim InBuffer As Integer
        Dim ReceivedStr As String = ""
        Dim CharTempstr As String = ""
        Dim t As UInteger
        Dim t2 As UInteger = 0
        Dim Rcvdchr As Integer = 0
        Dim SecondsOfTimeout As UInteger = 0
        Dim ReceivedASC As Byte
        Dim TempStr As String = ""
        Dim NewFile As FileInfo

        Try

            ' False overwrites any file of that name.
            TempWriter(Currentthread) = New StreamWriter(Fname, False)

            If SerialConfigs_Internal(Currentthread).ExpectIDonLine > 1 Then
                If ID_index(Currentthread) > 0 Then
                    ' Writes up to ExpectIDonLine-1 lines buffered before the ID was found. For
                    ' example, with ID_index 5 and ExpectIDonLine 3, entries 3 and 4 are written;
                    ' a negative start is clamped to 0.
                    Rcvdchr = ID_index(Currentthread) - SerialConfigs_Internal(Currentthread).ExpectIDonLine + 1
                    If Rcvdchr < 0 Then
                        Rcvdchr = 0
                    End If
                    For t = Rcvdchr To ID_index(Currentthread) - 1
                        CharTempstr = ID_buffer(Currentthread, t)
                        TempWriter(Currentthread).WriteLine(Mask_On_RX(Currentthread, CharTempstr))
                    Next
                    ID_index(Currentthread) = 0
                End If
            End If
            If Save_command_line(Currentthread) Then
                'remove any control codes at the beginning of the command line
                Do While Len(Command_line(Currentthread)) > 0 AndAlso Microsoft.VisualBasic.Asc(Microsoft.VisualBasic.Left(Command_line(Currentthread), 1)) < 32
                    Command_line(Currentthread) = Microsoft.VisualBasic.Mid(Command_line(Currentthread), 2, Microsoft.VisualBasic.Len(Command_line(Currentthread)))
                Loop
                TempWriter(Currentthread).WriteLine(Mask_On_RX(Currentthread, Command_line(Currentthread)))
            End If

            ' The flags are cleared so a request made before this receive does not end it at once.
            Thread_command(Currentthread).ResetFile = False
            Thread_command(Currentthread).HaltResetThread = False
            ' read everything that's in the buffer
            ReceivedStr = RX_data(Currentthread)
            'Update thread variables - Modified V2.2.9 July 9, 2008
            RX_data(Currentthread) = ""

            'while no timeout, no reset file, and no thread halt requests

            Do While (SecondsOfTimeout < (SerialConfigs_Internal(Currentthread).TimeoutWhenReceiving * 5)) And (Not Thread_command(Currentthread).ResetFile) And (Not Thread_command(Currentthread).HaltResetThread)
                InBuffer = SerialComm(Currentthread).Available

                If InBuffer <> 0 Then
                    ' save received characters
                    For t2 = 1 To InBuffer
                        ReceivedASC = SerialComm(Currentthread).Read()
                        ' Bytes 0 and 1 are dropped as they are read.
                        If ReceivedASC > 1 Then
                            ReceivedStr = ReceivedStr & Chr(ReceivedASC)
                        End If
                    Next
                End If

                If ReceivedStr <> "" Then
                    SecondsOfTimeout = 0
                End If

                If Len(ReceivedStr) = 0 Then
                    Thread.Sleep(200)
                Else
                    For t = 1 To Len(ReceivedStr)
                        CharTempstr = Mid(ReceivedStr, t, 1)
                        Rcvdchr = Asc(CharTempstr)
                        ' The parity bit is cleared before matching. The end-of-block case is
                        ' tested first, so it applies even when the code is below 32. Other
                        ' control codes are dropped.
                        Rcvdchr = Rcvdchr And &H7F
                        Select Case Rcvdchr
                            Case ReceiveEOB(Currentthread)
                                ' An empty line is written only when ReceiveBlankLines is on;
                                ' otherwise repeated end-of-block codes produce nothing.
                                If TempStr <> "" Or SerialConfigs_Internal(Currentthread).ReceiveBlankLines Then
                                    TempWriter(Currentthread).WriteLine(Mask_On_RX(Currentthread, TempStr))
                                    'Update thread variables - Modified V2.2.9 July 9, 2008
                                    RX_data(Currentthread) = Mid(RX_data(Currentthread), t + 1, Len(RX_data(Currentthread)))
                                    ' LastLine is later passed to the confirmation output.
                                    LastLine(Currentthread) = TempStr
                                    TempStr = ""
                                End If
                            Case 0 To 31
                            Case Else
                                TempStr = TempStr & CharTempstr
                        End Select
                    Next
                    ReceivedStr = ""
                End If
                SecondsOfTimeout += 1
                Thread.Sleep(200)
            Loop
            If Not SerialConfigs_Internal(Currentthread).IgnoreDataAfterLastEOB Then 'data without EOB
                ' A final part without an end-of-block code is written with no line ending, unless
                ' the setting says to drop it.
                TempWriter(Currentthread).Write(Mask_On_RX(Currentthread, TempStr))
                RX_data(Currentthread) = ""
                TempStr = ""
            End If

            TempWriter(Currentthread).Close()
            update_activity(Currentthread, 9) ' Test passes - store this file in the list of *.TX1 files.
            LastFileReceived(Currentthread) = Fname
            NewFile = My.Computer.FileSystem.GetFileInfo(Fname)
            ' The byte count is read back from the file on disk after it is closed.
            BytesReceived(Currentthread) = NewFile.Length

            If SerialConfigs_Internal(Currentthread).Separate_files_by_IDs Then
                Separate_files(Currentthread, Fname)
            End If

            'Prepare a confirmation output - Modified V2.2.6 May 31,2007
            If IODirs_Internal(Currentthread).ConfirmationPrefix <> "" Then

                ' The confirmation carries the file's size and its last complete line.
                Queue_Received_file_confirmation(Currentthread, Fname, NewFile.Length, LastLine(Currentthread))
                'Modified V.2.3 April 25, 2011
            End If

        Catch ex As Exception
            TempWriter(Currentthread).Close()

            RaiseEvent ExceptionThrown(Currentthread, "Receive_file", ex)
        End Try


    End Sub


    ''' <summary>
    ''' Like Receive_file, but everything is kept in memory and saved in one step by
    ''' Save_string_as_file, with no line parsing and no parity stripping. Buffered ID lines and the
    ''' command line are placed ahead of the data, each ending with the end-of-block character.
    ''' </summary>
    Private Sub Receive_file2(ByVal Currentthread As UInt16, ByVal Fname As String)
        Dim InBuffer As Integer
        Dim ReceivedStr As String = "" 'data we received from PCComm, but not yet parsed
        Dim t As UInteger
        Dim t2 As UInteger = 0
        Dim Rcvdchr As Integer = 0
        Dim SecondsOfTimeout As UInteger = 0
        Dim ReceivedASC As Byte

        Dim value As String = ""
        Dim NewFile As FileInfo

        Try
            TempWriter(Currentthread) = New StreamWriter(Fname, False)
            If SerialConfigs_Internal(Currentthread).ExpectIDonLine > 1 Then
                If ID_index(Currentthread) > 0 Then
                    Rcvdchr = ID_index(Currentthread) - SerialConfigs_Internal(Currentthread).ExpectIDonLine + 1
                    If Rcvdchr < 0 Then
                        Rcvdchr = 0
                    End If
                    For t = Rcvdchr To ID_index(Currentthread) - 1
                        ' The same window of buffered ID lines as in Receive_file is used, but
                        ' here each line is kept as text ending with the end-of-block character.
                        value &= ID_buffer(Currentthread, t) & Chr(ReceiveEOB(Currentthread))
                    Next
                    ID_index(Currentthread) = 0
                End If
            End If
            If Save_command_line(Currentthread) Then
                'remove cntrl codes at the beginning of the command line
                Do While Len(Command_line(Currentthread)) > 0 AndAlso Asc(Microsoft.VisualBasic.Left(Command_line(Currentthread), 1)) < 32
                    Command_line(Currentthread) = Microsoft.VisualBasic.Mid(Command_line(Currentthread), 2, Microsoft.VisualBasic.Len(Command_line(Currentthread)))
                Loop
                value &= Command_line(Currentthread) & Chr(ReceiveEOB(Currentthread))
            End If
            'read everything that's in the buffer
            InBuffer = value.Length

            ' Unlike Receive_file, the halt and reset flags are not cleared first, so a pending
            ' request ends this loop before it reads anything.
            Do While (SecondsOfTimeout < (SerialConfigs_Internal(Currentthread).TimeoutWhenReceiving * 5)) And (Not Thread_command(Currentthread).ResetFile) And (Not Thread_command(Currentthread).HaltResetThread)

                InBuffer = SerialComm(Currentthread).Available
                If InBuffer <> 0 Then
                    ' save received characters
                    For t2 = 1 To InBuffer
                        ReceivedASC = SerialComm(Currentthread).Read()
                        If ReceivedASC > 1 Then
                            value &= Chr(ReceivedASC)
                        End If
                    Next
                End If
                If InBuffer <> 0 Then
                    ' The ID and command lines held in value move into ReceivedStr only together
                    ' with the first bytes that arrive.
                    ReceivedStr &= value
                    value = ""
                    SecondsOfTimeout = 0
                End If
                'Status_Caption(20) = User's "Receiving" text - Modified V2.2.9 July 9, 2008
                MyMachineStatus(Currentthread) = Status_Captions_internal(20) & Str(ReceivedStr.Length)
                Write_status_files(Currentthread, MyThreadStatus(Currentthread))

                ' Each pass sleeps only once, so the limit is about TimeoutWhenReceiving seconds
                ' of silence. For example, 10 gives 50 passes of 200 ms.
                SecondsOfTimeout += 1
                Thread.Sleep(200)
            Loop

            ' The activity record, the last file name and the byte count are updated only when
            ' Save_string_as_file returns True.
            If ReceivedStr.Length >= 0 AndAlso Save_string_as_file(Currentthread, ReceivedStr, Fname) Then
                update_activity(Currentthread, 9) ' Test passes - store this file in the list of *.TX1 files.
                LastFileReceived(Currentthread) = Fname
                NewFile = My.Computer.FileSystem.GetFileInfo(Fname)
                BytesReceived(Currentthread) = NewFile.Length
            End If

        Catch ex As Exception
            RaiseEvent ExceptionThrown(Currentthread, "Receive_file2", ex)
        End Try


    End Sub


End Class
