Imports CommStudio
Imports System.Net.Dns
Imports System.IO
Imports System.IO.Ports

Partial Public Class RS232Class

    '--------------------------------------------------------------------------
    'Clear_all_Variables - inialize many variables
    '--------------------------------------------------------------------------
    Public Sub Clear_all_Variables(ByVal currentthread As UShort)

        Try

            FileName(currentthread) = ""
            Filename_to_separate(currentthread) = ""
            Ignored_data(currentthread) = ""
            Buffer_line(currentthread) = ""
            For X As UShort = 0 To 100
                ID_buffer(currentthread, X) = ""
            Next X
            ID_index(currentthread) = 0

            Error_number(currentthread) = 0
            Searchname(currentthread) = ""       'used in find_in_buffer routine to see if string is in buffer; WARNING MUST BE DEFINED IN PROCESS SUBROUTINE
            Searchname2(currentthread) = ""       'used in find_in_buffer routine to see if string is in buffer; WARNING MUST BE DEFINED IN PROCESS SUBROUTINE
            Searchline(currentthread) = ""
            Search_path(currentthread) = ""
            Search_file(currentthread) = ""
            Found_it(currentthread) = ""

            Redirect_command(currentthread) = ""
            Redirect_thread(currentthread) = 0                   'signals other thread to redirect data BACK to this thread
            Wiedemann_checksum(currentthread) = 0                'mazak
            Barcode_tag(currentthread) = ""
            Barcode_tool(currentthread) = ""
            Barcode_machine(currentthread) = ""
            Tool_number(currentthread) = ""
            Tool_wear(currentthread) = ""
            Protocol_name(currentthread) = ""
            Append_file(currentthread) = ""
            Append_Timestamp(currentthread) = False
            Application(currentthread) = ""
            CommPortName(currentthread) = 0
            CMT_FileName(currentthread) = ""
            CMT_redirect(currentthread) = ""
            CMT_send_mode(currentthread) = False
            CMT_receive_mode(currentthread) = False
            CMT_type(currentthread) = ""
            Ev_description(currentthread) = ""
            Prefix2(currentthread) = ""                   'file name prefix -- added suffix2 6/23/04
            Suffix2(currentthread) = ""                  'file name suffix -- added suffix2 6/23/04
            Machine_mode(currentthread) = ""
            Request_time(currentthread) = ""
            Activity_max(currentthread) = 0
            Transmit_code(currentthread) = ""
            Status(currentthread) = ""    'For RS232 Haas project sending query codes between the software running as a client and the machine for a query (Q) command
            Haas_query(currentthread) = False
            RX_line_array(currentthread) = ""
            Operator_status(currentthread) = ""
            Haas_running(currentthread) = False
            Haas_paused(currentthread) = False
            Haas_alarm(currentthread) = False
            Haas_counter(currentthread) = 0
            Haas_program(currentthread) = ""
            CurrentProgram(currentthread) = ""
            ContinuousDNC(currentthread) = False
            Save_command_line(currentthread) = False    'signals send_disk sub to save command line for future editing
            Command_line(currentthread) = False    'command line contains information to be edited before submission to the machine
            Mazatrol_input(currentthread) = False      'Mazatrol data is sent to this software through this RS232 Port.  This is an indication that records are being sent (Usually this is a conversational dialog file)
            RX_text(currentthread) = ""
            Bytes_sent(currentthread) = 0            'count the bytes sent so they can be deducted from the total when updating the registry for file size

            RX_data(currentthread) = ""
            ReceiveEOB(currentthread) = 0
            PortOpenedOK(currentthread) = False
            WaitForNextCommand(currentthread) = False
            CMTFileIsOpen(currentthread) = False         'Machining center Talk file is open
            CMT_LineBuffer(currentthread) = ""
            PortDoesntExist(currentthread) = False

        Catch ex As Exception

            RaiseEvent ExceptionThrown(currentthread, "Clear_all_varibles", ex)

        End Try

    End Sub

    Private Sub Restart_thread(ByVal currentthread As UShort)

        Try
            Thread_command(currentthread).HaltResetThread = False
            Thread_command(currentthread).StartThread = True
            Close_Serial_Port(currentthread)
            MyThreadStatus(currentthread) = Status_Captions_internal(13)     'close port
            Write_status_files(currentthread, MyThreadStatus(currentthread))
            System.Threading.Thread.Sleep(2 * 1000)
            Clear_all_Variables(currentthread)
            MyThreadStatus(currentthread) = Status_Captions_internal(14)     'clear variables
            Write_status_files(currentthread, MyThreadStatus(currentthread))
            Update_configurations(currentthread, currentthread)             'returns to current mode and updates registry -- maybe lost run time registry changed due to directory change
            System.Threading.Thread.Sleep(2 * 1000)
            Clear_queue(currentthread)
            MyThreadStatus(currentthread) = Status_Captions_internal(16)      'update configuration and truncate temp removed 2/7/2014
            Write_status_files(currentthread, MyThreadStatus(currentthread))
            MyThreadStatus(currentthread) = Status_Captions_internal(17) 'truncate temp removed 2/7/2014
            Write_status_files(currentthread, MyThreadStatus(currentthread))
            System.Threading.Thread.Sleep(2 * 1000)
            Open_Serial_Port(currentthread)
        Catch ex As Exception

            RaiseEvent ExceptionThrown(currentthread, "Restart_thread", ex)

        End Try

    End Sub

    '--------------------------------------------------------------------------
    'Add_Version_number -- adds revision numbers or .BAK to file date
    '--------------------------------------------------------------------------
    Private Function Add_Version_number(ByVal currentthread As UShort, ByVal Fname As String) As String

        Dim k As UShort
        Dim X, Y As Integer
        Dim Fname2 As String
        Dim extension2 As String
        Dim baks As String
        Dim Fname_only As String
        Dim long_filename As String
        Dim short_filename As String

        Add_Version_number = Fname
        k = 0
        X = 0
        Y = 0
        Fname2 = ""                  'BAK and version numbers go after this string (find before .BAK or (REV1234) extensions
        baks = ""                    'BAK file extension with directory structure data
        extension2 = ""              'Unused file extensions
        Fname_only = ""              'File name without the extension and directory structure
        long_filename = ""           'full path and file name. No prefix, version, but with file extensions
        short_filename = ""          'file name and extension only. No prefix, version or directory structure
        long_filename = Fname       'this is the original file name, includes prefix and suffix, but no version rev. prior to calling this function
        Try

            Fname2 = Fname
            k = Fname.LastIndexOf(".") + 1        'search for period to see if there is an extension, must be after returning from the spawned process
            If k <> 0 Then
                extension2 = Mid(Fname, k, Len(Fname))  'extension is the "." and all the characters after it
                Fname2 = Left(Fname, k - 1)             'v.51m  1/4/11
            End If

            ''------Try to rename the new file -- add REV ____ to end of filename before extension
            If IODirs_Internal(currentthread).AutoFileRename = 1 Then
                k = 0      'counter to see if the file is already in the directory
                While My.Computer.FileSystem.FileExists(Fname)
                    k = k + 1
                    Fname = Fname2 + " (REV." + Str(k) + ")" + extension2   '(REV.999) is the added text to prevent destroying files of  the same name, this adds (REV.1) thru (REV.999)
                End While
                FileVersion(currentthread) = Fname
                update_activity(currentthread, 103)
            End If

            'auto file rename -- increment file name each time
            If IODirs_Internal(currentthread).AutoFileRename = 2 Then
                If My.Computer.FileSystem.FileExists(Fname) Then    'do NOT add extension    
                    short_filename = Fname            'short filename now go
                    'find the LAST "\" to remove the directory structure
                    k = InStr(short_filename, "\")   'searches for the first "\"
                    While Not (k = 0)                     'search for the next "\" character until there are no more.
                        short_filename = Right(short_filename, Len(short_filename) - k)  'resize the long filename extension to the data after the "\" character
                        k = InStr(short_filename, "\")        'search for the next "\"
                    End While
                    'remove .TXT extension
                    k = InStrRev(short_filename, ".")       'searches for the last "."
                    If Not (k = 0) Then
                        Fname_only = Left(short_filename, k - 1)  'chops off the .txt extension
                    Else
                        Fname_only = short_filename
                    End If

                    'increment file name each time
                    X = 128
                    Do          'start at the highest and work down.  The lower file names will be overwritten over time
                        Fname = Fname2 + " (REV." + Str(X) + ")" + extension2
                        If My.Computer.FileSystem.FileExists(Fname) Then
                            My.Computer.FileSystem.MoveFile(Fname, Fname2 + " (REV." + Str(X + 1) + ")" + extension2, True)  'add 1; the highest rev. replaces the one above it
                        End If
                        X = X - 1
                    Loop Until X < 1
                    My.Computer.FileSystem.RenameFile(long_filename, Fname_only + " (REV. 1)" + extension2)
                    update_activity(currentthread, 99)
                    Fname = long_filename
                End If
            End If

            'delete whatever file was there before and make a backup called filename.BAK
            If IODirs_Internal(currentthread).AutoFileRename = 3 Then
                If My.Computer.FileSystem.FileExists(Fname) Then
                    short_filename = Fname            'short filename now go
                    'find the LAST "\" to remove the directory structure
                    k = InStr(short_filename, "\")   'searches for the first "\"
                    While Not (k = 0)                     'search for the next "\" character until there are no more.
                        short_filename = Right(short_filename, Len(short_filename) - k)  'resize the long filename extension to the data after the "\" character
                        k = InStr(short_filename, "\")        'search for the next "\"
                    End While
                    'remove .TXT extension
                    k = InStrRev(short_filename, ".")       'searches for the last "."
                    If Not (k = 0) Then       'give base file - minus extension - .bak extension
                        Fname_only = Left(short_filename, k - 1) 'chops off the .txt extension
                    Else
                        Fname_only = short_filename
                    End If
                    Y = long_filename.LastIndexOf(".") + 1        'search for period to see if there is an extension
                    If Not (Y = 0) Then
                        baks = Left(long_filename, Y - 1) + ".BAK"
                    Else    'if no extension add this one to the end of the file
                        baks = long_filename + ".BAK"
                    End If
                    FileVersion(currentthread) = baks
                    update_activity(currentthread, 105)
                    If My.Computer.FileSystem.FileExists(baks) Then
                        My.Computer.FileSystem.DeleteFile(baks)
                    End If
                    My.Computer.FileSystem.RenameFile(long_filename, Fname_only + ".BAK")
                    update_activity(currentthread, 102)
                End If
            End If


            Add_Version_number = Fname
        Catch ex As Exception

            RaiseEvent ExceptionThrown(currentthread, "Add_Version_number", ex)

        End Try

    End Function

    '--------------------------------------------------------------------------
    'Add prefix, suffix and extension to file name
    '--------------------------------------------------------------------------
    Private Function Add_Prefix_Suffix_extension(ByVal CurrentThread As UShort, ByVal Fname As String) As String

        Dim X As UInteger

        Add_Prefix_Suffix_extension = Fname
        X = 0
        Try

            If Not (IODirs_Internal(CurrentThread).FileNamePrefix = "") Then
                If InStr(Fname, "\") Then   'only adds a prefix to the file name
                    X = Fname.LastIndexOf("\")
                    Fname = Left(Fname, X + 1) + IODirs_Internal(CurrentThread).FileNamePrefix + Right(Fname, Len(Fname) - (X + 1))  '+1 is the "\"
                Else
                    Fname = IODirs_Internal(CurrentThread).FileNamePrefix + Fname
                End If
            End If
            If Not (IODirs_Internal(CurrentThread).FileNameSuffix = "") Then
                X = InStr(Fname.LastIndexOf("\") + 2, Fname, ".")
                If X Then
                    Fname = Left(Fname, X - 1) + IODirs_Internal(CurrentThread).FileNameSuffix + Right(Fname, Len(Fname) - X + 1)
                Else
                    Fname = Fname + IODirs_Internal(CurrentThread).FileNameSuffix
                End If
            End If

            If Not (IODirs_Internal(CurrentThread).FileExtensionsTX = "") And (InStr(Fname, ".") = 0) Then
                Fname = Fname + IODirs_Internal(CurrentThread).FileExtensionsTX   'add extension
            End If

            Add_Prefix_Suffix_extension = Fname
        Catch ex As Exception

            RaiseEvent ExceptionThrown(CurrentThread, "Add_Prefix_Suffix_extension", ex)

        End Try

    End Function   'End module Add_Prefix_Suffix()

    '--------------------------------------------------------------------------
    'Add REcieve prefix, suffix and extension to file name
    '--------------------------------------------------------------------------
    Private Function Add_Prefix_Suffix_extensionRX(ByVal currentthread As UShort, ByVal Fname As String) As String

        Dim IX As UInteger

        Add_Prefix_Suffix_extensionRX = Fname

        IX = 0
        Try

            If Not (IODirs_Internal(currentthread).FileNamePrefix = "") Then
                If InStr(Fname, "\") Then   'only adds a prefix to the file name
                    IX = Fname.LastIndexOf("\")
                    Fname = Left(Fname, IX + 1) + IODirs_Internal(currentthread).FileNamePrefix + Right(Fname, Len(Fname) - (IX + 1))  '+1 is the "\"
                Else
                    Fname = IODirs_Internal(currentthread).FileNamePrefix + Fname
                End If
            End If
            If Not (IODirs_Internal(currentthread).FileNameSuffix = "") Then
                IX = InStr(Fname.LastIndexOf("\") + 2, Fname, ".")
                If IX Then
                    Fname = Left(Fname, IX - 1) + IODirs_Internal(currentthread).FileNameSuffix + Right(Fname, Len(Fname) - IX + 1)
                Else
                    Fname = Fname + IODirs_Internal(currentthread).FileNameSuffix
                End If
            End If

            If Not (IODirs_Internal(currentthread).FileExtensionsRX = "") And (InStr(Fname, ".") = 0) Then
                Fname = Fname + IODirs_Internal(currentthread).FileExtensionsRX
            End If

            Add_Prefix_Suffix_extensionRX = Fname
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Add_Prefix_Suffix_extensionRX", ex)
        End Try

    End Function   'End module Add_Prefix_Suffix_extensionRX()

    '--------------------------------------------------------------------------
    '--------------------------------------------------------------------------
    Private Function Parse_filename(ByVal CurrentThread As UShort, ByVal f As String) As String

        Dim X As UInteger
        Dim Y As UInteger
        Dim Ignore_these_characters As String

        X = 0
        Y = 0
        Ignore_these_characters = ""

        Try
            f = Trim(f)

            'get rid of spurious "dir:" data -- convert first character if a commmand is used
            'if there is no resonable substitution (i.e. it's the same as the CRT character, don't bother removing it.
            If Not (RemoteCmds_Internal(CurrentThread).SubstituteColonCharacter = "") AndAlso
                Not (RemoteCmds_Internal(CurrentThread).SubstituteColonCharacter = ":") Then
                If InStr(f, RemoteCmds_Internal(CurrentThread).SubstituteColonCharacter) = 2 Then
                    Mid(f, 2, 1) = ":"
                End If
            End If
            If Not (RemoteCmds_Internal(CurrentThread).SubstituteBackslashCharacter = "") AndAlso
                Not (RemoteCmds_Internal(CurrentThread).SubstituteBackslashCharacter = "\") Then  '5.1o 7/27/12
                X = InStr(f, RemoteCmds_Internal(CurrentThread).SubstituteBackslashCharacter)
                While X
                    Mid(f, X, 1) = "\"
                    X = InStr(f, RemoteCmds_Internal(CurrentThread).SubstituteBackslashCharacter)
                End While
            End If
            If Left(f, 1) = Chr(&H22) Then  ' If there is a quotation mark then drop it.
                f = Mid(f, 2, f.Length)
            End If

            ''extract file name
            Ignore_these_characters = IODirs_Internal(CurrentThread).TruncateCharacters
            'find the earliest instance of any one of these ignore characters
            For X = 1 To Len(Ignore_these_characters)
                Y = InStr(f, Mid(Ignore_these_characters, X, 1))   'find the carrot which terminates the file name
                If Y Then
                    f = Left(f, Y - 1)
                End If
            Next X

            If RemoteCmds_Internal(CurrentThread).PermitCommandsInComments = True Then
                Y = InStr(f, ")")   'find the ) which terminates the file name
                If Y Then
                    f = Left(f, Y - 1)
                End If
                If Left(f, 1) = "(" Then
                    f = Right(f, Len(f) - 1)  'drop the (
                End If
            End If

            Y = InStr(f, "%")      'removes the trailing %
            If Y Then
                f = Left(f, Y - 1)
            End If
            Y = InStr(f, Chr(&H9))      'removes TAB of the end of the file name
            If Y Then
                f = Left(f, Y - 1)
            End If

            'Remove unsupported characters
            For Y = 1 To f.Length
                If Mid(f, Y, 1) = "<" Then Mid(f, Y, 1) = "-"
            Next Y
            For Y = 1 To f.Length
                If Mid(f, Y, 1) = ">" Then Mid(f, Y, 1) = "-"
            Next Y
            For Y = 1 To f.Length
                If Mid(f, Y, 1) = "/" Then Mid(f, Y, 1) = "-"
            Next Y
            For Y = 1 To f.Length
                If Mid(f, Y, 1) = "*" Then Mid(f, Y, 1) = "-"
            Next Y
            For Y = 1 To f.Length
                If Mid(f, Y, 1) = "|" Then Mid(f, Y, 1) = "-"
            Next Y
            For Y = 1 To f.Length
                If Mid(f, Y, 1) = "?" Then Mid(f, Y, 1) = "-"
            Next Y

            While Asc(Left(f, 1)) < 32  'remove any spurious characters at the beginning of the file name
                f = Mid(f, 2, Len(f))
            End While

            Parse_filename = f


        Catch ex As Exception

            RaiseEvent ExceptionThrown(CurrentThread, "Parse_filename", ex)
            Parse_filename = ""
        End Try

    End Function

    Private Function Code_convert_EIA_TX(ByVal currentthread As UShort, ByVal l As String) As String
        Dim X As UInteger
        Dim CLT As String
        CLT = ""

        Try
            For X = 1 To Len(l)
                'convert ascii to binary 8 bit EIA code
                CLT = CLT + Chr(CE(Asc(Mid(l, X, 1))))   ' convert ascii to EIA hex code for transmit
            Next X
            Code_convert_EIA_TX = CLT
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Code_convert_EIA_TX", ex)
            Return ""

        End Try

    End Function

    Private Function Code_convert_EIA_RX(ByVal currentthread As UShort, ByVal l As String) As String

        Dim X As UInteger
        Dim CLT As String
        CLT = ""

        Try
            For X = 1 To Len(l)  'L$ to L.data
                CLT = CLT + Chr(RE(Asc(Mid(l, X, 1))))  'convert EIA hex code to ascii for receive 
            Next X
            Code_convert_EIA_RX = CLT
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Code_convert_EIA_RX", ex)
            Return ""

        End Try


    End Function

    '''This routine goes through all send directories until the file is found. Only the first version of the
    '''file found is copied to the RS232 port then the process is terminated.
    Private Function Search_output_directories(ByVal CurrentThread As UShort, ByVal Fname1 As String) As String

        'current thread is stepped through all the directories specified for this thread and the file is opened if the file name specified.
        Dim Fname As String = ""
        Dim X, Y As UInteger
        Dim z As UInteger = 0
        X = 0
        Y = 128

        Try
            'This handles situations where a complete path is given. First check if file is there.
            'Not necessarily error: update log file that a file has been edited (From CNC 20, 21, or 22)
            If (InStr(FileName(CurrentThread), ":") = 2) And Not (InStr(FileName(CurrentThread), "\") = 0) Then
                If File.Exists(FileName(CurrentThread)) Then
                    Return (FileName(CurrentThread))
                Else
                    Return (IODirs_Internal(CurrentThread).FileNotFoundMessageFile)
                End If
            End If

            'Normal case where just a file name is given.
            If (Nth_directory(CurrentThread)) Then
                X = Nth_directory(CurrentThread)  'search the Nth_directory passed in
                Y = Nth_directory(CurrentThread)
            Else
                X = 0       'search all directories
                Y = 128
            End If
            Nth_directory(CurrentThread) = 0  'reset this flag

            ''''search for the files in all the output subdirectories

            For z = X To Y 'for each directory
                If Send_dirs_internal(CurrentThread, z) <> "" Then
                    Fname = Find_it(CurrentThread, Send_dirs_internal(CurrentThread, z), Fname1)
                    If Not (Fname = "") Then
                        Return (Fname)  'found the file
                    End If
                End If
            Next z
            Return (IODirs_Internal(CurrentThread).FileNotFoundMessageFile)
        Catch ex As Exception
            RaiseEvent ExceptionThrown(CurrentThread, "Search_output_directories", ex)
            Return (IODirs_Internal(CurrentThread).FileNotFoundMessageFile)
        End Try

    End Function
End Class
