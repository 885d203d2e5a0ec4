' Holds the serial-link state for up to 129 machines in parallel arrays that share one index (0 to
' 128), and opens and closes each machine's port through CommStudio SerialConnection objects. The
' constructor starts a background thread running Startthreads and a one-second timer whose Elapsed
' handler is Timer1B_Elapsed. Open_Serial_Port reads SerialConfigs_Internal and
' RemoteCmds_Internal for one index and builds SerialOptions from them. It opens the port and
' records the outcome in PortOpenedOK, PortDoesntExist and MyThreadStatus, and also passes that
' status to Write_status_files. Close_Serial_Port closes that index's connection only if
' Open_Serial_Port created it and it is still open.
Option Strict Off
Option Explicit On

#Region " Imports"
Imports System.IO.Ports

Imports System.Threading
Imports System

Imports System.Text.Encoding

Imports System.IO


Imports System.Diagnostics.Debug
#End Region

Partial Public Class RS232Class

    Public Configs_ready As Boolean = False
    ''' <summary>
    ''' Each array declared with (128) has 129 elements, indices 0 to 128, and the same index in
    ''' every array describes the same machine and worker thread.
    ''' </summary>
    Public Thread_command(128) As ThreadCommands
    Public MyThreadStatus(128) As String
    Public MyMachineStatus(128) As String
    ''' <summary>
    ''' Queue is two-dimensional, 129 by 129 entries, so each machine index has its own 129 slots.
    ''' </summary>
    Public Queue(128, 128) As String
    ''' <summary>
    ''' The second dimension runs 0 to 1, giving each machine index two Long values.
    ''' </summary>
    Public FileSendStatus(128, 1) As Long
    ''' <summary>
    ''' There are 26 captions, indices 0 to 25. Open_Serial_Port reads the internal copy at indices
    ''' 0, 1, 2 and 4.
    ''' </summary>
    Public Status_Captions(25) As String
    Public Machine_name(128) As String
    Public SerialConfigs(128) As SerialConfig
    Public RemoteCmds(128) As RemoteCommands
    Public InhibitOpeningSerialPort(128) As Boolean
    Public IODirs(128) As IODirectories
    Public Version As String = ""
    Public Scratchpad_directory As String = ""
    Private Receive_dirs_internal(128, 128) As String
    Private Send_dirs_internal(128, 128) As String
    ''' <summary>
    ''' The thread object is built during field initialization, which runs before the body of New,
    ''' so it already exists when New calls Start.
    ''' </summary>
    Private StartMe As New System.Threading.Thread(AddressOf Startthreads)
    Private Machine_name_Internal(128) As String
    Private SerialConfigs_Internal(128) As SerialConfig
    Private RemoteCmds_Internal(128) As RemoteCommands
    Private IODirs_Internal(128) As IODirectories
    Private Status_Captions_internal(25) As String
    Private File_RXdata(128) As String
    Private Thread_Counter As UShort
    ''' <summary>
    ''' Each entry stays Nothing until Open_Serial_Port reaches its New statement. Close_Serial_Port
    ''' checks for Nothing for this reason.
    ''' </summary>
    Private SerialComm(128) As CommStudio.Connections.SerialConnection
    Private SerialConfigString(128) As CommStudio.Connections.SerialOptions
    ''' <summary>
    ''' SerialConfigStringHS and serialConfigStringUnlock are assigned from SerialConfigString
    ''' inside Open_Serial_Port. Only SerialConfigString is given to the connection there.
    ''' </summary>
    Private SerialConfigStringHS(128) As CommStudio.Connections.SerialOptions
    Private serialConfigStringUnlock(128) As CommStudio.Connections.SerialOptions
    Private TempReader(128) As StreamReader
    Private TempReader2(128) As StreamReader
    Private TempReader3(128) As StreamReader
    Private TempReader4(128) As StreamReader
    Private TempReader5(128) As StreamReader
    Private TempWriter(128) As StreamWriter
    Private FileName(128) As String
    Private Filename_to_separate(128) As String
    Private Ignored_data(128) As String
    Private Buffer_line(128) As String
    Private ID_buffer(128, 100) As String
    Private ID_index(128) As Integer
    Private Error_number(128) As UInteger
    Private Searchname(128) As String
    Private Searchname2(128) As String
    Private Searchline(128) As String
    Private Search_path(128) As String
    Private Search_file(128) As String
    Private Found_it(128) As String
    Private Redirect_command(128) As String
    Private Redirect_thread(128) As UInteger
    Private Redirected_command_for_me(128) As String
    Private Wiedemann_checksum(128) As UInteger
    Private Barcode_tag(128) As String
    Private Barcode_tool(128) As String
    Private Barcode_machine(128) As String
    Private Tool_number(128) As String
    Private Tool_wear(128) As String
    Private Protocol_name(128) As String
    Private Append_file(128) As String
    Private Append_Timestamp(128) As Boolean
    Private Application(128) As String
    Private CommPortName(128) As UInteger
    Private CMT_FileName(128) As String
    Private CMT_redirect(128) As String
    Private CMT_send_mode(128) As Boolean
    Private CMT_receive_mode(128) As Boolean
    Private CMT_type(128) As String
    Private CMT_FileData(128) As String
    Private CMT_LineBuffer(128) As String
    Private CMT_RemoteRequest(128) As String
    Private DNC_Pro_GET_Request(128) As String 'the program number of the upload, kept until its 2000 block
    Private CMT_File_Name(128) As String 'the program name of the upload, kept until its 2000 block
    Private Ev_description(128) As String
    Private Prefix2(128) As String
    Private Suffix2(128) As String
    Private Machine_mode(128) As String
    Private Request_time(128) As String
    Private Activity_max(128) As UInteger
    Private Transmit_code(128) As String
    Private Status(128) As String
    ''' <summary>
    ''' CE and RE have 256 entries, indices 0 to 255, unlike the 129-entry per-machine arrays.
    ''' </summary>
    Private CE(255) As UInteger
    Private RE(255) As UInteger
    Private Haas_query(128) As Boolean
    Private RX_line_array(128) As String
    Private Operator_status(128) As String
    Private Haas_running(128) As Boolean
    Private Haas_paused(128) As Boolean
    Private Haas_alarm(128) As Boolean
    Private Haas_counter(128) As UInteger
    Private Haas_program(128) As String
    Private CurrentProgram(128) As String
    Private ContinuousDNC(128) As Boolean
    Private Save_command_line(128) As Boolean
    Private Mazatrol_input(128) As Boolean
    Private RX_text(128) As String
    Private Bytes_sent(128) As ULong
    Private Command_line(128) As String
    Private RX_data(128) As String
    Private ReceiveEOB(128) As UInteger
    Private PortOpenedOK(128) As Boolean
    Private WaitForNextCommand(128) As Boolean
    Private LastFileReceived(128) As String
    Private BytesReceived(128) As Long
    Private LastLine(128) As String
    Private CMTFileIsOpen(128) As Boolean
    Private CMT_send_completed(128) As Boolean
    Private Cycle(128) As Integer
    Private No_P2s(128) As Boolean
    Private CMT_line_buffer(128) As String
    Private PortDoesntExist(128) As Boolean
    Private PortAlreadyOpen(128) As Boolean
    Private FileVersion(128) As String
    Private TimerCount As UInteger
    Private TimerKickMe(128) As UInteger
    ''' <summary>
    ''' The interval is 1000 ms. System.Timers.Timer raises Elapsed on a thread-pool thread, so its
    ''' handler can run at the same time as the StartMe thread.
    ''' </summary>
    Public Timer1B As New System.Timers.Timer(1000)
    Public Nth_directory(128) As UInteger
    Public DirectoryToRequest(128) As UInteger
    Public Extracted_file(128) As String
    Public Number_of_extracted_files(128) As Integer

    Public Event TerminalModeRX As TerminalModeRXEventHandler
    Public Event ExceptionThrown As ExceptionThrownEventHandler
    Public Event UpdateActivityLog As UpdateActivityLogEventHandler
    Public Event UpdateAbbreviatedActivityLog As UpdateAbbreviatedActivityLogEventHandler
    Public Event Machine_status As Machine_statusEventHandler
    Public Event Monitor_data As Monitor_dataEventHandler
    Public Event AppendToFile As AppendToFileEventHandler
    Public Event QueueChanged As QueueChangedEventHandler

    Public Sub New()

        ' Index 0 is reported here because construction has no machine index of its own.
        Try
            ' The worker thread is started before the timer handler is attached and enabled.
            StartMe.Start()
            AddHandler Timer1B.Elapsed, AddressOf Timer1B_Elapsed
            Timer1B.Enabled = True
        Catch ex As Exception
            RaiseEvent ExceptionThrown(0, "New()", ex)
        End Try

    End Sub

    '''<summary>
    ''' Attempts to establish communication with the Comm Port/Serial interface.
    '''</summary>  
    Private Sub Open_Serial_Port(ByVal CurrentThread As UShort)

        Try

            ' An inhibited machine reports caption 1 and returns before any SerialOptions is
            ' created. PortDoesntExist is left as it was.
            If InhibitOpeningSerialPort(CurrentThread) = True Then
                MyThreadStatus(CurrentThread) = Status_Captions_internal(1)
                Write_status_files(CurrentThread, MyThreadStatus(CurrentThread))
                PortOpenedOK(CurrentThread) = False
                Exit Sub
            End If

            'Generate the communication port string
            'Begin organizing data within serial port settings array

            SerialConfigString(CurrentThread) = New CommStudio.Connections.SerialOptions

            'Start working to create serial configuration string settings
            'Reorganized into individual array values

            SerialConfigString(CurrentThread).PortName = "COM" & CStr(SerialConfigs_Internal(CurrentThread).ComPortNumber)

            ' The port name is "COM" followed by the configured number, so ComPortNumber 3 gives
            ' "COM3". If that name is not found, caption 0 is reported, PortDoesntExist is set,
            ' and no connection object is created.
            If CheckIfPortsExist(SerialConfigString(CurrentThread).PortName) = False Then
                MyThreadStatus(CurrentThread) = Status_Captions_internal(0)
                PortOpenedOK(CurrentThread) = False
                PortDoesntExist(CurrentThread) = True
                Write_status_files(CurrentThread, MyThreadStatus(CurrentThread))
                Exit Sub
            End If

            ' The baud rate is converted with CInt. A value that does not fit in an Integer
            ' throws, and the Catch block below handles it.
            SerialConfigString(CurrentThread).BaudRate = CInt(SerialConfigs_Internal(CurrentThread).BaudRate)

            ' _8n1 and _8n0 set identical parity and data bits here. Any other format leaves
            ' Parity and DataBits at whatever defaults a new SerialOptions has.
            Select Case SerialConfigs_Internal(CurrentThread).SendCode
                Case RS232Class.CharFormat._7e1
                    With SerialConfigString(CurrentThread)
                        .Parity = CommStudio.Connections.Parity.Even
                        .DataBits = 7
                    End With

                Case RS232Class.CharFormat._7o1

                    With SerialConfigString(CurrentThread)
                        .Parity = CommStudio.Connections.Parity.Odd
                        .DataBits = 7
                    End With

                Case RS232Class.CharFormat._8n1

                    With SerialConfigString(CurrentThread)
                        .Parity = CommStudio.Connections.Parity.None
                        .DataBits = 8
                    End With

                Case RS232Class.CharFormat._8n0

                    With SerialConfigString(CurrentThread)
                        .Parity = CommStudio.Connections.Parity.None
                        .DataBits = 8
                    End With

            End Select

            ' Every StopBits value other than One, including OnePointFive and None, is mapped to
            ' two stop bits.
            If SerialConfigs_Internal(CurrentThread).StopBits = Ports.StopBits.One Then
                SerialConfigString(CurrentThread).StopBits = CommStudio.Connections.CommStopBits.One
            Else
                SerialConfigString(CurrentThread).StopBits = CommStudio.Connections.CommStopBits.Two
            End If

            'A setting of TRUE asserts RTS
            SerialConfigString(CurrentThread).EnableRts = True

            'A setting of TRUE asserts DTR
            If RemoteCmds_Internal(CurrentThread).MonitorwithPin8 = True Or SerialConfigs_Internal(CurrentThread).MemoryProtectKeyControl = True Then
                'A setting of FALSE de-asserts DTR
                SerialConfigString(CurrentThread).EnableDtr = False
            Else
                ' DTR is asserted only when neither MonitorwithPin8 nor MemoryProtectKeyControl is
                ' set. If either is True, DTR starts de-asserted.
                SerialConfigString(CurrentThread).EnableDtr = True
            End If

            ' All four flow-control modes are switched off on the base options, so the options
            ' actually used by Open carry no handshaking.
            SerialConfigString(CurrentThread).FlowControlCtsRts = False
            SerialConfigString(CurrentThread).FlowControlDsrDtr = False
            SerialConfigString(CurrentThread).FlowControlRs485 = False
            SerialConfigString(CurrentThread).FlowControlXonXoff = False

            ' The handshake and unlock options start from the base options. The unlock options
            ' then force DTR asserted whatever the pin-8 and key-control flags were.
            SerialConfigStringHS(CurrentThread) = SerialConfigString(CurrentThread)
            serialConfigStringUnlock(CurrentThread) = SerialConfigStringHS(CurrentThread)
            serialConfigStringUnlock(CurrentThread).EnableDtr = True

            ' Handshaking is added only when device-driver handshaking is enabled. Both turns on
            ' RTS/CTS and XON/XOFF, while any HandShake value not listed adds nothing.
            If SerialConfigs_Internal(CurrentThread).DeviceDriverHandshaking = True Then
                Select Case SerialConfigs_Internal(CurrentThread).HandShake
                    Case RS232Class.HandshakeTypeOptions.Both
                        SerialConfigStringHS(CurrentThread).FlowControlCtsRts = True
                        SerialConfigStringHS(CurrentThread).FlowControlXonXoff = True
                    Case RS232Class.HandshakeTypeOptions.RtsCts
                        SerialConfigStringHS(CurrentThread).FlowControlCtsRts = True
                    Case RS232Class.HandshakeTypeOptions.XonXoff
                        SerialConfigStringHS(CurrentThread).FlowControlXonXoff = True
                End Select
            Else
                SerialConfigStringHS(CurrentThread).FlowControlCtsRts = False
                SerialConfigStringHS(CurrentThread).FlowControlXonXoff = False
            End If

            'Open the serial port and configure it
            SerialComm(CurrentThread) = New CommStudio.Connections.SerialConnection
            ' The method waits 500 ms after creating the connection and another 1000 ms after
            ' Open. Each successful open therefore takes at least 1.5 seconds of this worker's
            ' time.
            System.Threading.Thread.Sleep(500)

            ' Only the base options are applied. The handshake and unlock options built above are
            ' not used anywhere in this method.
            SerialComm(CurrentThread).Options = SerialConfigString(CurrentThread)
            SerialComm(CurrentThread).Open()
            System.Threading.Thread.Sleep(1000)

            ' If Open returns without throwing but the port is not open, PortOpenedOK keeps its
            ' previous value and no status file is written.
            If SerialComm(CurrentThread).IsOpen Then
                PortOpenedOK(CurrentThread) = True
                update_activity(CurrentThread, previous_activity.enumstatus.OutputWindowOpened)
                MyThreadStatus(CurrentThread) = Status_Captions_internal(4)
                Write_status_files(CurrentThread, MyThreadStatus(CurrentThread))
            End If

        Catch ex As Exception

            ' On any failure, the machine's StartThread flag is cleared and PortOpenedOK is set to
            ' False. The status text is caption 1, then the public Machine_name entry, then
            ' caption 2, and the exception is raised after that.
            Thread_command(CurrentThread).StartThread = False
            PortOpenedOK(CurrentThread) = False
            Write_status_files(CurrentThread, Status_Captions_internal(1) & Machine_name(CurrentThread) & Status_Captions_internal(2))
            RaiseEvent ExceptionThrown(CurrentThread, "Open_serial_port", ex)

        End Try


    End Sub


#Region " Close_Serial_Port"
    ''' <summary>
    ''' Only the connection for the given index is closed. The connection object itself stays in
    ''' SerialComm after Close.
    ''' </summary>
    Private Sub Close_Serial_Port(ByVal currentthread As UShort)

        Try

            ' If the port was never opened for this machine (inhibited, missing, or Open failed
            ' before assignment), SerialComm is Nothing and there is nothing to close.
            If SerialComm(currentthread) IsNot Nothing AndAlso SerialComm(currentthread).IsOpen Then
                SerialComm(currentthread).Close()
                ' Activity code 16 is logged only when an open port was actually closed.
                update_activity(currentthread, 16)
            End If

        Catch ex As Exception
            ' Exceptions from Close are reported with the machine index and not rethrown, so the
            ' caller continues either way.
            RaiseEvent ExceptionThrown(currentthread, "Close_serial_port", ex)
        End Try

    End Sub
#End Region

End Class
