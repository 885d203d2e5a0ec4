' Runs one long-lived worker loop for each serial connection. The loop opens the port, then on
' every pass checks the per-connection Thread_command flags that other code sets, reads bytes from
' the port, builds lines, and hands them to Process_command. It then acts on the tagged text that
' Process_command returns, such as transmit, receive, directory, monitor or ignored. All state
' lives in arrays indexed by the connection number the thread reads from Thread_Counter when it
' starts, and every status change is written through Write_status_files using captions chosen by
' index from Status_Captions_internal. Counters of quiet passes drive status queries, auto-queue
' checks, an automatic halt-reset through Auto_Halt_Reset, and an operator-input timeout.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Xml.Serialization
Imports CommStudio.Connections

Partial Public Class RS232Class

#Region "Variable Declarations"

#Region "Public Variables"
#End Region

#Region "Private Variables"
#End Region
#End Region

#Region "Events"
#End Region

#Region "Private Sub Procedures"

#Region "Setup_Status_captions"
    ''' <summary>
    ''' Fills the default captions at indices 0 to 25, which the thread loop picks by number.
    ''' Several are fragments: 5, 10, 11 and 12 get a file name or command appended, and 0, 19 and
    ''' 20 start with a space so they can follow other text.
    ''' </summary>
    Private Sub Setup_Status_captions()
        Try
            Status_Captions_internal(0) = " Not available on this system"
            Status_Captions_internal(1) = "COM port for machine  '"
            Status_Captions_internal(2) = "' failed to open"
            Status_Captions_internal(3) = "Sending file: "
            Status_Captions_internal(4) = "Idle"
            Status_Captions_internal(5) = "Idle - ready to send: "
            Status_Captions_internal(6) = "Waiting for CTS or DSR signal to turn off"
            Status_Captions_internal(7) = "Closed"
            Status_Captions_internal(8) = "Serial port closed - Thread still running"
            Status_Captions_internal(9) = "Terminal mode"
            Status_Captions_internal(10) = "Processing redirected command: "
            Status_Captions_internal(11) = "Receiving file: "
            Status_Captions_internal(12) = "Appending to file: "
            Status_Captions_internal(13) = "Thread halted - COM port closed"
            Status_Captions_internal(14) = "Variables cleared & reset"
            Status_Captions_internal(15) = "Reopening COM port"
            Status_Captions_internal(16) = "Clearing the Queue"
            Status_Captions_internal(17) = "Waiting to open serial port"
            Status_Captions_internal(18) = "Ready"
            Status_Captions_internal(19) = " completed"
            Status_Captions_internal(20) = " bytes received"
            Status_Captions_internal(21) = "Your PC-DNC Plus Server is rebooting"
            Status_Captions_internal(22) = "You must log on again when the server resumes"
            Status_Captions_internal(23) = "Sending CMT file"
            Status_Captions_internal(24) = "Receiving CMT file"
            Status_Captions_internal(25) = "Waiting for output buffer to clear"
            ' Only the first entry of the caller's Status_Captions is tested. If it is non-empty,
            ' that whole array replaces the defaults, so it must supply text for every index the
            ' loop reads (0 to 25). If it is empty, all defaults stay.
            If Status_Captions(0) <> "" Then
                Status_Captions_internal = Status_Captions
            End If
        Catch ex As System.Exception
            ' No connection number is known here, so the error is reported against connection 0.
            RaiseEvent ExceptionThrown(0, "Setup_Status_captions()", ex)
        End Try
    End Sub
#End Region

#Region "Beginning_Of_thread"
    ''' <summary>
    ''' Serves one connection for as long as the thread runs. Each pass of the main loop handles the
    ''' command flags in a fixed order: manual receive, queue load, abort, halt-reset, stop/start,
    ''' terminal mode, queue change and send-now. It then handles at most one input line or
    ''' redirected command, acts on the returned tag, and updates the idle counters.
    ''' </summary>
    Private Sub Beginning_of_thread() 'the actual thread that loops continuously 
        Dim byte_count As Integer
        Dim received_line As String = ""
        Dim received_string As String = ""
        Dim char_code As UInteger
        Dim Number As UInt16
        Dim receivedchar As String
        Dim inherrentlyEIA As Boolean = False
        Dim SolicitedStatus As Boolean = False
        Dim IdlePasses As UInteger = 0
        Dim HaltResetPasses As ULong
        Dim ReturnedData As String
        Dim QueuedFile As String
        Dim ReceivedByte As Byte
        Dim count As UInteger
        Dim UnansweredPolls As Integer
        Dim OperatorWaitPasses As UInteger

        receivedchar = ""
        count = 0
        char_code = 0
        inherrentlyEIA = False
        SolicitedStatus = False
        IdlePasses = 0
        HaltResetPasses = 0
        OperatorWaitPasses = 0
        QueuedFile = ""
        ReturnedData = ""
        byte_count = 0
        UnansweredPolls = 0

        Try
            ' The value read here fixes which connection this thread serves for its whole life,
            ' since every array below is indexed by Number. Thread_Counter must therefore hold
            ' this thread's index when the thread starts.
            Number = Thread_Counter 'for readability 

            update_activity(Number, previous_activity.enumstatus.OutputWindowOpened)

            ' With EIA send code, CR and LF no longer end a command line in the receive scan
            ' below.
            If SerialConfigs_Internal(Number).SendCode = CodeTypeOptions.EIA Then
                inherrentlyEIA = True
            End If
            ' Enables the periodic Q500 status query that is sent after quiet periods.
            If RemoteCmds_Internal(Number).MonitorWithHaasProtocol = True Then
                SolicitedStatus = True
            End If

            MyThreadStatus(Number) = Status_Captions_internal(17)
            Write_status_files(Number, MyThreadStatus(Number))
            Open_Serial_Port(Number)
            ' Blocks until the port both exists and opened. The two branches do the same thing.
            ' With a non-zero retry setting and no halt-reset pending, the thread sleeps that many
            ' minutes in one-minute steps and then calls Restart_thread; for example, 3 means
            ' three 60 s sleeps. Otherwise it waits in 2 s steps until HaltResetThread is set.
            ' AbortThread is not checked anywhere in this loop.
            Do While PortDoesntExist(Number) = True OrElse PortOpenedOK(Number) = False
                If PortDoesntExist(Number) = True Then
                    If Val(SerialConfigs_Internal(Number).RetryPortOpenEveryMinutes) <> 0 And Thread_command(Number).HaltResetThread = False Then
                        For count = 1 To SerialConfigs_Internal(Number).RetryPortOpenEveryMinutes
                            System.Threading.Thread.Sleep(60000) '1 min
                        Next
                        Restart_thread(Number)
                    Else
                        Do While Thread_command(Number).HaltResetThread = False
                            System.Threading.Thread.Sleep(2000)
                        Loop
                        Restart_thread(Number)
                    End If
                Else
                    If Val(SerialConfigs_Internal(Number).RetryPortOpenEveryMinutes) <> 0 And Thread_command(Number).HaltResetThread = False Then
                        For count = 1 To SerialConfigs_Internal(Number).RetryPortOpenEveryMinutes
                            System.Threading.Thread.Sleep(60000)
                        Next
                        Restart_thread(Number)
                    Else
                        Do While Thread_command(Number).HaltResetThread = False
                            System.Threading.Thread.Sleep(2000)
                        Loop
                        Restart_thread(Number)
                    End If
                End If
            Loop
            ' The wait loop above only exits once PortOpenedOK is true, so Idle is shown only
            ' after a successful open.
            If PortOpenedOK(Number) = True Then
                MyThreadStatus(Number) = Status_Captions_internal(4)
                Write_status_files(Number, MyThreadStatus(Number))
            End If
            ' The loop condition is tested only at the top of each pass. An abort set in the
            ' middle of a pass is caught by the explicit check further down or on the next test.
            Do While Thread_command(Number).AbortThread = False

                ' A non-empty FileToManuallyReceive is the trigger. The mode flags below only
                ' choose how the file is received.
                If Thread_command(Number).FileToManuallyReceive <> "" Then
                    FileName(Number) = Thread_command(Number).FileToManuallyReceive
                    MyThreadStatus(Number) = Status_Captions_internal(11) & FileName(Number)
                    Write_status_files(Number, MyThreadStatus(Number))

                    ' More than one receive mode may be set. They run in the order percent,
                    ' timeout, reset, and all flags are cleared afterwards, so each request is
                    ' handled once. A reset left over from an earlier request does not end them.
                    Thread_command(Number).ResetFile = False
                    If Thread_command(Number).ReceiveUntilPercent Then
                        Receive_file_until_percent(Number, Thread_command(Number).FileToManuallyReceive)
                    End If
                    If Thread_command(Number).ReceiveUntilTimout Then
                        Receive_file_until_timeout(Number, Thread_command(Number).FileToManuallyReceive)
                    End If
                    If Thread_command(Number).ReceiveUntilReset Then
                        Receive_file_until_reset(Number, Thread_command(Number).FileToManuallyReceive)
                    End If
                    ' Every request field is cleared, whichever modes ran, so the same request is
                    ' never handled twice.
                    Thread_command(Number).FileToManuallyReceive = ""
                    Thread_command(Number).ReceiveUntilTimout = False
                    Thread_command(Number).ReceiveUntilPercent = False
                    Thread_command(Number).ReceiveUntilReset = False
                    Thread_command(Number).ApplyRulesWhileReceiving = False
                    ' After a one-second pause, status falls back to Idle, or to ready-to-send
                    ' with the head of the queue if one is waiting.
                    System.Threading.Thread.Sleep(1000)
                    MyThreadStatus(Number) = Status_Captions_internal(4)
                    If Queue(Number, 0) <> "" Then
                        MyThreadStatus(Number) = Status_Captions_internal(5) & Queue(Number, 0)
                    End If
                    MyMachineStatus(Number) = ""
                    Write_status_files(Number, MyThreadStatus(Number))
                End If

                ' The flag is cleared before Advance_queue runs, so a new load request set while
                ' advancing is kept for the next pass.
                If Thread_command(Number).LoadFromQueue = True Then
                    Thread_command(Number).LoadFromQueue = False
                    Advance_queue(Number)
                    If Queue(Number, 0) <> "" Then
                        MyThreadStatus(Number) = Status_Captions_internal(5) & Queue(Number, 0)
                    Else : MyThreadStatus(Number) = Status_Captions_internal(4)
                    End If
                    Write_status_files(Number, MyThreadStatus(Number))
                End If

                ' Thread.Abort raises ThreadAbortException here. The Catch at the bottom of this
                ' method receives it as well, so an abort is also reported through
                ' ExceptionThrown.
                If Thread_command(Number).AbortThread = True Then
                    MyThreadStatus(Number) = Status_Captions_internal(7)
                    Write_status_files(Number, MyThreadStatus(Number))
                    System.Threading.Thread.Sleep(1000)
                    System.Threading.Thread.CurrentThread.Abort()
                    Exit Sub
                End If

                ' A halt-reset request is checked on every pass, not only while waiting for the
                ' port.
                If Thread_command(Number).HaltResetThread = True Then
                    Restart_thread(Number)
                End If

                ' StartThread false means the connection is stopped. The port is closed and the
                ' thread polls once per second until it is started again, halted/reset, or
                ' aborted.
                If Thread_command(Number).StartThread = False Then 'ie closed 

                    Close_Serial_Port(Number)
                    MyThreadStatus(Number) = Status_Captions_internal(8)
                    Write_status_files(Number, MyThreadStatus(Number))
                    Do While Thread_command(Number).StartThread = False And Thread_command(Number).HaltResetThread = False And Thread_command(Number).AbortThread = False
                        System.Threading.Thread.Sleep(1000)
                        If Thread_command(Number).AbortThread = True Then
                            MyThreadStatus(Number) = Status_Captions_internal(7)
                            Write_status_files(Number, MyThreadStatus(Number))
                            System.Threading.Thread.CurrentThread.Abort()
                        End If

                    Loop

                    ' Repeats the abort check because the wait above can end on AbortThread
                    ' without entering its body.
                    If Thread_command(Number).AbortThread = True Then
                        MyThreadStatus(Number) = Status_Captions_internal(7)
                        Write_status_files(Number, MyThreadStatus(Number))
                        System.Threading.Thread.CurrentThread.Abort()
                    End If
                    ' The port is reopened whether the wait ended on StartThread or on
                    ' HaltResetThread. A pending halt-reset is then acted on at the check above on
                    ' the next pass.
                    Open_Serial_Port(Number)
                    If Queue(Number, 0) <> "" Then
                        MyThreadStatus(Number) = Status_Captions_internal(5) & Queue(Number, 0)
                    Else : MyThreadStatus(Number) = Status_Captions_internal(4)
                    End If
                    Write_status_files(Number, MyThreadStatus(Number))
                End If
                count = 0
                ' In terminal mode, normal line parsing is suspended. Text queued in TerminalTX is
                ' sent and cleared, received text is passed straight to the event and to
                ' Send_Terminal_RX_data, and the loop polls every 100 ms.
                Do While Thread_command(Number).TerminalMode = True
                    If count = 0 Then
                        MyThreadStatus(Number) = Status_Captions_internal(9)
                        Write_status_files(Number, MyThreadStatus(Number))
                        HaltResetPasses = 0
                        count = 1
                    End If


                    If Len(Thread_command(Number).TerminalTX) <> 0 Then
                        Serial_send(Number, Thread_command(Number).TerminalTX)
                        Thread_command(Number).TerminalTX = ""
                    End If
                    ' Reads whatever the port reports as available. An empty result means nothing
                    ' arrived since the last poll.
                    receivedchar = SerialComm(Number).Read(SerialComm(Number).Available)
                    If receivedchar <> "" Then
                        RaiseEvent TerminalModeRX(Number, receivedchar)
                        Send_Terminal_RX_data(Number, receivedchar)
                    End If
                    System.Threading.Thread.Sleep(100)
                Loop


                ' Refreshes the status when terminal mode has just ended or the queue was changed
                ' by other code. The head of the queue becomes FileName, and the halt-reset count
                ' restarts.
                If count = 1 Or Thread_command(Number).QueueHasChanged = True Then
                    Thread_command(Number).QueueHasChanged = False
                    If Queue(Number, 0) <> "" Then
                        MyThreadStatus(Number) = Status_Captions_internal(5) & Queue(Number, 0)
                        FileName(Number) = Queue(Number, 0)
                        update_activity(Number, previous_activity.enumstatus.FileQueuedExternally)
                    Else : MyThreadStatus(Number) = Status_Captions_internal(4)
                    End If
                    Write_status_files(Number, MyThreadStatus(Number))
                    count = 0
                    HaltResetPasses = 0
                End If


                ' SendNow sends the head of the queue without waiting for DC1 from the machine.
                If Thread_command(Number).SendNow = True Then
                    Thread_command(Number).SendNow = False
                    If Queue(Number, 0) <> "" Then
                        ' The suffix " (DRIP FEED)" is 12 characters. For example, "C:\P\O1000.NC
                        ' (DRIP FEED)" gives "C:\P\O1000.NC". Drip-feed sends turn off the
                        ' safety-timeout reset and load-after-cycle in the internal copies. Other
                        ' sends restore both from the public settings, so one drip feed does not
                        ' change later sends.
                        If Right(Queue(Number, 0), 12) = " (DRIP FEED)" Then
                            QueuedFile = Mid(Queue(Number, 0), 1, Len(Queue(Number, 0)) - 12)
                            SerialConfigs_Internal(Number).ResetOnSafetyTimout = False
                            RemoteCmds_Internal(Number).LoadFromQueueAfterOneCycle = False
                        Else
                            QueuedFile = Queue(Number, 0)
                            SerialConfigs_Internal(Number).ResetOnSafetyTimout = SerialConfigs(Number).ResetOnSafetyTimout
                            RemoteCmds_Internal(Number).LoadFromQueueAfterOneCycle = RemoteCmds(Number).LoadFromQueueAfterOneCycle
                        End If
                        ' If the queued file is gone, the queue advances and nothing is sent. The
                        ' 2 s pause and Restart_thread follow only a real send.
                        If File.Exists(QueuedFile) Then
                            FileName(Number) = QueuedFile
                            update_activity(Number, previous_activity.enumstatus.SendNowIssued)
                            Send_file(Number, QueuedFile)
                            System.Threading.Thread.Sleep(2000)
                            Restart_thread(Number)
                        Else
                            Advance_queue(Number)
                        End If
                    End If
                    HaltResetPasses = 0
                End If


                ' this looks for redirected commands 
                If Redirected_command_for_me(Number) <> "" Then
                    ' A redirected command is taken and cleared before processing, so it runs
                    ' once. Serial input is not read on this pass, and the command's result is
                    ' handled below like a line from the port.
                    received_string = Redirected_command_for_me(Number)
                    Redirected_command_for_me(Number) = ""

                    MyThreadStatus(Number) = Status_Captions_internal(10) & received_string
                    Write_status_files(Number, MyThreadStatus(Number))
                    RX_line_array(Number) = received_string 'record this for later use 
                    update_activity(Number, previous_activity.enumstatus.Redirection)
                    ReturnedData = Process_command(Number, received_string)
                    HaltResetPasses = 0
                Else
                    'this runs if no redirected command
                    received_string = ""
                    receivedchar = ""
                    ' Available is used as a truth test: any non-zero count reads that many bytes
                    ' one at a time. Bytes 0 and 1 are dropped, and every other byte becomes one
                    ' character.
                    byte_count = SerialComm(Number).Available
                    If byte_count Then

                        For count = 1 To byte_count
                            ReceivedByte = SerialComm(Number).Read()
                            If ReceivedByte > 1 Then
                                receivedchar = receivedchar & Chr(ReceivedByte)
                            End If
                        Next

                    End If
                    ' RX_data carries unprocessed input across passes, so a line split over
                    ' several reads is joined here before scanning.
                    RX_data(Number) = RX_data(Number) & receivedchar
                    receivedchar = ""
                    ' Both branches sleep 200 ms, so each pass takes at least that long. Only
                    ' passes with an empty buffer advance the idle, halt-reset and operator-wait
                    ' counters.
                    If Len(RX_data(Number)) = 0 Then
                        System.Threading.Thread.Sleep(200)
                        IdlePasses += 1
                        If SerialConfigs_Internal(Number).HaltResetEveryMinutes > 0 Then
                            HaltResetPasses += 1
                        End If
                        OperatorWaitPasses += 1
                    Else

                        System.Threading.Thread.Sleep(200)
                        IdlePasses = 0
                        HaltResetPasses = 0
                        OperatorWaitPasses = 0
                        ' The whole buffer is rescanned from its start on every pass, with
                        ' received_string rebuilt from empty. When a terminator dispatches a line,
                        ' only the consumed part is cut from RX_data and the scan stops, so at
                        ' most one line is handled per pass. For example, RX_data "AB" CR "CD"
                        ' dispatches "AB" at position 3 and leaves "CD".
                        For count = 1 To Len(RX_data(Number))
                            receivedchar = Mid(RX_data(Number), count, 1)
                            ' Masking with 127 drops the parity bit. For example, byte 141 becomes
                            ' 13 and is treated as CR.
                            char_code = Asc(receivedchar) And 127
                            Select Case char_code
                                Case 4 'EOT 
                                    ' A Mazak CMT message ends in EOT; a GET- request it leaves
                                    ' is handled like one from the machine.
                                    If SerialConfigs_Internal(Number).CMTmodeEnabled Then
                                        RX_data(Number) = Mid(RX_data(Number), count + 1, Len(RX_data(Number)))
                                        Mazatrol(Number, received_string)
                                        received_string = ""
                                        If CMT_RemoteRequest(Number) <> "" Then
                                            ReturnedData = Process_command(Number, CMT_RemoteRequest(Number))
                                            CMT_RemoteRequest(Number) = ""
                                        End If
                                        Exit For
                                    End If
                                ' DC1 from the machine starts sending the head of the queue, with
                                ' the same drip-feed handling as SendNow. If the queue is empty or
                                ' the file is missing, DC1 is dropped and not added to the line
                                ' text.
                                Case 17 'DC1
                                    If Queue(Number, 0) <> "" Then
                                        If Right(Queue(Number, 0), 12) = " (DRIP FEED)" Then
                                            QueuedFile = Mid(Queue(Number, 0), 1, Len(Queue(Number, 0)) - 12)
                                            SerialConfigs_Internal(Number).ResetOnSafetyTimout = False
                                            RemoteCmds_Internal(Number).LoadFromQueueAfterOneCycle = False
                                        Else
                                            QueuedFile = Queue(Number, 0)
                                            SerialConfigs_Internal(Number).ResetOnSafetyTimout = SerialConfigs(Number).ResetOnSafetyTimout
                                            RemoteCmds_Internal(Number).LoadFromQueueAfterOneCycle = RemoteCmds(Number).LoadFromQueueAfterOneCycle
                                        End If
                                        If File.Exists(QueuedFile) Then
                                            update_activity(Number, previous_activity.enumstatus.Sending)
                                            Send_file(Number, QueuedFile)
                                            received_string = ""
                                            RX_data(Number) = ""
                                            char_code = 0
                                            Exit For
                                        Else
                                            Advance_queue(Number)
                                        End If
                                    End If
                                ' With RS491 set, DC2 is answered with DC1 and all buffered input
                                ' is discarded. Without it, DC2 is silently dropped.
                                Case 18 'DC2
                                    If SerialConfigs_Internal(Number).RS491 = True Then
                                        SerialComm(Number).Write(Chr(17))
                                        received_string = ""
                                        RX_data(Number) = ""
                                        char_code = 0
                                        Exit For
                                    End If
                                Case 10, 13 'line feed, carriage return 
                                    ' In EIA send mode, CR and LF match this case but do nothing.
                                    ' Text is neither dispatched as a command nor added to
                                    ' received_string. Inside a CMT STX..ETX block they are data.
                                    If SerialConfigs_Internal(Number).CMTmodeEnabled And InStr(received_string, Chr(2)) <> 0 Then
                                        received_string = received_string & receivedchar
                                    ElseIf inherrentlyEIA = False Then
                                        'this code was input to accorodate serial converter that append extra line feeds 
                                        'to every carriage return 
                                        If Len(received_string) Then 'this should fix the oversize problem 

                                            ' The line is stored in Command_line and RX_line_array
                                            ' before processing, and ReceiveEOB records whether CR
                                            ' or LF ended it. An empty line is not dispatched. In
                                            ' that case the terminator stays in RX_data and is
                                            ' skipped on the next rescan, or cleared by the
                                            ' empty-result branch below.
                                            Command_line(Number) = received_string
                                            RX_data(Number) = Mid(RX_data(Number), count + 1, Len(RX_data(Number)))
                                            RX_line_array(Number) = received_string
                                            update_activity(Number, previous_activity.enumstatus.AsciiCommandReceived)
                                            ReturnedData = Process_command(Number, received_string)
                                            received_string = ""
                                            ReceiveEOB(Number) = char_code
                                            Exit For
                                        End If
                                    End If
                                Case 0, 128
                                    'nothing
                                Case Else
                                    ' Any other character, including an EOT or CR/LF that no
                                    ' branch above handled, is added to the line being built.
                                    received_string = received_string & receivedchar
                            End Select
                        Next
                    End If
                End If


                'Below Performs remote Commands that were returned by Process_command 

                received_line = Left(ReturnedData, 10)
                ' Process_command's result carries a 10-character tag and then a payload from
                ' character 11 on. For example, "TRANSMIT -O1000" selects TRANSMIT with payload
                ' "O1000".
                Select Case received_line
                    Case "TRANSMIT -"
                        ' The requested name is looked up in the output directories, and FileName
                        ' holds the full path, or empty if the search found nothing.
                        FileName(Number) = Mid(ReturnedData, 11, Len(ReturnedData))
                        update_activity(Number, previous_activity.enumstatus.FileRequest)
                        received_line = Search_output_directories(Number, FileName(Number))

                        FileName(Number) = received_line
                        If received_line <> "" Then

                            If RemoteCmds(Number).ClearQueueWhenFileIsRequested = True Then Clear_queue(Number)

                            Add_2_Top_Of_Queue(Number, received_line)
                            update_activity(Number, previous_activity.enumstatus.FoundAndQueued)
                            MyThreadStatus(Number) = Status_Captions_internal(4)
                            If Queue(Number, 0) <> "" Then MyThreadStatus(Number) = Status_Captions_internal(5) & Queue(Number, 0)
                            Write_status_files(Number, MyThreadStatus(Number))
                        End If
                        ' A non-zero SendWithoutXonAfterSeconds sends the head of the queue after
                        ' that delay without waiting for DC1. For example, 5 gives a 5000 ms
                        ' sleep.
                        count = SerialConfigs_Internal(Number).SendWithoutXonAfterSeconds
                        If count Then
                            System.Threading.Thread.Sleep(count * 1000)
                            Send_file(Number, Queue(Number, 0))
                        End If
                    Case "DIRECTORY-"
                        ' Unlike TRANSMIT, the payload is queued as given, without a directory
                        ' search.
                        FileName(Number) = Mid(ReturnedData, 11, Len(ReturnedData)) 'this is the filemask 
                        update_activity(Number, previous_activity.enumstatus.FileRequest)
                        received_line = FileName(Number)
                        If received_line <> "" Then

                            If RemoteCmds(Number).ClearQueueWhenFileIsRequested = True Then Clear_queue(Number)

                            Add_2_Top_Of_Queue(Number, received_line)
                            update_activity(Number, previous_activity.enumstatus.FoundAndQueued) 'register in previous activities 
                            MyThreadStatus(Number) = Status_Captions_internal(4)
                            If Queue(Number, 0) <> "" Then MyThreadStatus(Number) = Status_Captions_internal(5) & Queue(Number, 0)
                            Write_status_files(Number, MyThreadStatus(Number))
                        End If
                        count = SerialConfigs_Internal(Number).SendWithoutXonAfterSeconds
                        If count Then
                            System.Threading.Thread.Sleep(count * 1000)
                            Send_file(Number, Queue(Number, 0))
                        End If
                    Case "RECEIVE  -"

                        FileName(Number) = Mid(ReturnedData, 11, Len(ReturnedData))
                        MyThreadStatus(Number) = Status_Captions_internal(11) & Mid(ReturnedData, 11, Len(ReturnedData))
                        Write_status_files(Number, MyThreadStatus(Number))
                        ' The status shows the name as requested, but the file is received under
                        ' the name Add_Version_number returns.
                        FileName(Number) = Add_Version_number(Number, FileName(Number))

                        update_activity(Number, previous_activity.enumstatus.Receiving)
                        Receive_file(Number, FileName(Number))
                        MyThreadStatus(Number) = Status_Captions_internal(4)
                        If Queue(Number, 0) <> "" Then MyThreadStatus(Number) = Status_Captions_internal(5) & Queue(Number, 0)
                        Write_status_files(Number, MyThreadStatus(Number))
                    Case "APPEND   -"
                        ' For APPEND, only the status is updated here.
                        MyThreadStatus(Number) = Status_Captions_internal(12) & Mid(ReturnedData, 11, Len(ReturnedData))
                        Write_status_files(Number, MyThreadStatus(Number))

                    Case "MONITOR  -"
                        ' A MONITOR result is the reply to a status query, so the pending-query
                        ' flag and the unanswered count are cleared before the payload is
                        ' forwarded.
                        Haas_query(Number) = False
                        UnansweredPolls = 0
                        received_line = Mid(ReturnedData, 11, Len(ReturnedData))
                        Send_Monitor_Data(Number, received_line)
                        MyThreadStatus(Number) = Status_Captions_internal(4)
                        If Queue(Number, 0) <> "" Then MyThreadStatus(Number) = Status_Captions_internal(5) & Queue(Number, 0)
                        Write_status_files(Number, MyThreadStatus(Number))

                    Case "IGNORED  -"
                        ' Ignored text is appended to Ignored_data, one entry per line, and stored
                        ' in ID_buffer slots 0 to 99. After 100 entries only Ignored_data keeps
                        ' growing.
                        If Len(ReturnedData) > 10 Then
                            Buffer_line(Number) = Mid(ReturnedData, 11, Len(ReturnedData))
                            If Len(Ignored_data(Number)) Then
                                Ignored_data(Number) = Ignored_data(Number) & vbNewLine & Buffer_line(Number)
                            Else
                                Ignored_data(Number) = Buffer_line(Number)
                            End If
                            If ID_index(Number) < 100 Then
                                ID_buffer(Number, ID_index(Number)) = Buffer_line(Number)
                                ID_index(Number) = ID_index(Number) + 1
                            End If
                        End If
                        update_activity(Number, previous_activity.enumstatus.Ignored)
                    Case ""
                        ' An empty result with a lone CR, LF or CR CR left in the buffer clears
                        ' it. This covers the bare terminator left after a CR LF pair, which the
                        ' scan does not dispatch.
                        If RX_data(Number) = vbLf Or RX_data(Number) = vbCr Or RX_data(Number) = vbCr & vbCr Then
                            RX_data(Number) = ""
                        End If
                End Select

                ' Clearing the result ensures each returned command acts only once.
                ReturnedData = "" 'zero this out 
                ' IdlePasses counts consecutive idle passes, and more than 10 is about 2.2 s of
                ' silence. Each time, a status query may be sent and the auto-queue directory is
                ' checked, then the count starts over.
                If IdlePasses > 10 Then
                    ' Sends Q500 with CR LF and marks a query pending in Haas_query until a
                    ' MONITOR reply arrives.
                    If SolicitedStatus = True Then
                        Serial_send(Number, "Q500" & vbCrLf)
                        Haas_query(Number) = True
                        ' UnansweredPolls counts queries with no reply. A MONITOR reply sets it
                        ' back to 0. After 21 unanswered queries, about 46 s, DISCONNECTED is
                        ' reported once and counting starts again.
                        UnansweredPolls += 1
                        If UnansweredPolls > 20 Then
                            UnansweredPolls = 0
                            Send_Monitor_Data(Number, "DISCONNECTED")
                        End If
                    End If
                    IdlePasses = 0


                    ' The auto-queue directory is checked at the same rate, whether or not status
                    ' queries are enabled.
                    If IODirs_Internal(Number).AutoQueueDirectory <> "" Then Check_AutoQueue_Directory(Number)
                End If
                If SerialConfigs_Internal(Number).HaltResetEveryMinutes > 0 Then
                    ' Idle passes sleep 200 ms each, so HaltResetEveryMinutes * 300 passes is
                    ' roughly that many minutes of silence. For example, 5 gives 1500 passes,
                    ' about 300 s, plus loop overhead. Any received byte sets HaltResetPasses
                    ' back to 0, so the reset only happens after continuous quiet.
                    If HaltResetPasses > (SerialConfigs_Internal(Number).HaltResetEveryMinutes * 300) Then
                        ' The counter starts over after the reset, so the next reset needs another
                        ' full quiet period.
                        Auto_Halt_Reset(Number)
                        HaltResetPasses = 0
                    End If
                Else : HaltResetPasses = 0
                End If

                ' OperatorWaitPasses counts only empty-buffer passes and is reset by any input.
                ' More than 100 passes is about 20 s of silence, after which a pending
                ' WaitForNextCommand is cleared and logged as a timeout.
                If OperatorWaitPasses > 100 Then
                    If WaitForNextCommand(Number) = True Then
                        WaitForNextCommand(Number) = False
                        update_activity(Number, previous_activity.enumstatus.OperatorInputTimeout)
                    End If
                    OperatorWaitPasses = 0
                End If

            Loop


            ' Reached when AbortThread is seen at the loop test. Like the aborts above, this
            ' raises the abort exception into the Catch below.
            System.Threading.Thread.CurrentThread.Abort()
            Exit Sub

        Catch ex As System.Exception
            ' Any exception ends the loop and the thread after it is reported against this
            ' connection's number.
            RaiseEvent ExceptionThrown(Number, "Beginning_of_thread()", ex)
        End Try

    End Sub

#End Region

#End Region

#Region "Sub Procedures to be called by boot file"

#Region "Auto Halt Reset "
    ''' <summary>
    ''' Closes the port, clears the connection's variables, reloads its configuration and reopens
    ''' the port, with a 2 s pause after the close and after the first open. It then retries until
    ''' the open succeeds. Each retry waits RetryPortOpenEveryMinutes * 60 one-second steps and
    ''' checks AbortThread every second; for example, 2 gives 120 checks. With a setting of 0 there
    ''' is no wait between attempts.
    ''' </summary>
    Private Sub Auto_Halt_Reset(ByVal currentthread As UShort)
        Dim count As Integer = 0
        Try
            'this sub closes the serial port, pauses for 2 seconds and then clears all variables 

            update_activity(currentthread, previous_activity.enumstatus.AutoHaltReset)
            Close_Serial_Port(currentthread)
            MyThreadStatus(currentthread) = Status_Captions_internal(13)
            Write_status_files(currentthread, MyThreadStatus(currentthread))
            Thread.Sleep(2000)

            Clear_all_Variables(currentthread)
            MyThreadStatus(currentthread) = Status_Captions_internal(14)
            Write_status_files(currentthread, MyThreadStatus(currentthread))
            ' Configuration is reloaded after the variables are cleared and before the port is
            ' reopened, so the reopen uses the refreshed settings.
            Update_configurations(currentthread, currentthread)

            Open_Serial_Port(currentthread)
            MyThreadStatus(currentthread) = Status_Captions_internal(15)
            Write_status_files(currentthread, MyThreadStatus(currentthread))

            Thread.Sleep(2000)


            Do While PortOpenedOK(currentthread) = False

                For count = 1 To (SerialConfigs_Internal(currentthread).RetryPortOpenEveryMinutes * 60)
                    Thread.Sleep(1000)
                    If Thread_command(currentthread).AbortThread = True Then
                        MyThreadStatus(currentthread) = Status_Captions_internal(7)
                        Write_status_files(currentthread, MyThreadStatus(currentthread))
                        Thread.Sleep(1000)
                        ' An abort here also passes through this method's Catch on its way out of
                        ' the thread.
                        System.Threading.Thread.CurrentThread.Abort()
                    End If
                Next

                Open_Serial_Port(currentthread)
            Loop
            Thread.Sleep(2000)

            ' Idle is shown only after the port has opened, because the loop above does not exit
            ' until then.
            MyThreadStatus(currentthread) = Status_Captions_internal(4)
            Write_status_files(currentthread, MyThreadStatus(currentthread))

        Catch ex As System.Exception
            ' Errors are reported and the method returns normally, so the caller's main loop keeps
            ' running.
            RaiseEvent ExceptionThrown(currentthread, "Auto_halt_reset", ex)

        End Try

    End Sub
#End Region

#End Region

End Class
