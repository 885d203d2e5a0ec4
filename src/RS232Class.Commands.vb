Option Strict Off
Option Explicit On
Imports CommStudio
Imports System.IO
Partial Public Class RS232Class
#Region "Receiving"
    Private Function Process_command(ByVal CurrentThread As UInt16, ByVal RX_l As String) As String
        'What can happen here?
        '1.  The machine sends a PC-DNC command.
        '2.  The machine sends a command to redirect a PC-DNC command to another machine.
        '3.  Some other communication with a machine.

        'Ignore commands which are to be redirected to another port.
        Dim CommandStringS As String = "", MonitorReturnLine_S As String, ThisLine_S As String = ""
        Dim ParenthStack As Boolean = False, Position As UInt32 = 0, line As String = "", ContinuousDNCSearch As UInt32 = 0
        Dim InsideComment As Boolean = False, FilenameToInsert As String = ""
        Dim FileReceiveSearch As UInt32 = 0, FileTransmitSearch As UInt32 = 0

        Try
#Region "parse out excess characters including backspace"

            'Strip out unwanted characters.
            CommandStringS = ""
            For Position = 1 To Len(RX_l)
                If Asc(Mid(RX_l, Position, 1)) = 8 Then
                    If Len(CommandStringS) > 0 Then 'If there is nothing left to erase, then ignore the backspace.
                        CommandStringS = Microsoft.VisualBasic.Left(CommandStringS, Len(CommandStringS) - 1)
                    End If
                Else
                    CommandStringS = CommandStringS & Mid(RX_l, Position, 1)
                End If
            Next Position
            RX_l = CommandStringS
            CommandStringS = ""

            Position = 0
#End Region

            '*******************************************************************
            'This section is used for Haas machines.
            '*******************************************************************
            If Haas_query(CurrentThread) = True Then
                'Ignore the character that was sent to halt keycode sends.
                If RX_l = "Q500" Then
                    MonitorReturnLine_S = "IGNORED  -"
                    Return MonitorReturnLine_S
                End If

                Haas_query(CurrentThread) = False 'cancel the flag that we sent a query to the machine.
                'Disable the PC-DNC command, if the machine replies with this.
                If InStr(RX_l, "INVALID NUMBER") Then
                    Haas_query(CurrentThread) = False 'cancel the flag that we sent a query to the machine.

                    MonitorReturnLine_S = "IGNORED  -"
                    Return MonitorReturnLine_S
                End If

                If Microsoft.VisualBasic.Left(RX_l, 1) = Chr(2) Then '*STX* start of message.
                    If RX_l = Chr(2) & "STATUS, BUSY" & Chr(23) Then
                        'Currently the machine is busy (running)
                        If Haas_paused(CurrentThread) = True Then
                            Haas_paused(CurrentThread) = False
                            'We changed state from paused to running.
                            MonitorReturnLine_S = "MONITOR  -RUNNING"
                            Return MonitorReturnLine_S
                        Else
                            'If we were running earlier, then this would be a hidden state change.
                            If Haas_running(CurrentThread) = False Then
                                Haas_running(CurrentThread) = True
                                Haas_paused(CurrentThread) = False
                                Haas_alarm(CurrentThread) = False
                                'We changed state from idle to running.
                                MonitorReturnLine_S = "MONITOR  -RUNNING"
                                Return MonitorReturnLine_S
                            End If
                            MonitorReturnLine_S = ""
                            Return MonitorReturnLine_S
                        End If
                    End If
                    If Microsoft.VisualBasic.Left(RX_l, 9) = Chr(2) & "PROGRAM," Then 'Program, parts,running,O0.
                        Position = InStr(RX_l, "PARTS,")
                        If Position Then
                            Haas_counter(CurrentThread) = CUInt(Val(Mid(RX_l, Position + 6, Len(RX_l))))
                        End If
                        Position = InStr(RX_l, ",O")
                        If Position Then
                            Haas_program(CurrentThread) = Mid(RX_l, Position + 1, Len(RX_l))
                            Position = InStr(Haas_program(CurrentThread), ",")
                            If Position Then
                                Haas_program(CurrentThread) = Microsoft.VisualBasic.Left(Haas_program(CurrentThread), Position - 1)
                            End If
                        End If

                        'If we see Feed hold, then the machine is paused, both during the operation, and after the operation.  Feed hold toggles when the operator hits the feede hold button.
                        If InStr(RX_l, "FEED HOLD") Then
                            If Haas_paused(CurrentThread) = False Then
                                Haas_paused(CurrentThread) = True
                                Haas_alarm(CurrentThread) = False
                                Haas_running(CurrentThread) = False
                                MonitorReturnLine_S = "MONITOR  -PAUSED-FEED HOLD"
                                Return MonitorReturnLine_S
                            End If
                            MonitorReturnLine_S = ""
                            Return MonitorReturnLine_S
                        End If

                        'If we see Alarm, then the machine has an alarm.  It remains this way until cleared.
                        If InStr(RX_l, "ALARM ON") Then
                            If Haas_alarm(CurrentThread) = False Then
                                Haas_running(CurrentThread) = False
                                Haas_paused(CurrentThread) = False
                                Haas_alarm(CurrentThread) = True
                                MonitorReturnLine_S = "MONITOR  -ALARM"
                                Return MonitorReturnLine_S
                            End If
                            MonitorReturnLine_S = ""
                            Return MonitorReturnLine_S
                        End If

                        'If we see SINGBK STOP, then the machine has stopped after a block press.
                        If InStr(RX_l, "SINGBK STOP") Then
                            If Haas_paused(CurrentThread) = False Then
                                Haas_paused(CurrentThread) = True
                                Haas_alarm(CurrentThread) = False
                                Haas_running(CurrentThread) = False
                                MonitorReturnLine_S = "MONITOR  -PAUSED-SINGLE BLOCK"
                                Return MonitorReturnLine_S
                            End If
                            MonitorReturnLine_S = ""
                            Return MonitorReturnLine_S
                        End If

                        'If we see IDLE, then the machine is not executing a NC program, and is not in the alarm state.
                        If InStr(RX_l, "IDLE") Then
                            If Haas_running(CurrentThread) Or Haas_paused(CurrentThread) Or Haas_alarm(CurrentThread) Then
                                'We changed state from running to idle.
                                Haas_running(CurrentThread) = False
                                Haas_paused(CurrentThread) = False
                                Haas_alarm(CurrentThread) = False
                                MonitorReturnLine_S = "MONITOR  -IDLE"
                                Return MonitorReturnLine_S
                            Else
                                MonitorReturnLine_S = ""
                                Return MonitorReturnLine_S
                            End If
                        End If

                    End If
                End If
            End If

            'Redirect a command to another serial port if requested. ************************************************
            'This portion of code replaces the CRT exe which is used to redirect commands.
            'Here I will look for commands like "REDIR-MC_0" and "REDIR-CANCEL".
            Position = InStr(RX_l, "REDIR-")
            If Position Then
                Redirect_command(CurrentThread) = Trim(Mid(RX_l, Position + 6, Len(RX_l)))

                'Cancel the redirection request.
                If Redirect_command(CurrentThread) = "CANCEL" Then
                    Redirect_command(CurrentThread) = ""
                    Redirect_thread(CurrentThread) = CurrentThread
                End If

                If Not Redirect_command(CurrentThread) = "" Then
                    'Find the cnc machine with the requested name.

                    Call update_activity(CurrentThread, 77) '77 = "Waiting for redirect."

                    Redirect_thread(CurrentThread) = CurrentThread
                    For Position = 0 To 128
                        If UCase(Machine_name_Internal(Position)) = UCase(Redirect_command(CurrentThread)) Then Redirect_thread(CurrentThread) = Position
                    Next Position
                    'No such machine: the commands stay with this one
                    If Redirect_thread(CurrentThread) = CurrentThread Then Redirect_command(CurrentThread) = ""
                Else
                    Call update_activity(CurrentThread, 80) 'thread's redirection canceled.
                End If
                MonitorReturnLine_S = ""
                Return MonitorReturnLine_S
            End If

            'Redirect the command.  
            If Not Redirect_command(CurrentThread) = "" Then
                Redirected_command_for_me(Redirect_thread(CurrentThread)) = RX_l
                MonitorReturnLine_S = ""
                Return MonitorReturnLine_S

            End If


#Region "Check for commands"
            'see if ignored string.
            If RemoteCmds_Internal(CurrentThread).CommandStringToIgnore <> "" Then
                If InStr(RX_l, RemoteCmds_Internal(CurrentThread).CommandStringToIgnore) Then
                    MonitorReturnLine_S = "IGNORED  -" & RX_l
                    Return MonitorReturnLine_S
                End If
            End If



            'Figure out if the machine is replying that it received a block.
            If WaitForNextCommand(CurrentThread) = True Then
                WaitForNextCommand(CurrentThread) = False
                MonitorReturnLine_S = "MONITOR  -OPERATOR-" & RX_l
                Return MonitorReturnLine_S
            End If
            Position = InStr(RX_l, "OPERATOR-")
            If Position Then
                If Len(RX_l) = 9 Then 'Look for "OPERATOR-".  In most cases, this will be sent before any code is sent.
                    WaitForNextCommand(CurrentThread) = True
                    MonitorReturnLine_S = ""
                Else
                    MonitorReturnLine_S = "MONITOR  -" & RX_l
                End If
                Return MonitorReturnLine_S
            End If

            'Some machines respond with status on their own -- for example -- Japax.  So I handle those cases too.
            Position = InStr(RX_l, "STATUS-")
            If Position Then
                'Get the requested version from shared memory for the Nth software thread.
                Call Queue_Version_report(CurrentThread)
                Call update_activity(CurrentThread, 129) '129 = "Processing status request(s)."
                MonitorReturnLine_S = ""
                Return MonitorReturnLine_S
            End If

            'Get confirmation from the machine when requested by a foreign software package.
            Position = InStr(RX_l, "CONFIRM-")
            If Position Then
                Call Queue_Received_file_confirmation(CurrentThread, LastFileReceived(CurrentThread), BytesReceived(CurrentThread), LastLine(CurrentThread))
                Call update_activity(CurrentThread, 129) '129 = "Processing status request(s)."
                MonitorReturnLine_S = ""
                Return MonitorReturnLine_S
            End If

            Position = InStr(RX_l, "-BCM-")
            If Position Then
                ThisLine_S = Mid(RX_l, Position + 5, Len(RX_l))
                Barcode_machine(CurrentThread) = Microsoft.VisualBasic.Left(ThisLine_S, Len(ThisLine_S) - 5)
                Barcode_tool(CurrentThread) = Microsoft.VisualBasic.Right(ThisLine_S, 4)

                Call Send_barcode(CurrentThread, RX_l)

                'See if the tool change is complete.
                If Barcode_tool(CurrentThread) = "DONE" Then
                    Call update_activity(CurrentThread, 67)
                Else
                    Call update_activity(CurrentThread, 66) 'Handle requests for barcode data.
                End If

                MonitorReturnLine_S = ""
                Return MonitorReturnLine_S
            End If

            Position = InStr(RX_l, "-BCT-")
            If Position Then
                Barcode_tag(CurrentThread) = Mid(RX_l, Position + 5, Len(RX_l))
                Call Send_barcode(CurrentThread, RX_l)

                Call update_activity(CurrentThread, 65)
                MonitorReturnLine_S = ""
                Return MonitorReturnLine_S
            End If

            'Toolwear report
            Position = InStr(RX_l, "-TLW-")
            If Position Then
                Tool_number(CurrentThread) = Mid(RX_l, Position + 5, 4)
                Tool_wear(CurrentThread) = Mid(RX_l, Position + 10, Len(RX_l))
                ThisLine_S = Barcode_machine(CurrentThread)
                Barcode_machine(CurrentThread) = Machine_name_Internal(CurrentThread)
                Call Send_barcode(CurrentThread, RX_l)
                Barcode_machine(CurrentThread) = ThisLine_S

                Call update_activity(CurrentThread, 68)
                MonitorReturnLine_S = ""
                Return MonitorReturnLine_S
            End If

            'Handle the following statements sent by the machine:
            'MODE-AUTO
            'MODE--111
            'MODE-EDIT
            'MODE-INC
            'MODE-JOG
            'MODE-REF_PT

            Position = InStr(RX_l, "MODE-")
            If Position Then
                Machine_mode(CurrentThread) = Mid(RX_l, Position + 5, Len(RX_l))
                MonitorReturnLine_S = "MONITOR  -MODE-" & Machine_mode(CurrentThread)
                Return MonitorReturnLine_S
            End If


            Position = InStr(RX_l, "IDLE-SETUP")
            If Position Then
                Operator_status(CurrentThread) = "Setup"
                MonitorReturnLine_S = "MONITOR  -IDLE-Setup"
                Return MonitorReturnLine_S
            End If

            Position = InStr(RX_l, "IDLE-MAINT")
            If Position Then
                Operator_status(CurrentThread) = "Maintenance needed"
                MonitorReturnLine_S = "MONITOR  -IDLE-Maintenance needed"
                Return MonitorReturnLine_S
            End If

            Position = InStr(RX_l, "IDLE-STAFF")
            If Position Then
                Operator_status(CurrentThread) = "No staff available"
                MonitorReturnLine_S = "MONITOR  -IDLE-No staff available"
                Return MonitorReturnLine_S
            End If

            Position = InStr(RX_l, "IDLE-WORK")
            If Position Then
                Operator_status(CurrentThread) = "No work"
                MonitorReturnLine_S = "MONITOR  -IDLE-No work"
                Return MonitorReturnLine_S
            End If

            Position = InStr(RX_l, "IDLE-PROGRAMMING")
            If Position Then
                Operator_status(CurrentThread) = "Waiting for programming"
                MonitorReturnLine_S = "MONITOR  -IDLE-Waiting for programming"
                Return MonitorReturnLine_S
            End If

            Position = InStr(RX_l, "IDLE-MATERIAL")
            If Position Then
                Operator_status(CurrentThread) = "Waiting for material"
                MonitorReturnLine_S = "MONITOR  -IDLE-Waiting for material"
                Return MonitorReturnLine_S
            End If

            Position = InStr(RX_l, "IDLE-")
            If Position Then
                Operator_status(CurrentThread) = Mid(RX_l, Position + 5, Len(RX_l))
                MonitorReturnLine_S = "MONITOR  -IDLE-" & Operator_status(CurrentThread)
                Return MonitorReturnLine_S
            End If

            Position = InStr(RX_l, "PAUSED-")
            If Position Then
                Operator_status(CurrentThread) = Mid(RX_l, Position + 7, Len(RX_l))
                MonitorReturnLine_S = "MONITOR  -PAUSED-" & Operator_status(CurrentThread)
                If RemoteCmds_Internal(CurrentThread).MonitorWithHaasProtocol = True Then Haas_paused(CurrentThread) = True
                Return MonitorReturnLine_S
            End If

            Position = InStr(RX_l, "RESUME-")
            If Position Then
                Operator_status(CurrentThread) = Mid(RX_l, Position + 7, Len(RX_l))
                MonitorReturnLine_S = "MONITOR  -RESUME-"
                If RemoteCmds_Internal(CurrentThread).MonitorWithHaasProtocol = True Then Haas_paused(CurrentThread) = False
                Return MonitorReturnLine_S
            End If

            'Handle append commands.
            Position = InStr(RX_l, "APPEND-T-")
            If Position Then
                CommandStringS = Trim(Mid(RX_l, Position + 9, Len(RX_l)))
                CommandStringS = Parse_filename(CurrentThread, CommandStringS)

                If CommandStringS = "CANCEL" Then
                    Append_file(CurrentThread) = ""
                    Append_Timestamp(CurrentThread) = False
                    Call update_activity(CurrentThread, 79) 'Add strings to a file.
                Else
                    Append_file(CurrentThread) = CommandStringS
                    Append_Timestamp(CurrentThread) = True
                    Call update_activity(CurrentThread, 78) 'Add strings to a file.
                End If
                MonitorReturnLine_S = ""
                Return MonitorReturnLine_S
            End If

            Position = InStr(RX_l, "APPEND-")
            If Position Then
                CommandStringS = Trim(Mid(RX_l, Position + 7, Len(RX_l)))
                CommandStringS = Parse_filename(CurrentThread, CommandStringS)

                If CommandStringS = "CANCEL" Then
                    Append_file(CurrentThread) = ""
                    Append_Timestamp(CurrentThread) = False
                    Call update_activity(CurrentThread, 79) 'Add strings to a file.
                Else
                    Append_file(CurrentThread) = CommandStringS
                    Append_Timestamp(CurrentThread) = False
                    Call update_activity(CurrentThread, 78) 'Add strings to a file.
                End If
                MonitorReturnLine_S = ""
                Return MonitorReturnLine_S
            End If

            If Not Append_file(CurrentThread) = "" Then
                CommandStringS = Append_file(CurrentThread)

                'Add the input directory if a backslash is not found in the name.
                If InStr(CommandStringS, "\") = 0 And (RemoteCmds_Internal(CurrentThread).SubstituteBackslashCharacter = "" OrElse InStr(CommandStringS, RemoteCmds_Internal(CurrentThread).SubstituteBackslashCharacter) = 0) Then CommandStringS = Receive_dirs_internal(CurrentThread, 0) & "\" & CommandStringS

                'Call a user defined method.
                Call Append_to_file(CurrentThread, CommandStringS, RX_l)
                RaiseEvent AppendToFile(CurrentThread, CommandStringS, RX_l)
                MonitorReturnLine_S = ""
                Return MonitorReturnLine_S
            End If


            'If the machine requests a directory then get it!
            Nth_directory(CurrentThread) = 0
            CommandStringS = RemoteCmds_Internal(CurrentThread).Search_in_Nth_directory
            If Len(CommandStringS) Then
                Position = InStr(RX_l, CommandStringS)
                If Position Then
                    line = Mid(RX_l, Position + Len(CommandStringS), Len(RX_l))
                    CommandStringS = Mid(RX_l, 1, Position - 1)
                    If Len(line) Then Nth_directory(CurrentThread) = Val(line)


                    'Strip out the number from the front of the user_function.
                    For Position = 1 To Len(line)
                        If Asc(Mid(line, 1, 1)) > 47 And Asc(Mid(line, 1, 1)) < 58 Then
                            'Strip out the character if it is a number.
                            line = Mid(line, 2, Len(line))
                        Else
                            Exit For
                        End If
                    Next Position

                    RX_l = CommandStringS & line
                End If
            End If

            CommandStringS = RemoteCmds_Internal(CurrentThread).FileTransmitRequest
            If Len(CommandStringS) > 1 Then
                'look for the Transmit command.
                Position = InStr(RX_l, CommandStringS)
                If Position Then

                    line = Parse_filename(CurrentThread, Mid(RX_l, Position + Len(CommandStringS), Len(RX_l)))
                    'Add the prefix and suffix to the filename if requested.
                    line = Add_Prefix_Suffix_extension(CurrentThread, line)
                    MonitorReturnLine_S = "TRANSMIT -" & line 'Flag this machine as one to transmit to.
                    FileName(CurrentThread) = line
                    ContinuousDNC(CurrentThread) = False
                    Call Clear_Input_Buffer(CurrentThread)
                    Return MonitorReturnLine_S 'Exit with this flag.
                End If
            End If

            'Send directory(ies) <list> over serial port to the cnc machine.
            DirectoryToRequest(CurrentThread) = 0
            CommandStringS = RemoteCmds_Internal(CurrentThread).DirectoryRequest
            If Len(CommandStringS) Then
                Position = InStr(RX_l, CommandStringS)
                If Position Then
                    line = Mid(RX_l, Position + Len(CommandStringS), Len(RX_l))
                    If Len(line) Then DirectoryToRequest(CurrentThread) = Val(line)

                    CommandStringS = Create_directory_file(CurrentThread, DirectoryToRequest(CurrentThread), Nth_directory(CurrentThread))

                    If Not CommandStringS = "" Then
                        MonitorReturnLine_S = "DIRECTORY-" & CommandStringS
                        Call Clear_Input_Buffer(CurrentThread)
                        Return MonitorReturnLine_S
                    End If
                End If
            End If

            Position = InStr(RX_l, "GET-")
            If Position Then
                line = Parse_filename(CurrentThread, Mid(RX_l, Position + 4, Len(RX_l)))
                'Add the prefix and suffix to the filename if requested.
                line = Add_Prefix_Suffix_extension(CurrentThread, line)
                MonitorReturnLine_S = "TRANSMIT -" & line 'Flag this machine as one to transmit to.
                FileName(CurrentThread) = line
                ContinuousDNC(CurrentThread) = False
                Call Clear_Input_Buffer(CurrentThread)
                Return MonitorReturnLine_S 'Exit with this flag.
            End If

            'Respond to QM command.
            CommandStringS = RemoteCmds_Internal(CurrentThread).ContinuousDNCFileRequest
            If Len(CommandStringS) > 1 Then
                'Look for the ContinuousDNC command.
                Position = InStr(RX_l, CommandStringS)
                If Position Then

                    line = Parse_filename(CurrentThread, Mid(RX_l, Position + Len(CommandStringS), Len(RX_l)))
                    MonitorReturnLine_S = "TRANSMIT -" & line 'Flag this machine as one to transmit to.
                    ContinuousDNC(CurrentThread) = True
                    Call Clear_Input_Buffer(CurrentThread)
                    Return MonitorReturnLine_S 'Exit with this flag.
                End If
            End If


            'Look for the Receive command.
            CommandStringS = RemoteCmds_Internal(CurrentThread).FileReceiveRequest
            If Len(CommandStringS) > 1 Then
                'look for the Receive command.
                Position = InStr(RX_l, CommandStringS)
                If Position Then

                    line = Parse_filename(CurrentThread, Mid(RX_l, Position + Len(CommandStringS), Len(RX_l)))
                    'Add the prefix and suffix to the filename if requested.
                    line = Add_Prefix_Suffix_extensionRX(CurrentThread, line)

                    FileName(CurrentThread) = line
                    Call update_activity(CurrentThread, 8)
                    If InStr(line, ":") = 2 Then
                        MonitorReturnLine_S = "RECEIVE  -" & line
                    Else
                        MonitorReturnLine_S = "RECEIVE  -" & Receive_dirs_internal(CurrentThread, 0) & "\" & line
                    End If
                    Save_command_line(CurrentThread) = False
                    Call Clear_Input_Buffer(CurrentThread)
                    Return MonitorReturnLine_S 'Exit with this flag.
                End If
            End If

            Position = InStr(RX_l, "PUT-")
            If Position Then

                line = Parse_filename(CurrentThread, Mid(RX_l, Position + 4, Len(RX_l)))
                'Add the prefix and suffix to the filename if requested.
                line = Add_Prefix_Suffix_extensionRX(CurrentThread, line)

                FileName(CurrentThread) = line
                Call update_activity(CurrentThread, 8)
                If InStr(line, ":") = 2 Then
                    MonitorReturnLine_S = "RECEIVE  -" & line
                Else
                    MonitorReturnLine_S = "RECEIVE  -" & Receive_dirs_internal(CurrentThread, 0) & "\" & line
                End If
                Save_command_line(CurrentThread) = False
                Call Clear_Input_Buffer(CurrentThread)
                Return MonitorReturnLine_S 'Exit with this flag.
            End If


            'Here we have been asked to accept a receive request without a program number
            'from a machine.  If none is found, then start with 00001, and go up from
            'there.  This stops GE machines from asking for a file to receive every
            'pass through.  At least GE2 and GE3 store their whole program.
            If Len(RemoteCmds_Internal(CurrentThread).ProgramID1) = 0 And Len(RemoteCmds_Internal(CurrentThread).ProgramID2) = 0 And Len(RemoteCmds_Internal(CurrentThread).FileReceiveRequest) = 0 Then
                Position = 1
                CommandStringS = "00001"
                Do While File.Exists(Receive_dirs_internal(CurrentThread, 0) & "\" & Add_Prefix_Suffix_extensionRX(CurrentThread, CommandStringS))
                    Position = Position + 1
                    CommandStringS = Str(Position)
                    'Strip out the spaces.
                    If Microsoft.VisualBasic.Left(CommandStringS, 1) = " " Then CommandStringS = Mid(CommandStringS, 2, 5)

                    'Pad with 0.
                    Do While Len(CommandStringS) < 5
                        CommandStringS = "0" & CommandStringS
                    Loop
                Loop

                'So I have a 5 digit filename at this point.  Now parse it.
                CommandStringS = Add_Prefix_Suffix_extensionRX(CurrentThread, CommandStringS)
                FileName(CurrentThread) = CommandStringS
                Call update_activity(CurrentThread, 11)     'Ask to receive with the filename {filename} from the remote 
                MonitorReturnLine_S = "RECEIVE  -" & Receive_dirs_internal(CurrentThread, 0) & "\" & CommandStringS
                Save_command_line(CurrentThread) = True
                Return MonitorReturnLine_S
            End If

            If Len(RemoteCmds_Internal(CurrentThread).ProgramID1) > 1 Or RemoteCmds_Internal(CurrentThread).ProgramID1 = "(" Then
                Position = InStr(RX_l, RemoteCmds_Internal(CurrentThread).ProgramID1)
                If Position Then
                    If Not (RemoteCmds_Internal(CurrentThread).ProgramID1 = "(" AndAlso RemoteCmds_Internal(CurrentThread).PermitCommandsInComments = True) OrElse ((RemoteCmds_Internal(CurrentThread).FileTransmitRequest = "" OrElse (InStr(RX_l, RemoteCmds_Internal(CurrentThread).FileTransmitRequest) <= Position)) AndAlso (RemoteCmds_Internal(CurrentThread).FileReceiveRequest = "" OrElse (InStr(RX_l, RemoteCmds_Internal(CurrentThread).FileReceiveRequest) <= Position)) AndAlso (RemoteCmds_Internal(CurrentThread).ContinuousDNCFileRequest = "" OrElse (InStr(RX_l, RemoteCmds_Internal(CurrentThread).ContinuousDNCFileRequest) <= Position))) Then

                        line = Parse_filename(CurrentThread, Mid(RX_l, Position + Len(RemoteCmds_Internal(CurrentThread).ProgramID1) - 1, Len(RX_l)))
                        'Add the prefix and suffix to the filename if requested.
                        line = Add_Prefix_Suffix_extensionRX(CurrentThread, line)

                        FileName(CurrentThread) = line
                        Call update_activity(CurrentThread, 11)
                        Save_command_line(CurrentThread) = True
                        If InStr(line, ":") = 2 Then
                            MonitorReturnLine_S = "RECEIVE  -" & line
                        Else
                            MonitorReturnLine_S = "RECEIVE  -" & Receive_dirs_internal(CurrentThread, 0) & "\" & line
                        End If
                        Return MonitorReturnLine_S 'Redirect to store a file for future transmition.
                    End If
                End If
            End If

            If Len(RemoteCmds_Internal(CurrentThread).ProgramID2) > 1 Or RemoteCmds_Internal(CurrentThread).ProgramID2 = "(" Then
                Position = InStr(RX_l, RemoteCmds_Internal(CurrentThread).ProgramID2)
                If Position Then
                    If Not (RemoteCmds_Internal(CurrentThread).ProgramID2 = "(" AndAlso RemoteCmds_Internal(CurrentThread).PermitCommandsInComments = True) OrElse ((RemoteCmds_Internal(CurrentThread).FileTransmitRequest = "" OrElse (InStr(RX_l, RemoteCmds_Internal(CurrentThread).FileTransmitRequest) <= Position)) AndAlso (RemoteCmds_Internal(CurrentThread).FileReceiveRequest = "" OrElse (InStr(RX_l, RemoteCmds_Internal(CurrentThread).FileReceiveRequest) <= Position)) AndAlso (RemoteCmds_Internal(CurrentThread).ContinuousDNCFileRequest = "" OrElse (InStr(RX_l, RemoteCmds_Internal(CurrentThread).ContinuousDNCFileRequest) <= Position))) Then

                        line = Parse_filename(CurrentThread, Mid(RX_l, Position + Len(RemoteCmds_Internal(CurrentThread).ProgramID2) - 1, Len(RX_l)))
                        'Add the prefix and suffix to the filename if requested.
                        line = Add_Prefix_Suffix_extensionRX(CurrentThread, line)

                        FileName(CurrentThread) = line
                        Call update_activity(CurrentThread, 11)
                        Save_command_line(CurrentThread) = True
                        If InStr(line, ":") = 2 Then
                            MonitorReturnLine_S = "RECEIVE  -" & line
                        Else
                            MonitorReturnLine_S = "RECEIVE  -" & Receive_dirs_internal(CurrentThread, 0) & "\" & line
                        End If
                        Return MonitorReturnLine_S 'Redirect to store a file for future transmition.
                    End If
                End If
            End If

            'Ignore the Anilam "." command.  It is the C.R training mode.
            If InStr(RX_l, "ANILAM ELECTRONICS") Then
                MonitorReturnLine_S = "IGNORED  -"
                Return MonitorReturnLine_S
            End If

            If InStr(RX_l, "&HE:") Then
                MonitorReturnLine_S = ""
                Return MonitorReturnLine_S 'Ignore. (Okuma machines, see keycode "!")
            End If

            'Determine if there are any uncommented DNC commands present in the received string.  'If so, then abort the receive and switch to transmit mode.
            '1.  Locate the characters in the file which correspond to the request to transmit and receive.
            '2.  Create a list of the uncommented commands found in this string.
            '3.  A Receive command is given priority over a Transmit command.
            '4.  Find the uncommented command closest to the start of the line.  Find the character position (LowestPosition) also.
            '5.  Ignore Commands which are post-fixed with commented (parenthesis expressions).
            '6.  Then retrieve the commented file name which follows the character in LowestPosition.
            '7.  Execute this command.

            If Len(RemoteCmds_Internal(CurrentThread).FileTransmitRequest) = 1 Then FileTransmitSearch = InStr(RX_l, RemoteCmds_Internal(CurrentThread).FileTransmitRequest)
            If Len(RemoteCmds_Internal(CurrentThread).FileReceiveRequest) = 1 Then FileReceiveSearch = InStr(RX_l, RemoteCmds_Internal(CurrentThread).FileReceiveRequest)
            If Len(RemoteCmds_Internal(CurrentThread).ContinuousDNCFileRequest) = 1 Then ContinuousDNCSearch = InStr(RX_l, RemoteCmds_Internal(CurrentThread).ContinuousDNCFileRequest)
            If FileTransmitSearch Or FileReceiveSearch Or ContinuousDNCSearch Then
                If RemoteCmds_Internal(CurrentThread).PermitCommandsInComments Then
                    InsideComment = True
                Else
                    Position = InStr(RX_l, "(")
                    If Position Then
                        If (FileTransmitSearch And (FileTransmitSearch < Position)) Or (FileReceiveSearch And (FileReceiveSearch < Position)) Or (ContinuousDNCSearch And (ContinuousDNCSearch < Position)) Then
                            InsideComment = True
                        End If
                    Else
                        InsideComment = True
                    End If
                End If
            End If

            'Checks to see if a transmit or receive request is embedded in the file.
            'Such commands must be followed by a line return.
            For Position = 1 To Len(RX_l)
                ThisLine_S = Mid(RX_l, Position, 1)
                If ThisLine_S = "(" Then ParenthStack = True
                If ThisLine_S = ")" Then ParenthStack = False

                'Ignore embedded transmit and receive commands if they are within comments.  
                'If I am planning on permitting commands within comments, then I cannot ignore them here.
                If RemoteCmds_Internal(CurrentThread).PermitCommandsInComments = True Or ParenthStack = False Then
                    If ThisLine_S = RemoteCmds_Internal(CurrentThread).ProgramID1 And InsideComment = False Then
                        FilenameToInsert = Parse_filename(CurrentThread, Mid(RX_l, Position + 1, Len(RX_l)))

                        'Add the prefix and suffix to the filename if requested.
                        FilenameToInsert = Add_Prefix_Suffix_extensionRX(CurrentThread, FilenameToInsert)

                        FileName(CurrentThread) = FilenameToInsert
                        Call update_activity(CurrentThread, 11)
                        If Not InStr(FilenameToInsert, ":") = 2 Then FilenameToInsert = Receive_dirs_internal(CurrentThread, 0) & "\" & FilenameToInsert 'If no drive and colon is specified, then use the receive directory.
                        MonitorReturnLine_S = "RECEIVE  -" & FilenameToInsert
                        Save_command_line(CurrentThread) = True
                        Return MonitorReturnLine_S 'Redirect to store a file for future transmition.
                    End If

                    If ThisLine_S = RemoteCmds_Internal(CurrentThread).ProgramID2 And InsideComment = False Then
                        FilenameToInsert = Parse_filename(CurrentThread, Mid(RX_l, Position + 1, Len(RX_l)))

                        'Add the prefix and suffix to the filename if requested.
                        FilenameToInsert = Add_Prefix_Suffix_extensionRX(CurrentThread, FilenameToInsert)


                        FileName(CurrentThread) = FilenameToInsert
                        Call update_activity(CurrentThread, 11)      'Ask to receive with the filename {filename} from the remote 
                        If Not InStr(FilenameToInsert, ":") = 2 Then FilenameToInsert = Receive_dirs_internal(CurrentThread, 0) & "\" & FilenameToInsert 'If no drive and colon is specified, then use the receive directory.
                        MonitorReturnLine_S = "RECEIVE  -" & FilenameToInsert
                        Save_command_line(CurrentThread) = True
                        Return MonitorReturnLine_S 'Redirect to store a file for future transmition.
                    End If

                    'Look for the Transmit command.
                    If ThisLine_S = RemoteCmds_Internal(CurrentThread).FileTransmitRequest Then
                        line = Parse_filename(CurrentThread, Mid(RX_l, Position + 1, Len(RX_l)))

                        'Add the prefix and suffix to the filename if requested.
                        line = Add_Prefix_Suffix_extension(CurrentThread, line)

                        MonitorReturnLine_S = "TRANSMIT -" & line 'Flag this machine as one to transmit to.
                        ContinuousDNC(CurrentThread) = False
                        Call Clear_Input_Buffer(CurrentThread)
                        Return MonitorReturnLine_S 'Exit with this flag.
                    End If

                    'Respond to QM command.
                    If ThisLine_S = RemoteCmds_Internal(CurrentThread).ContinuousDNCFileRequest Then
                        line = Parse_filename(CurrentThread, Mid(RX_l, Position + 1, Len(RX_l)))

                        'Add the prefix and suffix to the filename if requested.
                        line = Add_Prefix_Suffix_extension(CurrentThread, line)

                        MonitorReturnLine_S = "TRANSMIT -" & line 'Flag this machine as one to transmit to.
                        ContinuousDNC(CurrentThread) = True
                        Call Clear_Input_Buffer(CurrentThread)
                        Return MonitorReturnLine_S 'Exit with this flag.
                    End If

                    'Look for the Receive command.
                    If ThisLine_S = RemoteCmds_Internal(CurrentThread).FileReceiveRequest Then
                        line = Parse_filename(CurrentThread, Mid(RX_l, Position + 1, Len(RX_l)))

                        'Add the prefix and suffix to the filename if requested.
                        line = Add_Prefix_Suffix_extensionRX(CurrentThread, line)

                        FileName(CurrentThread) = line
                        Call update_activity(CurrentThread, 11)
                        If Not InStr(line, ":") = 2 Then line = Receive_dirs_internal(CurrentThread, 0) & "\" & line 'If no drive and colon is specified, then use the receive directory.
                        MonitorReturnLine_S = "RECEIVE  -" & line
                        Save_command_line(CurrentThread) = False
                        Call Clear_Input_Buffer(CurrentThread)
                        Return MonitorReturnLine_S 'Exit with this flag.
                    End If


                End If
            Next Position

            'This section of code checks to see if the machine outputs to the screen that it is calculating geometry, and then is running a program (or some other
            'phrase).
            'If the machine outputs "! ENGAGED!", then this is the monitoring start command.
            'Or the text should be ignored.

            'Look for the monitor start command on a line.
            'Sent while the machine is writing to the disk.
            CommandStringS = RemoteCmds_Internal(CurrentThread).MonitorStartCommand
            If Not CommandStringS = "" Then
                If InStr(RX_l, CommandStringS) Then
                    MonitorReturnLine_S = "MONITOR  -Running"
                    Return MonitorReturnLine_S
                End If
            End If

            'Look for the monitor finish command on a line.
            'Sent when the machine is idle.
            CommandStringS = RemoteCmds_Internal(CurrentThread).MonitorFinishCommand
            If Not CommandStringS = "" Then
                If InStr(RX_l, CommandStringS) Then
                    MonitorReturnLine_S = "MONITOR  -Idle"
                    Return MonitorReturnLine_S
                End If
            End If

            'At this point, look for the program number in the 
            'line being searched.
            'What if no text is specified.  Then don't search.
            CommandStringS = RemoteCmds_Internal(CurrentThread).MonitorProgIDCommand
            If Not CommandStringS = "" Then
                Position = InStr(RX_l, CommandStringS)
                If Position Then
                    MonitorReturnLine_S = "MONITOR  -PROGRAM-" & Mid(RX_l, Position + Len(CommandStringS), Len(RX_l))
                    Return MonitorReturnLine_S
                End If
            End If
#End Region

            MonitorReturnLine_S = "IGNORED  -" & RX_l
        Catch ex As Exception
            RaiseEvent ExceptionThrown(CurrentThread, "Process_command", ex)
            MonitorReturnLine_S = ""
        End Try
        Return MonitorReturnLine_S
    End Function

#End Region
End Class
