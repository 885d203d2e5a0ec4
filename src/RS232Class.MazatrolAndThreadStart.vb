' Handles the per-connection serial exchange for Mazatrol CMT program transfers and starts one
' worker thread per configured machine. Mazatrol is called with a connection index and the latest
' received text. It answers single control sequences, switches the connection between send and
' receive modes, and appends each framed data block to an in-memory file that is saved when the
' closing block arrives. All state lives in arrays indexed by that connection number, shared with
' the other parts of the class. Startthreads must run after the configuration is loaded, and it
' blocks until that is signalled.
Imports System.IO.Ports
Imports System.IO
Imports System.Threading

Partial Public Class RS232Class

    ''' <summary>
    ''' Per-connection state is read and changed through arrays indexed by currentthread, so calls
    ''' for one connection must not overlap. input_string is ByVal, and setting it to "" only
    ''' affects later checks within this call. A receive starts with "p9", which clears the buffers;
    ''' framed blocks then accumulate in CMT_FileData and RX_text. A block starting "2000" ends the
    ''' receive and saves the file. A send is prepared by "p8", and "p4" then calls Send_CMT_file.
    ''' </summary>
    Private Sub Mazatrol(ByVal currentthread As UInt16, ByVal input_string As String)
        Dim Parse_result As Integer
        Dim Oneletter As String
        Dim CMT_File_Number_String As String
        Dim Single_CMT_Block_Name As String = ""
        Dim Single_CMT_File_Id As String = ""
        Dim first_special_character_start_location As Integer = 0
        Dim first_special_character_end_location As Integer = 0
        Dim Char_location As Integer = 0
        Dim block_number_start_pos As Integer = 0

        Oneletter = ""
        Parse_result = 0
        CMT_File_Number_String = ""

        Try
            ' This check runs before and apart from the control-code switch, so any input ending
            ' in "q" gets the "q00" + EOT reply, even one that a later branch also handles.
            If Len(input_string) > 0 Then
                If Right(input_string, 1) = "q" Then          'ENQ

                    Serial_send(currentthread, "q00" & Chr(4))
                End If
            End If

            ' Only inputs of two to four characters count as control sequences, and only their
            ' last two characters are compared. For example, "xpD" selects the "pD" case, while a
            ' longer framed data block skips this switch and reaches the block parser below.
            If Len(input_string) > 1 And Len(input_string) < 5 Then
                Select Case Right(input_string, 2)
                    Case "pA"       'ctrl-a does an ack too
                        ' An abort only does cleanup when a file is open for reading. In every
                        ' case the reply below is still sent.
                        If CMTFileIsOpen(currentthread) Then
                            TempReader(currentthread).Close()
                            CMTFileIsOpen(currentthread) = False
                            Bytes_sent(currentthread) = 1
                            CMT_send_mode(currentthread) = False
                            CMT_receive_mode(currentthread) = False
                            MyThreadStatus(currentthread) = Status_Captions_internal(5) & Queue(currentthread, 0)
                            ' This assignment overwrites the one just above, so the text written
                            ' to the status files is caption 4 alone.
                            MyThreadStatus(currentthread) = Status_Captions_internal(4)
                            Write_status_files(currentthread, MyThreadStatus(currentthread))
                            ' CMT_send_completed picks which abort is logged, and Cycle is counted
                            ' only on that path.
                            If CMT_send_completed(currentthread) Then
                                Cycle(currentthread) += 1
                                update_activity(currentthread, 87)   '87 - program download aborted
                            Else
                                update_activity(currentthread, 94)   '94 - program upload aborted
                            End If
                        End If
                        ' Clearing input_string here, and in the other control cases, makes the
                        ' length test before the block parser fail, so one input is never handled
                        ' as both a control code and a data block.
                        input_string = ""
                        Serial_send(currentthread, "p00" & Chr(4))
                    Case "pB" 'ctrl b no response
                        'no response
                        input_string = ""
                        Serial_send(currentthread, "p00" & Chr(4))
                    Case "pD" 'ctrl d
                        input_string = ""
                        ' The reply is sent before the next block is read from the open file.
                        Serial_send(currentthread, "p02" & Chr(4))


                        If CMTFileIsOpen(currentthread) Then
                            ' No_P2s picks how the reader moves forward. In this branch, text is
                            ' read line by line until a line whose second character is "1" is
                            ' found. That line is stored in CMT_line_buffer, where other code can
                            ' pick it up.
                            If No_P2s(currentthread) Then
                                Single_CMT_Block_Name = ""
                                ' The outer loop keeps reading lines until one matches or the
                                ' stream ends. If the stream ends first, CMT_line_buffer keeps its
                                ' old value.
                                While Mid(Single_CMT_Block_Name, 2, 1) <> "1" And TempReader(currentthread).EndOfStream = False
                                    Single_CMT_Block_Name = ""
                                    Do Until TempReader(currentthread).EndOfStream
                                        Oneletter = ChrW(TempReader(currentthread).Read)
                                        Select Case Asc(Oneletter)
                                            ' EOT, LF and CR only end a line once some text has
                                            ' been gathered. Runs of delimiters, such as CR LF
                                            ' pairs, are therefore skipped rather than producing
                                            ' empty lines.
                                            Case 4, 10, 13  'ctrl-d, line feed, carriage return
                                                If Single_CMT_Block_Name <> "" Then
                                                    Exit Do
                                                End If
                                            Case Else
                                                Single_CMT_Block_Name &= Oneletter
                                        End Select
                                    Loop
                                End While
                                If Mid(Single_CMT_Block_Name, 2, 1) = "1" Then
                                    CMT_line_buffer(currentthread) = Single_CMT_Block_Name
                                End If

                                'Then need to add characters to this string until:   1-") does not show up at the end of the string being read


                            Else

                                ' With p2 markers present, this loop moves the reader past the
                                ' first line that contains "p2". The text read here is not kept;
                                ' it only sets the reader's position for later reads.
                                Single_CMT_Block_Name = ""
                                While InStr(Single_CMT_Block_Name, "p2") = 0 And TempReader(currentthread).EndOfStream = False
                                    Single_CMT_Block_Name = ""


                                    'Then need to add characters to this string until:   p2 followed by carriage return does not show up at the end of the string being read

                                    Do Until TempReader(currentthread).EndOfStream

                                        Oneletter = ChrW(TempReader(currentthread).Read)
                                        Select Case Asc(Oneletter)
                                            Case 4, 10, 13  'ctrl-d, line feed, carriage return
                                                If Single_CMT_Block_Name <> "" Then
                                                    Exit Do
                                                End If
                                            Case Else
                                                Single_CMT_Block_Name &= Oneletter
                                        End Select
                                    Loop

                                End While
                            End If

                        End If

                    Case "p2"
                        input_string = ""
                        Serial_send(currentthread, "p00" & Chr(4))
                        ' "p2" is always acknowledged, but it only changes the buffers during a
                        ' receive started by "p9".
                        If CMT_receive_mode(currentthread) Then


                            ' An empty buffer means this is the first "p2" of the transfer. The
                            ' file then starts with the header file from the scratchpad directory
                            ' if one exists, or with a fixed one-line header. Any later "p2" is
                            ' appended as its own line.
                            If CMT_FileData(currentthread) = "" Then
                                If File.Exists(Scratchpad_directory & "\CMT_header") Then
                                    TempReader2(currentthread) = New StreamReader(Scratchpad_directory & "\CMT_header")
                                    CMT_FileData(currentthread) = TempReader2(currentthread).ReadToEnd
                                    TempReader2(currentthread).Close()
                                Else
                                    ' The default header starts with "p2", so the saved file
                                    ' begins the same way whichever header source is used.
                                    CMT_FileData(currentthread) = "p2  (PC-DNC Plus CMT file)" & vbCrLf
                                End If


                                ' RX_text starts as a copy of the header. After that it is
                                ' appended to alongside CMT_FileData, but the later "p2" lines are
                                ' added to it without a line break.
                                RX_text(currentthread) = CMT_FileData(currentthread)
                            Else
                                CMT_FileData(currentthread) &= "p2" & vbCrLf
                                RX_text(currentthread) &= "p2"
                            End If

                        End If


                    Case "p3"
                        input_string = ""
                        Serial_send(currentthread, "p00" & Chr(4))

                    Case "p4"
                        input_string = ""
                        ' This is where the file chosen by FileName is sent. No acknowledgement is
                        ' sent here.
                        Send_CMT_file(currentthread, FileName(currentthread))
                        input_string = ""

                    Case "p5"
                        input_string = ""

                    Case "p8" ' - receives the file:         Then AckCheck Your MTB File
                        update_activity(currentthread, 85)  '85-Machine-Initiated program upload
                        ' A download request can only be accepted when a file name has already
                        ' been set for this connection. Otherwise the machine gets a NAK and the
                        ' modes are left unchanged.
                        If FileName(currentthread) <> "" Then
                            input_string = ""
                            Serial_send(currentthread, "p00" & Chr(4))  'satisfy Control D
                            CMT_receive_mode(currentthread) = False
                            ' Send mode is turned on first and then turned off again if the file
                            ' is missing. That one flag decides whether the NAK below is sent.
                            CMT_send_mode(currentthread) = True
                            CMT_send_completed(currentthread) = False
                            MyThreadStatus(currentthread) = Status_Captions_internal(23) 'Download started
                            Write_status_files(currentthread, MyThreadStatus(currentthread))

                            'if send_CMT appears to return an error and does not succeed in opening the file, then NACK the 
                            Bytes_sent(currentthread) = 0
                            update_activity(currentthread, 86)  '86-Sending CMT file through RS232 in response to machine request
                            If Not File.Exists(FileName(currentthread)) Then CMT_send_mode(currentthread) = False

                            ' NAK is sent when the file to send does not exist.
                            If CMT_send_mode(currentthread) = False Then
                                Serial_send(currentthread, "p01" & Chr(4))  'NACK
                                update_activity(currentthread, 91)  '91-PC-DNC sends NAK to machine meaning the Send_CMT_file() failed to open the file
                            End If
                        Else
                            Serial_send(currentthread, "p01" & Chr(4))  'NACK
                            update_activity(currentthread, 88)  '88-PC-DNC receives request for download but no CMT file has been specified from the PC for download
                        End If

                    Case "p9"   ' - sends the file
                        input_string = ""
                        Serial_send(currentthread, "p00" & Chr(4))
                        ' A new upload clears all four name and data fields. As a result, the
                        ' first "3000" or "1100" block is the one that fills in CMT_FileName,
                        ' because those cases only set it while it is empty.
                        CMT_FileData(currentthread) = ""
                        CMT_FileName(currentthread) = ""
                        DNC_Pro_GET_Request(currentthread) = ""
                        CMT_File_Name(currentthread) = ""
                        CMT_receive_mode(currentthread) = True
                        CMT_send_mode(currentthread) = False


                        MyThreadStatus(currentthread) = Status_Captions_internal(24)
                        Write_status_files(currentthread, MyThreadStatus(currentthread))

                        Bytes_sent(currentthread) = 0
                        update_activity(currentthread, 83)  '83-PC-DNC responds to LSV2 Request for Upload
                End Select
            End If

            ' A data block arrives as "p1", STX, block text, ETX, then a two-character id. For
            ' example, with "p1" & Chr(2) & "3000ABCD" & Chr(3) & "7F", STX is at 3 and ETX at 12.
            ' Mid(input, 4, 8) gives "3000ABCD", and the id taken below is "7F".
            If Len(input_string) > 2 Then
                If InStr(input_string, "p1" & Chr(2)) <> 0 Then
                    first_special_character_start_location = InStr(input_string, Chr(2))
                    first_special_character_end_location = InStr(input_string, Chr(3))
                    ' The block is parsed only when both markers exist and STX comes first.
                    ' Otherwise the input is silently ignored and no reply is sent.
                    If first_special_character_start_location <> 0 And first_special_character_end_location <> 0 And first_special_character_start_location < first_special_character_end_location Then
                        Single_CMT_Block_Name = Mid(input_string, first_special_character_start_location + 1, first_special_character_end_location - first_special_character_start_location - 1)

                        ' Line feeds become ";" and carriage returns become "|", so each block
                        ' stays on a single line of CMT_FileData, where entries are separated by
                        ' CR LF.
                        Char_location = InStr(Single_CMT_Block_Name, Chr(10))
                        Do Until Char_location = 0
                            Mid(Single_CMT_Block_Name, Char_location, 1) = ";"
                            Char_location = InStr(Single_CMT_Block_Name, Chr(10))
                        Loop
                        Char_location = InStr(Single_CMT_Block_Name, Chr(13))
                        Do Until Char_location = 0
                            Mid(Single_CMT_Block_Name, Char_location, 1) = "|"
                            Char_location = InStr(Single_CMT_Block_Name, Chr(13))
                        Loop
                        ' The id is joined to the block text with "_" in every stored line, so the
                        ' saved file keeps each block's id.
                        Single_CMT_File_Id = Mid(input_string, first_special_character_end_location + 1, 2)
                        input_string = ""
                        ' The first four characters give the block type. The types in the 31xx
                        ' group record the control model in CMT_type, and the later "3000" and
                        ' "1100" cases use it to find the program number and name inside their
                        ' blocks.
                        Select Case Left(Single_CMT_Block_Name, 4)
                            Case "3100" '.T,S
                                CMT_FileData(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                RX_text(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                input_string = ""
                                Serial_send(currentthread, "p00" & Chr(4))
                                CMT_type(currentthread) = "T2"
                            Case "3111"  'M32
                                CMT_FileData(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf

                                RX_text(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                input_string = ""
                                Serial_send(currentthread, "p00" & Chr(4))
                                CMT_type(currentthread) = "T32"
                            Case "3115"  'new Matrix
                                CMT_FileData(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf

                                RX_text(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                input_string = ""
                                Serial_send(currentthread, "p00" & Chr(4))
                                CMT_type(currentthread) = "T+"
                            Case "3117"  'Fusion
                                CMT_FileData(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                RX_text(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                input_string = ""
                                Serial_send(currentthread, "p00" & Chr(4))
                                CMT_type(currentthread) = "Fusion"
                            Case "3121"
                                CMT_FileData(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                RX_text(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                input_string = ""
                                Serial_send(currentthread, "p00" & Chr(4))
                                CMT_type(currentthread) = "M32"
                            Case "3122"
                                CMT_FileData(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                RX_text(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                input_string = ""
                                Serial_send(currentthread, "p00" & Chr(4))
                                CMT_type(currentthread) = "M+"
                            Case "3000"
                                ' The program number is only taken from this block when no name
                                ' has been set yet and sequential naming is off.
                                If CMT_FileName(currentthread) = "" And IODirs_Internal(currentthread).CMTSequentialNames = False Then
                                    Select Case CMT_type(currentthread)
                                        Case "T+", "T32", "M32"
                                            ' The hex digits of the program number sit at
                                            ' different positions for each model: four from
                                            ' position 5, four from position 9 for "M+", or eight
                                            ' from position 5 for "Fusion". For any other type,
                                            ' Parse_result stays 0, the number becomes "", and the
                                            ' name is just the prefix plus the suffix.
                                            CMT_File_Number_String = Mid(Single_CMT_Block_Name, 5, 4)
                                            Parse_result = 4
                                        Case Else
                                            If CMT_type(currentthread) = "M+" Then
                                                CMT_File_Number_String = Mid(Single_CMT_Block_Name, 9, 4)
                                                Parse_result = 4
                                            ElseIf CMT_type(currentthread) = "Fusion" Then
                                                CMT_File_Number_String = Mid(Single_CMT_Block_Name, 5, 8)
                                                Parse_result = 8
                                            End If

                                    End Select
                                    ' The number is converted from hex to decimal text. Str puts a
                                    ' leading space before a positive number, and Mid from
                                    ' position 2 removes it. For example, "00FF" becomes 255, then
                                    ' " 255", then "255", and is padded to "0255". A result longer
                                    ' than Parse_result digits is cut to its first Parse_result
                                    ' digits.
                                    CMT_File_Number_String = Mid(Str(Val("&H" & CMT_File_Number_String)), 2, Parse_result)
                                    Do Until Len(CMT_File_Number_String) >= Parse_result
                                        CMT_File_Number_String = "0" & CMT_File_Number_String
                                    Loop


                                    ' The decimal program number is also kept in
                                    ' DNC_Pro_GET_Request. The "2000" case compares it with the
                                    ' command string to ignore.
                                    DNC_Pro_GET_Request(currentthread) = CMT_File_Number_String
                                    CMT_FileName(currentthread) = IODirs_Internal(currentthread).CMTFileNamePrefix & CMT_File_Number_String & IODirs_Internal(currentthread).CMTFileNameSuffix
                                End If

                                CMT_FileData(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                RX_text(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                input_string = ""
                                Serial_send(currentthread, "p00" & Chr(4))

                            Case "3200" 'V1
                                CMT_FileData(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                RX_text(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                input_string = ""
                                Serial_send(currentthread, "p00" & Chr(4))

                            ' This block holds the program name and a program number, in positions
                            ' that depend on CMT_type. The name is rebuilt from scratch each time
                            ' a block of this type arrives.
                            Case "1100" '.T,S
                                CMT_FileData(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                RX_text(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                input_string = ""
                                Serial_send(currentthread, "p00" & Chr(4))
                                CMT_File_Name(currentthread) = ""
                                Select Case CMT_type(currentthread)
                                    Case "T+", "T32", "M32"
                                        ' Pairs of hex digits from position 23 to 55 (17
                                        ' characters) become name characters, and "00" pairs are
                                        ' skipped. For example, "41" gives Val("&H41") = 65, which
                                        ' is "A".
                                        block_number_start_pos = 23

                                        Do
                                            If Mid(Single_CMT_Block_Name, block_number_start_pos, 2) <> "00" Then
                                                CMT_File_Name(currentthread) &= Chr(Val("&H" & Mid(Single_CMT_Block_Name, block_number_start_pos, 2)))
                                            End If
                                            block_number_start_pos += 2
                                        Loop Until block_number_start_pos > 55
                                    Case "T2"
                                        ' For "T2", the name takes twelve hex pairs, from position
                                        ' 63 to 85.
                                        block_number_start_pos = 63
                                        Do
                                            If Mid(Single_CMT_Block_Name, block_number_start_pos, 2) <> "00" Then
                                                CMT_File_Name(currentthread) &= Chr(Val("&H" & Mid(Single_CMT_Block_Name, block_number_start_pos, 2)))
                                            End If
                                            block_number_start_pos += 2

                                        Loop Until block_number_start_pos > 85
                                    Case "Fusion"
                                        ' The Fusion name is copied as 32 raw characters from
                                        ' position 29, not decoded from hex. Its trailing "0"
                                        ' characters are then trimmed.
                                        Single_CMT_File_Id = Mid(Single_CMT_Block_Name, 29, 32)
                                        Do Until Right(Single_CMT_File_Id, 1) <> "0"
                                            Single_CMT_File_Id = Left(Single_CMT_File_Id, Len(Single_CMT_File_Id) - 1)
                                        Loop
                                        CMT_File_Name(currentthread) = Single_CMT_File_Id
                                End Select


                                ' As in the "3000" case, a name that has already been set, or
                                ' sequential naming, leaves CMT_FileName alone.
                                If CMT_FileName(currentthread) = "" And IODirs_Internal(currentthread).CMTSequentialNames = False Then
                                    Select Case CMT_type(currentthread)
                                        Case "T+", "T32", "M32"
                                            CMT_File_Number_String = Mid(Single_CMT_Block_Name, 15, 4)
                                        Case Else
                                            If CMT_type(currentthread) = "M1" OrElse CMT_type(currentthread) = "M2" Then
                                                ' For these types, the two bytes are taken in
                                                ' reverse order before the hex conversion. For
                                                ' example, "3412" at positions 15 to 18 becomes
                                                ' "1234", which is 4660 in decimal.
                                                CMT_File_Number_String = Mid(Single_CMT_Block_Name, 17, 2) & Mid(Single_CMT_Block_Name, 15, 2)
                                            ElseIf CMT_type(currentthread) = "T2" Then
                                                CMT_File_Number_String = Mid(Single_CMT_Block_Name, 11, 2) & Mid(Single_CMT_Block_Name, 9, 2)
                                            ElseIf CMT_type(currentthread) = "Fusion" Then
                                                CMT_File_Number_String = Mid(Single_CMT_Block_Name, 16, 7)
                                            Else
                                                CMT_File_Number_String = Mid(Single_CMT_Block_Name, 7, 4)
                                            End If
                                    End Select


                                    ' Unlike the "3000" case, the length is fixed at four digits.
                                    ' A Fusion number of up to seven hex digits can give a longer
                                    ' decimal value, and only its first four digits are kept.
                                    CMT_File_Number_String = Mid(Str(Val("&H" & CMT_File_Number_String)), 2, 4)
                                    Do Until Len(CMT_File_Number_String) >= 4
                                        CMT_File_Number_String = "0" & CMT_File_Number_String
                                    Loop

                                    DNC_Pro_GET_Request(currentthread) = CMT_File_Number_String

                                    CMT_FileName(currentthread) = IODirs_Internal(currentthread).CMTFileNamePrefix & CMT_File_Number_String & IODirs_Internal(currentthread).CMTFileNameSuffix
                                End If

                            Case "1000"
                                CMT_FileData(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                RX_text(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                input_string = ""
                                Serial_send(currentthread, "p00" & Chr(4))

                            Case "1200"
                                CMT_FileData(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                RX_text(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                input_string = ""
                                Serial_send(currentthread, "p00" & Chr(4))
                            ' This block ends the receive. It is stored and acknowledged like the
                            ' others, then both modes are cleared before the file is either saved
                            ' or turned into a request.
                            Case "2000"
                                CMT_FileData(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                RX_text(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                input_string = ""
                                Serial_send(currentthread, "p00" & Chr(4))
                                CMT_send_mode(currentthread) = False
                                CMT_receive_mode(currentthread) = False
                                ' For the listed types, a program number equal to the configured
                                ' ignore string, together with a decoded name, turns the upload
                                ' into a request. "GET-" plus the name is stored in
                                ' CMT_RemoteRequest, the buffers are emptied, and the sub returns
                                ' without saving.
                                If (CMT_type(currentthread) = "T2" Or CMT_type(currentthread) = "T+" Or CMT_type(currentthread) = "T32" Or CMT_type(currentthread) = "M32" Or CMT_type(currentthread) = "Fusion") AndAlso DNC_Pro_GET_Request(currentthread) <> "" AndAlso DNC_Pro_GET_Request(currentthread) = RemoteCmds_Internal(currentthread).CommandStringToIgnore AndAlso CMT_File_Name(currentthread) <> "" Then
                                    input_string = "GET-" & CMT_File_Name(currentthread)
                                    CMT_FileData(currentthread) = ""
                                    RX_text(currentthread) = ""
                                    CMT_RemoteRequest(currentthread) = input_string
                                    Exit Sub
                                End If
                                ' The whole buffer, header and blocks, is saved under the name
                                ' derived above. If no number was found, that name is only the
                                ' configured prefix and suffix.
                                Save_CMT_file(currentthread, CMT_FileName(currentthread), CMT_FileData(currentthread))

                            Case Else

                                ' Blocks of any other type are stored and acknowledged without
                                ' changing any state.
                                CMT_FileData(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                RX_text(currentthread) &= Single_CMT_Block_Name & "_" & Single_CMT_File_Id & vbCrLf
                                input_string = ""
                                Serial_send(currentthread, "p00" & Chr(4))

                        End Select
                    End If

                End If

            End If

        Catch ex As Exception
            ' Any error in this sub is reported with the connection index and not rethrown, so the
            ' calling loop keeps running.
            RaiseEvent ExceptionThrown(currentthread, "Mazatrol", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Starts one worker per configured machine, after the shared lookup tables have been built.
    ''' </summary>
    Public Sub Startthreads()
        Dim KeyIndex As UInt16
        Dim thread1 As Threading.Thread 'Declare thread variable/object

        Try
            ' The calling thread is blocked, checking once per second, until the configuration is
            ' flagged as ready. If it never is, this sub never returns.
            Do Until Configs_ready
                Thread.Sleep(1000)
            Loop
            Setup_Status_captions()
            Setup_EIA_array()
            For KeyIndex = 0 To Machine_name.Length - 1
                ' Slots with an empty machine name get no thread, so connection indexes can have
                ' gaps.
                If Len(Machine_name(KeyIndex)) <> 0 Then
                    Update_configurations(KeyIndex, KeyIndex)
                    thread1 = New Threading.Thread(AddressOf Beginning_of_thread) 'Create a thread but set it up to call a specific subroutine
                    ' Thread_Counter is a single shared field written just before each start. The
                    ' half-second pause below gives the new thread that much time to read its own
                    ' index before the next loop overwrites it.
                    Thread_Counter = KeyIndex
                    thread1.Start() 'Start the thread which also means call the subroutine of the thread
                    Thread.Sleep(500)
                End If
            Next  'ends loop depending on number of connections in current connections file
        Catch ex As Exception
            ' Errors while starting are reported under connection 0. Threads started before the
            ' error keep running.
            RaiseEvent ExceptionThrown(0, "Startthreads()", ex)
        End Try

    End Sub


End Class
