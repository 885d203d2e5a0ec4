' Helpers for each serial-port thread: they turn mnemonic and bracket codes in configured text
' into control characters, find a file to send, strip masked characters from sent and received
' text, and write small report files. The file search tries the exact path first, then an optional
' keyword match on file names, then an optional search of file contents, then optional recursion
' into subfolders. Report files are written to the scratchpad directory through the thread's
' TempWriter slot and placed at the top of the queue, while auto-queued files go to the bottom.
' Each method works on per-thread array slots picked by the thread number. Errors are passed to
' ExceptionThrown instead of being thrown to the caller.
Option Strict Off
Option Explicit On
Imports System.Threading
Imports System.Text
Imports System.IO.Ports
Imports System.IO
Imports System.Configuration.Install
Imports System.ServiceProcess


Partial Public Class RS232Class


#Region "Thread Methods"
    ''' <summary>
    ''' Replacements run in a fixed order: LF, CR, ESC and NUL first, then angle-bracket codes. Any
    ''' occurrence of the letters is replaced, even inside a longer word. For example, "G1CR"
    ''' becomes "G1" plus Chr(13), or plus Chr(10) when the send code is EIA. Any exception returns
    ''' an empty string, not the partly converted text.
    ''' </summary>
    Private Function Parse_string(ByVal currentthread As UShort, ByVal em As String) As String
        'returns the original em with modifications
        Dim Repeated_chars As String = ""
        Dim Bracket_text As String = ""
        Dim Char_pos As UInteger = 0
        Dim Comma_pos As UInteger = 0
        Dim Close_pos As UInteger = 0
        Dim Repeats As UInteger = 0
        Dim j As UInteger = 0
        Dim m As String

        Try

            Repeats = 0

            While InStr(em, "LF") <> 0 'converts LF to NL binary value
                Char_pos = InStr(em, "LF")

                em = Left(em, Char_pos - 1) & Chr(10) & Mid(em, Char_pos + 2, Len(em))

            End While


            While InStr(em, "CR") <> 0 'converts CR to its binary value
                Char_pos = InStr(em, "CR")
                ' EIA output uses a line feed for both mnemonics, so "CR" and "LF" both give
                ' Chr(10).
                If SerialConfigs_Internal(currentthread).SendCode = CodeTypeOptions.EIA Then
                    em = Left(em, Char_pos - 1) & Chr(10) & Mid(em, Char_pos + 2, Len(em)) 'convert to LF
                Else
                    em = Left(em, Char_pos - 1) & Chr(13) & Mid(em, Char_pos + 2, Len(em)) 'convert to CR
                End If
            End While


            While InStr(em, "ESC") <> 0 'converts ESC to ESC binary value
                Char_pos = InStr(em, "ESC")
                em = Left(em, Char_pos - 1) & Chr(27) & Mid(em, Char_pos + 3, Len(em))

            End While


            While InStr(em, "NUL") <> 0 'converts NUL to NUL binary value
                Char_pos = InStr(em, "NUL")
                em = Left(em, Char_pos - 1) & Chr(0) & Mid(em, Char_pos + 3, Len(em))

            End While

            ' Each pass removes the first bracket pair, so several codes are expanded from left to
            ' right until none are left.
            While InStr(em, "<") <> 0 'finds an opening bracket
                Char_pos = InStr(em, "<")
                Close_pos = InStr(em, ">")


                ' Text such as ">x<" stops the loop at once, and every later bracket is left as
                ' literal text.
                If Close_pos = 0 Or Close_pos < Char_pos Then Exit While  'if no closing bracket exists or out of order, quit loop

                Bracket_text = Mid(em, Char_pos + 1, Close_pos - Char_pos - 1)
                Comma_pos = InStr(Bracket_text, ",")
                If Comma_pos > 0 Then ' if there's a comma inbetween, extract the number of repeats
                    ' Only the three characters after the comma are read as the repeat count.
                    Repeats = Val(Mid(Bracket_text, Comma_pos + 1, 3))
                    If Repeats > 0 Then
                        Repeated_chars = ""
                        For j = 1 To Repeats
                            ' Val reads the leading number and stops at the comma, so "<65,3>"
                            ' gives "AAA".
                            Repeated_chars = Repeated_chars & Chr(Val(Bracket_text))
                        Next j
                        em = Left(em, Char_pos - 1) & (Repeated_chars & Mid(em, Close_pos + 1, Len(em)))
                    Else ' if number of repeats is <=0 then just extract a single character for <>
                        em = Left(em, Char_pos - 1) & Chr(Val(Bracket_text)) & Mid(em, Close_pos + 1, Len(em))
                    End If
                Else 'if no comma inbetween then
                    em = Left(em, Char_pos - 1) & Chr(Val(Bracket_text)) & Mid(em, Close_pos + 1, Len(em))

                End If
            End While

            m = em

        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Parse_string", ex)
            m = ""
        End Try

        Return m
    End Function

    ''' <summary>
    ''' Gets a full path and treats the last path segment, in upper case, as up to five
    ''' space-separated words. Words after the fifth are dropped. The result is the first file in
    ''' the folder whose full upper-cased path holds every plain word, or an empty string.
    ''' </summary>
    Private Function Match_key_words(ByVal CurrentThread As UShort, ByVal fname As String) As String
        Dim Count As Integer = 0
        Dim i As Integer = 0
        Dim s As Integer = 0
        Dim f1 As String = ""
        Dim p As Integer = 0
        Dim f2 As String = ""
        Dim s2 As String = ""
        Dim Path As String = ""
        Dim dirs() As String
        Dim results As String = ""

        Try
            update_activity(CurrentThread, User_Enum.Keyword_searching)
            f1 = UCase(fname)
            s = InStr(f1, "\")
            While s <> 0
                f1 = Mid(f1, s + 1, Len(f1))
                s = InStr(f1, "\")
            End While

            f2 = f1 'f2 contains the file name
            ' Path keeps the original case and drops the backslash before the name. With no
            ' backslash in fname, Path stays empty and the search is skipped.
            If Len(f2) < Len(fname) Then
                Path = Left(fname, Len(fname) - Len(f2) - 1)
            End If

            If f2 = "" Or Path = "" Then
                results = ""
                GoTo Skip_to_end
            End If
            ' Slots 1 to 5 are used and slot 0 is left empty.
            Dim Words() As String = New String(5) {}
            For p = 1 To 5
                s = InStr(f1, " ")
                If s <> 0 Then
                    Words(p) = Left(f1, s - 1)
                    f1 = Mid(f1, s + 1, Len(f1))
                Else
                    Words(p) = f1
                    f1 = ""
                End If
            Next

            For p = 1 To 5
                If Words(p) <> "" Then
                    ' A word starting with "/" is a qualifier: the text after the slash must
                    ' appear in the upper-cased folder path, or no file is returned.
                    If Left(Words(p), 1) = "/" Then 'qualifier
                        If InStr(UCase(Path), Mid(Words(p), 2, (Len(Words(p)) - 1))) = 0 Then
                            GoTo Skip_to_end
                        End If
                    End If
                End If
            Next

            ' Only the files directly in Path are checked, not its subfolders.
            dirs = Directory.GetFiles(Path) 'currently set to the file directory
            For Count = LBound(dirs) To UBound(dirs)
                f1 = dirs(Count)
                For p = 1 To 5
                    If Words(p) <> "" Then
                        If Left(Words(p), 1) <> "/" Then
                            ' Words are matched against the whole path, so a word found in a
                            ' folder name also counts.
                            If InStr(UCase(f1), Words(p)) = 0 Then
                                ' A missing word that does not start with "OP" rejects this file,
                                ' and the jump goes to the next one.
                                If Left(Words(p), 2) <> "OP" Then GoTo 100
                                ' For "OPn", a missing literal word can still match common
                                ' spellings of operation n. For example, "OP2" matches "OP 2",
                                ' "OP#2", "OP #2" or "2ND OP".
                                i = Val(Mid(Words(p), 3, 3))
                                Select Case i
                                    Case 1
                                        ' Continue For goes on to the next word, so this word
                                        ' counts as matched.
                                        If InStr(UCase(f1), "OP 1") <> 0 Then Continue For
                                        If InStr(UCase(f1), "OP#1") <> 0 Then Continue For
                                        If InStr(UCase(f1), "OP #1") <> 0 Then Continue For
                                        If InStr(UCase(f1), "1ST OP") <> 0 Then Continue For 'check for ordinal form
                                    Case 2
                                        If InStr(UCase(f1), "OP 2") <> 0 Then Continue For
                                        If InStr(UCase(f1), "OP#2") <> 0 Then Continue For
                                        If InStr(UCase(f1), "OP #2") <> 0 Then Continue For
                                        If InStr(UCase(f1), "2ND OP") <> 0 Then Continue For 'check for ordinal form
                                    Case 3
                                        If InStr(UCase(f1), "OP 3") <> 0 Then Continue For
                                        If InStr(UCase(f1), "OP#3") <> 0 Then Continue For
                                        If InStr(UCase(f1), "OP #3") <> 0 Then Continue For
                                        If InStr(UCase(f1), "3RD OP") <> 0 Then Continue For 'check for ordinal form
                                    Case Else
                                        ' Str puts a leading space before a positive number, and
                                        ' Mid removes it, so 12 becomes "12" and the ordinal form
                                        ' is "12TH OP".
                                        s2 = Mid(Str(i), 2, 3)
                                        If InStr(UCase(f1), "OP " & s2) <> 0 Then Continue For
                                        If InStr(UCase(f1), "OP#" & s2) <> 0 Then Continue For
                                        If InStr(UCase(f1), "OP #" & s2) <> 0 Then Continue For
                                        If InStr(UCase(f1), s2 & "TH OP") <> 0 Then Continue For 'check for ordinal form
                                End Select
                                GoTo 100
                            End If

                        End If
                    End If

                Next
                ' The first file that passes all words wins, and the remaining files are not
                ' checked.
                results = f1
                GoTo Skip_to_end
100:        Next Count

        Catch ex As Exception
            RaiseEvent ExceptionThrown(CurrentThread, "Match_key_words", ex)
        End Try

Skip_to_end:

        Return results
    End Function

    ''' <summary>
    ''' The path is made to end without a backslash before any search. The search path and file name
    ''' are stored in the per-thread slots before the activity update.
    ''' </summary>
    Private Function Find_it(ByVal CurrentThread As UShort, ByVal Path As String, ByVal fname As String) As String
        Dim dirs() As String
        Dim s3 As String
        Dim Results As String = ""
        Dim i As Integer = 0
        Dim j As Integer = 0

        Try
            If Right(Path, 1) = "\" Then
                Path = Left(Path, Len(Path) - 1)
            End If
            Search_path(CurrentThread) = Path
            Search_file(CurrentThread) = fname
            update_activity(CurrentThread, User_Enum.File_searching)

            If Left(fname, 1) <> "\" Then
                Results = Path & "\" & fname
            Else
                Results = Path & fname
            End If

            ' An exact file is used as is, and none of the fallback searches run.
            If Not File.Exists(Results) Then

                If RemoteCmds_Internal(CurrentThread).UseKeyWordSearch = True Then
                    ' The keyword search gets Path joined with fname, so the words come from fname
                    ' and the files come from this folder only.
                    Results = Match_key_words(CurrentThread, Path & "\" & fname)

                    If Results <> "" Then
                        s3 = Results
                        GoTo Finish
                    End If

                End If

                ' With the search within files set, the first file in this folder whose text holds
                ' the requested name is taken.
                If IODirs_Internal(CurrentThread).SearchWithinFilesForID = True Then
                    Searchname2(CurrentThread) = fname
                    update_activity(CurrentThread, 44)
                    dirs = Directory.GetFiles(Path)
                    For i = LBound(dirs) To UBound(dirs)
                        ' InStr here uses the default binary compare, so the content match is
                        ' case-sensitive.
                        If InStr(File.ReadAllText(dirs(i)), fname) <> 0 Then
                            s3 = dirs(i)
                            GoTo Finish
                        End If
                    Next
                End If

            Else
                s3 = Results
                GoTo Finish
            End If

            ' Subfolders are searched depth-first, in the order GetDirectories returns them. Each
            ' call repeats the exact, keyword and content checks in that subfolder, and the first
            ' match ends the whole search.
            If IODirs_Internal(CurrentThread).SearchChildDirectories = True Then

                dirs = Directory.GetDirectories(Path)
                If dirs.Length = 0 Then
                    s3 = ""
                    GoTo Finish
                End If

                For j = LBound(dirs) To UBound(dirs)
                    Results = Find_it(CurrentThread, dirs(j), fname)
                    If Results <> "" Then
                        s3 = Results
                        GoTo Finish
                    End If
                Next

                s3 = ""
                GoTo Finish
            Else
                s3 = ""
                GoTo Finish
            End If

        Catch ex As Exception
            s3 = ""
            RaiseEvent ExceptionThrown(CurrentThread, "Find_it", ex)
        End Try

Finish:  Return s3
    End Function

    ''' <summary>
    ''' Removes every copy of each character listed in the receive mask. For example, a mask of "%"
    ''' turns "%O100%" into "O100". An empty mask returns the text unchanged, and on error the text
    ''' is returned as far as it was stripped.
    ''' </summary>
    Private Function Mask_On_RX(ByVal CurrentThread As UShort, ByVal text As String) As String
        Dim Char_Count As Integer = 0
        Dim Char_pos As Integer = 0
        Dim sMask As String = ""
        Dim m As String = ""
        Dim s As String


        Try


            sMask = SerialConfigs(CurrentThread).Characters2MaskwhenReceiving
            If sMask <> "" Then
                For Char_Count = 1 To Len(sMask)
                    m = Mid(sMask, Char_Count, 1)
                    Char_pos = InStr(text, m)
                    While Char_pos <> 0
                        text = Left(text, Char_pos - 1) & Mid(text, Char_pos + 1, Len(text))
                        Char_pos = InStr(text, m)
                    End While
                Next Char_Count
            End If
            s = text
        Catch ex As Exception
            s = text
            RaiseEvent ExceptionThrown(CurrentThread, "Mask_on_RX", ex)
        End Try
        Return s

    End Function

    ''' <summary>
    ''' Same character removal as Mask_On_RX, but it uses the send mask from SerialConfigs_Internal.
    ''' </summary>
    Private Function Mask_On_TX(ByVal CurrentThread As UShort, ByVal text As String) As String
        Dim s As String
        Dim Char_Count As Integer = 0
        Dim Char_pos As Integer = 0
        Dim sMask As String = ""
        Dim m As String = ""

        Try


            sMask = SerialConfigs_Internal(CurrentThread).Characters2MaskWhenSending
            If sMask <> "" Then
                For Char_Count = 1 To Len(sMask)
                    m = Mid(sMask, Char_Count, 1)
                    Char_pos = InStr(text, m)
                    While Char_pos <> 0
                        text = Left(text, Char_pos - 1) & Mid(text, Char_pos + 1, Len(text))
                        Char_pos = InStr(text, m)
                    End While
                Next Char_Count
            End If
            s = text
        Catch ex As Exception
            s = text
            RaiseEvent ExceptionThrown(CurrentThread, "Mask_On_TX", ex)
        End Try
        Return s

    End Function

    ''' <summary>
    ''' Moves each top-level file of the auto-queue folder into its "Queued files" subfolder and
    ''' adds the copy to the bottom of the queue. GetFiles does not list folders, so the subfolder
    ''' is never picked up again.
    ''' </summary>
    Private Sub Check_AutoQueue_Directory(ByVal CurrentThread As UShort)
        Dim dirs() As String

        Dim Count As Integer = 0
        Dim s As Integer = 0
        Dim Path As String = ""
        Dim Fname As String = ""


        Try

            Path = IODirs_Internal(CurrentThread).AutoQueueDirectory

            If Path = "" Then
                Exit Sub
            End If
            dirs = Directory.GetFiles(Path) 'currently set to the file directory

            If dirs.Length = 0 Then
                Exit Sub
            End If

            ' The subfolder is created only when at least one file is waiting.
            If Directory.Exists(Path & "\Queued files") = False Then
                Directory.CreateDirectory(Path & "\Queued files")

            End If
            For Count = LBound(dirs) To UBound(dirs)
                Fname = dirs(Count)
                ' Strips everything up to the last separator, so only the bare file name is left
                ' for the destination.
                s = InStr(Fname, IO.Path.DirectorySeparatorChar)
                While s <> 0 'remove the path from the file name
                    Fname = Mid(Fname, s + 1, Len(Fname))
                    s = InStr(Fname, IO.Path.DirectorySeparatorChar)
                End While
                ' Overwrite is on, so a new file replaces an earlier queued copy with the same
                ' name.
                File.Copy(dirs(Count), Path & "\Queued files\" & Fname, True)

                Add_2_Bottom_Of_Queue(CurrentThread, Path & "\Queued files\" & Fname)
                ' The original is deleted only after the copy and the queue add succeed. If a step
                ' throws, the file stays in place and the remaining files wait for the next call.
                File.Delete(dirs(Count))
                Thread_command(CurrentThread).QueueHasChanged = True
            Next


        Catch ex As Exception
            RaiseEvent ExceptionThrown(CurrentThread, "Check_AutoQueue_Directory", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the software version, the machine name and a port line to a scratchpad file, and puts
    ''' it first in the queue. The file is overwritten on each call.
    ''' </summary>
    Private Sub Queue_Version_report(ByVal currentthread As UShort)
        Dim Path_2_status_file2 As String = ""
        Dim Line_1 As String = ""
        Try
            ' Str adds a leading space, so the line reads like "COM1: 9600,E,7,1 (ASCII/ISO)".
            Line_1 = "COM" & SerialConfigs_Internal(currentthread).ComPortNumber & ":" & Str(SerialConfigs_Internal(currentthread).BaudRate)
            Select Case SerialConfigs_Internal(currentthread).SendCode
                Case CodeTypeOptions.AsciiEven
                    Line_1 = Line_1 & (",E,7,")
                Case CodeTypeOptions.AsciiNone
                    Line_1 = Line_1 & (",N,8,")
                Case CodeTypeOptions.AsciiOdd
                    Line_1 = Line_1 & (",O,7,")
                Case CodeTypeOptions.EIA
                    Line_1 = Line_1 & (",N,8,")

            End Select
            ' Stop bit values other than One or Two add nothing, so the line ends after the data
            ' bits.
            Select Case SerialConfigs_Internal(currentthread).StopBits
                Case StopBits.One
                    Line_1 = Line_1 & ("1")
                Case StopBits.Two
                    Line_1 = Line_1 & ("2")
                Case Else

            End Select

            If SerialConfigs_Internal(currentthread).SendCode = CodeTypeOptions.EIA Then
                Line_1 = Line_1 & (" (EIA)")
            Else
                Line_1 = Line_1 & (" (ASCII/ISO)")
            End If

            Path_2_status_file2 = Scratchpad_directory & ("\Version and status of thread ") & Str(currentthread)
            TempWriter(currentthread) = New StreamWriter(Path_2_status_file2, False)
            If IODirs_Internal(currentthread).ReplyPrefix <> "" Then
                TempWriter(currentthread).WriteLine(IODirs(currentthread).ReplyPrefix)
            End If
            TempWriter(currentthread).WriteLine(Version)
            TempWriter(currentthread).WriteLine("MACHINE: " & UCase(Machine_name(currentthread)))
            TempWriter(currentthread).WriteLine(Line_1)
            TempWriter(currentthread).Close()
            Add_2_Top_Of_Queue(currentthread, Path_2_status_file2)
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Queue_Version_report", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a received-program report to a scratchpad file and puts it at the top of the queue.
    ''' Nothing is written unless both a file name and a nonzero character count are given.
    ''' </summary>
    Private Sub Queue_Received_file_confirmation(ByVal currentthread As UShort, ByVal LastFname As String, ByVal CharCount As Long, ByVal LastLine As String)
        Dim Path_2_status_file2 As String = ""
        Try
            If Not LastFname = "" And Not CharCount = 0 Then

                LastFname = UCase(LastFname)
                Dim s As Integer = InStr(LastFname, "\")
                While s <> 0
                    ' Backslashes become forward slashes, so "C:\NC\P1.NC" is reported as
                    ' "C:/NC/P1.NC".
                    Mid(LastFname, s, 1) = "/"
                    s = InStr(LastFname, "\")
                End While
                ' One leading LF is removed and then one leading CR. A line starting with LF then
                ' CR loses both, but one starting with CR then LF keeps its LF.
                If Left(LastLine, 1) = Chr(10) Then
                    LastLine = Mid(LastLine, 2, Len(LastLine))
                End If
                If Left(LastLine, 1) = Chr(13) Then
                    LastLine = Mid(LastLine, 2, Len(LastLine))
                End If

                Path_2_status_file2 = Scratchpad_directory & "\Received file confirmation for thread " & Str(currentthread)
                TempWriter(currentthread) = New StreamWriter(Path_2_status_file2, False)
                If IODirs_Internal(currentthread).ConfirmationPrefix <> "" Then
                    TempWriter(currentthread).WriteLine(IODirs(currentthread).ConfirmationPrefix)
                End If
                TempWriter(currentthread).WriteLine("(PC-DNC ACTIVITY REPORT)")
                TempWriter(currentthread).WriteLine("(PROGRAM: " & LastFname & " RECEIVED)")
                TempWriter(currentthread).WriteLine("(FILE SIZE: " & Str(CharCount) & " BYTES)")
                TempWriter(currentthread).WriteLine("(DATE: " & Format(Now(), "MM/dd/yyyy hh:mm:ss") & ")")
                TempWriter(currentthread).WriteLine("(LAST LINE RECEIVED: " & LastLine & ")")

                If SerialConfigs_Internal(currentthread).Separate_files_by_IDs Then
                    TempWriter(currentthread).WriteLine("(Received file separated into" & (Number_of_extracted_files(currentthread)) & " files)")
                End If
                TempWriter(currentthread).WriteLine("")
                TempWriter(currentthread).Close()
                Add_2_Top_Of_Queue(currentthread, Path_2_status_file2)
            End If
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Queue_Received_file_confirmation", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds up the character codes of msg and returns the last two hex digits, which equals the sum
    ''' mod 256. For example, "AB" gives 65+66=131, which is hex "83". A sum below 16 gives one
    ''' digit, and an empty string gives "0".
    ''' </summary>
    Public Function Check_Sum(ByVal Currentthread As UShort, ByVal msg As String) As String

        Dim result As String = ""
        Dim Len_of_string As Long
        Dim count As Long
        Dim int_value As Long
        Try
            Len_of_string = Len(msg)
            int_value = 0
            For count = 1 To Len_of_string
                int_value = int_value + Asc(Mid(msg, count, 1))
            Next count


            result = Hex(int_value)
            Check_Sum = Right(result, 2)

        Catch ex As Exception
            RaiseEvent ExceptionThrown(Currentthread, "Check_sum", ex)
            Check_Sum = ""

        End Try

    End Function


#End Region

#Region "Temporary file creation"

    ''' <summary>
    ''' Overwrites the scratchpad file named after this thread's machine with the thread status line
    ''' and the machine status line. It then raises Machine_status with StatusText, not with the
    ''' file text.
    ''' </summary>
    Private Sub Write_status_files(ByVal currentthread As UShort, ByVal StatusText As String)
        Dim Path As String
        Try

            Path = Scratchpad_directory & "\Status of " & Machine_name(currentthread)
            TempWriter(currentthread) = New IO.StreamWriter(Path, False)

            TempWriter(currentthread).WriteLine(MyThreadStatus(currentthread))
            TempWriter(currentthread).WriteLine(MyMachineStatus(currentthread))

            TempWriter(currentthread).Close()
            Thread.Sleep(200)
            TempWriter(currentthread).Dispose()

            RaiseEvent Machine_status(currentthread, StatusText)

        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Write_status_files", ex)
        End Try

    End Sub
#End Region

End Class
