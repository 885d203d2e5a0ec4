' Keeps per-thread runtime state for a multi-port serial handler: it snapshots one thread's
' settings, keeps that thread's file queue, reports machine monitor events and builds a character
' code table. Update_configurations copies the public SerialConfigs, RemoteCmds and IODirs entries
' into their _Internal copies and splits the comma-separated directory lists into slot arrays. The
' four queue methods edit the Queue array in place. Each of them that finishes a normal edit
' rebuilds MyThreadStatus from Status_Captions_internal, writes it with Write_status_files and
' raises QueueChanged. Errors are not rethrown; every method reports them through ExceptionThrown.
Imports System.Threading
Imports CommStudio

Partial Public Class RS232Class

    ''' <summary>
    ''' Copies each setting field by field, so the _Internal values are a snapshot taken at call
    ''' time and do not follow later edits to the public arrays until the next call. A setting added
    ''' to any of these structures needs its own line here or it will never reach the internal copy.
    ''' </summary>
    Private Sub Update_configurations(ByVal Currentthread As UShort, ByVal ThreadNumber As UShort)
        Dim Directory_list As String
        Dim Position As UInteger
        Dim Slot As UInteger

        Try

            Directory_list = ""
            Position = 0
            Slot = 0

            ' ThreadNumber chooses which entry is copied, while Currentthread is used only as the
            ' thread number in the error report.
            Machine_name_Internal(ThreadNumber) = Machine_name(ThreadNumber)

            SerialConfigs_Internal(ThreadNumber).ComPortNumber = SerialConfigs(ThreadNumber).ComPortNumber
            SerialConfigs_Internal(ThreadNumber).BaudRate = SerialConfigs(ThreadNumber).BaudRate
            SerialConfigs_Internal(ThreadNumber).DataBits = SerialConfigs(ThreadNumber).DataBits
            SerialConfigs_Internal(ThreadNumber).StopBits = SerialConfigs(ThreadNumber).StopBits
            SerialConfigs_Internal(ThreadNumber).SendCode = SerialConfigs(ThreadNumber).SendCode
            SerialConfigs_Internal(ThreadNumber).HandShake = SerialConfigs(ThreadNumber).HandShake
            SerialConfigs_Internal(ThreadNumber).Leader = SerialConfigs(ThreadNumber).Leader
            SerialConfigs_Internal(ThreadNumber).Trailer = SerialConfigs(ThreadNumber).Trailer
            SerialConfigs_Internal(ThreadNumber).SkipLinesThatContain = SerialConfigs(ThreadNumber).SkipLinesThatContain
            SerialConfigs_Internal(ThreadNumber).SkipLinesThatStartWith = SerialConfigs(ThreadNumber).SkipLinesThatStartWith
            SerialConfigs_Internal(ThreadNumber).SendWithoutXonAfterSeconds = SerialConfigs(ThreadNumber).SendWithoutXonAfterSeconds
            SerialConfigs_Internal(ThreadNumber).SkipDataUpto = SerialConfigs(ThreadNumber).SkipDataUpto
            SerialConfigs_Internal(ThreadNumber).SkipLinesAfter = SerialConfigs(ThreadNumber).SkipLinesAfter
            SerialConfigs_Internal(ThreadNumber).SkipCharactersAfter = SerialConfigs(ThreadNumber).SkipCharactersAfter
            SerialConfigs_Internal(ThreadNumber).ResetOnSafetyTimout = SerialConfigs(ThreadNumber).ResetOnSafetyTimout
            SerialConfigs_Internal(ThreadNumber).SafetyTimoutSeconds = SerialConfigs(ThreadNumber).SafetyTimoutSeconds
            SerialConfigs_Internal(ThreadNumber).IgnoreDataBeforeFirstEOB = SerialConfigs(ThreadNumber).IgnoreDataBeforeFirstEOB
            SerialConfigs_Internal(ThreadNumber).IgnoreDataAfterLastEOB = SerialConfigs(ThreadNumber).IgnoreDataAfterLastEOB
            SerialConfigs_Internal(ThreadNumber).IgnoreFadalChecksum = SerialConfigs(ThreadNumber).IgnoreFadalChecksum
            SerialConfigs_Internal(ThreadNumber).TimeoutWhenReceiving = SerialConfigs(ThreadNumber).TimeoutWhenReceiving
            SerialConfigs_Internal(ThreadNumber).ReceiveBlankLines = SerialConfigs(ThreadNumber).ReceiveBlankLines
            SerialConfigs_Internal(ThreadNumber).CMTmodeEnabled = SerialConfigs(ThreadNumber).CMTmodeEnabled
            SerialConfigs_Internal(ThreadNumber).RetryPortOpenEveryMinutes = SerialConfigs(ThreadNumber).RetryPortOpenEveryMinutes
            SerialConfigs_Internal(ThreadNumber).MoxaHandshakeMethod = SerialConfigs(ThreadNumber).MoxaHandshakeMethod
            SerialConfigs_Internal(ThreadNumber).Characters2MaskWhenSending = SerialConfigs(ThreadNumber).Characters2MaskWhenSending
            SerialConfigs_Internal(ThreadNumber).Characters2MaskwhenReceiving = SerialConfigs(ThreadNumber).Characters2MaskwhenReceiving
            SerialConfigs_Internal(ThreadNumber).EOBstring = SerialConfigs(ThreadNumber).EOBstring
            SerialConfigs_Internal(ThreadNumber).ExpectIDonLine = SerialConfigs(ThreadNumber).ExpectIDonLine
            SerialConfigs_Internal(ThreadNumber).SendBlankLines = SerialConfigs(ThreadNumber).SendBlankLines
            SerialConfigs_Internal(ThreadNumber).ForceUpperCase = SerialConfigs(ThreadNumber).ForceUpperCase
            SerialConfigs_Internal(ThreadNumber).TimeDelayBetweenCharactersMS = SerialConfigs(ThreadNumber).TimeDelayBetweenCharactersMS
            SerialConfigs_Internal(ThreadNumber).TimeDelayBetweenBlocksMS = SerialConfigs(ThreadNumber).TimeDelayBetweenBlocksMS
            SerialConfigs_Internal(ThreadNumber).LimitTimeDelayToFirstBlock = SerialConfigs(ThreadNumber).LimitTimeDelayToFirstBlock
            SerialConfigs_Internal(ThreadNumber).SendXonEvery2Sec = SerialConfigs(ThreadNumber).SendXonEvery2Sec
            SerialConfigs_Internal(ThreadNumber).DontTimeOutonRX = SerialConfigs(ThreadNumber).DontTimeOutonRX
            SerialConfigs_Internal(ThreadNumber).TimeDelayAfterFileSend = SerialConfigs(ThreadNumber).TimeDelayAfterFileSend
            SerialConfigs_Internal(ThreadNumber).MemoryProtectKeyControl = SerialConfigs(ThreadNumber).MemoryProtectKeyControl
            SerialConfigs_Internal(ThreadNumber).PrintAfterFileTX = SerialConfigs(ThreadNumber).PrintAfterFileTX
            SerialConfigs_Internal(ThreadNumber).PrintAfterFileRX = SerialConfigs(ThreadNumber).PrintAfterFileRX
            SerialConfigs_Internal(ThreadNumber).HaltResetEveryMinutes = SerialConfigs(ThreadNumber).HaltResetEveryMinutes
            SerialConfigs_Internal(ThreadNumber).DeviceDriverHandshaking = SerialConfigs(ThreadNumber).DeviceDriverHandshaking
            SerialConfigs_Internal(ThreadNumber).Use_CALL_statements = SerialConfigs(ThreadNumber).Use_CALL_statements
            SerialConfigs_Internal(ThreadNumber).Skip_M02_M30_in_CALL_statements = SerialConfigs(ThreadNumber).Skip_M02_M30_in_CALL_statements
            SerialConfigs_Internal(ThreadNumber).RS491 = SerialConfigs(ThreadNumber).RS491
            SerialConfigs_Internal(ThreadNumber).Separate_files_by_IDs = SerialConfigs(ThreadNumber).Separate_files_by_IDs

            ' Remote command settings follow the same one-line-per-field pattern as the serial
            ' settings above.
            RemoteCmds_Internal(ThreadNumber).ProgramID1 = RemoteCmds(ThreadNumber).ProgramID1
            RemoteCmds_Internal(ThreadNumber).ProgramID2 = RemoteCmds(ThreadNumber).ProgramID2
            RemoteCmds_Internal(ThreadNumber).FileTransmitRequest = RemoteCmds(ThreadNumber).FileTransmitRequest
            RemoteCmds_Internal(ThreadNumber).FileReceiveRequest = RemoteCmds(ThreadNumber).FileReceiveRequest
            RemoteCmds_Internal(ThreadNumber).DirectoryRequest = RemoteCmds(ThreadNumber).DirectoryRequest
            RemoteCmds_Internal(ThreadNumber).Search_in_Nth_directory = RemoteCmds(ThreadNumber).Search_in_Nth_directory
            RemoteCmds_Internal(ThreadNumber).ResetFromPausedState = RemoteCmds(ThreadNumber).ResetFromPausedState
            RemoteCmds_Internal(ThreadNumber).ContinuousDNCFileRequest = RemoteCmds(ThreadNumber).ContinuousDNCFileRequest
            RemoteCmds_Internal(ThreadNumber).CommandStringToIgnore = RemoteCmds(ThreadNumber).CommandStringToIgnore
            RemoteCmds_Internal(ThreadNumber).SubstituteColonCharacter = RemoteCmds(ThreadNumber).SubstituteColonCharacter
            RemoteCmds_Internal(ThreadNumber).SubstituteBackslashCharacter = RemoteCmds(ThreadNumber).SubstituteBackslashCharacter
            RemoteCmds_Internal(ThreadNumber).LoadFromQueueAfterOneCycle = RemoteCmds(ThreadNumber).LoadFromQueueAfterOneCycle
            RemoteCmds_Internal(ThreadNumber).PermitCommandsInComments = RemoteCmds(ThreadNumber).PermitCommandsInComments
            RemoteCmds_Internal(ThreadNumber).ClearQueueWhenFileIsRequested = RemoteCmds(ThreadNumber).ClearQueueWhenFileIsRequested
            RemoteCmds_Internal(ThreadNumber).MonitorThisPort = RemoteCmds(ThreadNumber).MonitorThisPort
            RemoteCmds_Internal(ThreadNumber).MonitorWithRemoteCommands = RemoteCmds(ThreadNumber).MonitorWithRemoteCommands
            RemoteCmds_Internal(ThreadNumber).MonitorwithPin8 = RemoteCmds(ThreadNumber).MonitorwithPin8
            RemoteCmds_Internal(ThreadNumber).MonitorInDripFeed = RemoteCmds(ThreadNumber).MonitorInDripFeed
            RemoteCmds_Internal(ThreadNumber).MonitorWithHaasProtocol = RemoteCmds(ThreadNumber).MonitorWithHaasProtocol
            RemoteCmds_Internal(ThreadNumber).MonitorStartCommand = RemoteCmds(ThreadNumber).MonitorStartCommand
            RemoteCmds_Internal(ThreadNumber).MonitorFinishCommand = RemoteCmds(ThreadNumber).MonitorFinishCommand
            RemoteCmds_Internal(ThreadNumber).MonitorProgIDCommand = RemoteCmds(ThreadNumber).MonitorProgIDCommand
            RemoteCmds_Internal(ThreadNumber).ControlMemoryKeySw = RemoteCmds(ThreadNumber).ControlMemoryKeySw
            RemoteCmds_Internal(ThreadNumber).RedirectRemoteCommand = RemoteCmds(ThreadNumber).RedirectRemoteCommand
            RemoteCmds_Internal(ThreadNumber).AdvanceQonRemoteReset = RemoteCmds(ThreadNumber).AdvanceQonRemoteReset
            RemoteCmds_Internal(ThreadNumber).LaunchApplication = RemoteCmds(ThreadNumber).LaunchApplication
            RemoteCmds_Internal(ThreadNumber).Application2Launch = RemoteCmds(ThreadNumber).Application2Launch
            RemoteCmds_Internal(ThreadNumber).CMTReply = RemoteCmds(ThreadNumber).CMTReply
            RemoteCmds_Internal(ThreadNumber).UseKeyWordSearch = RemoteCmds(ThreadNumber).UseKeyWordSearch

            ' Blanks every slot first, so a shorter list does not leave entries from an earlier,
            ' longer list behind.
            For Position = 0 To 128
                Send_dirs_internal(ThreadNumber, Position) = ""
                Receive_dirs_internal(ThreadNumber, Position) = ""
            Next

            'RX Dirs...
            IODirs_Internal(ThreadNumber).ReceivedFileDirectory = IODirs(ThreadNumber).ReceivedFileDirectory

            ' Splits the list on commas with no trimming. For example, "C:\a,D:\b" gives slot 0
            ' "C:\a" and slot 1 "D:\b". An empty list leaves only slot 0 set to "", and a trailing
            ' comma leaves an empty last slot.
            Directory_list = IODirs(ThreadNumber).ReceivedFileDirectory
            Position = 0
            Slot = 0
            ' InStr returns 0 when there is no comma, which ends the loop. The text after the last
            ' comma is stored after the loop.
            Position = InStr(Directory_list, ",")
            Do Until (Position = 0)
                Receive_dirs_internal(ThreadNumber, Slot) = Left(Directory_list, Position - 1)
                Slot = Slot + 1
                ' Mid starting just past the comma, with the full length as its count, keeps the
                ' whole rest of the list.
                Directory_list = Mid(Directory_list, Position + 1, Len(Directory_list))
                Position = InStr(Directory_list, ",")
            Loop
            Receive_dirs_internal(ThreadNumber, Slot) = Directory_list

            'TX Dirs..
            IODirs_Internal(ThreadNumber).SendFileDirectory = IODirs(ThreadNumber).SendFileDirectory

            ' Same split as the receive list.
            Directory_list = IODirs(ThreadNumber).SendFileDirectory
            Position = 0
            Slot = 0
            Position = InStr(Directory_list, ",")
            Do Until (Position = 0)
                Send_dirs_internal(ThreadNumber, Slot) = Left(Directory_list, Position - 1)
                Slot = Slot + 1
                Directory_list = Mid(Directory_list, Position + 1, Len(Directory_list))
                Position = InStr(Directory_list, ",")
            Loop
            ' Stores the final piece. With no comma at all, the whole send list lands in slot 0.
            Send_dirs_internal(ThreadNumber, Slot) = Directory_list

            ' The remaining directory and file-name settings are copied unchanged, without any
            ' splitting.
            IODirs_Internal(ThreadNumber).AutoQueueDirectory = IODirs(ThreadNumber).AutoQueueDirectory
            IODirs_Internal(ThreadNumber).ActivityLogDirectory = IODirs(ThreadNumber).ActivityLogDirectory
            IODirs_Internal(ThreadNumber).ActivityLogMaxSizeKB = IODirs(ThreadNumber).ActivityLogMaxSizeKB
            IODirs_Internal(ThreadNumber).SearchChildDirectories = IODirs(ThreadNumber).SearchChildDirectories
            IODirs_Internal(ThreadNumber).SearchWithinFilesForID = IODirs(ThreadNumber).SearchWithinFilesForID
            IODirs_Internal(ThreadNumber).AutoFileRename = IODirs(ThreadNumber).AutoFileRename
            IODirs_Internal(ThreadNumber).TruncateCharacters = IODirs(ThreadNumber).TruncateCharacters
            IODirs_Internal(ThreadNumber).FileNotFoundMessageFile = IODirs(ThreadNumber).FileNotFoundMessageFile
            IODirs_Internal(ThreadNumber).ReplyPrefix = IODirs(ThreadNumber).ReplyPrefix

            IODirs_Internal(ThreadNumber).ConfirmationPrefix = IODirs(ThreadNumber).ConfirmationPrefix

            IODirs_Internal(ThreadNumber).FileExtensionsRX = IODirs(ThreadNumber).FileExtensionsRX
            IODirs_Internal(ThreadNumber).FileExtensionsTX = IODirs(ThreadNumber).FileExtensionsTX

            IODirs_Internal(ThreadNumber).FileExtensionsCMT = IODirs(ThreadNumber).FileExtensionsCMT
            IODirs_Internal(ThreadNumber).FileExtensionsBIN = IODirs(ThreadNumber).FileExtensionsBIN
            IODirs_Internal(ThreadNumber).FileNamePrefix = IODirs(ThreadNumber).FileNamePrefix
            IODirs_Internal(ThreadNumber).FileNameSuffix = IODirs(ThreadNumber).FileNameSuffix
            IODirs_Internal(ThreadNumber).CMTFileNamePrefix = IODirs(ThreadNumber).CMTFileNamePrefix
            IODirs_Internal(ThreadNumber).CMTFileNameSuffix = IODirs(ThreadNumber).CMTFileNameSuffix
            IODirs_Internal(ThreadNumber).CMTSequentialNames = IODirs(ThreadNumber).CMTSequentialNames
            IODirs_Internal(ThreadNumber).CMTMachineType = IODirs(ThreadNumber).CMTMachineType
            IODirs_Internal(ThreadNumber).SendID = IODirs(ThreadNumber).SendID
            IODirs_Internal(ThreadNumber).SendAfterID = IODirs(ThreadNumber).SendAfterID
            IODirs_Internal(ThreadNumber).SaveAbreviatedActivityLog = IODirs(ThreadNumber).SaveAbreviatedActivityLog
        Catch ex As Exception
            ' Reports the error under Currentthread, not ThreadNumber, so a failure partway
            ' through leaves some fields already copied and the rest unchanged.
            RaiseEvent ExceptionThrown(Currentthread, "Update_configurations", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Puts Fname at the front of the queue. Three placeholder heads are replaced in place instead
    ''' of being pushed back: the file-not-found message file, and the scratchpad status and receive
    ''' confirmation files built from Str(currentthread). Str puts a leading space before a
    ''' non-negative number, so these paths must be built the same way wherever they are created.
    ''' </summary>
    Sub Add_2_Top_Of_Queue(ByVal currentthread As UShort, ByVal Fname As String)
        Dim i As Integer = 0
        Dim Last_used As Integer = 0
        Try
            If (Queue(currentthread, 0) = IODirs_Internal(currentthread).FileNotFoundMessageFile) Then
                Queue(currentthread, 0) = Fname
                ' The placeholder exits return before the status update and QueueChanged, so
                ' listeners are not told about this replacement.
                Exit Sub
            End If
            If (Queue(currentthread, 0) = (Scratchpad_directory & "\Version and status of thread " & Str(currentthread))) Then
                Queue(currentthread, 0) = Fname
                Exit Sub
            End If
            If Queue(currentthread, 0) = (Scratchpad_directory & "\Received file confirmation for thread " & Str(currentthread)) Then
                Queue(currentthread, 0) = Fname
                Exit Sub
            End If

            ' Finds the first empty slot. Entries after a gap are never moved.
            Do While Queue(currentthread, i) <> ""
                i = i + 1
            Loop
            Last_used = i
            ' Shifts from the bottom up so that no entry is overwritten before it has been copied.
            ' With ["A","B",""], Last_used is 2: slot 2 gets "B", slot 1 gets "A", and Fname goes
            ' into slot 0.
            For i = Last_used To 1 Step -1
                Queue(currentthread, i) = Queue(currentthread, i - 1)
            Next
            Queue(currentthread, 0) = Fname
            ' Status defaults to caption 4 and becomes caption 5 plus the head entry whenever slot
            ' 0 holds a name. The same block appears in every queue method.
            MyThreadStatus(currentthread) = Status_Captions_internal(4)
            MyMachineStatus(currentthread) = ""
            If (Queue(currentthread, 0) <> "") Then
                MyThreadStatus(currentthread) = Status_Captions_internal(5) & Queue(currentthread, 0)
            End If
            ' The status file is written before QueueChanged is raised, so handlers of that event
            ' see the updated status text.
            Write_status_files(currentthread, MyThreadStatus(currentthread))
            RaiseEvent QueueChanged(currentthread)
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Add_2_Top_Of_Queue", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends Fname at the first empty slot. Unlike Add_2_Top_Of_Queue, it does not check for
    ''' placeholder entries.
    ''' </summary>
    Sub Add_2_Bottom_Of_Queue(ByVal currentthread As UShort, ByVal Fname As String)
        Dim i As Integer = 0
        Dim Last_used As Integer = 0
        Try
            ' Stops at the first "" it finds, so an empty Fname added here ends the queue as later
            ' scans see it.
            Do While Queue(currentthread, i) <> ""
                i = i + 1
            Loop

            Last_used = i

            ' After this write the head is unchanged unless the queue was empty, in which case
            ' Fname becomes the new head and shows in the status.
            Queue(currentthread, Last_used) = Fname
            MyThreadStatus(currentthread) = Status_Captions_internal(4)
            MyMachineStatus(currentthread) = ""
            If (Queue(currentthread, 0) <> "") Then
                MyThreadStatus(currentthread) = Status_Captions_internal(5) & Queue(currentthread, 0)
            End If
            Write_status_files(currentthread, MyThreadStatus(currentthread))
            RaiseEvent QueueChanged(currentthread)

        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Add_2_Bottom_Of_Queue", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Empties slots 0 through 128 and then publishes the change like the other queue methods.
    ''' </summary>
    Sub Clear_queue(ByVal currentthread As UShort)
        Dim Index As UInteger = 0
        Try
            Index = 0
            Do Until (Index > 128)
                Queue(currentthread, Index) = ""
                Index = Index + 1
            Loop
            ' Slot 0 was just cleared, so the status is left at Status_Captions_internal(4).
            MyThreadStatus(currentthread) = Status_Captions_internal(4)
            MyMachineStatus(currentthread) = ""
            If (Queue(currentthread, 0) <> "") Then
                MyThreadStatus(currentthread) = Status_Captions_internal(5) & Queue(currentthread, 0)
            End If

            Write_status_files(currentthread, MyThreadStatus(currentthread))
            RaiseEvent QueueChanged(currentthread)

        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Clear_Queue", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the head by shifting every entry up by one slot, so slot 1 becomes the new head.
    ''' </summary>
    Sub Advance_queue(ByVal currentthread As UShort)
        Dim Index As Integer = 0
        Try
            ' Each step copies slot Index+1 into slot Index, so the last pass reads slot 128.
            For Index = 0 To 127
                Queue(currentthread, Index) = Queue(currentthread, (Index + 1))
            Next
            ' Of the queue methods here, only this one sets QueueHasChanged on Thread_command, in
            ' addition to raising QueueChanged.
            Thread_command(currentthread).QueueHasChanged = True
            MyThreadStatus(currentthread) = Status_Captions_internal(4)
            MyMachineStatus(currentthread) = ""
            If (Queue(currentthread, 0) <> "") Then
                MyThreadStatus(currentthread) = Status_Captions_internal(5) & Queue(currentthread, 0)
            End If

            Write_status_files(currentthread, MyThreadStatus(currentthread))

            RaiseEvent QueueChanged(currentthread)
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Advance_queue", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Raises a Monitor_data event for a machine state string d, but only when monitoring is on for
    ''' the port. It also records d as the machine status and rewrites the thread's status file.
    ''' </summary>
    Private Sub Send_Monitor_Data(ByVal CurrentThread As UShort, ByVal d As String)
        Dim DataSource As String = ""
        Dim BeginningOrEndOfCycle As String = ""

        Dim Caption_length As UInteger = 0
        Try
            If RemoteCmds_Internal(CurrentThread).MonitorThisPort = True Then
                ' Uses the machine name as the source when no redirect is set, or when d contains
                ' "DELETE" or "RENAME-". Otherwise the redirect target is reported as the source.
                If (Redirect_command(CurrentThread) = "") Or ((InStr(d, "DELETE") <> 0) Or (InStr(d, "RENAME-") <> 0)) Then
                    DataSource = Machine_name_Internal(CurrentThread)
                Else
                    DataSource = Redirect_command(CurrentThread)
                End If
                ' Only "Running" and "Idle" produce a cycle caption; any other d leaves the
                ' caption empty unless the PROGRAM- case below applies.
                If (d = "Running") Then
                    BeginningOrEndOfCycle = "Beginning of cycle :"
                End If
                If (d = "Idle") Then
                    BeginningOrEndOfCycle = "Finish of cycle :"
                End If
                ' Pads the caption to 36 characters before the timestamp. For example, "Beginning
                ' of cycle :" is 20 characters long, so 16 spaces are added; "Finish of cycle :"
                ' is 17, so it gets 19.
                Caption_length = Len(BeginningOrEndOfCycle)
                If (Caption_length <> 0) Then
                    BeginningOrEndOfCycle = BeginningOrEndOfCycle & Space(36 - Caption_length)
                    ' HH gives 24-hour hours, here and in the event payload below.
                    BeginningOrEndOfCycle = BeginningOrEndOfCycle & Format(Now, "MM-dd-yyyy  HH:mm:ss")
                End If
                ' The prefix test ignores case. For example, "program-1234" gives "Program ID:
                ' 1234" because Mid starts at character 9, right after the prefix. This replaces
                ' any cycle caption, although "Running" and "Idle" can never match here.
                If UCase(Left(d, 8)) = "PROGRAM-" Then
                    BeginningOrEndOfCycle = "Program ID: " & Mid(d, 9, Len(d))
                End If

                ' The payload is "source|yyyy-MM-dd HH:mm:ss|data"; a "|" inside the source or
                ' data would add extra fields.
                RaiseEvent Monitor_data(CurrentThread, (DataSource & "|" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "|" & d), BeginningOrEndOfCycle)
                ' The status file gets MyThreadStatus, which holds the queue text; d is kept
                ' separately in MyMachineStatus.
                MyMachineStatus(CurrentThread) = d
                Write_status_files(CurrentThread, MyThreadStatus(CurrentThread))
            End If
        Catch ex As Exception
            RaiseEvent ExceptionThrown(CurrentThread, "Send_Monitor_data", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds CE as a character-to-code table and RE as its reverse. It is not tied to any thread,
    ''' so it reports errors under thread number 9999.
    ''' </summary>
    Private Sub Setup_EIA_array()
        Dim index As Integer = 0
        Try

            ' Some codes are assigned to more than one character, for example &H10 to both space
            ' and the null character, and &H46 to both ":" and "O".
            CE(Asc(" ")) = &H10
            CE(Asc("$")) = &H5B
            CE(Asc("%")) = &HB
            CE(Asc("&")) = &HE
            CE(Asc("(")) = &H1A
            CE(Asc(")")) = &H4A
            CE(Asc(vbLf)) = &H80
            CE(Asc(vbNullChar)) = &H10
            CE(Asc(":")) = &H46
            CE(AscW("Ñ")) = &H3E
            CE(Asc("[")) = &H2C
            CE(Asc("]")) = &H7C
            CE(Asc("{")) = &H7C
            CE(Asc("}")) = &H7A
            CE(Asc(vbTab)) = &H3E
            CE(Asc(vbBack)) = &H2A
            CE(18) = &H4C
            CE(20) = &H2F
            CE(Asc("+")) = &H70
            CE(Asc(",")) = &H3B
            CE(Asc("-")) = &H40
            CE(Asc(".")) = &H6B
            CE(Asc("/")) = &H31
            CE(Asc("0")) = &H20
            CE(Asc("1")) = 1
            CE(Asc("2")) = 2
            CE(Asc("3")) = &H13
            CE(Asc("4")) = 4
            CE(Asc("5")) = &H15
            CE(Asc("6")) = &H16
            CE(Asc("7")) = 7
            CE(Asc("8")) = 8
            CE(Asc("9")) = &H19
            CE(Asc("A")) = &H61
            CE(Asc("B")) = &H62
            CE(Asc("C")) = &H73
            CE(Asc("D")) = &H64
            CE(Asc("E")) = &H75
            CE(Asc("F")) = &H76
            CE(Asc("G")) = &H67
            CE(Asc("H")) = &H68
            CE(Asc("I")) = &H79
            CE(Asc("J")) = &H51
            CE(Asc("K")) = &H52
            CE(Asc("L")) = &H43
            CE(Asc("M")) = &H54
            CE(Asc("N")) = &H45
            CE(Asc("O")) = &H46
            CE(Asc("P")) = &H57
            CE(Asc("Q")) = &H58
            CE(Asc("R")) = &H49
            CE(Asc("S")) = &H32
            CE(Asc("T")) = &H23
            CE(Asc("U")) = &H34
            CE(Asc("V")) = &H25
            CE(Asc("W")) = &H26
            CE(Asc("X")) = &H37
            CE(Asc("Y")) = &H38
            CE(Asc("Z")) = 41

            ' Inverts CE by scanning every index from 0 to 255. When several characters share a
            ' code, the highest index is written last and wins, so RE(&H46) ends up holding
            ' Asc("O"), which is 79, not Asc(":"), which is 58.
            For index = 0 To 255
                RE(CE(index)) = index
                ' Also maps each code with bit &H10 cleared back to the same character. These
                ' masked entries can overwrite earlier entries, and later ones can overwrite them.
                RE(CE(index) And &HEF) = index
            Next

            ' Lowercase letters are copied from uppercase only after RE has been built, so
            ' decoding through RE always gives uppercase letters.
            For index = Asc("a") To Asc("z")
                CE(index) = CE(index - 32)
            Next

        Catch ex As System.Exception
            RaiseEvent ExceptionThrown(9999, "Setup_EIA_array", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reports a barcode through the same Monitor_data event and "source|time|data" layout as
    ''' Send_Monitor_Data, passing the barcode as both the data and the caption. It does not check
    ''' MonitorThisPort and does not update the status files.
    ''' </summary>
    Private Sub Send_barcode(ByVal CurrentThread As UShort, ByVal barcodestring As String)
        Try
            ' Recorded like monitor data, for the machine in Barcode_machine.
            RaiseEvent Monitor_data(CurrentThread, Barcode_machine(CurrentThread) & "|" & Format(Now, "yyyy-MM-dd hh:mm:ss") & "|" & barcodestring, barcodestring)
        Catch ex As System.Exception
            RaiseEvent ExceptionThrown(CurrentThread, "Send_barcode", ex)
        End Try
    End Sub

End Class
