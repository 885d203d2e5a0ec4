Imports System.IO.Ports
Imports System.Security.Principal
Imports System.Threading


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    'Variables
    Dim Language As String = "English"
    ''' <summary>
    ''' Read_key_file replaces this with demo, expired or licensed wording, and
    ''' Write_Server_status_file stores it as field 10 of the encoded server status file.
    ''' </summary>
    Dim License As String = "(30-day Demo)"
    ''' <summary>
    ''' Set from field 4 of the decoded key file, or to the current time when a new demo key is
    ''' created; Write_Server_status_file stores its culture-formatted text as status field 12.
    ''' </summary>
    Dim InstallDate As Date
    Dim CustomerName As String = ""
    Dim CustomerCityState As String = ""
    ''' <summary>
    ''' Holds the text after the first "|" in key field 0. A newly created demo key puts a random
    ''' nine-digit number here, and Str gives it a leading space, for example " 123456789".
    ''' </summary>
    Dim SecurityNumberInKey As String = ""
    ''' <summary>
    ''' When True, DNC_windows_Monitor_data appends every monitor line to FactoryWizFileName as well
    ''' as to the per-machine monitor file.
    ''' </summary>
    Dim SaveToFactoryWizFile As Boolean = True
    ''' <summary>
    ''' Read_Directories_list copies this into each port's IODirs(b).SaveAbreviatedActivityLog. The
    ''' directory list has no entry for that setting, so this field is its only source.
    ''' </summary>
    Dim SaveCondensedActivityLogs As Boolean = True
    ''' <summary>
    ''' Start_me passes this to DNC_windows.Version, and Write_Server_status_file stores it as field
    ''' 0 of the status file.
    ''' </summary>
    Dim Version As String = "PC-DNC Pro Version 2.3.0"
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive its events. Its per-machine arrays
    ''' (Machine_name, SerialConfigs, RemoteCmds, IODirs, Thread_command, Queue) are indexed by the
    ''' machine number that Read_Machine_list assigns.
    ''' </summary>
    WithEvents DNC_windows As New RS232Class
    ''' <summary>
    ''' Folder through which the service and its clients exchange files: configuration lists,
    ''' command files, queue lists, client tokens and confirmations, terminal data and logs. All
    ''' five watchers are pointed here, and ClientShareEstablish shares the same folder under the
    ''' all-users profile.
    ''' </summary>
    Dim Scratchpad_directory As String = System.Environment.GetEnvironmentVariable("ALLUSERSPROFILE") + "\PC-DNC_Pro"
    ''' <summary>
    ''' Default for every port's IODirs(b).ActivityLogDirectory. A non-blank buffer(29) in that
    ''' port's directory list replaces it.
    ''' </summary>
    Dim Activity_log_directory As String = System.Environment.GetEnvironmentVariable("ALLUSERSPROFILE") + "\PC-DNC_Pro\Activity_logs"
    Dim FactoryWizFileName As String = System.Environment.GetEnvironmentVariable("ALLUSERSPROFILE") + "\PC-DNC_Pro\FactoryWizfile"
    Dim DefaultFileNotFoundFile As String = System.Environment.GetEnvironmentVariable("ALLUSERSPROFILE") + "\PC-DNC_Pro\FileNotFound.txt"
    ''' <summary>
    ''' UpdateExceptionLog appends to this file. Timer2A_tick calls it for one queued exception
    ''' message per tick.
    ''' </summary>
    Dim ExeptionLogFileName As String = System.Environment.GetEnvironmentVariable("ALLUSERSPROFILE") + "\PC-DNC_Pro\Exception.log"
    Dim Editor_directory As String = System.Environment.GetEnvironmentVariable("ALLUSERSPROFILE") + "\PC-DNC Pro Client\Editor.exe"
    Dim ShareDirectoryName As String
    ''' <summary>
    ''' Caps how many machine list entries are used. Read_key_file sets it from the key before
    ''' Read_Machine_list clamps Number_of_Machines with it, and its value goes into status field 3.
    ''' </summary>
    Public MaxNumberOfMachines As Integer = 128
    ''' <summary>
    ''' Loops over clients run 0 To MaxNumberofClients inclusive. With the default of 3, that gives
    ''' four ClientTokens slots and client numbers 0–3 in the file clean-up and messaging loops.
    ''' </summary>
    Dim MaxNumberofClients As Integer = 3
    Dim MaxNumberofMonitorPorts As Integer = 128
    Dim MessageForClients As String = ""
    ''' <summary>
    ''' Count of non-blank machine list lines, capped at MaxNumberOfMachines. Per-machine loops run
    ''' 0 To Number_of_Machines - 1.
    ''' </summary>
    Public Number_of_Machines As Integer = 0
    ''' <summary>
    ''' ThreadStatic works only on Shared fields, so these are Shared. Each thread (timer callbacks,
    ''' watcher callbacks, events raised from machine threads) gets its own reader and writer. Each
    ''' one starts as Nothing on a new thread, so every use assigns a new instance first.
    ''' </summary>
    <ThreadStatic()> Shared TempReader As IO.StreamReader  'Used when reading from a file, one per thread
    <ThreadStatic()> Shared TempWriter As IO.StreamWriter  'Used when writing to a file, one per thread
    Dim TempBinReader As IO.BinaryReader  'Used when reading data from cable box
    Dim TempBinWriter As IO.BinaryWriter 'Used when sending data to cable box
    Dim Terminal_RX_data As String = ""
    Dim StatusChangeQueue(128) As String
    ''' <summary>
    ''' Pending exception messages. Add_Exception and DNC_windows_ExceptionThrown put a message in
    ''' the first empty slot and drop it when that slot is 256, so at most 256 are held.
    ''' Timer2A_tick writes one out per tick.
    ''' </summary>
    Dim ExceptionQueue(256) As String
    ''' <summary>
    ''' DNC_windows_QueueChanged sets the flag for a machine, and Timer2A_tick clears it after
    ''' rewriting that machine's queue list file.
    ''' </summary>
    Public QueueListChanged(128) As Boolean
    Dim QueueListShown As Boolean = False
    Dim AttemptingToClose As Boolean = False
    Public Machine_selected As Integer = 0
    ''' <summary>
    ''' Same names in the same order as DNC_windows.Machine_name. The watcher handlers look up
    ''' machine numbers here with a case-insensitive comparison.
    ''' </summary>
    Public Machine_list(128) As String
    Dim FileClipboard(128) As String
    Dim ActivityWaitToWrite(128) As Boolean
    ''' <summary>
    ''' Caption text by fixed index. Defaults come from Load_default_english_captions, and a
    ''' language file can replace them line by line. Indexes 50–75 feed DNC_windows.Status_Captions,
    ''' and 71–72 form the reboot message.
    ''' </summary>
    Dim Caption(1024) As String
    ''' <summary>
    ''' Name of the machine last put into terminal mode by a 'terminal' command file, or empty. Only
    ''' one name is kept.
    ''' </summary>
    Dim Machine_in_terminal_mode As String
    ''' <summary>
    ''' One entry per client slot, in the form "&lt;client number&gt;|&lt;host name&gt;", and empty
    ''' when the slot is free. Val of an entry yields its client number; for example, Val("2|PC7")
    ''' gives 2.
    ''' </summary>
    Dim ClientTokens(128) As String
    ''' <summary>
    ''' Timer1A_tick checks for logon renewal files every 30 s, and Timer2A runs every second to
    ''' save changed queue lists and drain one exception message. Both are System.Timers.Timer, so
    ''' their Elapsed handlers run on thread-pool threads alongside the watcher callbacks.
    ''' </summary>
    Dim Timer1A As New System.Timers.Timer(30000)
    Dim Timer2A As New System.Timers.Timer(1000)

    ''' <summary>
    ''' Line buffer shared by the encoded-file routines. Read_encrypted_file fills it from index 0,
    ''' and Write_encrypted_file writes every non-blank entry. Read_key_file and
    ''' Write_Server_status_file put values in fixed positions before writing.
    ''' </summary>
    Dim File_data(128) As String 'Used to save last 8000 characters in traffic file
    ''' <summary>
    ''' Encoded first line of a pair: element 0 holds the key byte, and elements 1..N hold the N
    ''' encoded characters.
    ''' </summary>
    Dim BCrypt1(1024) As Byte 'decryption buffer #1
    ''' <summary>
    ''' Encoded second line of a pair: elements 0..N-1, one per character.
    ''' </summary>
    Dim BCrypt2(1024) As Byte 'decryption buffer #2
    ''' <summary>
    ''' Index of the last used element, not a count. After Encrypt, or after reading a pair for N
    ''' characters, it is N for BCrypt1 and N-1 for BCrypt2.
    ''' </summary>
    Dim BCrypt1_index As Integer  'Living index in buffer
    Dim BCrypt2_index As Integer  'Living index in buffer
    Dim Crypt1 As String = "" 'Normal clear text
    Dim Crypt2 As String = ""

    ''' <summary>
    ''' Runs when Main builds the service object. InitializeComponent only creates the five
    ''' watchers; Start_me assigns their folder and file filters later.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call        

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The designer container is disposed only on an explicit Dispose, and the Finally block
        ' runs the base class clean-up even if that throws.
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Shared Sub Main()
        ' ServiceBase.Run hands the listed services to the Windows service control manager and
        ' blocks until they all stop. That manager then calls OnStart and OnStop.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.FileSystemWatcher2 = New System.IO.FileSystemWatcher()
        Me.FileSystemWatcher3 = New System.IO.FileSystemWatcher()
        Me.FileSystemWatcher4 = New System.IO.FileSystemWatcher()
        Me.FileSystemWatcher5 = New System.IO.FileSystemWatcher()
        Me.FileSystemWatcher1 = New System.IO.FileSystemWatcher()
        CType(Me.FileSystemWatcher2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FileSystemWatcher3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FileSystemWatcher4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FileSystemWatcher5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FileSystemWatcher1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'FileSystemWatcher2
        '
        Me.FileSystemWatcher2.EnableRaisingEvents = True
        '
        'FileSystemWatcher3
        '
        Me.FileSystemWatcher3.EnableRaisingEvents = True
        '
        'FileSystemWatcher4
        '
        Me.FileSystemWatcher4.EnableRaisingEvents = True
        '
        'FileSystemWatcher5
        '
        Me.FileSystemWatcher5.EnableRaisingEvents = True
        '
        'FileSystemWatcher1
        '
        Me.FileSystemWatcher1.EnableRaisingEvents = True
        '
        'Service1
        '
        Me.ServiceName = "Service1"
        CType(Me.FileSystemWatcher2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FileSystemWatcher3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FileSystemWatcher4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FileSystemWatcher5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FileSystemWatcher1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ''' <summary>
    ''' Roles assigned in Start_me: watcher 1 logs client event files, 2 runs server command files,
    ''' 3 loads queue lists written by clients, 4 forwards terminal transmit data, and 5 tracks
    ''' client token files for logon and logoff.
    ''' </summary>
    Friend WithEvents FileSystemWatcher2 As System.IO.FileSystemWatcher
    Friend WithEvents FileSystemWatcher3 As System.IO.FileSystemWatcher
    Friend WithEvents FileSystemWatcher4 As System.IO.FileSystemWatcher
    Friend WithEvents FileSystemWatcher5 As System.IO.FileSystemWatcher
    Friend WithEvents FileSystemWatcher1 As System.IO.FileSystemWatcher

    ' Start this service.
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' The timers start before any configuration is loaded. Timer2A_tick's loops use fixed
        ' ranges (0–128 and 0–256), so it can run while the machine list is still empty.
        Dim TempFname As String = ""

        'Start the auto-timer
        AddHandler Timer1A.Elapsed, AddressOf Timer1A_tick
        AddHandler Timer2A.Elapsed, AddressOf Timer2A_tick
        Timer1A.Enabled = True 'Wathdog timer
        Timer2A.Enabled = True

        'Delete the restart file if one exists
        TempFname = Scratchpad_directory + "\RestartPlus.txt"
        ' Every start removes any restart file left in the scratchpad folder.
        If System.IO.File.Exists(TempFname) Then System.IO.File.Delete(TempFname)

        ' GetShare runs here and again at the top of Start_me, so each start recreates the local
        ' account and the network share twice.
        GetShare()
        ' Start_me catches its own exceptions, so OnStart always goes on to the security log entry
        ' below.
        Start_me()

        Write_Security_log("PC-DNC Plus Service started")

    End Sub

    ' Stop this service.
    Protected Overrides Sub OnStop()
        ' Stop sequence: delete the client token, renewal and confirmation files and the status
        ' file, then disable the timers. After a 2 s pause, every machine thread is flagged to
        ' stop and the RS232Class timer is disabled. After another 2 s, End terminates the
        ' process.
        Dim J As Integer = 0

        ' Both the normal path and the Catch end with End, so the process exits even if a clean-up
        ' step throws.
        Try
            Erase_client_files()
            Erase_server_status_file()
            Write_Security_log("PC-DNC Plus Service terminated")
            Timer1A.Enabled = False
            Timer2A.Enabled = False
            Thread.Sleep(2000)

            'Kill all threads
            For J = 0 To Number_of_Machines - 1
                ' This only sets a flag in Thread_command(J). The 2 s sleep that follows leaves
                ' the machine threads time before End stops the whole process.
                DNC_windows.Thread_command(J).AbortThread = True
            Next
            DNC_windows.Timer1B.Enabled = False
            Thread.Sleep(2000)
            End

        Catch ex As Exception
            End
        End Try

    End Sub

    Private Sub Start_me()

        Dim J As Integer

        ' Order matters. The folders must exist before any file is read. Read_key_file sets
        ' MaxNumberOfMachines before Read_Machine_list clamps with it. Read_Machine_list sets
        ' Number_of_Machines, which bounds the three per-port readers. Read_Serial_Configurations
        ' must come before Read_Commands_list, because it resets SendWithoutXonAfterSeconds, which
        ' the command list then sets. Configs_ready is set only after all of this, and the machine
        ' threads start after it.
        Try

            GetShare()

            If Not My.Computer.FileSystem.DirectoryExists(Scratchpad_directory) Then
                My.Computer.FileSystem.CreateDirectory(Scratchpad_directory)
            End If

            If Not My.Computer.FileSystem.DirectoryExists(Activity_log_directory) Then
                My.Computer.FileSystem.CreateDirectory(Activity_log_directory)
            End If

            ' An expired demo key sets InhibitOpeningSerialPort inside this call, before any
            ' machine thread is started below.
            Read_key_file()
            Read_Machine_list(Scratchpad_directory + "\PC-DNC Plus IO device list")
            Read_Serial_Configurations(True, 0)
            Read_Commands_list(True, 0)
            Read_Directories_list(True, 0)
            Read_Language_File()
            ' Queues can only be restored once the machine list is known, because the queue file
            ' names are built from Machine_list.
            Load_Queue_files()
            ' Needs the values Read_key_file has just set (license text, limits, customer fields),
            ' because they are written into the status file.
            Write_Server_status_file()
            DNC_windows.Version = Version
            DNC_windows.Scratchpad_directory = Scratchpad_directory
            DNC_windows.Configs_ready = True

            'Start threads for each machine
            For J = 0 To Number_of_Machines - 1
                ' A thread is started only for a machine whose name is non-blank.
                If DNC_windows.Machine_name(J) <> "" Then DNC_windows.Thread_command(J).StartThread = True
            Next
            Machine_selected = 0

            ' The watchers are pointed at the folder last, after configuration and queues are
            ' loaded.
            FileSystemWatcher2.Filter = "Server command*"
            ' On Windows the directory separator is the backslash itself, so Replace returns the
            ' path unchanged there.
            FileSystemWatcher2.Path = Replace(Scratchpad_directory, "\", IO.Path.DirectorySeparatorChar)
            FileSystemWatcher3.Filter = "Queue list for *"
            FileSystemWatcher3.Path = Replace(Scratchpad_directory, "\", IO.Path.DirectorySeparatorChar)
            FileSystemWatcher5.Filter = "Client token *"
            FileSystemWatcher5.Path = Replace(Scratchpad_directory, "\", IO.Path.DirectorySeparatorChar)
            ' Removes leftover token, renewal and confirmation files from an earlier run.
            ' FileSystemWatcher5 is already watching at this point, so these deletions reach
            ' FileSystemWatcher5_Deleted.
            Erase_client_files()
            FileSystemWatcher4.Filter = "Terminal TX data for *"
            FileSystemWatcher4.Path = Replace(Scratchpad_directory, "\", IO.Path.DirectorySeparatorChar)
            FileSystemWatcher1.Filter = "Client event *"
            FileSystemWatcher1.Path = Replace(Scratchpad_directory, "\", IO.Path.DirectorySeparatorChar)

        Catch ex As Exception
            ' Any failure inside Start_me is reported under this one label, and the steps after
            ' the failing one are skipped.
            Add_Exception("On_Start()", ex.Message)
        End Try

    End Sub

    Private Sub Reboot_server()

        ' Clients are warned through their message files (captions 71 and 72 joined by CR LF) and
        ' given one second. A hidden cmd.exe then stops and restarts the named Windows service;
        ' the && makes the start run only if the stop succeeded.
        Dim MyProcess As New Process
        Dim MyProcessInfo As New ProcessStartInfo
        Dim TempString As String

        'Send a reboot message to clients
        TempString = Caption(71) + Chr(13) + Chr(10) + Caption(72)
        SendMessageToClients(TempString)
        Thread.Sleep(1000)

        MyProcessInfo.CreateNoWindow = True
        MyProcessInfo.FileName = "cmd.exe"
        MyProcessInfo.Arguments = "/C net stop Proserver && net start Proserver"
        MyProcessInfo.LoadUserProfile = False
        MyProcessInfo.UseShellExecute = False
        MyProcessInfo.WindowStyle = ProcessWindowStyle.Hidden
        MyProcess.StartInfo = MyProcessInfo
        ' Start returns at once. Stopping the service runs OnStop, which ends this process, while
        ' the cmd.exe child goes on to issue the start.
        MyProcess.Start()

    End Sub

    Private Sub Read_Machine_list(ByVal Fname As String)
        Dim s As String = ""
        Dim i As UInt32 = 0

        ' Each non-blank line becomes one machine, numbered from 0 in file order. That number is
        ' the index in Machine_list and in every DNC_windows array. A missing file is logged and
        ' leaves Number_of_Machines unchanged.
        Try
            If My.Computer.FileSystem.FileExists(Fname) = False Then
                Add_Exception("Read_Machine_list", "Machine list does not exist")
                Exit Sub
            End If

            TempReader = New IO.StreamReader(Fname) 'Open the file
            While TempReader.EndOfStream = False
                s = TempReader.ReadLine()
                If s <> "" Then
                    DNC_windows.Machine_name(i) = s
                    Machine_list(i) = s
                    i += 1
                End If
            End While
            TempReader.Close()
            Number_of_Machines = i
            ' The cap is applied after reading, so only machines 0 to MaxNumberOfMachines - 1 take
            ' part in later loops.
            If Number_of_Machines > MaxNumberOfMachines Then Number_of_Machines = MaxNumberOfMachines
        Catch ex As Exception
            Add_Exception("Read_Machine_list", ex.Message)
        End Try
    End Sub

    Private Sub Read_Serial_Configurations(ByVal ReadAll As Boolean, ByVal PortToRead As Integer)
        Dim cpbaud As UInt32 = 0
        Dim buffer(128) As String
        Dim s As String = ""
        Dim GetPort As Integer
        Dim Filename2Read As String
        Dim Selection, K As Integer
        Dim b As UInt32 = 0
        Dim j As UInt32 = 0
        Filename2Read = ""

        ' With ReadAll True, the range is machines 0 to Number_of_Machines - 1. With False it is
        ' only PortToRead, as the single-machine halt/reset command uses it.
        GetPort = 0 : K = Number_of_Machines - 1
        If ReadAll = False Then
            GetPort = PortToRead
            K = PortToRead
        End If

        Try            'Open this port's configs file

            For b = CUInt(GetPort) To CUInt(K)

                ' Every port in range is first reset to these defaults, so a port without a
                ' settings file gets these values rather than ones left from an earlier read.
                DNC_windows.SerialConfigs(b).ComPortNumber = 1
                DNC_windows.SerialConfigs(b).BaudRate = 9600
                DNC_windows.SerialConfigs(b).Characters2MaskwhenReceiving = ""
                DNC_windows.SerialConfigs(b).Characters2MaskWhenSending = ""
                DNC_windows.SerialConfigs(b).CMTmodeEnabled = True
                DNC_windows.SerialConfigs(b).ComPortNumber = 1
                DNC_windows.SerialConfigs(b).DataBits = 7
                DNC_windows.SerialConfigs(b).EOBstring = "CRLF"
                DNC_windows.SerialConfigs(b).HandShake = RS232Class.HandshakeTypeOptions.RtsCts
                DNC_windows.SerialConfigs(b).IgnoreDataAfterLastEOB = True
                DNC_windows.SerialConfigs(b).IgnoreDataBeforeFirstEOB = True
                DNC_windows.SerialConfigs(b).IgnoreFadalChecksum = False
                DNC_windows.SerialConfigs(b).Leader = "%CRLF"
                DNC_windows.SerialConfigs(b).MoxaHandshakeMethod = False
                DNC_windows.SerialConfigs(b).ReceiveBlankLines = True
                DNC_windows.SerialConfigs(b).ResetOnSafetyTimout = True
                DNC_windows.SerialConfigs(b).RetryPortOpenEveryMinutes = 0
                DNC_windows.SerialConfigs(b).SafetyTimoutSeconds = 7
                DNC_windows.SerialConfigs(b).SendCode = RS232Class.CodeTypeOptions.AsciiEven
                DNC_windows.SerialConfigs(b).SendWithoutXonAfterSeconds = 0
                DNC_windows.SerialConfigs(b).SkipLinesThatStartWith = ""
                DNC_windows.SerialConfigs(b).SkipLinesAfter = ""
                DNC_windows.SerialConfigs(b).SkipCharactersAfter = ""
                DNC_windows.SerialConfigs(b).SkipDataUpto = ""
                DNC_windows.SerialConfigs(b).SkipLinesThatContain = "%"
                DNC_windows.SerialConfigs(b).StopBits = StopBits.One
                DNC_windows.SerialConfigs(b).TimeoutWhenReceiving = 3
                DNC_windows.SerialConfigs(b).Trailer = "%"
                DNC_windows.SerialConfigs(b).ExpectIDonLine = 1
                DNC_windows.SerialConfigs(b).SendBlankLines = True
                DNC_windows.SerialConfigs(b).ForceUpperCase = False
                DNC_windows.SerialConfigs(b).TimeDelayBetweenCharactersMS = 0
                DNC_windows.SerialConfigs(b).TimeDelayBetweenBlocksMS = 0
                DNC_windows.SerialConfigs(b).LimitTimeDelayToFirstBlock = False
                DNC_windows.SerialConfigs(b).SendXonEvery2Sec = False
                DNC_windows.SerialConfigs(b).DontTimeOutonRX = False
                DNC_windows.SerialConfigs(b).TimeDelayAfterFileSend = 0
                DNC_windows.SerialConfigs(b).MemoryProtectKeyControl = False
                DNC_windows.SerialConfigs(b).PrintAfterFileRX = False
                DNC_windows.SerialConfigs(b).PrintAfterFileTX = False
                DNC_windows.SerialConfigs(b).HaltResetEveryMinutes = 120
                DNC_windows.SerialConfigs(b).DeviceDriverHandshaking = True
                DNC_windows.SerialConfigs(b).Use_CALL_statements = False
                DNC_windows.SerialConfigs(b).Skip_M02_M30_in_CALL_statements = False
                DNC_windows.SerialConfigs(b).RS491 = True
                DNC_windows.SerialConfigs(b).Separate_files_by_IDs = False

                ' The settings file is positional: line n of "COM port settings for <machine
                ' name>" lands in buffer(n), and each setting below comes from a fixed index.
                Filename2Read = Scratchpad_directory + "\PC-DNC Plus COM port settings for " + DNC_windows.Machine_name(b)
                If Not My.Computer.FileSystem.FileExists(Filename2Read) Then Continue For
                TempReader = New IO.StreamReader(Filename2Read)
                j = 0
                While TempReader.EndOfStream = False
                    'Read a line form the config file
                    s = TempReader.ReadLine()
                    buffer(j) = s
                    j += 1
                End While
                TempReader.Close()

                'Process the data read off buffer
                s = buffer(0) 'COM port number
                ' Two formats. Text containing "COM" takes the number from characters 4–6, so
                ' "COM12" gives 12. A bare number n gives port 4 - n, so "3" gives COM1 and "0"
                ' gives COM4.
                If InStr(s, "COM", CompareMethod.Binary) <> 0 Then
                    DNC_windows.SerialConfigs(b).ComPortNumber = Val(Mid(s, 4, 3))
                Else
                    DNC_windows.SerialConfigs(b).ComPortNumber = CUInt(4 - Val(s))
                End If

                'Get the baud rate
                s = buffer(1)
                If InStr(s, "BAUD", CompareMethod.Binary) <> 0 Then
                    ' Both formats map to a Selection index into the table below. "BAUD3" gives 3
                    ' + 2 = 5, and a bare "1" gives 1 + 4 = 5; both mean 9600 baud. A Selection
                    ' outside 0–11 matches no Case.
                    Selection = CInt(Val(Mid(s, 5, 3)) + 2)
                Else
                    Selection = CInt(Val(s) + 4)
                End If
                Select Case Selection
                    Case 0 : cpbaud = 115200
                    Case 1 : cpbaud = 57600
                    Case 2 : cpbaud = 38400
                    Case 3 : cpbaud = 28800
                    Case 4 : cpbaud = 19200
                    Case 5 : cpbaud = 9600
                    Case 6 : cpbaud = 4800
                    Case 7 : cpbaud = 2400
                    Case 8 : cpbaud = 1200
                    Case 9 : cpbaud = 600
                    Case 10 : cpbaud = 300
                    Case 11 : cpbaud = 110
                End Select
                DNC_windows.SerialConfigs(b).BaudRate = cpbaud

                'Get the stop bits
                Selection = CInt(Val(buffer(2)))
                Select Case Selection
                    Case 0 : DNC_windows.SerialConfigs(b).StopBits = IO.Ports.StopBits.Two
                    Case 1 : DNC_windows.SerialConfigs(b).StopBits = IO.Ports.StopBits.OnePointFive
                    Case 2 : DNC_windows.SerialConfigs(b).StopBits = IO.Ports.StopBits.One
                End Select

                'Get the data bits
                s = buffer(3)
                ' buffer(3) carries both data bits and code type, for example "1/8". The "/8"
                ' gives 8 data bits, and Val reads the leading 1, which selects odd-parity ASCII
                ' below.
                If InStr(s, "/7", CompareMethod.Binary) <> 0 Then
                    DNC_windows.SerialConfigs(b).DataBits = 7
                End If
                If InStr(s, "/8", CompareMethod.Binary) <> 0 Then
                    DNC_windows.SerialConfigs(b).DataBits = 8
                End If

                'Get the code type
                Selection = CInt(Val(buffer(3)))
                Select Case Selection
                    Case 0 : DNC_windows.SerialConfigs(b).SendCode = RS232Class.CodeTypeOptions.AsciiEven
                    Case 1 : DNC_windows.SerialConfigs(b).SendCode = RS232Class.CodeTypeOptions.AsciiOdd
                    Case 2 : DNC_windows.SerialConfigs(b).SendCode = RS232Class.CodeTypeOptions.AsciiNone
                    Case 3 : DNC_windows.SerialConfigs(b).SendCode = RS232Class.CodeTypeOptions.EIA
                End Select

                'Get the handshaking
                s = buffer(4)
                ' Matched as exact text, so " 2" or "2 " leaves the RTS/CTS default.
                Select Case s
                    Case "0" : DNC_windows.SerialConfigs(b).HandShake = RS232Class.HandshakeTypeOptions.None
                    Case "1" : DNC_windows.SerialConfigs(b).HandShake = RS232Class.HandshakeTypeOptions.XonXoff
                    Case "2" : DNC_windows.SerialConfigs(b).HandShake = RS232Class.HandshakeTypeOptions.RtsCts
                    Case "3" : DNC_windows.SerialConfigs(b).HandShake = RS232Class.HandshakeTypeOptions.Both
                End Select

                'Get the EOB string
                Selection = IIf(IsNumeric(buffer(5)), Val(buffer(5)), -1)
                Select Case Selection
                    Case 0 : DNC_windows.SerialConfigs(b).EOBstring = "LF"
                    Case 1 : DNC_windows.SerialConfigs(b).EOBstring = "CR"
                    Case 2 : DNC_windows.SerialConfigs(b).EOBstring = "LFCR"
                    Case 3 : DNC_windows.SerialConfigs(b).EOBstring = "CRLF"
                    Case Else : DNC_windows.SerialConfigs(b).EOBstring = buffer(5)
                End Select

                'Get leader and trailer
                DNC_windows.SerialConfigs(b).Leader = buffer(6)
                DNC_windows.SerialConfigs(b).Trailer = buffer(7)

                'Get Ignore data before first EOB
                If buffer(8) = "YES" Then
                    DNC_windows.SerialConfigs(b).IgnoreDataBeforeFirstEOB = True
                Else
                    DNC_windows.SerialConfigs(b).IgnoreDataBeforeFirstEOB = False
                End If

                'Get Ignore data after last EOB
                If buffer(9) = "YES" Then
                    DNC_windows.SerialConfigs(b).IgnoreDataAfterLastEOB = True
                Else
                    DNC_windows.SerialConfigs(b).IgnoreDataAfterLastEOB = False
                End If

                'Get "Skip lines that start with"
                DNC_windows.SerialConfigs(b).SkipLinesThatStartWith = buffer(14)

                'Get safety timout
                If buffer(15) <> "" Then DNC_windows.SerialConfigs(b).SafetyTimoutSeconds = CUInt(Val(buffer(15)))

                'Get receive timeout
                If buffer(16) <> "" Then DNC_windows.SerialConfigs(b).TimeoutWhenReceiving = CUInt(Val(buffer(16)))

                'Print after RX
                If Val(buffer(18)) <> 0 Then
                    DNC_windows.SerialConfigs(b).PrintAfterFileRX = True
                Else
                    DNC_windows.SerialConfigs(b).PrintAfterFileRX = False
                End If

                'Get delay between characters
                DNC_windows.SerialConfigs(b).TimeDelayBetweenCharactersMS = CUInt(Val(buffer(19)))

                'Get delay between data blocks
                DNC_windows.SerialConfigs(b).TimeDelayBetweenBlocksMS = CUInt(Val(buffer(20)))

                'Use CALL statements
                If Val(buffer(21)) <> 0 Then
                    DNC_windows.SerialConfigs(b).Use_CALL_statements = True
                Else
                    DNC_windows.SerialConfigs(b).Use_CALL_statements = False
                End If

                DNC_windows.SerialConfigs(b).ExpectIDonLine = CInt(Val(buffer(22)))

                DNC_windows.SerialConfigs(b).SkipLinesThatContain = buffer(27)

                'Get "Don't send blank lines"
                If Val(buffer(28)) = 0 Then
                    ' Inverted flag: 0 or blank means blank lines are sent, and any non-zero value
                    ' suppresses them.
                    DNC_windows.SerialConfigs(b).SendBlankLines = True
                Else
                    DNC_windows.SerialConfigs(b).SendBlankLines = False
                End If

                'Separate files by IDs
                If Val(buffer(29)) <> 0 Then
                    DNC_windows.SerialConfigs(b).Separate_files_by_IDs = True
                Else
                    DNC_windows.SerialConfigs(b).Separate_files_by_IDs = False
                End If

                'Ignore Fadal checksum
                If Val(buffer(30)) <> 0 Then
                    DNC_windows.SerialConfigs(b).IgnoreFadalChecksum = True
                Else
                    DNC_windows.SerialConfigs(b).IgnoreFadalChecksum = False
                End If

                'Skip data upto
                DNC_windows.SerialConfigs(b).SkipDataUpto = buffer(31)

                'Reset on safety timout
                If Val(buffer(32)) <> 0 Then
                    DNC_windows.SerialConfigs(b).ResetOnSafetyTimout = True
                Else
                    DNC_windows.SerialConfigs(b).ResetOnSafetyTimout = False
                End If

                'Receive and store blank lines
                If Val(buffer(33)) <> 0 Then
                    DNC_windows.SerialConfigs(b).ReceiveBlankLines = True
                Else
                    DNC_windows.SerialConfigs(b).ReceiveBlankLines = False
                End If

                'Force upper case
                If Val(buffer(34)) <> 0 Then
                    DNC_windows.SerialConfigs(b).ForceUpperCase = True
                Else
                    DNC_windows.SerialConfigs(b).ForceUpperCase = False
                End If

                'Limit time delays to first block
                If Val(buffer(35)) <> 0 Then
                    DNC_windows.SerialConfigs(b).LimitTimeDelayToFirstBlock = True
                Else
                    DNC_windows.SerialConfigs(b).LimitTimeDelayToFirstBlock = False
                End If

                'Send Xon every 2 seconds
                If Val(buffer(36)) <> 0 Then
                    DNC_windows.SerialConfigs(b).SendXonEvery2Sec = True
                Else
                    DNC_windows.SerialConfigs(b).SendXonEvery2Sec = False
                End If

                'Handshake using device driver
                If Val(buffer(37)) <> 0 Then
                    DNC_windows.SerialConfigs(b).DeviceDriverHandshaking = True
                Else
                    DNC_windows.SerialConfigs(b).DeviceDriverHandshaking = False
                End If

                'Don't timeout on RX
                If Val(buffer(38)) <> 0 Then
                    DNC_windows.SerialConfigs(b).DontTimeOutonRX = True
                Else
                    DNC_windows.SerialConfigs(b).DontTimeOutonRX = False
                End If

                'Skip characters after
                DNC_windows.SerialConfigs(b).SkipCharactersAfter = buffer(42)

                'Skip M02/M30 in CALLed files
                If Val(buffer(44)) <> 0 Then
                    DNC_windows.SerialConfigs(b).Skip_M02_M30_in_CALL_statements = True
                Else
                    DNC_windows.SerialConfigs(b).Skip_M02_M30_in_CALL_statements = False
                End If

                'Get skip lines after
                DNC_windows.SerialConfigs(b).SkipLinesAfter = buffer(45)

                'CMT mode
                If Val(buffer(47)) <> 0 Then
                    DNC_windows.SerialConfigs(b).CMTmodeEnabled = True
                Else
                    DNC_windows.SerialConfigs(b).CMTmodeEnabled = False
                End If

                'Retry opening port
                DNC_windows.SerialConfigs(b).RetryPortOpenEveryMinutes = CUInt(Val(buffer(49)))
                ' buffer(48) enables the retry and buffer(49) holds the minutes. With "0" and "5"
                ' the result is 0; with "1" and "5" it is 5.
                If Val(buffer(48)) = 0 Then DNC_windows.SerialConfigs(b).RetryPortOpenEveryMinutes = 0

                'RS491
                If Val(buffer(50)) <> 0 Then
                    DNC_windows.SerialConfigs(b).RS491 = True
                Else
                    DNC_windows.SerialConfigs(b).RS491 = False
                End If

                'Time delay after file send
                DNC_windows.SerialConfigs(b).TimeDelayAfterFileSend = CUInt(Val(buffer(69)))

                'Memory protect key
                If Val(buffer(70)) <> 0 Then
                    DNC_windows.SerialConfigs(b).MemoryProtectKeyControl = True
                Else
                    DNC_windows.SerialConfigs(b).MemoryProtectKeyControl = False
                End If

                'Print file after TX
                If Val(buffer(71)) <> 0 Then
                    DNC_windows.SerialConfigs(b).PrintAfterFileTX = True
                Else
                    DNC_windows.SerialConfigs(b).PrintAfterFileTX = False
                End If

                'Moxa handshake method
                If Val(buffer(72)) <> 0 Then
                    DNC_windows.SerialConfigs(b).MoxaHandshakeMethod = True
                Else
                    DNC_windows.SerialConfigs(b).MoxaHandshakeMethod = False
                End If

                'Halt/reset port every
                DNC_windows.SerialConfigs(b).HaltResetEveryMinutes = CUInt(Val(buffer(74)))
                ' Same enable/value pairing: buffer(73) enables halt/reset and buffer(74) holds
                ' the minutes, otherwise the result is 0. Either way it replaces the 120-minute
                ' default.
                If Val(buffer(73)) = 0 Then DNC_windows.SerialConfigs(b).HaltResetEveryMinutes = 0

            Next

        Catch ex As Exception
            ' The failing port number b is passed so the queued message names its machine and COM
            ' port. Ports after b in the range are not processed in this call.
            DNC_windows_ExceptionThrown(b, "Read_serial_configurations", ex)
        End Try

    End Sub

    Private Sub Read_Commands_list(ByVal ReadAll As Boolean, ByVal PortToRead As Integer)
        Dim buffer(128) As String
        Dim s As String = ""
        Dim GetPort As Integer
        Dim b, Temp1 As UInt32
        Dim Filename2Read As String
        Dim GetKey As Integer

        Filename2Read = ""
        ' Same port range as Read_Serial_Configurations: all machines, or only PortToRead.
        GetPort = 0 : GetKey = Number_of_Machines - 1
        If ReadAll = False Then
            GetPort = PortToRead : GetKey = PortToRead
        End If

        Try            'Open this port's configs file
            b = 0
            Temp1 = 0
            For b = CUInt(GetPort) To CUInt(GetKey)

                ' Defaults applied before each file is read. IODirs(b).ActivityLogMaxSizeKB is
                ' also defaulted here, to 10 KB, not in Read_Directories_list.
                DNC_windows.RemoteCmds(b).ProgramID1 = ""
                DNC_windows.RemoteCmds(b).ProgramID2 = ""
                DNC_windows.RemoteCmds(b).FileTransmitRequest = ""
                DNC_windows.RemoteCmds(b).DirectoryRequest = ""
                DNC_windows.RemoteCmds(b).Search_in_Nth_directory = ""
                DNC_windows.RemoteCmds(b).FileReceiveRequest = ""
                DNC_windows.RemoteCmds(b).ResetFromPausedState = ""
                DNC_windows.RemoteCmds(b).ContinuousDNCFileRequest = ""
                DNC_windows.RemoteCmds(b).CommandStringToIgnore = ""
                DNC_windows.RemoteCmds(b).SubstituteColonCharacter = ""
                DNC_windows.RemoteCmds(b).SubstituteBackslashCharacter = ""
                DNC_windows.RemoteCmds(b).LoadFromQueueAfterOneCycle = True
                DNC_windows.RemoteCmds(b).PermitCommandsInComments = True
                DNC_windows.RemoteCmds(b).ClearQueueWhenFileIsRequested = False
                DNC_windows.RemoteCmds(b).MonitorThisPort = False
                DNC_windows.RemoteCmds(b).MonitorWithHaasProtocol = False
                DNC_windows.RemoteCmds(b).MonitorWithRemoteCommands = False
                DNC_windows.RemoteCmds(b).MonitorInDripFeed = False
                DNC_windows.RemoteCmds(b).MonitorwithPin8 = False
                DNC_windows.RemoteCmds(b).MonitorStartCommand = ""
                DNC_windows.RemoteCmds(b).MonitorFinishCommand = ""
                DNC_windows.RemoteCmds(b).MonitorProgIDCommand = ""
                DNC_windows.RemoteCmds(b).LaunchApplication = ""
                DNC_windows.RemoteCmds(b).Application2Launch = ""
                DNC_windows.RemoteCmds(b).CMTReply = False
                DNC_windows.IODirs(b).ActivityLogMaxSizeKB = 10

                ' Positional file "Command list for <machine name>", one setting per line, read
                ' into buffer as in the serial settings reader.
                Filename2Read = Scratchpad_directory + "\Command list for " + DNC_windows.Machine_name(b)
                If Not My.Computer.FileSystem.FileExists(Filename2Read) Then Continue For
                TempReader = New IO.StreamReader(Filename2Read)
                Temp1 = 0
                While TempReader.EndOfStream = False
                    'Read a line form the config file
                    s = TempReader.ReadLine()
                    buffer(Temp1) = s
                    Temp1 += 1
                End While
                TempReader.Close()

                'Process the data read off buffer
                DNC_windows.RemoteCmds(b).ProgramID1 = buffer(0)
                DNC_windows.RemoteCmds(b).ProgramID2 = buffer(1)
                ' Only the text before the first "|" is the file-request command, so "REQ|x" gives
                ' "REQ". A line without "|" is used whole.
                Temp1 = CUInt(InStr(buffer(2), "|", CompareMethod.Binary))
                If Temp1 <> 0 Then
                    DNC_windows.RemoteCmds(b).FileTransmitRequest = Mid(buffer(2), 1, Temp1 - 1)
                Else
                    DNC_windows.RemoteCmds(b).FileTransmitRequest = buffer(2)
                End If
                DNC_windows.RemoteCmds(b).DirectoryRequest = buffer(3)
                DNC_windows.RemoteCmds(b).FileReceiveRequest = buffer(4)
                DNC_windows.RemoteCmds(b).MonitorStartCommand = buffer(5)
                DNC_windows.RemoteCmds(b).MonitorFinishCommand = buffer(6)
                DNC_windows.RemoteCmds(b).MonitorProgIDCommand = buffer(7)
                DNC_windows.RemoteCmds(b).Search_in_Nth_directory = buffer(8)
                DNC_windows.RemoteCmds(b).SubstituteColonCharacter = buffer(9)
                DNC_windows.RemoteCmds(b).SubstituteBackslashCharacter = buffer(10)
                DNC_windows.RemoteCmds(b).CommandStringToIgnore = buffer(11)
                If buffer(14) = "YES" Then
                    DNC_windows.RemoteCmds(b).LoadFromQueueAfterOneCycle = True
                Else
                    DNC_windows.RemoteCmds(b).LoadFromQueueAfterOneCycle = False
                End If
                ' buffer(15) is converted with CUInt directly rather than through Val, so it must
                ' hold a plain number for the rest of this port's file to be applied.
                DNC_windows.IODirs(b).ActivityLogMaxSizeKB = CUInt(buffer(15))
                ' This SerialConfigs field is set from the command list, so Read_Commands_list
                ' must run after Read_Serial_Configurations, whose defaults reset it to 0.
                DNC_windows.SerialConfigs(b).SendWithoutXonAfterSeconds = CUShort(Val(buffer(17)))
                'Permit comments
                If Val(buffer(18)) <> 0 Then
                    DNC_windows.RemoteCmds(b).PermitCommandsInComments = True
                Else
                    DNC_windows.RemoteCmds(b).PermitCommandsInComments = False
                End If
                ' buffer(20) selects one monitor mode: 1 remote commands, 2 drip-feed, 3 pin 8, 4
                ' the MonitorWithHaasProtocol mode. Any other value leaves monitoring off. All
                ' mode flags were reset above, so at most one ends up True.
                Temp1 = CUInt(Val(buffer(20)))
                Select Case Temp1
                    'Monitor port with remote commands
                    Case 1
                        DNC_windows.RemoteCmds(b).MonitorThisPort = True
                        DNC_windows.RemoteCmds(b).MonitorWithRemoteCommands = True
                    Case 2
                        'Monitor port with drip-feed
                        DNC_windows.RemoteCmds(b).MonitorThisPort = True
                        DNC_windows.RemoteCmds(b).MonitorInDripFeed = True
                    Case 3
                        'Monitor port on PIN8
                        DNC_windows.RemoteCmds(b).MonitorThisPort = True
                        DNC_windows.RemoteCmds(b).MonitorwithPin8 = True
                    Case 4
                        'Monitor port with HAAS
                        DNC_windows.RemoteCmds(b).MonitorThisPort = True
                        DNC_windows.RemoteCmds(b).MonitorWithHaasProtocol = True
                    Case Else
                        DNC_windows.RemoteCmds(b).MonitorThisPort = False
                End Select
                DNC_windows.RemoteCmds(b).ResetFromPausedState = buffer(21)
                DNC_windows.RemoteCmds(b).RedirectRemoteCommand = buffer(22)
                DNC_windows.RemoteCmds(b).ContinuousDNCFileRequest = buffer(24)
                'Advance via RESET
                If Val(buffer(25)) <> 0 Then
                    DNC_windows.RemoteCmds(b).AdvanceQonRemoteReset = True
                Else
                    DNC_windows.RemoteCmds(b).AdvanceQonRemoteReset = False
                End If
                DNC_windows.RemoteCmds(b).LaunchApplication = buffer(29)
                DNC_windows.RemoteCmds(b).Application2Launch = buffer(30)
                'Auto reply to CMT requests
                If Val(buffer(31)) <> 0 Then
                    DNC_windows.RemoteCmds(b).CMTReply = True
                Else
                    DNC_windows.RemoteCmds(b).CMTReply = False
                End If
                'Clear queue when file is requested
                If Val(buffer(35)) <> 0 Then
                    DNC_windows.RemoteCmds(b).ClearQueueWhenFileIsRequested = True
                Else
                    DNC_windows.RemoteCmds(b).ClearQueueWhenFileIsRequested = False
                End If
                'Perform key word search for file name
                If Val(buffer(36)) <> 0 Then
                    DNC_windows.RemoteCmds(b).UseKeyWordSearch = True
                Else
                    DNC_windows.RemoteCmds(b).UseKeyWordSearch = False
                End If

            Next

        Catch ex As Exception
            Add_Exception("Read_Commands_list", ex.Message)

        End Try
    End Sub

    Private Sub Read_Directories_list(ByVal ReadAll As Boolean, ByVal PortToRead As Integer)
        ' buffer is Object, so each line is converted when it is assigned to the string and
        ' numeric fields below.
        Dim buffer(128) As Object
        Dim s As String = ""
        Dim GetPort, GetKey As Integer
        Dim b As UInt32
        Dim Filename2Read As String
        Dim LineCount As UInt16
        b = 0
        LineCount = 0
        Filename2Read = ""
        GetPort = 0 : GetKey = Number_of_Machines - 1
        If ReadAll = False Then
            GetPort = PortToRead : GetKey = PortToRead
        End If
        Try
            'Open this port's configs file
            For b = CUInt(GetPort) To CUInt(GetKey)
                ' Per-port defaults. The two masking strings in SerialConfigs are reset here too,
                ' so whichever reader runs last decides them; in Start_me and the halt/reset
                ' command, that is this one.
                DNC_windows.IODirs(b).ReceivedFileDirectory = ""
                DNC_windows.IODirs(b).SendFileDirectory = ""
                DNC_windows.IODirs(b).AutoQueueDirectory = ""
                DNC_windows.IODirs(b).ActivityLogDirectory = Activity_log_directory
                DNC_windows.IODirs(b).SearchChildDirectories = False
                DNC_windows.IODirs(b).SearchWithinFilesForID = False
                DNC_windows.IODirs(b).AutoFileRename = 0
                DNC_windows.IODirs(b).TruncateCharacters = ""
                DNC_windows.IODirs(b).FileNotFoundMessageFile = DefaultFileNotFoundFile
                DNC_windows.SerialConfigs(b).Characters2MaskWhenSending = ""
                DNC_windows.SerialConfigs(b).Characters2MaskwhenReceiving = ""
                DNC_windows.IODirs(b).ReplyPrefix = ""
                DNC_windows.IODirs(b).ConfirmationPrefix = ""
                DNC_windows.IODirs(b).FileExtensionsRX = ""
                DNC_windows.IODirs(b).FileExtensionsTX = ""
                DNC_windows.IODirs(b).FileExtensionsCMT = ""
                DNC_windows.IODirs(b).FileExtensionsBIN = ""
                DNC_windows.IODirs(b).FileNamePrefix = ""
                DNC_windows.IODirs(b).FileNameSuffix = ""
                DNC_windows.IODirs(b).CMTFileNamePrefix = ""
                DNC_windows.IODirs(b).CMTFileNameSuffix = ""
                DNC_windows.IODirs(b).CMTSequentialNames = False
                DNC_windows.IODirs(b).CMTMachineType = ""
                DNC_windows.IODirs(b).SendID = ""
                DNC_windows.IODirs(b).SendAfterID = ""
                DNC_windows.IODirs(b).SaveAbreviatedActivityLog = SaveCondensedActivityLogs

                Filename2Read = Scratchpad_directory + "\Directory list for " + DNC_windows.Machine_name(b)
                If Not My.Computer.FileSystem.FileExists(Filename2Read) Then Continue For
                TempReader = New IO.StreamReader(Filename2Read)
                LineCount = 0
                While TempReader.EndOfStream = False
                    'Read a line form the config file
                    s = TempReader.ReadLine()
                    buffer(LineCount) = s
                    LineCount += 1
                End While
                ' After closing, fields are taken from buffer(1) on; buffer(0) is not used.
                TempReader.Close()

                'Process the data read off buffer
                DNC_windows.IODirs(b).ReceivedFileDirectory = buffer(1)
                DNC_windows.IODirs(b).SendFileDirectory = buffer(2)
                DNC_windows.IODirs(b).ReplyPrefix = buffer(3)
                DNC_windows.IODirs(b).ConfirmationPrefix = buffer(4)
                DNC_windows.IODirs(b).FileExtensionsRX = buffer(5)
                DNC_windows.IODirs(b).FileExtensionsTX = buffer(6)
                DNC_windows.SerialConfigs(b).Characters2MaskWhenSending = buffer(7)
                DNC_windows.SerialConfigs(b).Characters2MaskwhenReceiving = buffer(8)
                If Val(buffer(9)) <> 0 Then
                    DNC_windows.IODirs(b).SearchChildDirectories = True
                Else
                    DNC_windows.IODirs(b).SearchChildDirectories = False
                End If
                ' Converted with CUInt, so buffer(10) must hold a number.
                DNC_windows.IODirs(b).AutoFileRename = CUInt(buffer(10))
                DNC_windows.IODirs(b).FileExtensionsBIN = buffer(11)
                If Val(buffer(12)) <> 0 Then
                    DNC_windows.IODirs(b).SearchWithinFilesForID = True
                Else
                    DNC_windows.IODirs(b).SearchWithinFilesForID = False
                End If
                DNC_windows.IODirs(b).FileNamePrefix = buffer(13)
                DNC_windows.IODirs(b).FileNameSuffix = buffer(14)
                DNC_windows.IODirs(b).TruncateCharacters = buffer(15)
                DNC_windows.IODirs(b).AutoQueueDirectory = buffer(16)
                DNC_windows.IODirs(b).SendID = buffer(17)
                DNC_windows.IODirs(b).SendAfterID = buffer(18)
                DNC_windows.IODirs(b).FileExtensionsCMT = buffer(19)
                DNC_windows.IODirs(b).CMTFileNamePrefix = buffer(20)
                DNC_windows.IODirs(b).CMTFileNameSuffix = buffer(21)
                ' Compared after UCase, so "true", "True" and "TRUE" all enable sequential names.
                If UCase(buffer(24)) = "TRUE" Then
                    DNC_windows.IODirs(b).CMTSequentialNames = True
                Else
                    DNC_windows.IODirs(b).CMTSequentialNames = False
                End If
                DNC_windows.IODirs(b).CMTMachineType = buffer(25)
                ' A blank buffer(29) keeps the default Activity_log_directory.
                If buffer(29) <> "" Then DNC_windows.IODirs(b).ActivityLogDirectory = buffer(29)

            Next
        Catch ex As Exception
            Add_Exception("Read_Directories_list", ex.Message)
        End Try
    End Sub

    Private Sub Read_Language_File()
        Dim Fname As String = "", J As Integer = 0, NextChar As Integer
        ' English defaults are loaded first. A missing language file, an unrecognised Language
        ' value or a short file leaves default text in every caption the file does not cover.
        Load_default_english_captions()

        Try
            Select Case Language
                Case "English" : Fname = Scratchpad_directory + "\Captions_English"
                Case "Spanish" : Fname = Scratchpad_directory + "\Captions_Spanish"
                Case "French" : Fname = Scratchpad_directory + "\Captions_French"
                Case "German" : Fname = Scratchpad_directory + "\Captions_German"
                Case "Italian" : Fname = Scratchpad_directory + "\Captions_Italian"
            End Select
            ' Fname stays empty for an unrecognised Language, and File.Exists returns False for an
            ' empty path.
            If System.IO.File.Exists(Fname) Then
                TempReader = New IO.StreamReader(Fname) 'Open the file

                While TempReader.EndOfStream = False
                    ' The J-th line of the file replaces Caption(J). Everything up to and
                    ' including the first "-" is dropped, so "54-Idle" becomes "Idle"; a line
                    ' without "-" is used whole.
                    Caption(J) = TempReader.ReadLine()
                    NextChar = InStr(Caption(J), "-")
                    If NextChar <> 0 Then
                        Caption(J) = Mid(Caption(J), NextChar + 1, Len(Caption(J)))
                    End If
                    J += 1
                End While
                TempReader.Close()

            End If
            ' Captions 50–75 become Status_Captions 0–25; for example, Caption(54) goes to
            ' Status_Captions(4). This copy happens whether or not a language file was read.
            For J = 50 To 75
                DNC_windows.Status_Captions(J - 50) = Caption(J)
            Next
        Catch ex As Exception
            Add_Exception("Read_Language_file", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each index is a fixed caption number that other code and the language files rely on. Indexes
    ''' 0–280 and 290–299 are assigned here.
    ''' </summary>
    Private Sub Load_default_english_captions()
        Caption(0) = "Machine Name"
        Caption(1) = "Port Status"
        Caption(2) = "Machine Status"
        Caption(3) = "Spare"
        Caption(4) = "Spare"
        Caption(5) = "Add to Queue"
        Caption(6) = "Edit"
        Caption(7) = "Delete"
        Caption(8) = "Copy"
        Caption(9) = "Paste"
        Caption(10) = "Rename"
        Caption(11) = "Spare"
        Caption(12) = "Spare"
        Caption(13) = "Open"
        Caption(14) = "Close"
        Caption(15) = "Enter Terminal mode"
        Caption(16) = "Exit Terminal mode"
        Caption(17) = "Configure"
        Caption(18) = "Halt && Reset"
        Caption(19) = "Send file now"
        Caption(20) = "Spare"
        Caption(21) = "Spare"
        Caption(22) = "Spare"
        Caption(23) = "Show Activity log"
        Caption(24) = "Clear Queue"
        Caption(25) = "Show Queue"
        Caption(26) = "Spare"
        Caption(27) = "Spare"
        Caption(28) = "Spare"
        Caption(29) = "Send Directories"
        Caption(30) = "Receive Directories"
        Caption(31) = "Spare"
        Caption(32) = "Spare"
        Caption(33) = "Exception Queue overflow"
        Caption(34) = "Status Queue Overflow"
        Caption(35) = "File: "
        Caption(36) = "Already exists in directory: "
        Caption(37) = "Overwrite existing file ?"
        Caption(38) = "Overwrite?"
        Caption(39) = "Spare"
        Caption(40) = "Spare"
        Caption(41) = "Spare"
        Caption(42) = "Machine: "
        Caption(43) = " is in Terminal mode"
        Caption(44) = "Queue list for:"
        Caption(45) = "Spare"
        Caption(46) = "Spare"
        Caption(47) = "Spare"
        Caption(48) = "Spare"
        Caption(49) = "Spare"
        Caption(50) = "COM port not available on this system"
        Caption(51) = "COM port closed - Demo period expired"
        Caption(52) = "' failed to open"
        Caption(53) = "Sending file: "
        Caption(54) = "Idle"
        Caption(55) = "Idle - ready to send: "
        Caption(56) = "Waiting for CTS or DSR signal to turn off"
        Caption(57) = "Closed"
        Caption(58) = "Serial port closed - Thread still running"
        Caption(59) = "Terminal mode"
        Caption(60) = "Processing redirected command: "
        Caption(61) = "Receiving file: "
        Caption(62) = "Appending to file: "
        Caption(63) = "Thread halted - COM port closed"
        Caption(64) = "Variables cleared & reset"
        Caption(65) = "Reopening COM port"
        Caption(66) = "Clearing the Queue"
        Caption(67) = "Waiting to open serial port"
        Caption(68) = "Ready"
        Caption(69) = " completed"
        Caption(70) = " bytes received"
        Caption(71) = "Your PC-DNC Plus Server is rebooting"
        Caption(72) = "You must log on again when the server resumes"
        Caption(73) = "Sending CMT file:"
        Caption(74) = "Receiving CMT file:"
        Caption(75) = "Waiting for output buffer to clear"
        Caption(76) = "Spare"
        Caption(77) = "Spare"
        Caption(78) = "Spare"
        Caption(79) = "Spare"
        Caption(80) = "Spare"
        Caption(81) = "Spare"
        Caption(82) = "Spare"
        Caption(83) = "Spare"
        Caption(84) = "Spare"
        Caption(85) = "Spare"
        Caption(86) = "Spare"
        Caption(87) = "Spare"
        Caption(88) = "Spare"
        Caption(89) = "Spare"
        Caption(90) = "Spare"
        Caption(91) = "Spare"
        Caption(92) = "Spare"
        Caption(93) = "Spare"
        Caption(94) = "Spare"
        Caption(95) = "Spare"
        Caption(96) = "Spare"
        Caption(97) = "Spare"
        Caption(98) = "Spare"
        Caption(99) = "Spare"
        Caption(100) = "COM:"
        Caption(101) = "Baudrate:"
        Caption(102) = "Data bits"
        Caption(103) = "Stop bits"
        Caption(104) = "7 data bits"
        Caption(105) = "8 data bits"
        Caption(106) = "1 stop bit"
        Caption(107) = "2 stop bits"
        Caption(108) = "Handshaking"
        Caption(109) = "Xon/Xoff"
        Caption(110) = "RTS/CTS"
        Caption(111) = "Both"
        Caption(112) = "None"
        Caption(113) = "ASCII even parity"
        Caption(114) = "ASCII odd parity"
        Caption(115) = "ASCII no parity"
        Caption(116) = "EIA RS244-B"
        Caption(117) = "End-of-block code (EOB)"
        Caption(118) = "LF"
        Caption(119) = "LF/CR"
        Caption(120) = "CR"
        Caption(121) = "CR/LF"
        Caption(122) = "Custom:"
        Caption(123) = "Create and send a copy of each file"
        Caption(124) = "Spool files directly from disk"
        Caption(125) = "If port will not open, retry cotinuously every:"
        Caption(126) = "minutes(s)"
        Caption(127) = "Control CNCs memory protect key switch with DTR signal"
        Caption(128) = "Check CTS and DTR after sending each file before resetting (required for Moxa)"
        Caption(129) = "Halt and reset port after"
        Caption(130) = "minutes of inactivity (required for Moxa)"
        Caption(131) = "Leader:"
        Caption(132) = "Trailer:"
        Caption(133) = "Check handshake every"
        Caption(134) = "characters"
        Caption(135) = "Skip lines that start with:"
        Caption(136) = "Skip data that starts with"
        Caption(137) = "Skip lines that contain:"
        Caption(138) = "Skip data upto:"
        Caption(139) = "Skip all data after"
        Caption(140) = "Safety timeout:"
        Caption(141) = "seconds"
        Caption(142) = "Reset file on safety timout"
        Caption(143) = "Character delay:"
        Caption(144) = "Block delay:"
        Caption(145) = "Delay after transmission (seconds)"
        Caption(146) = "Use CALL statements"
        Caption(147) = "Skip M02/M30 in CALLed files"
        Caption(148) = "Delete blank lines"
        Caption(149) = "Send RTS string"
        Caption(150) = "every"
        Caption(151) = "sec."
        Caption(152) = "Force all output to upper case"
        Caption(153) = "Handshake using device driver"
        Caption(154) = "Verify port is open every 10 sec."
        Caption(155) = "Send when:"
        Caption(156) = "CTS"
        Caption(157) = "DSR"
        Caption(158) = "goes high"
        Caption(159) = "Ignore data before 1st EOB"
        Caption(160) = "Ignore data after last EOB"
        Caption(161) = "Ignore Fadal checksum"
        Caption(162) = "Use auto code recognition"
        Caption(163) = "Print file after RX"
        Caption(164) = "After TX"
        Caption(165) = "Separate files by IDs"
        Caption(166) = "Receive and store blank lines"
        Caption(167) = "Timeout when receiving (sec.)"
        Caption(168) = "No timeout on manual receive"
        Caption(169) = "Expect ID on line #"
        Caption(170) = "Okuma"
        Caption(171) = "EZTRAK"
        Caption(172) = "Wiedemann"
        Caption(173) = "Mazak CMT"
        Caption(174) = "Moog MHP"
        Caption(175) = "AB 8200"
        Caption(176) = "RS491"
        Caption(177) = "Limit time delays to 1st block"
        Caption(178) = "Send Xon every 2 seconds"
        Caption(179) = "Autopath/Vision file coversion"
        Caption(180) = "Close/open port after each I/O"
        Caption(181) = "Don't send File not Found message"
        Caption(182) = "When sending ...  "
        Caption(183) = "When receiving ...  "
        Caption(184) = "Special mods ...  "
        Caption(185) = "Program identifier string #1:"
        Caption(186) = "Program identifier string #2:"
        Caption(187) = "Request for file command:"
        Caption(188) = "Request for directory command:"
        Caption(189) = "Request to receive command:"
        Caption(190) = "Search to Nth directory command:"
        Caption(191) = "Load file from queue command:"
        Caption(192) = "Reset from Xoff (paused) state:"
        Caption(193) = "Continuous DNC command:"
        Caption(194) = "Send requested file w/o Xon in:"
        Caption(195) = "sec."
        Caption(196) = "Send a page remote command"
        Caption(197) = "Send a Email remote command"
        Caption(198) = "Redirect requested file to:"
        Caption(199) = "Redirect CMT requests to:"
        Caption(200) = "Max. size of Activity log file (kb):"
        Caption(201) = "Command string to ignore:"
        Caption(202) = "Drive/path : (colon) character:"
        Caption(203) = "Drive/path \ (backslash) character:"
        Caption(204) = "Load from queue after 1 transmission"
        Caption(205) = "Advance queue on remote RESET"
        Caption(206) = "Permit commands in parentheses ( )"
        Caption(207) = "Clear queue when new file is requested"
        Caption(208) = "Auto queue received Mazak CMT files"
        Caption(209) = "Perform key word search for file names"
        Caption(210) = "Number of cycles remote command"
        Caption(211) = "Cell controller I/O path:"
        Caption(212) = "Launch application command:"
        Caption(213) = "Application to lauch:"
        Caption(214) = "For Cycle Monitoring ...  "
        Caption(215) = "Monitor this machine"
        Caption(216) = "Monitor idle time"
        Caption(217) = "Remote commands"
        Caption(218) = "Haas protocol"
        Caption(219) = "Monitor cycles in drip-feed mode"
        Caption(220) = "Monitor status of pin 8 (DCD)"
        Caption(221) = "Use second serial port"
        Caption(222) = "Status photo URL:"
        Caption(223) = "Remote START command:"
        Caption(224) = "Remote FINISH command:"
        Caption(225) = "Remote PROG ID command:"
        Caption(226) = "Use ADAM DAQ module"
        Caption(227) = "Path(s) for files received:"
        Caption(228) = "Path(s) for files sent:"
        Caption(229) = "Auto-queue directory:"
        Caption(230) = "Keep Activity log copy in:"
        Caption(231) = "Search all subdirectories under send path(s)"
        Caption(232) = "Search within program for ID"
        Caption(233) = "Select OP number using letter "
        Caption(234) = "Send warning message if file was transmitted in last:"
        Caption(235) = "hours"
        Caption(236) = "String to send before sending a file directory"
        Caption(237) = "String to send before sending a file cofirmation"
        Caption(238) = "String to send if file does not contain an ID"
        Caption(239) = "String to send after program ID"
        Caption(240) = "Characters to mask out when receiving data:"
        Caption(241) = "Characters to mask out when transmittig data:"
        Caption(242) = "File naming coventions:"
        Caption(243) = "Windows file names (255 ch.)"
        Caption(244) = "Use DOS (8+3) file names"
        Caption(245) = "PCNC (PROGxxxx) names"
        Caption(246) = "ASCII PROGxxxx names"
        Caption(247) = "PCNC 32-character names"
        Caption(248) = "File auto rename type:"
        Caption(249) = "File extesion to add to all received files:"
        Caption(250) = "File extesion to assume for all requested files:"
        Caption(251) = "File extesion to assume for all binary files:"
        Caption(252) = "Prefix to add to begining of all file names:"
        Caption(253) = "Suffix to add to end of all file names:"
        Caption(254) = "Character(s) to truncate remote file names:"
        Caption(255) = "Mazatrol (CMT) files ...  "
        Caption(256) = "File extesion(s) to use for Mazak CMT files:"
        Caption(257) = "Prefix to add to all received Mazak CMT file names:"
        Caption(258) = "Suffix to add to end of all Mazak CMT file names:"
        Caption(259) = "Handshake time delay when seding (ms.):"
        Caption(260) = "Handshake time delay when receiving (ms.):"
        Caption(261) = "Use sequetial file numbers starting at 0001"
        Caption(262) = "Extract file number from incoming data for machine type:"
        Caption(263) = "Transmit code"
        Caption(264) = "Serial ports"
        Caption(265) = "Advanced"
        Caption(266) = "I/O commands"
        Caption(267) = "I/O directories"
        Caption(268) = "File names"
        Caption(269) = "ms."
        Caption(270) = "Haas loop"
        Caption(271) = "Browse"
        Caption(272) = "Spare"
        Caption(273) = "Spare"
        Caption(274) = "Spare"
        Caption(275) = "Spare"
        Caption(276) = "Spare"
        Caption(277) = "Spare"
        Caption(278) = "Spare"
        Caption(279) = "Spare"
        Caption(280) = "Spare"
        Caption(290) = "Spare"
        Caption(291) = "Spare"
        Caption(292) = "Spare"
        Caption(293) = "Spare"
        Caption(294) = "Spare"
        Caption(295) = "Spare"
        Caption(296) = "Spare"
        Caption(297) = "Spare"
        Caption(298) = "Spare"
        Caption(299) = "Spare"
    End Sub

    Private Sub DNC_windows_AppendToFile(ByVal Mythread As UInteger, ByVal Fname As String, ByVal TextToSave As String) Handles DNC_windows.AppendToFile

    End Sub

    Private Sub DNC_windows_ExceptionThrown(ByVal Mythread As UInteger, _
    ByVal CurrentFunction As String, ByVal ex As Exception) Handles DNC_windows.ExceptionThrown
        ' DNC_windows raises this, and Read_Serial_Configurations also calls it directly. It
        ' queues the message the way Add_Exception does, with the machine name and COM port of
        ' Mythread in front. Str gives a leading space, so port 3 shows as "COM 3".
        Dim Slot As UInt32, CommandText As String = "", S As String = ""
        Slot = 0
        CommandText = ""

        Try
            For Slot = 0 To 256
                If Len(ExceptionQueue(Slot)) = 0 Then Exit For
            Next
            ' When the first free slot is 256 the queue is full. The message then goes to
            ' Add_Exception, which sees the same full queue and discards it.
            If Slot = 256 Then
                Add_Exception("Exception_buffer_overflow", ex.Message)
                Exit Sub
            End If

            CommandText = "Machine '" + DNC_windows.Machine_name(Mythread) + "' using COM" + Str(DNC_windows.SerialConfigs(Mythread).ComPortNumber) + "- Function: " + CurrentFunction
            ' S is always empty here, so each entry ends with an extra CR LF. Any failure in this
            ' handler is swallowed.
            ExceptionQueue(Slot) = CommandText + vbCrLf + ex.Message + vbCrLf + S
        Catch ex2 As Exception
        End Try

    End Sub

    Private Sub DNC_windows_Machine_status(ByVal Mythread As UInteger, ByVal Status As String) Handles DNC_windows.Machine_status
    End Sub

    Private Sub DNC_windows_Monitor_data(ByVal Mythread As UInteger, ByVal String_for_FactoryWiz_file As String, ByVal Monitor_file_string As String) Handles DNC_windows.Monitor_data
        ' Both strings come from DNC_windows. The first is appended to FactoryWizFileName when
        ' SaveToFactoryWizFile is set. Its text before the first "|" names the machine whose
        ' monitor file receives the second string.
        Dim MachineName As String = "", TempFile As String = ""
        Dim NextChar As UInt32 = 0

        Try

            If SaveToFactoryWizFile Then
                ' Opened in append mode and closed after each line, so the file is not held open
                ' between events.
                TempWriter = New IO.StreamWriter(FactoryWizFileName, True) 'Open the file
                TempWriter.WriteLine(String_for_FactoryWiz_file)
                TempWriter.Close()
            End If

            ' For example, "Mill1|..." appends to "Monitor file for Mill1" in the scratchpad
            ' folder. With no "|", nothing is written there.
            NextChar = InStr(String_for_FactoryWiz_file, "|")
            If NextChar <> 0 Then
                MachineName = Left(String_for_FactoryWiz_file, NextChar - 1)
                TempFile = Scratchpad_directory + "\Monitor file for " + MachineName

                TempWriter = New IO.StreamWriter(TempFile, True) 'Open the file
                TempWriter.WriteLine(Monitor_file_string)
                TempWriter.Close()
            End If

        Catch ex As Exception
            Add_Exception("DNC_windows_Monitor_data", ex.Message)

        End Try

    End Sub

    Private Sub DNC_windows_QueueChanged(ByVal mythread As UInt16) Handles DNC_windows.QueueChanged
        ' Only sets a flag. Timer2A_tick rewrites the queue file within about a second, so several
        ' changes in one second produce one write.
        QueueListChanged(mythread) = True

    End Sub

    Private Sub DNC_windows_TerminalModeRX(ByVal Mythread As UInteger, ByVal Text As String) Handles DNC_windows.TerminalModeRX
    End Sub

    Private Sub DNC_windows_UpdateAbbreviatedActivityLog(ByVal Mythread As UInteger, ByVal ActivityFileName As String, ByVal TextToSave As String) Handles DNC_windows.UpdateAbbreviatedActivityLog
    End Sub

    Private Sub DNC_windows_UpdateActivityLog(ByVal Mythread As UInteger, ByVal ActivityFileName As String, ByVal TextToSave As String) Handles DNC_windows.UpdateActivityLog
        'Keep a copy of the line in this machine's activity log folder
        Try
            ' Takes the file name after the last "\" of ActivityFileName and appends the line to a
            ' file of that name in the port's ActivityLogDirectory; for example, "...\Mill1.log"
            ' goes to "<ActivityLogDirectory>\Mill1.log". WriteAllText creates the file if it is
            ' missing.
            My.Computer.FileSystem.WriteAllText(DNC_windows.IODirs(Mythread).ActivityLogDirectory + "\" + Mid(ActivityFileName, InStrRev(ActivityFileName, "\") + 1), TextToSave + vbCrLf, True)
        Catch ex As Exception
            Add_Exception("DNC_windows_UpdateActivityLog", ex.Message)
        End Try
    End Sub

    Private Sub UpdateExceptionLog(ByVal text As String)
        ' A failed write queues a new exception message, which Timer2A_tick tries to write on a
        ' later tick.
        Try
            TempWriter = New IO.StreamWriter(ExeptionLogFileName, True) 'Open the file
            TempWriter.WriteLine(text)
            TempWriter.Close()
        Catch ex As Exception
            Add_Exception("UpdateExceptionLog", ex.Message)
        End Try
    End Sub

    Private Sub FileSystemWatcher2_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FileSystemWatcher2.Changed
        Dim s, SecurityText, CommandString, FirstLine, Message, UserName, HostName As String
        Dim NextChar, NextChar2 As Integer
        Dim FileReceived As Boolean
        FirstLine = ""
        CommandString = ""
        Message = ""
        UserName = ""
        HostName = ""
        NextChar = 0
        NextChar2 = 0
        SecurityText = ""
        FileReceived = False

        Try
            'Read the file
            s = Scratchpad_directory + "\" + e.Name
            ' Changed can fire more than once for one write. Once the first call has deleted the
            ' file, later calls stop here.
            If System.IO.File.Exists(s) = False Then Exit Sub

            TempReader = New IO.StreamReader(s)
            FirstLine = TempReader.ReadLine()
            If TempReader.EndOfStream = False Then
                UserName = TempReader.ReadLine()
                If TempReader.EndOfStream = False Then
                    HostName = TempReader.ReadLine()
                End If
            End If

            TempReader.Close()
            System.IO.File.Delete(s)

            'Look for space between command and machine name
            NextChar = InStr(FirstLine, " ")
            ' The first space splits the command from its target: "open Mill1" gives FirstLine
            ' "open" and Message "Mill1". Without a space, Message stays empty.
            If NextChar <> 0 Then
                Message = Mid(FirstLine, NextChar + 1, Len(FirstLine))
                FirstLine = Mid(FirstLine, 1, NextChar - 1)
            End If

            'Look for "|" and a closing "/R"
            NextChar = InStr(Message, "|")
            ' A "|" after the target starts an argument: "receiveuntiltimeout Mill1|PART1/R" gives
            ' Message "Mill1" and CommandString "PART1/R".
            If NextChar <> 0 Then
                CommandString = Mid(Message, NextChar + 1, Len(Message))
                Message = Mid(Message, 1, NextChar - 1)

                NextChar2 = InStrRev(CommandString, "/R")
                ' "/R" is stripped only when it is the last two characters, so "PART1/R" becomes
                ' "PART1" with FileReceived True, while "A/RB" is left as is.
                If NextChar2 <> 0 And NextChar2 = Len(CommandString) - 1 Then
                    CommandString = Mid(CommandString, 1, NextChar2 - 1)
                    FileReceived = True
                End If
            End If


            ' Case-insensitive lookup of the target name. NextChar is left at the matching machine
            ' number, which the single-machine branches below use.
            For NextChar = 0 To Number_of_Machines - 1
                If UCase(Message) = UCase(Machine_list(NextChar)) Then Exit For
            Next

            ' Commands are compared in lower case, so "OPEN" and "open" are the same. The open,
            ' close, reset and crash commands also accept the target "all".
            Select Case LCase(FirstLine)

                Case "open"
                    If LCase(Message) = "all" Then
                        For NextChar = 0 To Number_of_Machines - 1
                            DNC_windows.Thread_command(NextChar).StartThread = True
                            DNC_windows.Thread_command(NextChar).TerminalMode = False
                            Machine_in_terminal_mode = ""
                            ' A 100 ms pause between machines means that "all" with 128 machines
                            ' spends about 12.8 s in this handler.
                            Thread.Sleep(100)
                        Next
                        SecurityText = "'Open all ports' command from user: " + UserName + " on " + HostName
                    Else
                        ' Starting a port also takes it out of terminal mode. The remembered
                        ' terminal-mode name is cleared only if it belongs to this machine.
                        DNC_windows.Thread_command(NextChar).StartThread = True
                        DNC_windows.Thread_command(NextChar).TerminalMode = False
                        If Message = Machine_in_terminal_mode Then
                            Machine_in_terminal_mode = ""
                        End If
                        SecurityText = "'Open port " + Str(NextChar) + "' (" + Machine_list(NextChar) + _
                            ") command from user: " + UserName + " on " + HostName
                    End If

                Case "close"
                    If LCase(Message) = "all" Then
                        For NextChar = 0 To Number_of_Machines - 1
                            DNC_windows.Thread_command(NextChar).StartThread = False
                            DNC_windows.Thread_command(NextChar).TerminalMode = False
                            Machine_in_terminal_mode = ""
                            Thread.Sleep(100)
                        Next
                        SecurityText = "'Close all ports' command from user: " + UserName + " on " + HostName
                    Else
                        DNC_windows.Thread_command(NextChar).StartThread = False
                        DNC_windows.Thread_command(NextChar).TerminalMode = False
                        If Message = Machine_in_terminal_mode Then
                            Machine_in_terminal_mode = ""
                        End If
                        SecurityText = "'Close port " + Str(NextChar) + "' (" + Machine_list(NextChar) + _
                            ") command from user: " + UserName + " on " + HostName
                    End If

                Case "reset"
                    If LCase(Message) = "all" Then
                        For NextChar = 0 To Number_of_Machines - 1
                            DNC_windows.Thread_command(NextChar).TerminalMode = False
                            Machine_in_terminal_mode = ""
                            DNC_windows.Thread_command(NextChar).ResetFile = True
                            Thread.Sleep(100)
                        Next
                        SecurityText = "'Reset all ports' command from user: " + UserName + " on " + HostName
                    Else
                        DNC_windows.Thread_command(NextChar).TerminalMode = False
                        If Message = Machine_in_terminal_mode Then
                            Machine_in_terminal_mode = ""
                        End If
                        DNC_windows.Thread_command(NextChar).ResetFile = True
                        SecurityText = "'Reset port " + Str(NextChar) + "' (" + Machine_list(NextChar) + _
                            ") command from user: " + UserName + " on " + HostName
                    End If

                Case "crash"
                    If LCase(Message) = "all" Then
                        ' Configuration is reread before HaltResetThread is set, so the port
                        ' restarts with the current files. The order (serial settings, command
                        ' list, directory list) matches Start_me, because later readers overwrite
                        ' fields that earlier ones reset.
                        Read_Serial_Configurations(True, 0)  'Read all the files
                        Read_Commands_list(True, 0)  'Read all the files
                        Read_Directories_list(True, 0)  'Read all the files
                        For NextChar = 0 To Number_of_Machines - 1
                            DNC_windows.Thread_command(NextChar).TerminalMode = False
                            Machine_in_terminal_mode = ""
                            DNC_windows.Thread_command(NextChar).HaltResetThread = True
                            Thread.Sleep(100)
                        Next
                        SecurityText = "'Halt/Reset all ports' command from user: " + UserName + " on " + HostName
                    Else
                        DNC_windows.Thread_command(NextChar).TerminalMode = False
                        If Message = Machine_in_terminal_mode Then
                            Machine_in_terminal_mode = ""
                        End If
                        Read_Serial_Configurations(False, NextChar)  'Read one file
                        Read_Commands_list(False, NextChar)  'Read one file
                        Read_Directories_list(False, NextChar)  'Read one file
                        DNC_windows.Thread_command(NextChar).HaltResetThread = True
                        SecurityText = "'Halt/Reset port " + Str(NextChar) + "' (" + Machine_list(NextChar) + _
                            ") command from user: " + UserName + " on " + HostName
                    End If

                Case "reboot"
                    SecurityText = "'Reboot Server' command from user: " + UserName + " on " + HostName
                    ' Reboot_server returns once the restart command has been launched. The
                    ' security line is written only after it returns, at the end of this handler.
                    Reboot_server()

                Case "terminal"
                    ' Only one machine name is remembered. Entering terminal mode on a second
                    ' machine replaces the first name, while both keep TerminalMode set.
                    DNC_windows.Thread_command(NextChar).TerminalMode = True
                    Machine_in_terminal_mode = Message
                    SecurityText = "'Enter Terminal mode " + Str(NextChar) + "' (" + Machine_list(NextChar) + _
                        ") command from user: " + UserName + " on " + HostName

                Case "exitterminal"
                    DNC_windows.Thread_command(NextChar).TerminalMode = False
                    If Message = Machine_in_terminal_mode Then
                        Machine_in_terminal_mode = ""
                    End If
                    ' Cleared whichever machine exited.
                    Machine_in_terminal_mode = ""
                    SecurityText = "'Exit Terminal mode " + Str(NextChar) + "' (" + Machine_list(NextChar) + _
                        ") command from user: " + UserName + " on " + HostName

                Case "loadfromqueue"
                    DNC_windows.Thread_command(NextChar).LoadFromQueue = True
                    SecurityText = "'Load next file in queue " + Str(NextChar) + "' (" + Machine_list(NextChar) + _
                        ") command from user: " + UserName + " on " + HostName

                Case "sendnow"
                    DNC_windows.Thread_command(NextChar).SendNow = True
                    SecurityText = "'Send file now " + Str(NextChar) + "' (" + Machine_list(NextChar) + _
                        ") command from user: " + UserName + " on " + HostName

                Case "receiveuntiltimeout"
                    ' ApplyRulesWhileReceiving is set only when the argument ended in "/R" and is
                    ' not cleared here. CommandString, with "/R" removed, is the name of the file
                    ' to receive.
                    If FileReceived Then DNC_windows.Thread_command(NextChar).ApplyRulesWhileReceiving = True
                    DNC_windows.Thread_command(NextChar).ReceiveUntilTimout = True
                    DNC_windows.Thread_command(NextChar).FileToManuallyReceive = CommandString
                    SecurityText = "'Receive file until timeout " + Str(NextChar) + "' (" + Machine_list(NextChar) + _
                        ") command from user: " + UserName + " on " + HostName
                    SecurityText += vbCrLf + "File name: " + CommandString

                Case "receiveuntilpercent"
                    ' Same argument handling as receiveuntiltimeout; only the stop-condition flag
                    ' differs.
                    If FileReceived Then DNC_windows.Thread_command(NextChar).ApplyRulesWhileReceiving = True
                    DNC_windows.Thread_command(NextChar).ReceiveUntilPercent = True
                    DNC_windows.Thread_command(NextChar).FileToManuallyReceive = CommandString
                    SecurityText = "'Receive file until percent " + Str(NextChar) + "' (" + Machine_list(NextChar) + _
                        ") command from user: " + UserName + " on " + HostName
                    SecurityText += vbCrLf + "File name: " + CommandString

                Case "receiveuntilreset"
                    If FileReceived Then DNC_windows.Thread_command(NextChar).ApplyRulesWhileReceiving = True
                    DNC_windows.Thread_command(NextChar).ReceiveUntilReset = True
                    DNC_windows.Thread_command(NextChar).FileToManuallyReceive = CommandString
                    SecurityText = "'Receive file until reset " + Str(NextChar) + "' (" + Machine_list(NextChar) + _
                        ") command from user: " + UserName + " on " + HostName
                    SecurityText += vbCrLf + "File name: " + CommandString

                ' These four commands match but change no state, so only a log line is written,
                ' with empty text.
                Case "receivecmt"

                Case "receivebinary"

                Case "sendcmt"

                Case "sendbinary"

            End Select
            ' Commands that match no Case also reach here with SecurityText empty, which gives a
            ' log line holding only the time.
            Write_Security_log(SecurityText)

        Catch ex As Exception
            Add_Exception("FileSystemWatcher2_Changed", ex.Message)
        End Try

    End Sub

    Private Sub Write_Security_log(ByVal SecurityText As String)
        Dim S As String = "", S2 As String = ""

        ' S2 gets Now converted with the current culture's date and time format.
        S2 = Now
        Try
            'Pad to 60 characters
            S = SecurityText + "  at: "
            ' Pads to 60 characters so the times line up. An 8-character text plus "  at: " is 14
            ' characters, so 46 spaces follow before the time. When text plus marker reaches 60
            ' characters, two spaces are used instead.
            If Len(S) < 60 Then
                S = S + Space(60 - Len(S)) + S2
            Else
                S = S + "  " + S2
            End If
            Dim Fname As String = Scratchpad_directory + "\Security log"
            SyncLock Me 'one handler at a time opens the log
                ' TempWriter is already separate per thread, so the lock serializes access to the
                ' file itself, not to the variable.
                TempWriter = New IO.StreamWriter(Fname, True) 'Open the file
                TempWriter.WriteLine(S)
                TempWriter.Close()
            End SyncLock
        Catch ex As Exception
            Add_Exception("Write_Security_log", ex.Message)
        End Try

    End Sub

    Private Sub FileSystemWatcher3_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FileSystemWatcher3.Changed
        ' Loads a queue list that a client wrote into DNC_windows.Queue for the named machine and
        ' raises QueueHasChanged. Write_queue_file disables this watcher during the service's own
        ' writes of these files.
        Dim S As String = ""
        Dim Temp3 As String = ""
        Dim StringField(256) As String
        Dim J, Machine_number As Integer
        J = 0 : Machine_number = 0
        Try

            ' "Queue list for " is 15 characters, so Mid from 16 yields the machine name; for
            ' example, "Queue list for Mill1" gives "Mill1".
            S = Scratchpad_directory + "\" + e.Name
            'Get the machine name
            Temp3 = Mid(e.Name, 16, Len(e.Name))

            'Figure out the machine number
            For J = 0 To Number_of_Machines - 1
                If UCase(Temp3) = UCase(Machine_list(J)) Then
                    Machine_number = J : Exit For
                End If
            Next
            ' If the loop ran past the last machine, no name matched and the file is ignored.
            If J = Number_of_Machines Then Exit Sub

            If System.IO.File.Exists(S) = False Then Exit Sub

            ' Waits 300 ms before opening, giving the writer time to finish.
            Thread.Sleep(300)
            J = 0
            TempReader = New IO.StreamReader(S)
            While TempReader.EndOfStream = False
                StringField(J) = TempReader.ReadLine()
                J += 1
            End While
            TempReader.Close()

            'Transfer string fields to the client command queue
            For J = 0 To 128
                ' Copies slots 0–128 by position. A blank line yields an empty slot, and slots
                ' past the end of the file get Nothing, which replaces any older entries.
                DNC_windows.Queue(Machine_number, J) = StringField(J)
            Next
            DNC_windows.Thread_command(Machine_number).QueueHasChanged = True

        Catch ex As Exception
            Add_Exception("FileSystemWatcher3_Changed", ex.Message)
        End Try
    End Sub

    Private Sub FileSystemWatcher4_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FileSystemWatcher4.Changed
        ' Passes text a client wrote for terminal mode to the matching machine's TerminalTX.
        ' "Terminal TX data for " is 21 characters, so Mid from 22 gives the machine name. The
        ' file is deleted after reading.
        Dim S2 As String = "", J As Integer, Terminal_TX As String = ""

        Try
            'Get the machine name
            S2 = Mid(e.Name, 22, Len(e.Name))

            'Figure out the machine number
            For J = 0 To Number_of_Machines - 1
                If UCase(S2) = UCase(Machine_list(J)) Then
                    Exit For
                End If
            Next
            S2 = Scratchpad_directory + "\" + e.Name
            'Read the file
            TempReader = New IO.StreamReader(S2)
            ' ReadToEnd keeps the line breaks, so multi-line text reaches TerminalTX in one piece.
            Terminal_TX = TempReader.ReadToEnd()
            TempReader.Close()
            System.IO.File.Delete(S2) 'deletes this file


            'Transfer string fields from file to the DNC terminal mode buffer
            DNC_windows.Thread_command(J).TerminalTX = Terminal_TX


        Catch ex As Exception
            Add_Exception("FileSystemWatcher4_Changed", ex.Message)
        End Try
    End Sub

    Private Sub FileSystemWatcher5_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FileSystemWatcher5.Created
        ' Logon handshake: a client creates "Client token <n>". The client gets a ClientTokens
        ' slot and a "Client <n> confirmation" file containing Confirmed. If no slot is free, its
        ' token file is deleted and the rejection is logged.
        Dim S, S2, S3, HostName As String
        Dim Number, J As Integer
        S = "" : S2 = "" : S3 = "" : HostName = ""
        J = 0 : Number = 0

        Try
            'Read the file
            S = e.Name

            ' Timer1A_tick looks for renewal files on each tick, so their creation is ignored
            ' here.
            If InStr(S, "renewal") <> 0 Then
                'Handle a renwal file
                Exit Sub
            Else
                'Handle a new logon file
                S2 = e.FullPath
                ' Waits 100 ms before reading so the client can finish writing the token.
                Thread.Sleep(100)
                TempReader = New IO.StreamReader(S2)
                S3 = TempReader.ReadLine
                TempReader.Close()
                HostName = Mid(S3, 12, Len(S3))
                Number = CInt(Val(Mid(S, 14, Len(S))))
                'Check for existing client number
                For J = 0 To MaxNumberofClients
                    ' A client number already in a slot is a repeated logon. The slot's host name
                    ' is refreshed and the confirmation restored, with no new security log entry.
                    If ClientTokens(J) <> "" Then
                        If Val(ClientTokens(J)) = Number Then
                            ClientTokens(J) = Trim(Str(Number)) + "|" + HostName
                            'Write the confirm file
                            S2 = Scratchpad_directory + "\Client " + Trim(Str(Number)) + " confirmation"
                            If System.IO.File.Exists(S2) = False Then
                                TempWriter = New IO.StreamWriter(S2)
                                TempWriter.WriteLine("Confirmed")
                                TempWriter.Close()
                            End If
                            Exit Sub
                        End If
                    End If
                Next

                'Look for an available client number
                For J = 0 To MaxNumberofClients
                    ' Slots 0 through MaxNumberofClients are searched, so the default of 3 admits
                    ' four clients.
                    If ClientTokens(J) = "" Then
                        'Assign a new client number
                        ClientTokens(J) = Trim(Str(Number)) + "|" + HostName
                        'Write the confirm file
                        S2 = Scratchpad_directory + "\Client " + Trim(Str(Number)) + " confirmation"
                        If System.IO.File.Exists(S2) = False Then
                            TempWriter = New IO.StreamWriter(S2)
                            TempWriter.WriteLine("Confirmed")
                            TempWriter.Close()
                        End If
                        Write_Security_log("Client from " + HostName + " has logged on to server as client #" + Trim(Str(Number)))
                        Exit Sub
                    End If
                Next

                'Too many clients accessing server...
                System.IO.File.Delete(Scratchpad_directory + "\" + e.Name)
                ' Deleting the token above raises FileSystemWatcher5_Deleted for that number.
                Write_Security_log("Logon attempt from " + HostName + " rejected - Too many clients connected")

            End If
        Catch ex As Exception
            Add_Exception("FileSystemWatcher5_created", ex.Message)
        End Try

    End Sub

    Private Sub FileSystemWatcher5_Deleted(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FileSystemWatcher5.Deleted
        ' A client logs off by deleting its token file. Every slot holding that client number is
        ' cleared, and a security line is written when the slot also held a host name.
        ' Timer1A_tick deletes renewal files itself, and those deletions are ignored here.
        Dim S, HostName As String
        Dim Number, J, Commaposition As Integer
        S = "" : HostName = ""
        J = 0 : Number = 0 : Commaposition = 0

        Try
            'Read the file
            S = e.Name

            'Check logoff message
            If InStr(S, "renewal") = 0 Then
                ' Same parse as at logon: Mid from 14 of "Client token 2" gives 2.
                Number = CInt(Val(Mid(S, 14, Len(S))))

                'Find client in buffer and erase logon data
                For J = 0 To MaxNumberofClients
                    If ClientTokens(J) <> "" Then
                        If Val(ClientTokens(J)) = Number Then
                            Commaposition = InStr(ClientTokens(J), "|")
                            If Commaposition <> 0 Then
                                HostName = Mid(ClientTokens(J), Commaposition + 1, Len(ClientTokens(J)))
                                Write_Security_log("Client #" + Trim(Str(Val(ClientTokens(J)))) + " on " + HostName + " logged off")
                            End If
                            ClientTokens(J) = ""
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            Add_Exception("FileSystemWatcher5_Deleted", ex.Message)
        End Try

    End Sub

    Private Sub Erase_client_files()
        ' Clears every client slot and deletes the token, renewal and confirmation files for
        ' client numbers 0 through MaxNumberofClients. Files for higher numbers are left in place.
        Dim Fname As String = "", J As Integer
        Try
            For J = 0 To MaxNumberofClients
                ClientTokens(J) = ""
                'Erase the logon file
                Fname = Scratchpad_directory + "\Client token " + Trim(Str(J))
                If System.IO.File.Exists(Fname) Then
                    System.IO.File.Delete(Fname)
                End If
                'Erase the renewal file
                Fname = Scratchpad_directory + "\Client token " + Trim(Str(J)) + " renewal"
                If System.IO.File.Exists(Fname) Then
                    System.IO.File.Delete(Fname)
                End If
                'Erase the confirm file
                Fname = Scratchpad_directory + "\Client " + Trim(Str(J)) + " confirmation"
                If System.IO.File.Exists(Fname) Then
                    System.IO.File.Delete(Fname)
                End If

            Next
        Catch ex As Exception
            Add_Exception("Erase_Client_files", ex.Message)
        End Try
    End Sub

    Private Sub Erase_server_status_file()
        Try
            ' Start_me writes this status file and OnStop deletes it here.
            If System.IO.File.Exists(Scratchpad_directory + "\Server status") Then
                System.IO.File.Delete(Scratchpad_directory + "\Server status")
            End If
        Catch ex As Exception
            Add_Exception("Erase_server_status_file", ex.Message)
        End Try
    End Sub

    Private Sub Load_Queue_files()
        ' Restores each machine's queue from "Queue list for <name>" at start. Blank lines are
        ' skipped, so entries are packed from slot 0, and QueueHasChanged is raised only for
        ' machines that got at least one entry.
        Dim S, Fname As String
        Dim J, K As Integer
        J = 0 : K = 0
        Fname = ""

        Try
            For J = 0 To Number_of_Machines - 1
                Fname = Scratchpad_directory + "\Queue list for " + Machine_list(J)
                If System.IO.File.Exists(Fname) Then
                    TempReader = New IO.StreamReader(Fname)
                    K = 0
                    While TempReader.EndOfStream = False
                        S = TempReader.ReadLine()
                        If S <> "" Then
                            DNC_windows.Queue(J, K) = S
                            K += 1
                        End If
                    End While
                    TempReader.Close()
                    If K <> 0 Then DNC_windows.Thread_command(J).QueueHasChanged = True
                End If
            Next
        Catch ex As Exception
            Add_Exception("Load_Queue_files", ex.Message)
        End Try
    End Sub

    Sub Read_encrypted_file(ByVal Fname As String)
        ' Decodes a file written by Write_encrypted_file into File_data. The file is a series of
        ' line pairs, each line ended by CR, and LF bytes are skipped wherever they appear. The
        ' first line fills BCrypt1, the second fills BCrypt2, and Decrypt turns each pair into one
        ' File_data entry, starting at index 0.
        Dim n As Integer
        Dim All_data() As Byte
        Dim Byte_value As Int16
        Dim S, temp As String
        Dim J As Integer
        Dim TempLong As Integer
        S = "" : temp = ""
        J = 0

        'Init the string array
        For J = 0 To 128
            ' Entries are cleared first, so a missing file leaves File_data all blank.
            File_data(J) = ""
        Next

        If System.IO.File.Exists(Fname) = False Then
            Exit Sub
        End If
        All_data = My.Computer.FileSystem.ReadAllBytes(Fname)
        n = All_data.Length
        J = 0

        BCrypt1_index = 0
        BCrypt2_index = 0
        TempLong = 0
        Do
            'Get the first line of bytes
            Do
                ' Running out of bytes is the only way out of the outer loop, so a pair not ended
                ' by CR is dropped. This discards the zero padding Write_encrypted_file leaves
                ' after the last pair.
                If TempLong >= n Then Exit Sub
                Byte_value = All_data(TempLong)
                Select Case Byte_value
                    Case 10
                        TempLong += 1

                    Case 13 'CR marks the end of the line
                        TempLong += 1
                        ' The index had moved one past the last stored byte; stepping back leaves
                        ' it on that byte, as Decrypt expects.
                        BCrypt1_index -= 1
                        Exit Do

                    Case Else
                        BCrypt1(CInt(BCrypt1_index)) = CByte(Byte_value)
                        BCrypt1_index += 1
                        TempLong += 1
                End Select
            Loop

            'Get the second line of bytes
            Do
                If TempLong >= n Then Exit Sub
                Byte_value = All_data(TempLong)
                If Byte_value = 10 Then
                    TempLong += 1
                ElseIf Byte_value = 13 Then
                    TempLong += 1
                    BCrypt2_index -= 1
                    Exit Do
                Else
                    BCrypt2(CInt(BCrypt2_index)) = CByte(Byte_value)
                    BCrypt2_index += 1
                    TempLong += 1
                End If
            Loop

            'Decyrypt the data
            File_data(J) = Decrypt()
            J += 1
            ' Both indexes restart at 0 for the next pair.
            BCrypt1_index = 0
            BCrypt2_index = 0
        Loop

    End Sub

    Function Decrypt()
        ' Reverses Encrypt. The key is BCrypt1(0) - 116. Each character is then recovered twice:
        ' from BCrypt1 by subtracting the previous character, and from BCrypt2 by subtracting 128
        ' minus the previous character, with the key used before the first. If the two results
        ' differ, the entry becomes "?".
        Dim J As Integer
        Dim Text1 As String = "", Text2 As String = ""
        Text1 = Space(BCrypt1_index)
        Text2 = Space(BCrypt1_index)
        Dim Byte1, Byte2 As Byte
        'Init decyrpt
        Dim Old_Byte As Int16 = BCrypt1(0) - 116

        'Decrypt the data
        For J = 1 To BCrypt1_index
            ' Example: "AB" (65, 66) with key 65 is stored as BCrypt1 = 181, 130, 131 and BCrypt2
            ' = 128, 129. J=1 gives 130-65 = 65 and 128-128+65 = 65, "A". J=2 gives 131-65 = 66
            ' and 129-128+65 = 66, "B".
            Byte1 = CByte(BCrypt1(J) - Old_Byte)
            Byte2 = CByte(BCrypt2(J - 1) - 128 + Old_Byte)
            Mid(Text1, J, 1) = Chr(Byte1)
            Mid(Text2, J, 1) = Chr(Byte2)
            Old_Byte = Byte1
        Next

        If Text1 = Text2 Then
            Decrypt = Text1
        Else
            Decrypt = "?"
        End If

    End Function

    Public Sub Encrypt(ByVal Data2Encrypt As String)
        ' Fills BCrypt1 and BCrypt2 for one string of N characters. Each character c is stored as
        ' c plus the previous character in BCrypt1, and as c plus 128 minus the previous character
        ' in BCrypt2; the key stands in for the character before the first.
        Dim J As Integer
        Dim Data2 As Byte
        Dim Old_Byte As Byte
        J = Len(Data2Encrypt)
        ' An empty string leaves both indexes at 0 and writes nothing.
        If J = 0 Then
            BCrypt1_index = 0 : BCrypt2_index = 0 : Exit Sub
        End If

        ' The indexes point at the last element: BCrypt1 uses 0..N, since element 0 holds the key,
        ' and BCrypt2 uses 0..N-1.
        BCrypt1_index = J
        BCrypt2_index = J - 1

        'Store the key character
        Old_Byte = CByte(Asc(Mid(Data2Encrypt, Len(Data2Encrypt) - 1, 1)))
        ' The key is the second-to-last character, so for "AB" it is "A" (65), stored as 181.
        BCrypt1(0) = CByte(Old_Byte + 116) 'Store the key character

        'Encrypt data stream
        For J = 0 To Len(Data2Encrypt) - 1
            Data2 = CByte(Asc(Mid(Data2Encrypt, J + 1, 1)))
            BCrypt1(J + 1) = CByte(Data2 + Old_Byte)
            BCrypt2(J) = CByte(Data2 + (128 - Old_Byte))
            Old_Byte = CByte(Data2)
        Next

    End Sub

    Sub Write_encrypted_file(ByVal Fname As String)
        ' Encodes every non-blank File_data entry, in index order, into one byte stream: the
        ' BCrypt1 bytes, CR LF, the BCrypt2 bytes, CR LF, then the next entry. TX_Data is a fixed
        ' 1025-byte array written in full, so the bytes after the last pair are zero padding.
        Dim J, K As Integer
        Dim TX_Data() As Byte
        Dim TempLong As Integer
        J = 0 : K = 0
        Dim S As String = ""
        TempLong = 0
        ReDim TX_Data(1024)

        Try
            K = 0
            For J = 0 To 128
                If File_data(J) <> "" Then
                    ' Each entry takes 2N + 5 bytes: N + 1 plus CR LF for the first line, and N
                    ' plus CR LF for the second. For example, "AB" takes 9 bytes.
                    K += (Len(File_data(J)) * 2) + 5
                End If
            Next
            TempLong = 0

            'Convert file to encrypted data stream
            For J = 0 To 128
                If File_data(J) <> "" Then
                    'Encrypt the data
                    Encrypt(File_data(J))
                    For K = 0 To BCrypt1_index
                        TX_Data(TempLong) = BCrypt1(K)
                        TempLong += 1
                    Next
                    TX_Data(TempLong) = CByte(13) : TempLong += 1
                    TX_Data(TempLong) = CByte(10) : TempLong += 1
                    For K = 0 To BCrypt2_index
                        TX_Data(TempLong) = BCrypt2(K)
                        TempLong += 1
                    Next
                    TX_Data(TempLong) = CByte(13) : TempLong += 1
                    TX_Data(TempLong) = CByte(10) : TempLong += 1
                End If
            Next

            'Write the file
            My.Computer.FileSystem.WriteAllBytes(Fname, TX_Data, False)
            Thread.Sleep(1000)

        Catch ex As Exception
            Add_Exception("Write_encrypted_file", ex.Message)
        End Try
    End Sub

    Private Sub Write_Server_status_file()
        Dim J As Integer
        ' Writes server details into the encoded "Server status" file at fixed positions. Fields
        ' 0–12 hold the version, share name, language, the three limits, computer name, customer
        ' name and place, key security number, license text, client message and install date.
        Dim Fname As String = Scratchpad_directory + "\Server status"

        Try
            File_data(0) = Version
            File_data(1) = ShareDirectoryName
            File_data(2) = Language
            ' Str adds a leading space for non-negative numbers, so 128 is stored as " 128".
            File_data(3) = Str(MaxNumberOfMachines)
            File_data(4) = Str(MaxNumberofClients)
            File_data(5) = Str(MaxNumberofMonitorPorts)
            File_data(6) = My.Computer.Name
            File_data(7) = CustomerName
            File_data(8) = CustomerCityState
            File_data(9) = SecurityNumberInKey
            File_data(10) = License
            File_data(11) = MessageForClients
            File_data(12) = InstallDate.ToString()
            ' Clearing 13–128 keeps key-file fields left in File_data out of the status file.
            For J = 13 To 128
                File_data(J) = ""
            Next
            Write_encrypted_file(Fname)

        Catch ex As Exception
            Add_Exception("Write_Server_status_file", ex.Message)
        End Try
    End Sub

    Private Sub Write_queue_file(ByVal Mach_index As UInt16)
        Dim J As Integer = 0, S As String = ""

        Try
            ' FileSystemWatcher3 is turned off while the service writes the queue list and for 200
            ' ms after, so its own write is not read back as a client change. The Catch turns it
            ' back on if the write fails.
            FileSystemWatcher3.EnableRaisingEvents = False
            'Write string fields to file
            S = Scratchpad_directory + "\Queue list for " + Machine_list(Mach_index)
            TempWriter = New IO.StreamWriter(S, False) 'Open the file

            For J = 0 To 128
                ' Only non-blank queue slots are written, so the file has no empty lines.
                If DNC_windows.Queue(Mach_index, J) <> "" Then
                    TempWriter.WriteLine(DNC_windows.Queue(Mach_index, J))
                End If
            Next
            TempWriter.Close()
            Thread.Sleep(200)
            FileSystemWatcher3.EnableRaisingEvents = True

        Catch ex As Exception
            Add_Exception("Write_queue_file", ex.Message)
            FileSystemWatcher3.EnableRaisingEvents = True
        End Try

    End Sub

    Private Sub GetShare()
        'Windows user creation - moved from client Login code

        Dim ThreadDom As AppDomain
        Dim LocWindPrinc As WindowsPrincipal
        Dim LocWindIden As IIdentity

        ' Makes the app domain attach Windows principals to threads and reads the current one.
        ' ClientUserEstablish then recreates the local account, and ClientShareEstablish recreates
        ' the network share.
        ThreadDom = Thread.GetDomain()
        ThreadDom.SetPrincipalPolicy(PrincipalPolicy.WindowsPrincipal)
        LocWindPrinc = CType(Thread.CurrentPrincipal, WindowsPrincipal)
        LocWindIden = LocWindPrinc.Identity

        'Execute functions to create user and share directory
        Dim WinUser As String = ClientUserEstablish()
        ClientShareEstablish()
    End Sub

    Private Sub ClientShareEstablish()
        ' An existing share is removed first. ClientShareDelete waits for its command to finish,
        ' so the share below is created only afterwards.
        If ClientShareCheck() Then
            ClientShareDelete()
        End If

        Try
            Dim LocBase As String = System.Environment.GetEnvironmentVariable("ALLUSERSPROFILE")
            'Determine if last character in string is a \

            If LocBase.Substring(LocBase.Length - 1, 1) = "\" Then
                ' Drops a trailing backslash so that "X:\Data\" and "X:\Data" build the same
                ' paths.
                LocBase = LocBase.Substring(0, LocBase.Length - 1)
            End If
            'Check to see if directory exists
            If My.Computer.FileSystem.DirectoryExists(LocBase + "\PC-DNC_Pro") = False Then
                My.Computer.FileSystem.CreateDirectory(LocBase + "\PC-DNC_Pro")
            End If

            If My.Computer.FileSystem.DirectoryExists(LocBase + "\PC-DNC Pro Client") = False Then
                My.Computer.FileSystem.CreateDirectory(LocBase + "\PC-DNC Pro Client")
            End If

            ' The servers list is written only if absent, with one line naming this computer as a
            ' server, so later edits to it are kept.
            If My.Computer.FileSystem.FileExists(LocBase + "\PC-DNC Pro Client\List of servers") = False Then
                TempWriter = New IO.StreamWriter(LocBase + "\PC-DNC Pro Client\List of servers", False) 'Open the file
                TempWriter.WriteLine("PC-DNC Pro Server|\\" + My.Computer.Name)
                TempWriter.Close()
            End If


            ' Shares the folder to the local Users group with change rights. Wait is False, so the
            ' method returns before the command finishes.
            Shell("Net share PC-DNC_Pro=" + LocBase + "\PC-DNC_Pro /GRANT:Users,CHANGE", AppWinStyle.MinimizedFocus, False)
            ShareDirectoryName = "PC-DNC_Pro"
        Catch ex As Exception
            Add_Exception("ClientShareEstablish", ex.Message)
        End Try
    End Sub

    Private Function ClientUserEstablish() As String
        ' Builds the value from four cryptographic random bytes. And Integer.MaxValue clears the
        ' sign bit, giving 0 to 2147483647, so "Dnc" plus at most 10 digits is at most 13
        ' characters.
        Dim RandomBytes(3) As Byte
        Using RandomNum As New System.Security.Cryptography.RNGCryptoServiceProvider()
            RandomNum.GetBytes(RandomBytes)
        End Using
        Dim RandomString As Integer = BitConverter.ToInt32(RandomBytes, 0) And Integer.MaxValue
        Dim WinUser As String
        WinUser = "Dnc" + RandomString.ToString().Trim()

        If WinUser.Length > 14 Then
            'Fix username if it's not 12, less than 15
            WinUser = WinUser.Substring(0, 14)
        End If

        'No need to check for existing user, just delete and create.
        'This code is added to support legacy PC-DNC code.
        Shell("net user DNCUSER /delete", AppWinStyle.MinimizedFocus, True)
        ' In net user syntax, the text after the account name is the password. DNCUSER is deleted
        ' (the call waits for completion), then added again with this random value as its
        ' password, without waiting. GetShare does not use the returned value further.
        Shell("net user DNCUSER " + WinUser + " /ADD", AppWinStyle.MinimizedFocus, False)

        Return WinUser

    End Function

    Private Function ClientShareCheck() As Boolean
        ' The share counts as existing when its network path on the local machine resolves as a
        ' directory.
        Return My.Computer.FileSystem.DirectoryExists("\\localhost\PC-DNC_Pro")
    End Function

    Private Sub ClientUserDelete()
        Shell("net user DNCUSER " + ClientUserEstablish() + " /DELETE", AppWinStyle.MinimizedFocus, False)
    End Sub

    Private Sub ClientShareDelete()
        ' /Y answers the confirmation prompt, and Wait True blocks until the command ends.
        Shell("net share PC-DNC_Pro /delete /Y", AppWinStyle.MinimizedFocus, True)
    End Sub

    Private Sub Add_Exception(ByVal CurrentFunction As String, ByVal ExceptionText As String)

        ' Queues a service-level message in the first empty ExceptionQueue slot and silently drops
        ' it when that slot is 256. Timer2A_tick drains the queue into the exception log, one
        ' entry per second.
        Dim Slot As UInt32, CommandText As String = ""
        Slot = 0
        CommandText = ""

        For Slot = 0 To 256
            If Len(ExceptionQueue(Slot)) = 0 Then Exit For
        Next
        If Slot = 256 Then Exit Sub

        CommandText = "Service exception - Function: " + CurrentFunction
        ExceptionQueue(Slot) = CommandText + vbCrLf + ExceptionText

    End Sub

    Private Sub Read_key_file()
        ' Sets the license limits and texts from the encoded key file "Customer.key". No file
        ' gives demo limits and a missing-key message. A file with the Hidden attribute is taken
        ' as a new install and replaced by a freshly written 30-day demo key. Otherwise the key is
        ' decoded, and its expiry chooses between licensed, running demo and expired demo.
        Dim n, j As Integer
        Dim s, s1 As String
        Dim Expdate As Date
        Dim ExpirationDate As Date
        Dim nowdate As Date = Now()
        n = 0 : j = 0
        s = "" : s1 = ""
        Dim rndBytes As New Random()
        s1 = Scratchpad_directory + "\Customer.key"

        Try

            If System.IO.File.Exists(s1) = False Then
                MaxNumberOfMachines = 128
                MaxNumberofClients = 3
                MaxNumberofMonitorPorts = 128
                CustomerName = ""
                CustomerCityState = ""
                MessageForClients = "Server license key missing.  Server is in demo mode"
            End If

            'If Key file is hidden, creat one
            If (System.IO.File.GetAttributes(s1) And IO.FileAttributes.Hidden) = IO.FileAttributes.Hidden Then

                'Create the file if key file is hidden
                System.IO.File.SetAttributes(s1, IO.FileAttributes.Archive)

                ' Random.Next excludes its upper bound, so the security number lies in
                ' 100000000–999999998; Str adds a leading space.
                s = Str(rndBytes.Next(100000000, 999999999))
                CustomerName = "PC-DNC Pro 30-day demo"
                CustomerCityState = "N/A"
                MaxNumberOfMachines = 128
                MaxNumberofClients = 3
                MaxNumberofMonitorPorts = 128
                SecurityNumberInKey = s
                InstallDate = Now()

                ' The expiry is 30 days from now. CStr formats it with the current culture, and
                ' the decoding branch reads it back with Convert.ToDateTime, so the same culture
                ' settings are needed when it is read.
                Expdate = DateAdd("d", 30, Now)

                ' Key layout: field 0 is "name|security number", 1 the place, 2
                ' "machines|clients|monitor ports", 3 the expiry date or Never, and 4 the install
                ' date.
                File_data(0) = CustomerName + "|" + s

                File_data(1) = CustomerCityState
                File_data(2) = Str(MaxNumberOfMachines) + "|" + Str(MaxNumberofClients) + "|" + Str(MaxNumberofMonitorPorts)
                File_data(3) = CStr(Expdate)
                File_data(4) = InstallDate.ToString()
                For j = 5 To 128
                    File_data(j) = ""
                Next

                License = "Demo mode - Expires on: " + CStr(Expdate)
                MessageForClients = "Server 30-day demo license initialized."
                ' Hidden was cleared above, so the next start takes the decoding branch and reads
                ' this key.
                Write_encrypted_file(s1)

            Else
                If System.IO.File.Exists(Scratchpad_directory + "\Customer.key") Then

                    'This reads the secure file and reassembles the data
                    Read_encrypted_file(Scratchpad_directory + "\Customer.key")

                    'Retrieves decrypted information from the file
                    j = InStr(File_data(0), "|")
                    If j <> 0 Then
                        CustomerName = Mid(File_data(0), 1, j - 1)
                        SecurityNumberInKey = Mid(File_data(0), j + 1, Len(File_data(0)))
                    End If
                    CustomerCityState = File_data(1)
                    j = InStr(File_data(2), "|")
                    If j <> 0 Then
                        ' For example, field 2 " 128| 3| 128" gives 128 machines and 3 clients,
                        ' and at most 4 characters after the second "|" give 128 monitor ports.
                        MaxNumberOfMachines = Val(Mid(File_data(2), 1, j - 1))
                        s = Mid(File_data(2), j + 1, Len(File_data(2)))
                        j = InStr(s, "|")
                        If j <> 0 Then
                            MaxNumberofClients = Val(Mid(s, 1, j - 1))
                            MaxNumberofMonitorPorts = Val(Mid(s, j + 1, 4))
                        End If
                    Else
                        ' A field 2 without "|" sets all three limits to 0.
                        MaxNumberOfMachines = 0
                        MaxNumberofClients = 0
                        MaxNumberofMonitorPorts = 0
                    End If

                    InstallDate = Convert.ToDateTime(File_data(4))

                    MessageForClients = "Dummy message"
                    s = File_data(3)
                    ' The exact text Never marks a permanent license.
                    If s = "Never" Then
                        License = "Licensed for" + Str(MaxNumberOfMachines) + " machines and" + Str(MaxNumberofClients) + " clients"
                    Else
                        ExpirationDate = Convert.ToDateTime(File_data(3))
                        ' Whole days from now to the expiry. A result of 0 or more keeps the demo
                        ' running, so an expiry 3 days ahead gives 3; one exactly 2 days past
                        ' gives -2 and expires the demo.
                        n = DateDiff(DateInterval.Day, nowdate, ExpirationDate)
                        If n >= 0 Then
                            License = "Demo mode - Expires on: " + File_data(3)
                            MessageForClients = "Your PC-DNC Pro DEMO expires on: " + File_data(3)
                        Else
                            License = "Demo mode has expired"
                            MessageForClients = "Your PC-DNC Pro DEMO period has expired"

                            'Disable serial ports
                            For j = 0 To 128
                                ' Ports 0–128 are all blocked, whatever Number_of_Machines is,
                                ' before Start_me starts any machine thread.
                                DNC_windows.InhibitOpeningSerialPort(CInt(j)) = True
                            Next

                            MaxNumberofClients = 0
                            MaxNumberofMonitorPorts = 0
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Add_Exception("Read_key_file", ex.Message)
        End Try
    End Sub

    Private Sub FileSystemWatcher1_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FileSystemWatcher1.Created
        Dim S As String = "", FName As String = ""
        Dim securityText As String = ""

        Try
            System.Threading.Thread.Sleep(100)
            FName = e.FullPath
            TempReader = New IO.StreamReader(FName)
            securityText = TempReader.ReadLine
            S = TempReader.ReadLine
            TempReader.Close()
            System.IO.File.Delete(FName)
            Write_Security_log(securityText + " from client on: " + S)
        Catch ex As Exception
            Add_Exception("FileSystemWatcher1_Created", ex.Message)
        End Try

    End Sub

    Private Sub SendMessageToClients(ByVal Message As String)
        ' For each client number 0 to MaxNumberofClients whose token file exists, writes the
        ' message to "Message for client <n>", replacing any earlier one. ClientTokens is not
        ' consulted.
        Dim Fname As String = "", Fname2 As String = ""
        Dim J As Integer

        Try
            For J = 0 To MaxNumberofClients
                'If a client is running, send message to client
                Fname = Scratchpad_directory + "\Client token " + Trim(Str(J))
                If System.IO.File.Exists(Fname) Then
                    Fname2 = Scratchpad_directory + "\Message for client " + Trim(Str(J))
                    TempWriter = New IO.StreamWriter(Fname2, False)
                    TempWriter.WriteLine(Message)
                    TempWriter.Close()
                End If
            Next
        Catch ex As Exception
            Add_Exception("SendMessageToClients", ex.Message)
        End Try

    End Sub

    Private Sub Timer1A_tick(ByVal pSender As Object, ByVal pArgs As System.Timers.ElapsedEventArgs)
        ' Logon keep-alive, run every 30 s. A "Client token <n> renewal" file means the client is
        ' still there: each tick deletes it and makes sure the confirmation file exists. Map(J)
        ' records one missed tick for slot J. A second miss in a row deletes the client's
        ' confirmation and token files and frees the slot.
        Dim Fname2 As String = "", S As String = ""
        Dim J, K As Integer
        J = 0 : K = 0
        ' Static, so values persist between ticks. It is indexed by slot, not by client number.
        Static Map(128) As Boolean

        Try
            'Check if user renews the logon
            For J = 0 To MaxNumberofClients
                If ClientTokens(J) <> "" Then
                    'Get client number
                    Fname2 = Scratchpad_directory + "\Client token " + Trim(Str(Val(ClientTokens(J)))) + " renewal"
                    If System.IO.File.Exists(Fname2) Then
                        'Delete the renewal file
                        System.IO.File.Delete(Fname2)
                        Map(J) = False
                        'Write the confirm file
                        Fname2 = Scratchpad_directory + "\Client " + Trim(Str(Val(ClientTokens(J)))) + " confirmation"
                        If System.IO.File.Exists(Fname2) = False Then
                            TempWriter = New IO.StreamWriter(Fname2)
                            TempWriter.WriteLine("Confirmed")
                            TempWriter.Close()
                        End If

                    Else
                        'The renewal file does not exist
                        If Map(J) = True Then
                            'The client has logged off
                            'Erase the confirm file
                            Fname2 = Scratchpad_directory + "\Client " + Trim(Str(Val(ClientTokens(J)))) + " confirmation"
                            If System.IO.File.Exists(Fname2) Then
                                System.IO.File.Delete(Fname2)
                            End If

                            'Write server logoff comment to record (the logon data is still there: erasing the
                            'logon file below makes FileSystemWatcher5_Deleted erase it)
                            K = InStr(ClientTokens(J), "|")
                            If K <> 0 Then
                                S = Mid(ClientTokens(J), K + 1, Len(ClientTokens(J)))
                                Write_Security_log("Client #" + Trim(Str(Val(ClientTokens(J)))) + " on " + S + " logged off by server")
                            End If
                            'Erase the logon file
                            Fname2 = Scratchpad_directory + "\Client token " + Trim(Str(Val(ClientTokens(J))))
                            If System.IO.File.Exists(Fname2) Then
                                System.IO.File.Delete(Fname2)
                            End If
                            ' Map is reset along with the slot, so the next client in this slot
                            ' starts with no missed tick.
                            ClientTokens(J) = "" : Map(J) = False
                        Else
                            ' The first missed tick only marks the slot. Timing: a renewal seen at
                            ' tick T leads to a mark at T+30 and a log-off at T+60, so a client is
                            ' dropped 60 to 90 s after its last renewal file appeared.
                            Map(J) = True
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Add_Exception("Timer1A_tick", ex.Message)
        End Try
    End Sub

    Private Sub Timer2A_tick(ByVal pSender As Object, ByVal pArgs As System.Timers.ElapsedEventArgs)
        ' Runs every second: rewrites the queue file of each machine flagged in QueueListChanged,
        ' then moves one exception message to the exception log. System.Timers.Timer does not wait
        ' for a handler to finish, so a tick that takes longer than the interval can overlap the
        ' next.
        Dim S As String = ""
        Dim J As Integer = 0
        Try


            'See if there is anything in the machine queue lists
            For J = 0 To 128
                ' Covers indexes 0–128 whatever Number_of_Machines is. Each write includes the 200
                ' ms pause in Write_queue_file.
                If QueueListChanged(J) Then
                    Write_queue_file(CUShort(J))
                    QueueListChanged(J) = False
                End If
            Next

            'Unload one exception message to the log file
            For J = 0 To 256
                ' Finds the first empty slot; J - 1 is then the newest entry of the filled run.
                ' Messages therefore leave newest first, one per tick, so ten queued messages take
                ' about ten seconds.
                If ExceptionQueue(J) = "" Then Exit For
            Next
            J -= 1
            ' J is -1 when slot 0 is empty, which means nothing is queued.
            If J >= 0 Then
                'A message needs to be removed...
                S = ExceptionQueue(J)
                UpdateExceptionLog(S)
                ExceptionQueue(J) = ""
            End If

        Catch ex As Exception
            Add_Exception("Timer2A_tick", ex.Message)
        End Try

    End Sub

End Class
