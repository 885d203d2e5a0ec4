Imports CommStudio.Connections
Imports System.IO

Partial Public Class RS232Class

    ''' <summary>
    ''' Splits one received file into one file per program, in the source file's folder. Each line
    ''' that starts with the thread's ProgramID1 opens a new program, and the text after that id
    ''' becomes the next file's name. The lines gathered so far are written out before the new
    ''' header starts a fresh buffer.
    ''' </summary>
    Private Sub Separate_files(ByVal currentthread As UShort, ByVal Fname As String)
        Dim Folder As String = "", temp_str As String = "", temp_filename As String = "", rembuf As String = "", posit As Integer, i As Integer, programid1 As String = "", truncatechars As String = ""
        programid1 = RemoteCmds_Internal(currentthread).ProgramID1
        truncatechars = IODirs_Internal(currentthread).TruncateCharacters
        ' The count starts at zero on each call and rises once per file written, including the
        ' final one after the loop.
        Number_of_extracted_files(currentthread) = 0
        Try
            ' LastIndexOf returns -1 when there is no backslash, so posit becomes 0 and Folder
            ' becomes empty. The extracted files then get bare names.
            posit = Fname.LastIndexOf("\") + 1
            Folder = Mid(Fname, 1, posit)
            temp_str = Mid(Fname, posit + 1, Len(Fname))
            Filename_to_separate(currentthread) = temp_str
            update_activity(currentthread, 41) ' separating files started at line
            TempReader3(currentthread) = New StreamReader(Fname)
            ' Every line, header or not, is added to rembuf at the bottom of this loop, so each
            ' extracted file begins with its own header line.
            Do While Not TempReader3(currentthread).EndOfStream
                temp_str = TempReader3(currentthread).ReadLine()
                If Mid(temp_str, 1, Len(programid1)) = programid1 Then
                    ' Nothing is written at the first header, because temp_filename is still
                    ' empty. Lines read before the first header stay in rembuf and end up at the
                    ' top of the first extracted file.
                    If Not (temp_filename = "") And Not (rembuf = "") Then
                        temp_filename = Add_Version_number(currentthread, temp_filename)
                        Extracted_file(currentthread) = temp_filename
                        TempWriter(currentthread) = New StreamWriter(temp_filename, False) ' open temp file
                        TempWriter(currentthread).WriteLine(rembuf)
                        TempWriter(currentthread).Close()
                        rembuf = ""
                        temp_filename = ""
                        update_activity(currentthread, 106) ' extracted file
                        Number_of_extracted_files(currentthread) += 1
                    End If
                    ' Takes the rest of the header line after the program id. With id "O" and line
                    ' "O1234 (SHAFT)", this gives "1234 (SHAFT)".
                    temp_filename = Mid(temp_str, Len(programid1) + 1, Len(temp_str))
                    ' Each truncate character cuts the name at its first occurrence, so the name
                    ' ends just before whichever listed character comes first. With " (" listed,
                    ' "1234 (SHAFT)" becomes "1234".
                    For i = 1 To Len(truncatechars)
                        posit = InStr(temp_filename, Mid(truncatechars, i, 1))
                        If Not (posit = 0) Then temp_filename = Microsoft.VisualBasic.Left(temp_filename, posit - 1)
                    Next
                    ' Keeps only the last path segment, so a header cannot point the output into
                    ' another folder. A bare "." or ".." is then cleared on the next line.
                    temp_filename = Path.GetFileName(temp_filename)
                    If temp_filename = "." Or temp_filename = ".." Then temp_filename = ""
                    If IODirs_Internal(currentthread).FileNamePrefix <> "" Then temp_filename = IODirs_Internal(currentthread).FileNamePrefix & temp_filename
                    If IODirs_Internal(currentthread).FileNameSuffix <> "" Then temp_filename += IODirs_Internal(currentthread).FileNameSuffix
                    If IODirs_Internal(currentthread).FileExtensionsRX <> "" Then
                        ' The extension is appended only when its text appears nowhere in the
                        ' name. It is not checked as an ending.
                        If InStr(temp_filename, IODirs_Internal(currentthread).FileExtensionsRX) = 0 Then
                            temp_filename += IODirs_Internal(currentthread).FileExtensionsRX
                        End If
                    End If
                    ' Extracted files go into the same folder as the file being separated.
                    temp_filename = Folder + temp_filename
                End If
                ' Lines are rebuilt with vbCrLf whatever ending they had in the source, since
                ' ReadLine strips the original ending.
                rembuf = rembuf + temp_str + vbCrLf
            Loop
            Threading.Thread.Sleep(500)
            ' The last buffered program is written here after the loop ends. This happens whether
            ' or not a header line was ever seen.
            temp_filename = Add_Version_number(currentthread, temp_filename)
            Extracted_file(currentthread) = temp_filename
            TempWriter(currentthread) = New StreamWriter(temp_filename, False) ' open temp file
            TempWriter(currentthread).WriteLine(rembuf)
            TempWriter(currentthread).Close()
            rembuf = ""
            update_activity(currentthread, 106) ' extracted file
            Number_of_extracted_files(currentthread) += 1
            TempReader3(currentthread).Close()
        Catch ex As Exception
            If TempReader3(currentthread) IsNot Nothing Then TempReader3(currentthread).Close()
            RaiseEvent ExceptionThrown(currentthread, "Separate_files", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Captures serial input until the line stays idle for the configured time, then saves it
    ''' through Save_string_as_file. A reset or halt command from Thread_command ends either wait
    ''' early.
    ''' </summary>
    Private Sub Receive_file_until_timeout(ByVal currentthread As Short, ByVal Fname As String)
        Dim DataLen As Integer, temp_str As String = "", i As UInt32 = 0, timer As UInt32 = 0, tmp_char As Byte, receivebuffer As String = ""
        Try
            ' First waits, polling every 200 ms, for any byte to arrive. The idle timer therefore
            ' does not run before the machine starts sending.
            While DataLen = 0 And Not Thread_command(currentthread).ResetFile And Not Thread_command(currentthread).HaltResetThread
                Threading.Thread.Sleep(200)
                DataLen = SerialComm(currentthread).Available
            End While
            ' Each pass sleeps 200 ms, so five passes make about one second. With
            ' TimeoutWhenReceiving = 10, capture ends after 50 passes in a row with no new data,
            ' roughly ten seconds of silence.
            While timer < SerialConfigs_Internal(currentthread).TimeoutWhenReceiving * 5 And Not Thread_command(currentthread).ResetFile And Not Thread_command(currentthread).HaltResetThread
                DataLen = SerialComm(currentthread).Available
                If DataLen Then
                    For i = 1 To DataLen
                        tmp_char = CByte(SerialComm(currentthread).Read)
                        ' Bytes 0 and 1 are dropped. Every other byte is kept as one character.
                        If tmp_char > 1 Then temp_str += Chr(tmp_char)
                    Next
                End If
                ' Any arriving data restarts the idle count at zero. Only unbroken silence can
                ' reach the timeout.
                If DataLen Then
                    receivebuffer += temp_str
                    temp_str = ""
                    timer = 0
                End If
                MyMachineStatus(currentthread) = Status_Captions_internal(20) + Str(receivebuffer.Length)
                Write_status_files(currentthread, MyThreadStatus(currentthread))
                timer += 1
                Threading.Thread.Sleep(200)
            End While
            ' Save_string_as_file returns False without writing when the captured text has no
            ' recognised line ending or EIA separator. In that case no activity is logged and no
            ' file is recorded.
            If Not (receivebuffer.Length < 0) Then
                If Save_string_as_file(currentthread, receivebuffer, Fname) Then
                    update_activity(currentthread, 9) ' file received from the machine
                    LastFileReceived(currentthread) = Fname
                    Dim fil As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(Fname)
                    BytesReceived(currentthread) = fil.Length
                End If
            End If
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Receive_File_Until_Timout", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Captures serial input until a '%' arrives right after a CR or LF, then saves it like the
    ''' timeout variant. Unlike that variant, bytes 0 and 1 are not filtered out.
    ''' </summary>
    Private Sub Receive_file_until_percent(ByVal currentthread As Short, ByVal Fname As String)
        Dim DataLen As Integer, temp_str As String = "", temp_char As String, i As UInt32 = 0, EOB_found As Boolean
        Dim percent_found As Boolean = False, receivebuffer As String = ""
        Try
            While DataLen = 0 And Not Thread_command(currentthread).ResetFile And Not Thread_command(currentthread).HaltResetThread
                Threading.Thread.Sleep(200)
                DataLen = SerialComm(currentthread).Available
            End While
            ' EOB_found is declared outside this loop, so a CR or LF at the end of one read still
            ' counts when the '%' comes first in the next read.
            While Not percent_found And Not Thread_command(currentthread).ResetFile And Not Thread_command(currentthread).HaltResetThread
                DataLen = SerialComm(currentthread).Available
                If DataLen Then
                    For i = 1 To DataLen
                        temp_char = Chr(SerialComm(currentthread).Read)
                        temp_str += temp_char
                        ' A CR or LF arms the end marker and any other character disarms it. A '%'
                        ' that does not follow a line end leaves the marker unarmed and is kept as
                        ' ordinary data.
                        Select Case Asc(temp_char)
                            Case 10, 13
                                EOB_found = True
                            ' The '%' has already been appended to temp_str, so the saved text
                            ' ends with it.
                            Case 37
                                If EOB_found Then
                                    percent_found = True
                                    ' Leaving the For here leaves any later bytes of this read in
                                    ' the port, unread.
                                    Exit For
                                End If
                            Case Else
                                EOB_found = False
                        End Select
                    Next
                End If
                If DataLen Then
                    receivebuffer += temp_str
                    temp_str = ""
                End If
                MyMachineStatus(currentthread) = Status_Captions_internal(20) + Str(receivebuffer.Length)
                Write_status_files(currentthread, MyThreadStatus(currentthread))
                Threading.Thread.Sleep(200)
            End While
            If Not (receivebuffer.Length < 0) Then
                If Save_string_as_file(currentthread, receivebuffer, Fname) Then
                    update_activity(currentthread, 9) ' file received from the machine
                    LastFileReceived(currentthread) = Fname
                    Dim fil As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(Fname)
                    BytesReceived(currentthread) = fil.Length
                End If
            End If
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Receive_File_Until_Timout", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Captures everything the port delivers until a ResetFile or HaltResetThread command arrives.
    ''' The text collected up to that point is then still saved.
    ''' </summary>
    Private Sub Receive_file_until_reset(ByVal currentthread As Short, ByVal Fname As String)
        Dim DataLen As Integer, temp_str As String = "", i As UInt32 = 0, receivebuffer As String = ""
        Try
            While DataLen = 0 And Not Thread_command(currentthread).ResetFile And Not Thread_command(currentthread).HaltResetThread
                Threading.Thread.Sleep(200)
                DataLen = SerialComm(currentthread).Available
            End While
            ' No timeout or end character applies here, so only the two thread commands end the
            ' capture.
            While Not Thread_command(currentthread).ResetFile And Not Thread_command(currentthread).HaltResetThread
                DataLen = SerialComm(currentthread).Available
                If DataLen Then
                    For i = 1 To DataLen
                        Dim tmp_char As Byte = CByte(SerialComm(currentthread).Read)
                        If tmp_char > 1 Then temp_str += Chr(tmp_char)
                    Next
                End If
                If DataLen Then
                    receivebuffer += temp_str
                    temp_str = ""
                End If
                MyMachineStatus(currentthread) = Status_Captions_internal(20) + Str(receivebuffer.Length)
                Write_status_files(currentthread, MyThreadStatus(currentthread))
                Threading.Thread.Sleep(200)
            End While
            ' The capture is saved after a reset as well, as long as it contains a recognised line
            ' ending.
            If Not (receivebuffer.Length < 0) Then
                If Save_string_as_file(currentthread, receivebuffer, Fname) Then
                    update_activity(currentthread, 9) ' file received from the machine
                    LastFileReceived(currentthread) = Fname
                    Dim fil As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(Fname)
                    BytesReceived(currentthread) = fil.Length
                End If
            End If
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Receive_File_Until_Reset", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts captured text to CRLF lines, optionally trims and masks it, then overwrites Fname.
    ''' It returns True only when the file was written, and False when no format is recognised or an
    ''' exception occurs.
    ''' </summary>
    Private Function Save_string_as_file(ByVal currentthread As Short, ByVal RX_ln As String, ByVal Fname As String) As Boolean
        Dim posit As Integer = 0, tempstr As String = "", temp_char As String = "", FileText As String = ""
        Try
            Save_string_as_file = False
            ' The line-ending style is judged from the first 1024 characters only. The chosen
            ' replacement is then applied to the whole text.
            tempstr = Mid(RX_ln, 1, 1024)
            Select Case True
                ' The CRLF position is lower than the first LF only when that first LF is part of
                ' a CRLF. Text such as "G1\r\nG2\r\n" is therefore kept as is through case 6.
                Case InStr(tempstr, vbCrLf) <> 0 And InStr(tempstr, vbCrLf) < InStr(tempstr, vbLf)
                    posit = 6
                ' The order of these cases matters. LF CR CR must be tested before LF CR, and both
                ' before plain LF and CR. Otherwise a longer sequence would be matched by its
                ' shorter part.
                Case Not (InStr(tempstr, vbLf & vbCr & vbCr) = 0)
                    posit = 1
                Case Not (InStr(tempstr, vbLf & vbCr) = 0)
                    posit = 2
                Case Not (InStr(tempstr, vbCrLf) = 0)
                    posit = 6
                Case Not (InStr(tempstr, vbLf) = 0) ' This value MUST be ahead of EIA code char, as EIA must be the last because its a general way to use EIA type data
                    posit = 3 ' complete data (without EOB) received from the machine and formated in CrLf
                Case Not (InStr(tempstr, vbCr) = 0)
                    posit = 4 ' complete data (without EOB) received from the machine and formated in Cr
                Case Not (InStr(tempstr, Chr(128)) = 0)
                    posit = 5 ' complete data (without EOB) received from the machine and formated in EIA
            End Select
            ' Example for case 3: "G1\nG2\n" becomes "G1\r\nG2\r\n". With posit 0, meaning no LF,
            ' CR or Chr(128) in the sample, the function exits still returning False.
            Select Case posit
                Case 0
                    Exit Function
                Case 1
                    FileText = Replace(RX_ln, vbLf & vbCr & vbCr, vbCrLf)
                Case 2
                    FileText = Replace(RX_ln, vbLf & vbCr, vbCrLf)
                Case 3
                    FileText = Replace(RX_ln, vbLf, vbCrLf)
                Case 4
                    FileText = Replace(RX_ln, vbCr, vbCrLf)
                ' EIA data is decoded only when the thread's SendCode is EIA. Otherwise the raw
                ' text is written unchanged.
                Case 5
                    If SerialConfigs_Internal(currentthread).SendCode = CodeTypeOptions.EIA Then
                        ' Each Chr(128) ends a block. The text before it is decoded by
                        ' Code_convert_EIA_RX and given a CRLF, while anything after the last
                        ' Chr(128) is not added.
                        posit = InStr(RX_ln, Chr(128))
                        While Not (posit = 0)
                            tempstr = (Mid(RX_ln, 1, posit - 1))
                            RX_ln = (Mid(RX_ln, posit + 1, Len(RX_ln)))
                            FileText = FileText + Code_convert_EIA_RX(currentthread, tempstr) + vbCrLf
                            posit = InStr(RX_ln, Chr(128))
                        End While
                    Else
                        FileText = RX_ln
                    End If
                Case 6
                    FileText = RX_ln
            End Select
            '######################################
            '####   Masking characters code    ####
            '######################################
            If Thread_command(currentthread).FileToManuallyReceive = "" Or Thread_command(currentthread).ApplyRulesWhileReceiving Then
                ' These rules run for automatic receives, and for manual receives only when
                ' ApplyRulesWhileReceiving is set.
                posit = InStr(FileText, vbCrLf)
                If Not (posit = 0) Then
                    ' This drops everything up to and including the first CRLF. For "%\r\nG1\r\n"
                    ' it leaves "G1\r\n".
                    If SerialConfigs_Internal(currentthread).IgnoreDataBeforeFirstEOB Then
                        FileText = Mid(FileText, posit + 2, Len(FileText))
                    End If
                End If
                ' LastIndexOf is zero-based while Mid is one-based, so posit + 1 characters run
                ' through the last LF. For "A\r\nB" posit is 2 and the result is "A\r\n". With no
                ' LF at all, posit is -1 and the whole text is dropped.
                posit = FileText.LastIndexOf(vbLf)
                If SerialConfigs_Internal(currentthread).IgnoreDataAfterLastEOB Then
                    FileText = Mid(FileText, 1, posit + 1)
                End If
                '####   Masking characters code
                For i As Int32 = 1 To Len(SerialConfigs_Internal(currentthread).Characters2MaskwhenReceiving)
                    ' Each listed mask character is removed everywhere in the text, one character
                    ' at a time.
                    temp_char = (Mid(SerialConfigs_Internal(currentthread).Characters2MaskwhenReceiving, i, 1))
                    FileText = Replace(FileText, temp_char, "")
                Next
            End If
            '######################################
            TempWriter(currentthread) = New StreamWriter(Fname, False) ' open temp file
            ' Write adds no trailing line end, and the False argument replaces any existing file
            ' at Fname.
            TempWriter(currentthread).Write(FileText)
            TempWriter(currentthread).Close()
            Save_string_as_file = True
        Catch ex As Exception
            Save_string_as_file = False
            RaiseEvent ExceptionThrown(currentthread, "Save_string_as_file", ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes received CMT data into the thread's first receive directory. It then records the
    ''' final path and, when CMTReply is set, queues that file at the top to be sent back.
    ''' </summary>
    Public Sub Save_CMT_file(ByVal Currentthread As Int16, ByVal CMT_Fname As String, ByVal CMT_Data As String)
        Dim posit As Integer = 0, counter As Integer = 0, sec_fname As String = "", final_ext As String, temp_Fname As String = "", next_avail_name As String = ""
        Dim temp_receive_dir As String = ""

        Try
            final_ext = IODirs_Internal(Currentthread).FileExtensionsCMT
            ' Only the first extension is used when FileExtensionsCMT lists several separated by
            ' ',' or ';'.
            posit = InStr(final_ext, ",")
            If Not (posit = 0) Then final_ext = Microsoft.VisualBasic.Left(final_ext, posit - 1)
            posit = InStr(final_ext, ";")
            If Not (posit = 0) Then final_ext = Microsoft.VisualBasic.Left(final_ext, posit - 1)
            ' A trailing backslash is added so that file names can be joined directly onto the
            ' directory.
            temp_receive_dir = Receive_dirs_internal(Currentthread, 0)
            If Not (Microsoft.VisualBasic.Right(temp_receive_dir, 1) = "\") Then temp_receive_dir += "\"
            ' Sequential naming also applies when no name was supplied. The first free four-digit
            ' name from 0000 upward is chosen, wrapped in the CMT prefix, suffix and extension.
            If IODirs_Internal(Currentthread).CMTSequentialNames Or CMT_Fname = "" Then
                counter = 0
                sec_fname = "0000"
                next_avail_name = temp_receive_dir & IODirs_Internal(Currentthread).CMTFileNamePrefix & sec_fname & IODirs_Internal(Currentthread).CMTFileNameSuffix & final_ext
                Do While File.Exists(next_avail_name)
                    ' Str puts a leading space before a positive number, and Mid from position 2
                    ' removes it. The padding loop then makes, for example, counter 7 become " 7",
                    ' then "7", then "0007".
                    counter += 1 : sec_fname = Mid(Str(counter), 2, 4)
                    Do While Len(sec_fname) < 4 : sec_fname = "0" + sec_fname : Loop
                    next_avail_name = temp_receive_dir & IODirs_Internal(Currentthread).CMTFileNamePrefix & sec_fname & IODirs_Internal(Currentthread).CMTFileNameSuffix & final_ext
                Loop
                CMT_Fname = next_avail_name
            Else
                ' A supplied name is used as given inside the receive directory. Prefix, suffix
                ' and extension are added only if a revision name is needed below.
                sec_fname = CMT_Fname
                CMT_Fname = temp_receive_dir + CMT_Fname
            End If
            ' Modes 1 and 2 keep an existing file and try "(REV. 1)", "(REV. 2)" and so on, with
            ' Str again adding a space after "REV.". A sequential name is already free, so this
            ' loop does not run for it.
            If IODirs_Internal(Currentthread).AutoFileRename = 1 Or IODirs_Internal(Currentthread).AutoFileRename = 2 Then
                posit = 0
                Do While (File.Exists(CMT_Fname))
                    posit += 1
                    CMT_Fname = temp_receive_dir & IODirs_Internal(Currentthread).CMTFileNamePrefix & sec_fname & IODirs_Internal(Currentthread).CMTFileNameSuffix & " (REV." & Str(posit) & ")" & final_ext
                Loop
            End If
            ' Mode 3 moves the existing file to a .BAK name first, replacing any older backup, so
            ' the new data can take the original name.
            If IODirs_Internal(Currentthread).AutoFileRename = 3 Then
                If File.Exists(CMT_Fname) Then
                    temp_Fname = temp_receive_dir & IODirs_Internal(Currentthread).CMTFileNamePrefix & sec_fname & IODirs_Internal(Currentthread).CMTFileNameSuffix & ".BAK"
                    If File.Exists(temp_Fname) Then File.Delete(temp_Fname)
                    File.Copy(CMT_Fname, temp_Fname)
                    File.Delete(CMT_Fname)
                End If
            End If
            CMT_FileName(Currentthread) = CMT_Fname
            TempWriter(Currentthread) = New StreamWriter(CMT_Fname, False) ' open temp file
            TempWriter(Currentthread).Write(CMT_Data)
            TempWriter(Currentthread).Close()
            update_activity(Currentthread, 84) ' CMT file saved at line
            ' Clearing the buffered CMT text means the next CMT exchange starts empty.
            CMT_FileData(Currentthread) = ""
            ' The reply file is placed ahead of the queue and also set as the current FileName.
            If RemoteCmds_Internal(Currentthread).CMTReply Then
                Add_2_Top_Of_Queue(Currentthread, CMT_Fname)
                FileName(Currentthread) = CMT_Fname
            End If
        Catch ex As Exception
            RaiseEvent ExceptionThrown(Currentthread, "Save_CMT_file", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one framed line of a CMT file per call. The reader and CMTFileIsOpen persist across
    ''' calls until end of file, which closes the reader and clears both CMT modes.
    ''' </summary>
    Public Sub Send_CMT_file(ByVal currentthread As UShort, ByVal CMT_Fname As String)
        Dim Tempchar As String = "", retstr As String = "", posit As Long = 0
        Try
            ' The file is opened only on the first call of a transfer, and Bytes_sent restarts at
            ' zero there.
            If CMTFileIsOpen(currentthread) = False Then
                TempReader(currentthread) = New StreamReader(CMT_Fname, False) ' open temp file
                update_activity(currentthread, 86) ' CMT file started being sent at line
                CMTFileIsOpen(currentthread) = True
                Bytes_sent(currentthread) = 0
            End If
            ' A call made once the file is exhausted sends nothing. It only closes the file and
            ' ends CMT send and receive mode.
            If TempReader(currentthread).EndOfStream Then
                TempReader(currentthread).Close()
                CMTFileIsOpen(currentthread) = False
                CMT_send_mode(currentthread) = False
                CMT_receive_mode(currentthread) = False
                update_activity(currentthread, 87) ' CMT file sending completed at line
                Exit Sub
            End If
            ' A line waiting in CMT_LineBuffer is sent before anything more is read from the file.
            If Not (Len(CMT_LineBuffer(currentthread)) = 0) Then
                retstr = CMT_LineBuffer(currentthread)
                CMT_LineBuffer(currentthread) = ""
            Else
                retstr = ""
                ' Characters are gathered until a code 4, LF or CR follows some content.
                ' Separators before any content are skipped, so blank lines never produce an empty
                ' frame.
                Do While Not TempReader(currentthread).EndOfStream
                    Tempchar = ChrW(TempReader(currentthread).Read)
                    Select Case Asc(Tempchar)
                        Case 4, 10, 13
                            If Not (retstr = "") Then Exit Do
                        Case Else
                            retstr = retstr + Tempchar
                    End Select
                Loop
                '#####################
                If Microsoft.VisualBasic.Left(retstr, 2) = "p2" Or Microsoft.VisualBasic.Left(retstr, 6) = "LINKED" Then
                    ' A line starting with "p2" or "LINKED" is not sent, and the line after it is
                    ' sent instead. If nothing follows, the transfer ends here and the scratchpad
                    ' CMT file for this machine is deleted.
                    If Not TempReader(currentthread).EndOfStream Then
                        retstr = ""
                        Do While Not TempReader(currentthread).EndOfStream
                            Tempchar = ChrW(TempReader(currentthread).Read)
                            Select Case Asc(Tempchar)
                                Case 4, 10, 13
                                    If Not (retstr = "") Then Exit Do
                                Case Else
                                    retstr = retstr + Tempchar
                            End Select
                        Loop
                        ' The replacement line is counted here, and the frame built for it below
                        ' is counted again on top.
                        Bytes_sent(currentthread) = Bytes_sent(currentthread) + Len(retstr) + 2
                    Else
                        ' The reader is closed before the scratchpad file is deleted, and the open
                        ' flag is cleared so the next transfer reopens a file.
                        TempReader(currentthread).Close()
                        If File.Exists(Scratchpad_directory + "\" + ("Scratchpad CMT data file for ") + Machine_name(currentthread)) Then
                            File.Delete(Scratchpad_directory + "\" + ("Scratchpad CMT data file for ") + Machine_name(currentthread))
                        End If
                        CMTFileIsOpen(currentthread) = False
                        CMT_send_mode(currentthread) = False
                        CMT_receive_mode(currentthread) = False
                        update_activity(currentthread, 87) ' CMT file sending completed at line
                        Exit Sub
                    End If
                End If
                '###########################
            End If
            ' ';' stands for LF and '|' for CR in the stored line. Both are restored here before
            ' framing.
            posit = InStr(retstr, ";")
            Do Until posit = 0
                Mid(retstr, posit, 1) = Chr(10)
                posit = InStr(retstr, ";")
            Loop
            posit = InStr(retstr, "|")
            Do Until posit = 0
                Mid(retstr, posit, 1) = Chr(13)
                posit = InStr(retstr, "|")
            Loop
            ' A leading STX is removed, because the frame below adds its own.
            If Microsoft.VisualBasic.Left(retstr, 1) = Chr(2) Then
                retstr = Microsoft.VisualBasic.Mid(retstr, 2, Len(retstr))
            End If
            ' A line beginning "1200" or "1300" marks the transfer as complete once this frame is
            ' sent.
            If Microsoft.VisualBasic.Left(retstr, 4) = "1200" Or Microsoft.VisualBasic.Left(retstr, 4) = "1300" Then
                CMT_send_completed(currentthread) = True
            End If
            ' The frame is "p00", STX, at most 128 characters of the line, ETX, the checksum of
            ' those same characters, then EOT. Any text past 128 characters is not sent.
            retstr = "p00" & Chr(2) & Microsoft.VisualBasic.Left(retstr, 128) & Chr(3) & Check_Sum(currentthread, Microsoft.VisualBasic.Left(retstr, 128)) & Chr(4)
            ' Each frame adds its length plus 2 to Bytes_sent.
            Bytes_sent(currentthread) = Bytes_sent(currentthread) + Len(retstr) + 2
            Serial_send(currentthread, retstr)
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Send_CMT_file", ex)
        End Try
    End Sub

End Class
