Imports System.IO.Ports
Imports System.Threading

Partial Public Class RS232Class

    Private Sub update_activity(ByVal CurrentThread As UInt16, ByVal n As Integer)
        'NOTE:  The last activity will also be extracted to quick_activity so that the quick activity & activity textbox windows will show the most recent activity
        'IN    currentthread     Tells which serial port we are processing
        '      n                 Error number in table which we want to write to the activity file
        'OUT   None
        'LOCAL error_number()    Holds the error number in the case of errors during file transfer
        '      FileName()        Holds the name of the file currently being processed
        '      Request_time()    Time of DNC program request if request is made

        Dim savestring As String = "", activityfile As String = "",
            condensedfile As String = "", Text As String = "", Text2 As String = "",
            Error_number2 As String = ""

        Try

            ' One activity file and one condensed file per machine, named without an extension and
            ' kept in Scratchpad_directory.
            activityfile = Scratchpad_directory & "\" & "Activity file for " & Machine_name_Internal(CurrentThread)
            condensedfile = Scratchpad_directory & "\" & "Condensed activity file for " & Machine_name_Internal(CurrentThread)
            ' Now() is converted to a string in the current culture's date format. This string is
            ' both the timestamp on every line and the value kept in Request_time.
            Error_number2 = Now()
            savestring = ""
            ' Only cases 0, 1, 8, 9, 11, 13, 14 and 57 set savestring, so only they reach the
            ' abbreviated log. An unlisted n, and cases 107, 109, 110, 119 and 122, leave Text
            ' empty, so the line holds only padding and the timestamp.
            Select Case n
                Case 0 'request for file
                    Text = "Request for file " & FileName(CurrentThread)
                    savestring = Text
                    ' Ignored_data for the port is cleared on cases 0, 8, 9, 11, 13, 25 and 57.
                    Ignored_data(CurrentThread) = ""
                Case 1 'file transmitted
                    Text = FileName(CurrentThread) & " transmitted "
                    savestring = "File " & FileName(CurrentThread) & " transmitted"
                Case 2 'cts handshake fail
                    Text = "CTS Handshake timeout .. File not sent"
                Case 3 'xoff handshake fail
                    Text = "Xoff Handshake timeout ... File not sent"
                Case 4 'xon hadshake fail
                    Text = "No Xon received ... File not sent"
                Case 5 'manually send file
                    Text = FileName(CurrentThread) & " manually sent "
                Case 6 'send now has been issued
                    Text = "SEND NOW  command issued"
                Case 7 'send halted becasue of stop button press
                    Text = "STOP  button pressed - transmission aborted"
                Case 8 'request to store with r-command button
                    Text = "Request to store " & FileName(CurrentThread) & " with Remote command"
                    savestring = Text
                    Ignored_data(CurrentThread) = ""
                Case 9 'file received
                    Text = FileName(CurrentThread) & " received "
                    savestring = "File " & FileName(CurrentThread) & " received"
                    Ignored_data(CurrentThread) = ""
                Case 10 'DNC window receive timeout
                    Text = "No data received - RX timout"
                Case 11 'user manually pressed rx button
                    Text = "Request to store " & FileName(CurrentThread) & " with ID"
                    savestring = Text
                    Ignored_data(CurrentThread) = ""
                Case 12 ' stop button press has ended reception
                    Text = "STOP  button pressed - reception aborted"
                Case 13 'request for directory
                    Text = "Request for directory"
                    savestring = Text
                    Ignored_data(CurrentThread) = ""
                Case 14 'directory transmitted
                    Text = "Directory transmitted"
                    savestring = Text
                Case 15 'dnc window opened
                    Text = "PC-DNC output window opened"
                Case 16 'dnc window closed
                    Text = "PC-DNC output window closed"
                Case 17 'file not found
                    Text = "File not found"
                Case 18 'xon rec'd
                    Text = "Xon received - sending file "
                Case 19 'xon not rec'd yet (Haas)
                    Text = "Xon not received - sending after timeout"
                Case 20 'eia command received from the nc
                    Text = "EIA command received: <" & RX_line_array(CurrentThread) & ">"
                Case 21 'ascii command received from the nc
                    Text = "ASCII command received: <" & RX_line_array(CurrentThread) & ">"
                Case 22 'ascii command data rec'd after data end
                    Text = "Command ignored"
                Case 23 'AK not received from CNC within 20 sec.
                    Text = "AK not received from CNC within 20 sec."
                Case 24 'file # is being stored
                    Text = "Attempt to store file " & FileName(CurrentThread)
                Case 25 'error_number error has occured
                    ' Str adds a leading space to a non-negative number, so code 5 reads "Error
                    ' number 5 occurred".
                    Text = "Error number" & Str(Error_number(CurrentThread)) & " occurred "
                    Ignored_data(CurrentThread) = ""
                Case 26 'storage of file # is complete
                    Text = "Storing data as file " & FileName(CurrentThread)
                Case 27 'Tool break editing performed on file
                    Text = "Tool break edit performed on " & FileName(CurrentThread)
                Case 28 ' The edited file (on stream reader write) has been transmitted
                    Text = "Edited file transmitted"
                Case 29 ' Active file placed back on queue, ready for use during next cycle
                    Text = "Active file placed back on queue list"
                Case 30 ' active file has been selected for use
                    Text = "File " & FileName(CurrentThread) & " loaded from queue"
                Case 31 ' searching for a file in the path directory
                    Text = "Searching for file " & Searchname(CurrentThread)
                Case 32 ' it was found either in the path directory or in the queue .. at this time, therefore
                    ' we will transfer it to the active file
                    Text = "Found file: " & Found_it(CurrentThread)
                Case 33 ' tool break editing performed
                    Text = "Tool break editing performed"
                Case 34 ' G64 was rec'd with linenumber attached ... write out line # requested
                    Text = "Mid-file start from: " & Searchline(CurrentThread)
                Case 35 'manual reset of dnc window - continuous dnc
                    Text = "Manual reset of DNC window"
                Case 36 'transmission manually interrupted
                    Text = "Transmission manually interrupted"
                Case 37 'auto rename file (milacron haas)
                    Text = "Auto rename file to " & FileName(CurrentThread)
                Case 38 'cnc page command received
                    Text = "Remote page command received"
                Case 39 'request for r-command
                    Text = "Request to store " & FileName(CurrentThread) & " with manual command"
                Case 40 'multiple file transmit has begun
                    Text = "Processing received file: " & Filename_to_separate(CurrentThread)
                Case 41 'extracting file from nc file
                    Text = "Extracting file: " & Filename_to_separate(CurrentThread)
                Case 42 'auto renaming file at receive start
                    Text = "Auto rename file to " & Filename_to_separate(CurrentThread)
                Case 43 'redirecting file
                    Text = "File " & FileName(CurrentThread) & " redirected to machine " & Redirect_command(CurrentThread)
                Case 44 ' searching within each file for a specific keyword
                    Text = "Searching within files for " & Chr(34) & Searchname2(CurrentThread) & Chr(34)
                Case 45 ' sending a command to another machine in response to a command rec'd from nc
                    Text = "Redirected command <" & Redirected_command_for_me(CurrentThread) & "> being processed"
                Case 46 'automatically renaming any older file revisions with higher REV numbers
                    Text = "Auto renaming all older files with higher REV numbers"
                Case 47 'auto renaming old file with .BAK extension
                    Text = "Auto renaming old file with .BAK extension"
                Case 48 'sending wiedemann checksum characters
                    Text = "Wiedemann checksum (Hex value:" & Hex(Wiedemann_checksum(CurrentThread)) & ") sent"
                Case 49 ' checksum was not correct
                    Text = "Wiedemann returns NAK character - checksum not correct"
                Case 50 ' sending xon to retransmit file
                    Text = "Wiedemann sends Xon to retransmit file"
                Case 51 ' sending eot
                    Text = "Wiedemann sends EOT"
                Case 52 ' receive enq
                    Text = "ENQ received"
                Case 53 'send ack for goodd xsum frame
                    Text = "ACK transmitted"
                Case 54 ' conducting search on path\searchname
                    Text = "Searching in " & Search_path(CurrentThread) & " for file " & Chr(34) & Search_file(CurrentThread) & Chr(34)
                Case 55 ' xoff supersedes  - transmission ends
                    Text = "Xoff (safety) timeout - transmission ended"
                Case 56 ' cts goes hi
                    Text = "CTS toggled ON - sending file"
                Case 57 ' continuous dnc request (for a file)
                    Text = "Continuous DNC request for file " & FileName(CurrentThread)
                    savestring = Text
                    Ignored_data(CurrentThread) = ""
                Case 58 '-end of file reset for continuous dnc
                    Text = "File reset after M30/M02 and safety timeout"
                Case 60 ' Autopath: processing file before transmission
                    Text = "Converting file " & FileName(CurrentThread) & " for Autopath/Vision CNC"
                Case 61 ' Autopath/vision conversion error
                    Text = "Autopath/Vision file conversion error"
                Case 62 ' Autopath/vision conversion successful
                    Text = "Autopath/Vision file conversion successful"
                Case 63 ' comm port closed unexpectedly
                    Text = "COM port has closed unexpectedly.  Will attempt to reopen every 10 seconds"
                Case 64 ' comm port reopened successfully
                    Text = "COM port has reopened successfully"
                Case 65 ' Qualified barcode has been received from RFID tag
                    Text = "Barcode received for qualified tool#" & Barcode_tag(CurrentThread)
                Case 66 ' Barcode received from placard
                    Text = "Barcode received from placard for machine " & Barcode_machine(CurrentThread) & _
                    " Tool position#" & Barcode_tool(CurrentThread)
                Case 67 ' Barcode reception from placard has been completed
                    Text = "Barcode received from placard for machine " & Barcode_machine(CurrentThread) & " -DONE-"
                Case 68 ' Tool wear report request received from NC
                    Text = "Tool wear report received for tool#" & Tool_number(CurrentThread) & _
                    ": " & Tool_wear(CurrentThread) & " minutes"
                Case 69 ' Tooling system Offset file is loaded into active register
                    Text = "Tooling system offset file is loaded into active register"
                Case 70 ' File has been successfully transmitted
                    Text = "File " & FileName(CurrentThread) & " sent successfully using " & _
                    Protocol_name(CurrentThread)
                Case 71 ' File transmission reset requested by operator
                    Text = "File transmission reset manually"
                Case 72 ' Transmission ABORTED
                    Text = "Transmission of file " & FileName(CurrentThread) & " aborted"
                Case 73 ' File has been successfully received
                    Text = "File received by " & Protocol_name(CurrentThread)
                Case 74 'COM port has become disabled
                    Text = "COM port" & CommPortName(CurrentThread) & " has become disabled"
                Case 75 ' File reception ABORTED by operator
                    Text = "File transfer unsuccessful using " & Protocol_name(CurrentThread)
                Case 76 ' COM port has been re-enabled
                    Text = "COM port" & CommPortName(CurrentThread) & " has reopened"
                Case 77 ' Redirecting commands from NC
                    Text = "Request commands redirected to machine " & Chr(34) & Redirect_command(CurrentThread) & Chr(34)
                Case 78 ' file receive request for Append\overwrite
                    Text = "Request to append all incoming data to file " & Chr(34) & Append_file(CurrentThread) & Chr(34)
                Case 79 ' request to clear append data
                    Text = "Request to cancel data append function"
                Case 80 ' request to redirect commands cancelled
                    Text = "Command redirection function cancelled"
                Case 81 ' data has been appended to file
                    Text = "Data appended to file " & Append_file(CurrentThread)
                Case 82 ' request to launch application
                    Text = "Request to launch application " & Chr(34) & Application(CurrentThread) & Chr(34)
                Case 83 'CMT binary data rec'd (to a .CMT file)
                    Text = "Receiving Mazak CMT binary data"
                Case 84 ' CMT data saved
                    Text = "Mazak CMT data saved as " & CMT_FileName(CurrentThread)
                Case 85 ' CMT data is being requested
                    Text = "Mazak request for CMT data"
                Case 86 ' CMT data is being sent
                    Text = "Sending Mazak CMT file " & FileName(CurrentThread)
                Case 87 ' CMT data sent
                    Text = "Mazak CMT file transmitted"
                Case 88 ' CMT makes request but no CMT file in queue
                    Text = "CMT alarm - No CMT file in queue"
                Case 89 ' CMT send timeout
                    Text = "CMT send timeout - file not transferred"
                Case 90 ' CMT receive timeout
                    Text = "CMT receive timeout"
                Case 91 ' File does not have a valid Mazak CMT extension
                    Text = "CMT alarm - file does not have valid Mazak CMT file extension"
                Case 92 ' file has Mazak CMT extension but attempt is being made to send it to a non-CMT machine in EIA/ISO mode
                    Text = "CMT alarm - file has Mazak CMT file extension. Cannot send in EIA/ISO mode"
                Case 93 ' redirection of Mazak CMT file request
                    Text = "Mazak CMT File " & FileName(CurrentThread) & " redirected to " & CMT_redirect(CurrentThread)
                Case 94 ' NC request to reset CMT to beginning of file
                    Text = "File " & CMT_FileName(CurrentThread) & " reset to beginning"
                Case 95 ' Additional file has been automatically added to the file queue cTcR
                    Text = "Additional file " & FileName(CurrentThread) & " added to queue"
                Case 96 ' DSR Goes HI
                    Text = "DSR toggled ON - sending file"
                Case 97 ' receive email command received
                    Text = "Remote Email command received"
                Case 98 'clear previous queue for this machine (also see 29
                    Text = "Previous files in queue are cleared"
                Case 99 ' automatically assigning any/all older file revisions with higher REV numbers
                    Text = "Assigning higher REV numbers to all previous revisions of this file"
                Case 100
                    Text = "File queued from external source: " & Queue(CurrentThread, 0)
                Case 101
                    Text = "Performing key word search for file name"
                Case 102 'saving existing file as .BAK file
                    Text = "Saving existing file as .BAK file"
                Case 103 'Revised file name
                    Text = "Revised file name = " & FileVersion(CurrentThread)
                Case 104 ' Attempt to receive file xxxxxx
                    Text = "Attempt to receive file " & FileName(CurrentThread)
                Case 105 ' Attempt to erase file 
                    Text = "Attempt to erase file " & FileVersion(CurrentThread)
                Case 106 ' Extracting file 
                    Text = "Extracting file: " & Extracted_file(CurrentThread)
                Case 107 ' Mini Mite file has been received
                Case 108 ' Griffo G-code file (EIA) with Mazatrol extension
                    Text = "Griffo G-code (EIA) file detected with Mazatrol extension"
                Case 109
                Case 110
                Case 111 ' added text to cutom1 column
                    Text = "Custom database text #1 recorded"
                Case 112 ' added text to cutom2 column
                    Text = "Custom database text #2 recorded"
                Case 113 ' added text to cutom3 column
                    Text = "Custom database text #3 recorded"
                Case 114 ' custom event
                    Text = "Custom event <" & Ev_description(CurrentThread) & "> recorded"
                Case 115 ' hass port monitoring enabled
                    Text = "Haas serial port monitoring enabled"
                Case 116 ' add prefix to file
                    Text = "Adding file name prefix " & Prefix2(CurrentThread)
                Case 117 ' add suffix to file
                    Text = "Adding file name suffix " & Suffix2(CurrentThread)
                Case 118 ' delete monitoring database records
                    Text = "Deleting monitoring database records for machine " & Machine_name_Internal(CurrentThread)
                Case 119
                Case 120 ' sent command to machine
                    Text = "Command redirected to machine " & Redirect_command(CurrentThread)
                Case 121 ' open com port
                    Text = "COM port has opened successfully"
                Case 122 ' Continuous DNC interupt
                Case 123 ' machine mode reported
                    Text = "Machine mode reported: " & Machine_mode(CurrentThread)
                Case 124 ' File found and added to queue
                    Text = FileName(CurrentThread) & " found and added to queue"
                Case 125 'operator has requested that a bar code redirect be performed
                    Text = ("Terminal mode selected")
                Case 126 'Operator has exited barcode terminal mode
                    Text = ("Exit terminal mode")
                Case 127 'Halt/reset performed
                    Text = ("Automatic Halt/Reset performed ")
                Case 128 'OPERATOR-data input timout (20 seconds)
                    Text = ("OPERATOR- data input timout (20 seconds)")
                Case 129 'request for version and comport status
                    Text = ("Request for PC-DNC Plus version and port status")

            End Select ' end of case statement
            ' Lines shorter than 60 characters are padded to 65 characters so the timestamp starts
            ' at position 66. For example, "File not found" (14 characters) gets 51 spaces. Lines
            ' of 60 characters or more get two spaces before the timestamp instead.
            If Len(Text) < 60 Then
                Text = Text + Space(65 - Len(Text)) + (Error_number2)
            Else
                Text = Text + "  " + (Error_number2)
            End If
            ' Only a file request from the NC (n = 0) records its time.
            If n = 0 Then ' file request from the nc
                ' Keeps the same timestamp text that was appended to the request line.
                Request_time(CurrentThread) = (Error_number2)
            End If
            ' A limit of 0 turns off both the activity file and the UpdateActivityLog event. The
            ' abbreviated log below is still written.
            If IODirs_Internal(CurrentThread).ActivityLogMaxSizeKB <> 0 Then

                Write_to_activity_file(CurrentThread, activityfile, Text) ' write to activity file in case of an error

                'Raise event
                RaiseEvent UpdateActivityLog(CurrentThread, activityfile, Text)

            End If

            ' Len returns a nonzero number, which counts as True. Both a saved text and
            ' SaveAbreviatedActivityLog are needed for the abbreviated entry and its event.
            If Len(savestring) Then
                If IODirs_Internal(CurrentThread).SaveAbreviatedActivityLog Then
                    Write_to_condensed_activity_log(CurrentThread, condensedfile, savestring)

                    'raise event
                    RaiseEvent UpdateAbbreviatedActivityLog(CurrentThread, condensedfile, savestring)
                End If
            End If
        Catch ex As Exception
            ' Any failure is reported through ExceptionThrown and not rethrown, so the port's
            ' caller carries on and no log line is written.
            RaiseEvent ExceptionThrown(CurrentThread, "Update_activity", ex)
        End Try
    End Sub 'END update_activity  Revised 7-73-05
    ''' <summary>
    ''' Appends one record per call to the per-machine FactoryWiz file, as name|time|text. A "|"
    ''' inside TextToSave adds extra fields for any reader that splits on "|".
    ''' </summary>
    Private Sub Update_FactoryWiz(ByVal currentthread As Int16, ByVal TextToSave As String)

        ' The time is 24-hour with a four-digit year first, so records sort by text in time order.
        Dim FactoryWizFile As String = Scratchpad_directory & "\" & "FactoryWiz file for " & Machine_name_Internal(currentthread), _
 timeNow As String = Format(Now(), "yyyy-MM-dd HH:mm:ss"), FactoryWizText As String

        ' In VB, a Nothing string equals "", so a port with no redirect uses its own machine name.
        ' Or evaluates all three tests. DELETE and RENAME- records are always filed under this
        ' machine. Any other text is filed under the redirect target.
        If Redirect_command(currentthread) = "" Or TextToSave = "DELETE" Or InStr(TextToSave, "RENAME-") <> 0 Then
            'produce comma delimited string
            FactoryWizText = Machine_name_Internal(currentthread) & "|" & timeNow & "|" & TextToSave

            'else in store and forward mode, first insert the record for the source
        Else ' STORE and FORWARD produces TWO entries
            'FIRST Entry (for the source)
            FactoryWizText = Redirect_command(currentthread) & "|" & timeNow & "|" & TextToSave
        End If

        Try
            ' Append mode creates the file on first use. The writer is opened and closed on each
            ' call.
            TempWriter(currentthread) = New IO.StreamWriter(FactoryWizFile, True) 'Append mode
            TempWriter(currentthread).WriteLine(FactoryWizText)
            TempWriter(currentthread).Close()
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Update_FactoryWiz", ex)
        End Try
    End Sub ' Update_FactoryWiz ' revised 5-28-09
    ''' <summary>
    ''' Trims the file to roughly four fifths of the limit when it is already over the limit, then
    ''' appends TextToSave as one line.
    ''' </summary>
    Private Sub Write_to_activity_file(ByVal currentthread As UInt16, ByVal Fname As String, _
    ByVal TextToSave As String)
        'This routine writes to the activity file and checks whether the appropriate file size has been exceeded before opening the file for writing
        'IN          currentthread      cTcR
        '            Fname              Name of disk file
        '            TextToSave         name of text to save to file
        'OUT         None
        'LOCAL       none

        Dim Point As UInt32 = 0, _
        length As UInt32 = 0, temp_string2 As String = "", Maxlength As UInt32 = 0, file_info As IO.FileInfo

        Try
            If IO.File.Exists(Fname) Then
                file_info = My.Computer.FileSystem.GetFileInfo(Fname)
                length = file_info.Length() ' length is in bytes
            End If

            ' Maxlength is a UInt32, so the limit must stay at or below 4194303 KB to fit. The
            ' value is in bytes, to match FileInfo.Length.
            Maxlength = IODirs_Internal(currentthread).ActivityLogMaxSizeKB * 1024 ' revised 1-25-06

            ' The size is checked before the new line is appended, so the file can go past the
            ' limit by one line until the next call trims it. A missing file leaves length at 0,
            ' so it is never trimmed.
            If length > Maxlength Then
                TempReader(currentthread) = New IO.StreamReader(Fname)
                temp_string2 = TempReader(currentthread).ReadToEnd() ' removed second argument 6-15 10-09
                TempReader(currentthread).Close()

                ' Keeps only the last four fifths of the limit, so the log is not rewritten on
                ' every call. For example, a 100 KB limit gives Maxlength 102400, and the tail
                ' kept is 81920 characters. Right counts characters while the limit is in bytes,
                ' so the two agree only for single-byte text.
                temp_string2 = Right(temp_string2, (Maxlength * 4) / 5) ' performed revision 11-21-08
                Point = InStr(temp_string2, vbLf)

                ' With no line feed in the kept tail, Point is 0 and the tail is written back
                ' whole. Otherwise everything up to and including the first line feed is dropped.
                If Point Then
                    ' Remove any partial strings that appear at the beginning
                    temp_string2 = Mid(temp_string2, Point + 1, Len(temp_string2))
                End If
                ' False overwrites the whole file with the trimmed tail.
                TempWriter(currentthread) = New IO.StreamWriter(Fname, False) ' no Append mode
                TempWriter(currentthread).Write(temp_string2)
                TempWriter(currentthread).Close()
                ' Blocks the calling port's thread for 100 ms after each trim.
                Thread.Sleep(100)

            End If
            ' The new line is always appended after any trim, so the newest entry is never cut off
            ' by trimming.
            TempWriter(currentthread) = New IO.StreamWriter(Fname, True) ' revised 9-10-09 'Append mode
            TempWriter(currentthread).WriteLine(TextToSave)
            TempWriter(currentthread).Close()
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Write_to_activity_file", ex)
        End Try
    End Sub ' Write_to_activity_file
    ''' <summary>
    ''' Appends one line per call. Unlike the activity file, this log has no size limit and is never
    ''' trimmed.
    ''' </summary>
    Private Sub Write_to_condensed_activity_log(ByVal currentthread As Int16, _
    ByVal Fname As String, ByVal TextToSave As String)
        ' opens the file and saves the data to the end
        Try
            ' Append mode creates the file if it does not exist.
            TempWriter(currentthread) = New IO.StreamWriter(Fname, True) 'Append mode
            TempWriter(currentthread).WriteLine(TextToSave)
            TempWriter(currentthread).Close()
        Catch ex As Exception
            RaiseEvent ExceptionThrown(currentthread, "Write_to_condensed_activity_log", ex)
        End Try
    End Sub ' Write_to_condensed_activity_log

End Class
