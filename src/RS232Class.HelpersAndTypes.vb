Option Explicit On

Imports CommStudio
Imports System.Threading
Imports System.IO

Partial Public Class RS232Class

#Region "COM Port Variables and Events"

    ''' <summary>
    ''' Writes received terminal text to the port's "Terminal RX data for" file in the scratchpad
    ''' directory. If the write fails, the text is held and written ahead of the next text that
    ''' succeeds, so nothing is lost while the file is unavailable.
    ''' </summary>
    Private Sub Send_Terminal_RX_data(ByVal currentthread As UInt16, ByVal SendText As String)
        Dim file_name As String = ""
        ' Static keeps the held text between calls, one entry per port.
        Static PreviousData(128) As String
        Dim NewData As String
        Try
            file_name = Me.Scratchpad_directory & "\Terminal RX data for " & Me.Machine_name(currentthread)
            TempWriter(currentthread) = New StreamWriter(file_name, True)
            NewData = PreviousData(currentthread) & SendText
            TempWriter(currentthread).Write(NewData)
            TempWriter(currentthread).Close()
            ' Cleared only after Close has succeeded; a failure on any step above keeps the text
            ' for the next call.
            PreviousData(currentthread) = ""
        Catch ex As Exception
            'see if file has been deleted due to miss-click
            PreviousData(currentthread) = PreviousData(currentthread) & SendText
        End Try
    End Sub
    ''' <summary>
    ''' Each call writes an empty line first, so every entry is separated from the previous one by a
    ''' blank line. Failures are reported through ExceptionThrown and never thrown to the caller.
    ''' </summary>
    Private Sub Append_to_file(ByVal currentthread As UInt16, ByVal Fname As String, ByVal AppendText As String)
        Try
            TempWriter(currentthread) = New StreamWriter(Fname, True)
            TempWriter(currentthread).WriteLine()
            If Append_Timestamp(currentthread) Then AppendText = Format(Now, "yyyy-MM-dd HH:mm:ss") & "|" & AppendText
            TempWriter(currentthread).WriteLine(AppendText)
            TempWriter(currentthread).Close()
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Append_to_file", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Discards incoming bytes until the port has been quiet for one 100 ms interval, or a reset or
    ''' halt is requested for this port.
    ''' </summary>
    Private Sub Clear_Input_Buffer(ByVal currentthread As UInt16)
        'this routine was added to address the loss of 1st 10 characters on the report
        'It was found that the line feed typed into the com port was causing the problem
        Dim ByteToReceive As Byte
        Dim i As Integer
        Dim Chars2Read As Integer
        ' Gives trailing characters such as the line feed time to arrive before the first check;
        ' without it they could be read as report data.
        Thread.Sleep(100)
        Chars2Read = SerialComm(currentthread).Available
        ' Or evaluates all three conditions every pass; any one of them ends the loop.
        Do Until Chars2Read = 0 Or Thread_command(currentthread).ResetFile Or Thread_command(currentthread).HaltResetThread
            For i = 1 To Chars2Read
                ByteToReceive = CByte(SerialComm(currentthread).Read)
            Next i
            Thread.Sleep(100)
            Chars2Read = SerialComm(currentthread).Available
        Loop
    End Sub
    Private Sub Timer1B_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Timer1B_tick()
    End Sub

    ''' <summary>
    ''' TimerKickMe(i) holds the TimerCount value at which port i's safety timeout expires.
    ''' TimerCount is incremented before the compare, so it is at least 1 and an entry of 0 never
    ''' matches.
    ''' </summary>
    Private Sub Timer1B_tick()
        Dim i As UInt32
        Try
            'this procedure is called every 1 seconds from within the RS232ServiceClass
            TimerCount += 1
            ' Visits ports 0 to 128, so every array indexed here must have index 128. An exception
            ' ends the loop silently, and the remaining ports wait for the next tick.
            For i = 0 To 128
                If TimerKickMe(i) = TimerCount Then
                    If SerialConfigs_Internal(i).ResetOnSafetyTimout Then
                        ' Thread_command holds structures, so this sets the field on the array
                        ' element itself. Copying the element into a local first would lose the
                        ' change.
                        Thread_command(i).ResetFile = True
                        SerialComm(i).Xon = True
                    End If
                    ' Cleared whether or not a reset was configured, so each timeout fires only
                    ' once.
                    TimerKickMe(i) = 0
                End If
            Next i
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The match is exact and case-sensitive, so the name must have the same form as GetPortNames
    ''' returns, e.g. "COM3", or be the device Linux names for it, e.g. "/dev/ttyS2".
    ''' </summary>
    Private Function CheckIfPortsExist(ByVal ComPortNumber As String) As Boolean
        Dim Port_List() As String
        Dim i As Integer = 0
        CheckIfPortsExist = False
        'Get list of ports from registry
        Port_List = IO.Ports.SerialPort.GetPortNames()
        Try
            For i = 0 To Port_List.Count - 1
                If ComPortNumber = Port_List(i) Or Port_List(i) = "/dev/ttyS" & (Val(Mid(ComPortNumber, 4)) - 1) Then CheckIfPortsExist = True

            Next i
        Catch ex As Exception
            RaiseEvent ExceptionThrown(0, "CheckIfPortsExist", ex)
        End Try
    End Function

#End Region

#Region "General purpose support Subs and Functions"

    ''' <summary>
    ''' Returns "" unless Fname starts with a drive ("C:") or UNC ("\\") prefix and contains a
    ''' backslash, or, where "/" is the folder separator, starts with "/". Example: Fname
    ''' "C:\progs\main.nc" with Fname2 "sub.nc" gives "C:\progs\sub.nc", and Fname2
    ''' "D:\x\sub.nc" is returned unchanged.
    ''' </summary>
    Private Function Get_CALLed_Filename(ByVal Fname As String, ByVal Fname2 As String) As String
        'This function extracts the filename from a called file and prepends the path
        Dim j As Integer
        Dim File_Path As String = ""
        Dim Unix As Boolean = (IO.Path.DirectorySeparatorChar = "/")

        j = 0
        Get_CALLed_Filename = ""
        If (Mid(Fname, 2, 1) = ":" Or Mid(Fname, 1, 2) = "\\" Or (Unix And Left(Fname, 1) = "/")) AndAlso (InStr(Fname, "\") <> 0 Or Unix) Then
            ' LastIndexOf is zero-based and Mid is one-based, so j + 1 characters include the
            ' slash. For "C:\progs\main.nc", j = 8 and File_Path = "C:\progs\".
            j = Fname.LastIndexOfAny(("\" & IO.Path.DirectorySeparatorChar).ToCharArray())
            File_Path = Mid(Fname, 1, j + 1)

            'if called file includes absolute file path then use it
            If Mid(Fname2, 2, 1) = ":" Or Mid(Fname2, 1, 2) = "\\" Or (Unix And Left(Fname2, 1) = "/") Then
                Get_CALLed_Filename = Fname2
            Else
                'else assume same directory
                Get_CALLed_Filename = File_Path & Fname2
            End If
        End If

    End Function
    ''' <summary>
    ''' Builds the listing file for one folder and returns its path, or "" if the folder is not set,
    ''' does not exist, or the listing fails. DirType 0 and 2 read send folders, 1 and 3 read
    ''' receive folders, and any other value returns "".
    ''' </summary>
    Private Function Create_directory_file(ByVal currentthread As UInt32, ByVal DirType As UInt32, ByVal Nth As UInt32) As String
        Dim DirectoryFileName As String = ""
        Dim DirectoryPathName As String = ""
        Create_directory_file = ""

        Try
            DirectoryFileName = Me.Scratchpad_directory & "\File directory for " & Machine_name(currentthread)
            'Create the directory list file that will be sent to the operator
            Select Case DirType
                Case 0 'send directory branch
                    'the directory names have already been preloaded into an array
                    'the names are truncated down already to 60 characters long
                    DirectoryPathName = Me.Send_dirs_internal(currentthread, Nth)
                Case 1 'receive directory branch
                    DirectoryPathName = Me.Receive_dirs_internal(currentthread, Nth)
                Case 2 'CMT Send directory branch
                    'the CMT directory names have already been preloaded into an array
                    'the names are truncated down already to 60 characters long
                    DirectoryPathName = Me.Send_dirs_internal(currentthread, Nth)
                Case 3 'CMT receive directory branch
                    DirectoryPathName = Me.Receive_dirs_internal(currentthread, Nth)

            End Select
            If DirectoryPathName = "" Then Exit Function
            If My.Computer.FileSystem.DirectoryExists(DirectoryPathName) = False Then Exit Function
            Dim File_list As String() = Directory.GetFiles(DirectoryPathName)
            Dim filename As String
            Dim FileIndex As UInt32
            Dim SlashPosition As UInt32
            ' The listing file is rebuilt from scratch on every call.
            If My.Computer.FileSystem.FileExists(DirectoryFileName) Then
                My.Computer.FileSystem.DeleteFile(DirectoryFileName)
            End If
            TempWriter(currentthread) = New StreamWriter(DirectoryFileName, False)
            'if configured then write substitution text before writing directory listing to a file
            If Me.IODirs_Internal(currentthread).ReplyPrefix <> "" Then
                TempWriter(currentthread).WriteLine(Me.IODirs(currentthread).ReplyPrefix)
            End If
            For FileIndex = 0 To CType(File_list.Length - 1, UInt32)
                filename = File_list(FileIndex)
                ' Strips the folder from each name. For "D:\send\O1234.nc", SlashPosition = 7, Mid
                ' starts at 9, and the name written is "(O1234.nc)".
                SlashPosition = CType(filename.LastIndexOf(IO.Path.DirectorySeparatorChar), UInt32)   'find the last folder separator in the fully qualified file specification
                filename = Mid(filename, SlashPosition + 2, Len(filename))
                ' Parentheses mark each line as a comment in G-code programs.
                filename = "(" & filename & ")"
                TempWriter(currentthread).WriteLine(filename)
            Next
            TempWriter(currentthread).Close()
            Create_directory_file = DirectoryFileName
            Exit Function
        Catch ex As Exception
            Create_directory_file = ""
            RaiseEvent ExceptionThrown(0, "Create_directory_file", ex)
        End Try

    End Function

#End Region

#Region "Configuration Variables"

#End Region

#Region "Multi Threaded Variables and Events"

    'this thread variable contains the user commands used to start, halt, and stop the threads

#End Region

#Region "Delegates"

    Public Delegate Sub AppendToFileEventHandler(ByVal Mythread As UInt32, ByVal AppendFileName As String, ByVal TextToSave As String)
    Public Delegate Sub ExceptionThrownEventHandler(ByVal Mythread As UInt32, ByVal CurrentFunction As String, ByVal ex As Exception)
    Public Delegate Sub Machine_statusEventHandler(ByVal Mythread As UInt32, ByVal Status As String)
    Public Delegate Sub Monitor_dataEventHandler(ByVal Mythread As UInt32, ByVal String_for_FactoryWiz_file As String, ByVal Monitor_file_data As String)
    Public Delegate Sub QueueChangedEventHandler(ByVal mythread As UInt16)
    Public Delegate Sub TerminalModeRXEventHandler(ByVal Mythread As UInt32, ByVal Text As String)
    Public Delegate Sub UpdateAbbreviatedActivityLogEventHandler(ByVal Mythread As UInt32, ByVal ActivityFileName As String, ByVal TextToSave As String)
    Public Delegate Sub UpdateActivityLogEventHandler(ByVal Mythread As UInt32, ByVal ActivityFileName As String, ByVal TextToSave As String)

#End Region

#Region "Enumerations and Structures"

    ''' <summary>
    ''' Values come from declaration order (AsciiEven = 0 to EIA = 3); reordering changes the
    ''' meaning of stored settings.
    ''' </summary>
    Public Enum CodeTypeOptions As UInteger
        AsciiEven
        AsciiOdd
        AsciiNone
        EIA
    End Enum

    ''' <summary>
    ''' Character format of each CodeTypeOptions value, in the same order (AsciiEven to EIA).
    ''' </summary>
    Public Enum CharFormat As UInteger
        _7e1
        _7o1
        _8n1
        _8n0
    End Enum

    ''' <summary>
    ''' update_activity codes for the searches in Match_key_words and Find_it.
    ''' </summary>
    Public Enum User_Enum As Integer
        Keyword_searching = 101
        File_searching = 54
    End Enum

    ''' <summary>
    ''' update_activity codes used by the machine thread.
    ''' </summary>
    Public Class previous_activity
        Public Enum enumstatus As Integer
            OutputWindowOpened = 15
            FileQueuedExternally = 100
            SendNowIssued = 6
            Redirection = 45
            Sending = 18
            AsciiCommandReceived = 21
            FileRequest = 0
            FoundAndQueued = 124
            Receiving = 104
            Ignored = 22
            AutoHaltReset = 127
            OperatorInputTimeout = 128
        End Enum
    End Class

    ''' <summary>
    ''' Values come from declaration order (None = 0 to Both = 3).
    ''' </summary>
    Public Enum HandshakeTypeOptions As UInteger
        None
        XonXoff
        RtsCts
        Both
    End Enum

    Public Structure IODirectories
        Public ReceivedFileDirectory As String
        Public SendFileDirectory As String
        Public AutoQueueDirectory As String
        Public ActivityLogDirectory As String
        Public ActivityLogMaxSizeKB As UInt32
        Public SearchChildDirectories As Boolean
        Public SearchWithinFilesForID As Boolean
        Public AutoFileRename As UInt32
        Public TruncateCharacters As String
        Public FileNotFoundMessageFile As String
        Public ReplyPrefix As String
        Public ConfirmationPrefix As String
        Public FileExtensionsRX As String
        Public FileExtensionsTX As String
        Public FileExtensionsCMT As String
        Public FileExtensionsBIN As String
        Public FileNamePrefix As String
        Public FileNameSuffix As String
        Public CMTFileNamePrefix As String
        Public CMTFileNameSuffix As String
        Public CMTSequentialNames As Boolean
        Public CMTMachineType As String
        Public SendID As String
        Public SendAfterID As String
        Public SaveAbreviatedActivityLog As Boolean
    End Structure

    Public Structure RemoteCommands
        Public ProgramID1 As String
        Public ProgramID2 As String
        Public FileTransmitRequest As String
        Public DirectoryRequest As String
        Public Search_in_Nth_directory As String
        Public FileReceiveRequest As String
        Public ResetFromPausedState As String
        Public ContinuousDNCFileRequest As String
        Public CommandStringToIgnore As String
        Public SubstituteColonCharacter As String
        Public SubstituteBackslashCharacter As String
        Public LoadFromQueueAfterOneCycle As Boolean
        Public PermitCommandsInComments As Boolean
        Public ClearQueueWhenFileIsRequested As Boolean
        Public MonitorThisPort As Boolean
        Public MonitorWithRemoteCommands As Boolean
        Public MonitorwithPin8 As Boolean
        Public MonitorInDripFeed As Boolean
        Public MonitorWithHaasProtocol As Boolean
        Public MonitorStartCommand As String
        Public MonitorFinishCommand As String
        Public MonitorProgIDCommand As String
        Public ControlMemoryKeySw As Boolean
        Public RedirectRemoteCommand As String
        Public AdvanceQonRemoteReset As Boolean
        Public LaunchApplication As String
        Public Application2Launch As String
        Public CMTReply As Boolean
        Public UseKeyWordSearch As Boolean
    End Structure

    Public Structure SerialConfig
        Public ComPortNumber As UInt32
        Public BaudRate As UInt32
        Public DataBits As UInt16
        Public StopBits As IO.Ports.StopBits
        Public SendCode As CodeTypeOptions
        Public HandShake As HandshakeTypeOptions
        Public Leader As String
        Public Trailer As String
        Public SkipLinesThatContain As String
        Public SkipLinesThatStartWith As String
        Public SendWithoutXonAfterSeconds As UInt16
        Public SkipDataUpto As String
        Public SkipLinesAfter As String
        Public SkipCharactersAfter As String
        Public ResetOnSafetyTimout As Boolean
        Public SafetyTimoutSeconds As UInt32
        Public IgnoreDataBeforeFirstEOB As Boolean
        Public IgnoreDataAfterLastEOB As Boolean
        Public IgnoreFadalChecksum As Boolean
        Public TimeoutWhenReceiving As UInt32
        Public ReceiveBlankLines As Boolean
        Public CMTmodeEnabled As Boolean
        Public RetryPortOpenEveryMinutes As UInt32
        Public MoxaHandshakeMethod As Boolean
        Public Characters2MaskWhenSending As String
        Public Characters2MaskwhenReceiving As String
        Public EOBstring As String
        Public ExpectIDonLine As Integer
        Public SendBlankLines As Boolean
        Public ForceUpperCase As Boolean
        Public TimeDelayBetweenCharactersMS As UInt32
        Public TimeDelayBetweenBlocksMS As UInt32
        Public LimitTimeDelayToFirstBlock As Boolean
        Public SendXonEvery2Sec As Boolean
        Public DontTimeOutonRX As Boolean
        Public TimeDelayAfterFileSend As UInt32
        Public MemoryProtectKeyControl As Boolean
        Public PrintAfterFileTX As Boolean
        Public PrintAfterFileRX As Boolean
        Public HaltResetEveryMinutes As UInt32
        Public DeviceDriverHandshaking As Boolean
        Public Use_CALL_statements As Boolean
        Public Skip_M02_M30_in_CALL_statements As Boolean
        Public RS491 As Boolean
        Public Separate_files_by_IDs As Boolean
    End Structure

    ''' <summary>
    ''' Command flags are set and read by other threads. For example, Timer1B_tick sets ResetFile,
    ''' and Clear_Input_Buffer polls ResetFile and HaltResetThread.
    ''' </summary>
    Public Structure ThreadCommands
        Public StartThread As Boolean
        Public HaltResetThread As Boolean
        Public AbortThread As Boolean
        Public TerminalMode As Boolean
        Public TerminalTX As String
        Public QueueHasChanged As Boolean
        Public SendNow As Boolean
        Public ResetFile As Boolean
        Public TerminateService As Boolean
        Public LoadFromQueue As Boolean
        Public FileToManuallyReceive As String
        Public ReceiveUntilReset As Boolean
        Public ReceiveUntilPercent As Boolean
        Public ReceiveUntilTimout As Boolean
        Public ApplyRulesWhileReceiving As Boolean
        Public ReceiveCMT As Boolean
        Public ReceiveBinary As Boolean
        Public SendCMT As Boolean
        Public SendBinary As Boolean
    End Structure

#End Region

End Class
