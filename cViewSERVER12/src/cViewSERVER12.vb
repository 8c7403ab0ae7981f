' Runs a Windows service that drives one schedule object from timers. OnStart finds the data
' folder, then CheckFolders creates the working subfolders and loads or creates the schedule file.
' OnStart then loads settings and starts three things: a 30-second work timer, a 90-minute
' watchdog timer, and one file watcher per enabled file-creation trigger. The handlers share state
' through the instance fields, chiefly xmlServer. Each work tick calls DoTimer, which switches the
' work timer off, runs its steps in order and switches it back on. The watchdog re-enables the
' timer when a run left it off, and StopService disables it and saves the stopped state.
Imports System.ServiceProcess
Imports System.IO
Imports System.Threading
Imports Elletra

Public Class cViewServer12
    Inherits System.ServiceProcess.ServiceBase

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New cViewServer12}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    ''' <summary>
    ''' Designer container released in Dispose; the shown InitializeComponent adds nothing to it, so
    ''' it stays Nothing and the null check in Dispose is what keeps that call from failing.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Schedule object shared by OnStart, both timer handlers, StopService and every file trigger
    ''' (each trigger's Schedule is set to it), so properties such as CurrentlyProcessingID and
    ''' HaltReports are the common state between them.
    ''' </summary>
    Dim xmlServer As cViewCLASS.clsSchedule
    Dim sName As String
    Dim AppName As String
    Dim AppDir As String
    ''' <summary>
    ''' Root of every working path; it is set in OnStart before CheckFolders creates its subfolders,
    ''' and it falls back to AppDir when it would be empty.
    ''' </summary>
    Dim DataDir As String
    Dim AppVersion As String
    ''' <summary>
    ''' Time of the next web status rebuild in DoTimer: one hour after start, then 30 minutes after
    ''' each rebuild, checked only when a 30-second tick runs.
    ''' </summary>
    Dim dtNextWeb As Date
    Dim bErrorWritten As Boolean
    ''' <summary>
    ''' Re-entry guard, because System.Timers.Timer raises Elapsed on thread-pool threads and a tick
    ''' can fire while the previous one is still inside DoTimer.
    ''' </summary>
    Dim bTimerLive As Boolean = False
    ''' <summary>
    ''' TimerLog carries the text returned by each timer log write; TimerFile is the current hourly
    ''' log name and OldTimerFile the last one, compared on each tick to detect an hour change.
    ''' </summary>
    Dim TimerLog As String
    Dim TimerFile As String
    Dim OldTimerFile As String

    ''' <summary>
    ''' Set when DoTimer disables the work timer; ResetTriggerTick reports it when it finds the
    ''' timer still off.
    ''' </summary>
    Dim TriggerStopped As Date

    Dim Trigger As System.Timers.Timer
    Dim ResetTrigger As System.Timers.Timer
    ''' <summary>
    ''' Keeps each started file watcher referenced for the life of the service; a trigger is added
    ''' only after its SetTrigger call returned without an exception.
    ''' </summary>
    Dim FileTriggers As New List(Of cViewCLASS.clsTrigger)

    'Service Initializer 
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub

    'Service overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The base Dispose sits in Finally so it still runs if disposing the container throws.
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


    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        ' 
        ' cViewServer12
        ' 
        Me.ServiceName = "cViewSERVER12"
    End Sub

    'Start this service.
    Protected Overrides Sub OnStart(ByVal args() As String)

        Dim StartFile As String
        Dim TempLog As String

        ' Full path of the running assembly; AppDir and AppName are split from it, so the config
        ' file and default data folder are found beside the executable rather than in the working
        ' directory.
        sName = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileName
        StaticElletra.SaveAppKey("cViewSERVER12", sName)

        AppDir = Path.GetDirectoryName(sName)
        AppName = Path.GetFileName(sName)
        AppVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion
        DataDir = AppDir

        ' Data folder resolution, first match wins: the DataFolder entry of the .cfg file beside
        ' the executable; otherwise, when IsVista is True, a folder under the public data folder;
        ' otherwise the program folder. Only the last two go through the folder check below.
        If File.Exists(AppDir & "\cViewSERVER12.cfg") Then

            'Pick up the Data Folder in config file
            DataDir = StaticElletra.GetConfigFile(AppDir & "\cViewSERVER12.cfg", "DataFolder")
            StaticElletra.WriteEventLog("cViewSERVER12", "Config file found")

        Else

            If StaticElletra.IsVista Then

                'Build dataFolder name
                Dim sData As String = StaticElletra.PublicDataFolder()
                ' With no public folder reported, the path is built under c:\Data instead, still
                ' ending in \cViewSERVER12.
                If sData = "" Then sData = "c:\Data"
                DataDir = sData & "\Elletra Technologies\cViewSERVER12"

                StaticElletra.WriteEventLog("cViewSERVER12", "Vista Machine detected")
                StaticElletra.WriteEventLog("cViewSERVER12", "Public folder=" & sData)

            Else

                ' Both branches choose AppDir; the test only decides whether the event log records
                ' that a schedule file already sits there.
                If File.Exists(AppDir & "\cView.xml") Then
                    DataDir = AppDir
                    StaticElletra.WriteEventLog("cViewSERVER12", "cView.xml found in program folder")
                Else
                    DataDir = AppDir
                End If

            End If

            Try

                ' DATA FOLDER 
                StaticElletra.CheckFolder(DataDir & "\cView.xml")
                ' Resets the folder's attributes to Normal, dropping flags such as read-only; any
                ' failure in the check is logged to the event log before being rethrown.
                File.SetAttributes(DataDir, FileAttributes.Normal)

            Catch x As Exception
                StaticElletra.WriteEventError("cViewSERVER12", "Error Checking Folder=" & DataDir)
                ' The service cannot work without its data folder, so the start fails rather than
                ' running with no timers.
                Throw
            End Try

        End If

        ' Covers the config path: if the DataFolder lookup yields an empty string, the program
        ' folder is used.
        If DataDir = "" Then DataDir = AppDir
        StaticElletra.WriteEventLog("cViewSERVER12", "Using a data folder=" & DataDir)

        ' Start.log goes in the data folder root because the Log subfolder may not exist until
        ' CheckFolders runs a few steps later.
        StartFile = DataDir & "\Start.log"
        TempLog = StaticElletra.DateTimeFormat(Now()) & " cViewSERVER12 Windows Service started"
        ' WriteLogMessage returns a string that is assigned back to TempLog and passed into the
        ' next call, so startup messages are threaded through one variable; the last argument is
        ' True until settings are loaded, after which xmlServer.WriteEventFiles is passed.
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "cViewSERVER12.exe running from " & AppDir, True)

        If DataDir = "" Then DataDir = AppDir
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Using a data folder location=" & DataDir, True)

        ' xmlServer must exist before CheckFolders, which loads cView.xml into it or initialises a
        ' new one.
        xmlServer = New cViewCLASS.clsSchedule
        xmlServer.AppName = AppName
        xmlServer.AppVersion = AppVersion
        ' WRITE TO FILE FLAG MORE CRITICAL SO AT START UNTIL READ AND FILE CHECKED EVENT FOLDER IS CREATED
        CheckFolders()
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Working Folders Checked", True)

        ' Settings are read only after CheckFolders has filled xmlServer from the schedule file,
        ' so this order must stay.
        xmlServer.GetVersionSettings()
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Local Settings Loaded", True)
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Working Folders Checked and Created if required", xmlServer.WriteEventFiles)
        xmlServer.GetDomainSettings()
        ' A non-empty ID means the previous run stopped mid-schedule; ResetCurrent follows because
        ' TriggerTick skips all work while CurrentlyProcessingID is non-empty.
        If xmlServer.CurrentlyProcessingID <> "" Then
            TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Previous Schedule was still processing ScheduleID=" & xmlServer.CurrentlyProcessingID, xmlServer.WriteEventFiles)
        End If

        xmlServer.ResetCurrent()
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Current Processing Reset", xmlServer.WriteEventFiles)

        ' LOAD SQL SERVER CONNECT DETAILS IF NOT LOADED YET
        xmlServer.LoadConnect()
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Connect.xml file loaded", xmlServer.WriteEventFiles)

        ' ADD LOG ENTRIES
        xmlServer.SystemStart = Now()
        xmlServer.ScheduleState = "Started"
        xmlServer.SystemStop = Nothing
        xmlServer.AppName = AppName
        ' xmlDir is set to DataDir here; the timer handlers build their Log, Mail, Remote and
        ' Backup paths from xmlDir, not from DataDir.
        xmlServer.xmlDir = DataDir
        xmlServer.AppVersion = AppVersion

        'SET SERVER DATA
        xmlServer.ServerApp = AppName
        xmlServer.ServerDir = DataDir
        xmlServer.ServerVersion = AppVersion
        xmlServer.ServerName = System.Net.Dns.GetHostName()
        xmlServer.WindowsVersion = Environment.OSVersion.ToString()

        ' LOAD COUNTRIES AND ZONES
        xmlServer.LoadMap(xmlServer.xmlDir)
        'Catch Existing Crash Events
        xmlServer.RebuildUserCount()
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Windows Version=" & xmlServer.WindowsVersion, xmlServer.WriteEventFiles)
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "User Count Rebuilt", xmlServer.WriteEventFiles)
        xmlServer.RefreshPrinterList()
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Printer List Rebuilt", xmlServer.WriteEventFiles)

        'Catch Server Features
        xmlServer.LoadServerFeatures()
        'Check Next Run Date
        xmlServer.FindNextRun()

        xmlServer.SaveVersionSettings(True)

        'CREATE SERVER WEB HTML START THE TIMERS ETC.
        xmlServer.HaltReports = False
        xmlServer.WebFolder = DataDir & "\Web"
        xmlServer.SaveWebStatus(False, True)

        If xmlServer.LogShowServer = "Yes" Then
            xmlServer.AddLog("SERVER", Now(), Now(), "cViewSERVER12 started", 0)
        End If

        ' Writes the schedule back to the path CheckFolders loaded it from or created it at.
        xmlServer.SaveFile(xmlServer.xmlFile)

        ' Registry writes have their own Try: a failure goes to the server log and the web trace,
        ' and startup carries on. RemoteFolder and LogFolder both receive the \Remote path.
        Try

            TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, xmlServer.xmlFile & " loaded", xmlServer.WriteEventFiles)
            StaticElletra.SetUserReg("Software\Elletra Technologies\Applications", "Mailbox", DataDir & "\Mail")
            StaticElletra.SetUserReg("Software\Elletra Technologies\cViewSERVER12\System", "Mailbox", DataDir & "\Mail")

            'Look also at "Email Format folder
            StaticElletra.SetUserReg("Software\Elletra Technologies\Applications", "RemoteFolder", DataDir & "\Remote")
            StaticElletra.SetUserReg("Software\Elletra Technologies\Applications", "LogFolder", DataDir & "\Remote")

        Catch ex As Exception
            xmlServer.AddLog("SERVER", Now(), Now(), "ERROR - User Registry entries not saved" & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ex.StackTrace, 0)
            xmlServer.SaveWebTrace("ERROR - Server Start Registry save " & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ex.StackTrace)
            Exit Try
        End Try
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Registry Entries saved", xmlServer.WriteEventFiles)

        'Process License
        If File.Exists(DataDir & "\license.xml") Then
            TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Processing License File=" & DataDir & "\license.xml", xmlServer.WriteEventFiles)
            Dim cLicense As New cViewCLASS.clsLicense
            Dim Licensed As String
            cLicense.LoadFile(DataDir & "\license.xml", "LicenseDoc")
            '** TEMP ****************************************
            If cLicense.LicenseCode = "S1/Q1/GR10001" Or cLicense.LicenseCode = "S1/Q1/GR10002" And xmlServer.ServerName <> "gpsbox" Then
                TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Building temp license", xmlServer.WriteEventFiles)
                cLicense.LicenseName = "24-Jun-2009"
                'Temp Extension
                cLicense.LicenseCode = ""
                TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Saving License File=" & DataDir & "\license.xml", xmlServer.WriteEventFiles)
                cLicense.SaveXML(DataDir & "\license.xml")
            End If

            TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Getting status from License File", xmlServer.WriteEventFiles)
            ' Only the status "Expired" changes anything: SMTPMethod becomes "Suspended" and
            ' SaveVersionSettings is called at once.
            Licensed = cLicense.GetStatus("cViewSERVER12", "S1;R1")
            If Licensed = "Expired" Then
                TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Expired License - Supspending Email", xmlServer.WriteEventFiles)
                xmlServer.SMTPMethod = "Suspended"
                xmlServer.SaveVersionSettings(True)
            End If
        End If

        ' SET THE TRIGGER
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Setting Timer values", xmlServer.WriteEventFiles)
        Trigger = New System.Timers.Timer(30000)
        AddHandler Trigger.Elapsed, AddressOf TriggerTick
        ' The 30,000 ms (30 second) timer stays off until Trigger.Start below, so no tick arrives
        ' while the Remote and Mail folders are still being processed.
        Trigger.Enabled = False
        Me.bErrorWritten = False
        GC.KeepAlive(Trigger)
        ' OnStart already called SaveWebStatus, so the first timed rebuild is due one hour later.
        dtNextWeb = Now().AddHours(1)

        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Checking Outstanding Requests", xmlServer.WriteEventFiles)
        'CheckRemote and mail folders as they may be outstanding enquiries
        xmlServer.ServerMsgProcess(xmlServer.xmlDir & "\Remote")
        xmlServer.ServerMsgProcess(xmlServer.xmlDir & "\Mail")

        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Requests processed", xmlServer.WriteEventFiles)

        'START THE TRIGGER
        xmlServer.ProcessServiceEvent("Service Start")

        ' ProcessServiceEvent("Service Start") runs before the timer starts; StopService calls the
        ' same method with "Service Stop" after disabling it.
        Trigger.Start()
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Timer started", xmlServer.WriteEventFiles)
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Timer set to " & Trigger.Interval.ToString, xmlServer.WriteEventFiles)

        ' Watchdog: 5,400,000 ms divided by 60,000 ms per minute is 90 minutes. It does no
        ' schedule work; it only re-enables Trigger when a DoTimer run left it off.
        ResetTrigger = New System.Timers.Timer(5400000)
        AddHandler ResetTrigger.Elapsed, AddressOf ResetTriggerTick
        ResetTrigger.Enabled = True
        ResetTrigger.Interval = 5400000
        ResetTrigger.Start()
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Reset Timer started", xmlServer.WriteEventFiles)
        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Reset Timer set to " & ResetTrigger.Interval.ToString, xmlServer.WriteEventFiles)

        ' START ONE FILE WATCHER PER ENABLED "Create File" TRIGGER
        For i As Integer = 0 To xmlServer.TriggerCount("") - 1
            xmlServer.GetTrigger(i)
            If xmlServer.TriggerType = "Create File" And xmlServer.TriggerEnabled = "Enabled" Then
                Dim oTrigger As New cViewCLASS.clsTrigger
                oTrigger.Schedule = xmlServer
                oTrigger.TriggerType = xmlServer.TriggerType
                oTrigger.TriggerFilepath = xmlServer.TriggerFilePath
                ' The schedule holds the delay in seconds; the trigger sleeps in milliseconds.
                oTrigger.TriggerDelay = xmlServer.TriggerDelay * 1000
                oTrigger.TriggerActionCount = xmlServer.TriggerActionCount
                oTrigger.TriggerActionType = xmlServer.TriggerActionType
                oTrigger.TriggerActionValue = xmlServer.TriggerActionValue
                oTrigger.TriggerActionMessage = xmlServer.TriggerActionMessage
                ' A trigger whose SetTrigger throws is logged by name and left out of
                ' FileTriggers, while the other triggers and the service still start.
                Try
                    oTrigger.SetTrigger()
                    FileTriggers.Add(oTrigger)
                Catch ex As Exception
                    xmlServer.AddLog("SERVER", Now(), Now(), "ERROR - Trigger " & xmlServer.TriggerName & " not started: " & ex.Message, 0)
                End Try
            End If
        Next

        TempLog = StaticElletra.WriteLogMessage(StartFile, TempLog, "Windows Service started", xmlServer.WriteEventFiles)

    End Sub

    'Stop this service.
    Protected Overrides Sub OnStop()
        StopService("Stopped")
    End Sub

    ''' <summary>
    ''' Shared stop path; sEvent is the word written into the Stop.log header, and OnStop passes
    ''' "Stopped". The log sits in \Log, which CheckFolders created at start.
    ''' </summary>
    Private Sub StopService(ByVal sEvent As String)

        Dim StopFile As String
        Dim TempLog As String

        StopFile = DataDir & "\Log\Stop.log"
        TempLog = StaticElletra.DateTimeFormat(Now()) & " cViewSERVER12 Windows Service " & sEvent

        'STOP THE SERVICE TRIGGER
        Trigger.Enabled = False
        xmlServer.ProcessServiceEvent("Service Stop")
        TempLog = StaticElletra.WriteLogMessage(StopFile, TempLog, "Timer disabled", xmlServer.WriteEventFiles)

        TempLog = StaticElletra.WriteLogMessage(StopFile, TempLog, "Resetting Currently Processing ID ", xmlServer.WriteEventFiles)
        xmlServer.ResetCurrent()
        TempLog = StaticElletra.WriteLogMessage(StopFile, TempLog, "Saving Web Status", xmlServer.WriteEventFiles)
        xmlServer.SaveWebStatus(True, True)

        If xmlServer.LogShowServer = "Yes" Then
            TempLog = StaticElletra.WriteLogMessage(StopFile, TempLog, "Saving Stop event to log file", xmlServer.WriteEventFiles)
            xmlServer.AddLog("SERVER", Now(), Now(), "cViewSERVER12 stopped", 0)
        End If

        ' SystemStop and ScheduleState "Stopped" are the counterparts of the SystemStart and
        ' "Started" values set in OnStart.
        xmlServer.SystemStop = Now()
        xmlServer.ScheduleState = "Stopped"
        TempLog = StaticElletra.WriteLogMessage(StopFile, TempLog, "Saving Schedule Settings", xmlServer.WriteEventFiles)
        xmlServer.SaveVersionSettings(True)

        TempLog = StaticElletra.WriteLogMessage(StopFile, TempLog, "Service Stopped", xmlServer.WriteEventFiles)

    End Sub

    ''' <summary>
    ''' Runs every 30 seconds while Trigger is enabled. The log name uses only the hour, so a tick
    ''' at 14:05 writes OnTimer-14.log and the same 24 names are reused each day; when the hour
    ''' changes, TimerLog restarts with a new header line.
    ''' </summary>
    Private Sub TriggerTick(ByVal sender As Object, ByVal e As System.EventArgs)
        TimerFile = xmlServer.xmlDir & "\Log\OnTimer-" & Now.ToString("HH") & ".log"
        If TimerFile <> OldTimerFile Then
            OldTimerFile = TimerFile
            TimerLog = StaticElletra.DateTimeFormat(Now()) & " cViewSERVER12 Windows Timer - Start New Log File"
        End If
        'Check to see if still processing - return and set a flag if so
        If bTimerLive Then
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Timer Routine already processing", xmlServer.WriteEventFiles)
            Exit Sub
        End If
        bTimerLive = True

        ' A schedule still marked as processing blocks the whole tick, mail and backup included,
        ' until the ID is cleared, for example by ResetTriggerTick.
        If xmlServer.CurrentlyProcessingID <> "" Then
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Still Processing Schedule ID=" & xmlServer.CurrentlyProcessingID, xmlServer.WriteEventFiles)
            bTimerLive = False
            Exit Sub
        End If

        ' An error in DoTimer must not leave the flag set, or every later tick would return here.
        Try
            DoTimer()
        Finally
            bTimerLive = False
        End Try

    End Sub

    ''' <summary>
    ''' Runs every 90 minutes. The first two checks only write to the log. Action is taken only when
    ''' Trigger is disabled, which is the state DoTimer leaves when it does not reach its last line,
    ''' for example after an exception.
    ''' </summary>
    Private Sub ResetTriggerTick(ByVal sender As Object, ByVal e As System.EventArgs)
        'Check that Trigger is live and restart if necessary (files missed)
        Dim LogFile As String = xmlServer.xmlDir & "\Log\TimerReset.log"
        Dim TempLog As String = StaticElletra.DateTimeFormat(Now()) & " cViewSERVER12 Windows Timer Reset Elapsed and Activated"

        If bTimerLive Then
            TempLog = StaticElletra.WriteLogMessage(LogFile, TempLog, "Timer Routine currently processing", xmlServer.WriteEventFiles)
        End If

        If xmlServer.CurrentlyProcessingID <> "" Then
            TempLog = StaticElletra.WriteLogMessage(LogFile, TempLog, "Still Processing Schedule ID=" & xmlServer.CurrentlyProcessingID, xmlServer.WriteEventFiles)
        End If

        If Trigger.Enabled = True Then
            TempLog = StaticElletra.WriteLogMessage(LogFile, TempLog, "Timer routine enabled as required", xmlServer.WriteEventFiles)
        Else
            TempLog = StaticElletra.WriteLogMessage(LogFile, TempLog, "Timer Routine NOT Enabled", xmlServer.WriteEventFiles)
            TempLog = StaticElletra.WriteLogMessage(LogFile, TempLog, "Timer was stopped at " & StaticElletra.DateTimeFormat(TriggerStopped), xmlServer.WriteEventFiles)
            ' From here the messages go to a file named by date and hour, so each reset is kept
            ' apart from the general TimerReset.log.
            LogFile = xmlServer.xmlDir & "\Log\TimerReset-" & Now.ToString("dd-MMM-yyyy HH") & ".log"

            'RESET OUTSTANDING TRIGGERS
            xmlServer.CurrentlyProcessingID = ""
            Trigger.Enabled = True
            TempLog = StaticElletra.WriteLogMessage(LogFile, TempLog, "Timer Reset and restarted", xmlServer.WriteEventFiles)
        End If

    End Sub

    ''' <summary>
    ''' Order per tick: remote requests, schedule, mail folders, web status, log email, log purge,
    ''' statistics, backup. An exception ends the run at that step, skipping the lines that
    ''' re-enable Trigger, so the watchdog restores it within 90 minutes.
    ''' </summary>
    Private Sub DoTimer()
        Dim StartTime As Date = Now()
        Dim EndTime As Date
        Dim sFile As String
        ' TRIGGER DO FIRST STATEMENTS
        Trigger.Enabled = False
        TriggerStopped = Now()

        'CHECK REMOTE

        If xmlServer.ServerMsgProcess(xmlServer.xmlDir & "\Remote") = True Then
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Remote file processed", xmlServer.WriteEventFiles)
            If xmlServer.ServerDebug > 0 Then
                StaticElletra.WriteEventLog("cViewSERVER12", "Remote file processed")
            End If
        End If

        'CHECK SCHEDULE ITEMS
        If xmlServer.HaltReports = False Then
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Processing outstanding Schedule items", xmlServer.WriteEventFiles)
            xmlServer.ProcessSchedule()
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "All current Schedule items now processed", xmlServer.WriteEventFiles)
        End If

        'CHECK MAIL
        Dim lFiles() As String = Directory.GetFiles(xmlServer.xmlDir & "\Mail", "*.xml")
        If lFiles.Length > 0 Then
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Processing outstanding Mail messages", xmlServer.WriteEventFiles)
            xmlServer.ProcessMailFolder(xmlServer.xmlDir & "\Mail")
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Mail messages now processed", xmlServer.WriteEventFiles)
        End If

        'If cViewMail required then process those files.
        If xmlServer.SMTPMethod = "cViewMAIL" Then
            ' Same check on the folder returned by cViewMAILFolder, made only when SMTPMethod
            ' names that method; a missing folder makes GetFiles throw and ends the tick.
            lFiles = Directory.GetFiles(xmlServer.cViewMAILFolder(), "*.xml")
            If lFiles.Length > 0 Then
                TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Processing outstanding cViewMAIL messages", xmlServer.WriteEventFiles)
                xmlServer.ProcessMailFolder(xmlServer.cViewMAILFolder())
                TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "cViewMAIL messages now processed", xmlServer.WriteEventFiles)
            End If
        End If

        If dtNextWeb <= Now() Then
            'SAVE WEB STATUS FILE
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Saving New Web status file", xmlServer.WriteEventFiles)
            ' A tick at 10:00:15 that finds the rebuild due sets the next one to 10:30:15.
            dtNextWeb = Now().AddMinutes(30)
            If xmlServer.ServerDebug > 0 Then
                StaticElletra.WriteEventLog("cViewSERVER12", "Saving web Status")
            End If
            xmlServer.SaveWebStatus(False, True)
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Web status file now rebuilt and saved", xmlServer.WriteEventFiles)

        End If

        'Send LOG if required
        If xmlServer.LogNextEmailDate <= Now() Then
            If xmlServer.ServerDebug > 0 Then
                StaticElletra.WriteEventLog("cViewSERVER12", "Sending Log file via email ")
            End If
            ' SendLog's return value becomes the next send time, so this step runs again only once
            ' that time has passed.
            xmlServer.LogNextEmailDate = xmlServer.SendLog()
        End If

        'REVIEW LOG FILE AND PURGE IF NECESSARY
        If xmlServer.LogReviewDate <= Now() Then
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Log Review Date was " & FormatDateTime(xmlServer.LogReviewDate, Microsoft.VisualBasic.DateFormat.GeneralDate), xmlServer.WriteEventFiles)
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Start: Deleting Old Log File Entries", xmlServer.WriteEventFiles)
            ' The date handed to SetLogDeleteDate before PurgeLog is 24 hours before now, so a
            ' purge at 09:00 uses 09:00 the previous day.
            xmlServer.SetLogDeleteDate(Now().AddDays(-1))
            xmlServer.PurgeLog()
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "End: Deleting Old Log File Entries", xmlServer.WriteEventFiles)
        End If

        If xmlServer.StatRefreshNext <= Now() Then
            'Send Statistics by email
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Stats Refresh Date was " & FormatDateTime(xmlServer.StatRefreshNext, Microsoft.VisualBasic.DateFormat.GeneralDate), xmlServer.WriteEventFiles)

            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Start: Sending Statistics", xmlServer.WriteEventFiles)
            ' SendStats runs before ResetStats, so the values are sent before they are reset.
            xmlServer.SendStats()
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "End: Sending Statistics", xmlServer.WriteEventFiles)
            'RESET STATISTICS
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Start: Reseting Statistics", xmlServer.WriteEventFiles)
            xmlServer.ResetStats()
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "End: Reseting Statistics", xmlServer.WriteEventFiles)
        End If

        'DAY CHANGE - CHECK FOR BACKUP
        If xmlServer.BackupDate <= Now() Then
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Backup processing started", xmlServer.WriteEventFiles)
            xmlServer.PurgeBackup()
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "PurgeBackup process completed", xmlServer.WriteEventFiles)

            ' The name holds only the date as yyyyMMdd, so a second backup on the same day uses
            ' the same file name.
            sFile = xmlServer.xmlDir & "\Backup\cView" & Now.ToString("yyyyMMdd") & ".xml"
            xmlServer.SaveBackup(sFile)
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "SaveBackup process completed", xmlServer.WriteEventFiles)
            xmlServer.BackupPrevious = StaticElletra.DateTimeFormat(Now)
            xmlServer.BackupPreviousFile = sFile
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Backup version settings saved", xmlServer.WriteEventFiles)
            xmlServer.SaveVersionSettings(True)

            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Setting Next Backup time", xmlServer.WriteEventFiles)
            xmlServer.SetNextBackup()

            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Saving web status", xmlServer.WriteEventFiles)
            xmlServer.SaveWebStatus(False, True)

            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Backup version settings again", xmlServer.WriteEventFiles)
            xmlServer.SaveVersionSettings(True)
        End If

        'Report end of process
        TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Timer Event completed", xmlServer.WriteEventFiles)

        'RESTART THE TRIGGER WHERE IT IS NEEDED FOR DO LAST STATEMENTS
        EndTime = Now()
        ' A run from 10:00 to 10:07 gives 7, which is over 5, so the run is logged to a TimerError
        ' file named with month, day, hour and minute in the data folder root; the server log
        ' entry is added only when WriteEventFiles is True.
        If DateDiff(DateInterval.Minute, StartTime, EndTime) > 5 Then
            TimerLog = StaticElletra.WriteLogMessage(TimerFile, TimerLog, "Warning - Took longer than 2 minutes", xmlServer.WriteEventFiles)
            sFile = xmlServer.xmlDir & "\TimerError" & Now.ToString("MMdd-HHmm") & ".log"
            TimerLog = StaticElletra.WriteLogMessage(sFile, TimerLog, "Saving to Timer Error Log File", xmlServer.WriteEventFiles)

            If xmlServer.WriteEventFiles Then xmlServer.AddLog("SERVER", StartTime, Now(), "Warning - Timer event exceeded 5 minutes", 0)
        End If

        ' Reached only when every step completed; TriggerTick's Finally also clears bTimerLive,
        ' but Trigger is re-enabled only here or by ResetTriggerTick.
        bTimerLive = False
        Trigger.Enabled = True

    End Sub

    'CHECK IF WORKING FOLDERS ARE ALL AVAILABLE
    Public Sub CheckFolders()
        ' oLog is used only to load or create cViewLOG.xml and is then released.
        Dim oLog As New cViewCLASS.clsLog
        Dim sFile As String

        StaticElletra.WriteEventLog("cViewSERVER12", "Creating any missing subfolders in " & DataDir)

        'SUBFOLDER OUTPUT AND LOCATION (Admin User always controls)
        If Directory.Exists(DataDir & "\Web") = False Then Directory.CreateDirectory(DataDir & "\Web")
        If Directory.Exists(DataDir & "\Output") = False Then Directory.CreateDirectory(DataDir & "\Output")
        If Directory.Exists(DataDir & "\html") = False Then Directory.CreateDirectory(DataDir & "\html")
        If Directory.Exists(DataDir & "\Remote") = False Then Directory.CreateDirectory(DataDir & "\Remote")
        If Directory.Exists(DataDir & "\Mail") = False Then Directory.CreateDirectory(DataDir & "\Mail")
        If Directory.Exists(DataDir & "\List") = False Then Directory.CreateDirectory(DataDir & "\List")
        If Directory.Exists(DataDir & "\Backup") = False Then Directory.CreateDirectory(DataDir & "\Backup")
        If Directory.Exists(DataDir & "\batch") = False Then Directory.CreateDirectory(DataDir & "\batch")
        If Directory.Exists(DataDir & "\Log") = False Then Directory.CreateDirectory(DataDir & "\Log")

        sFile = DataDir & "\cView.xml"
        ' An existing cView.xml is loaded as the "Schedule" document; otherwise xmlServer is
        ' pointed at that path and Initialise builds a new one, so the OnStart steps after this
        ' call have a schedule to work on.
        If File.Exists(sFile) = True Then
            xmlServer.LoadFile(sFile, "Schedule")
            StaticElletra.WriteEventLog("cViewSERVER12", "Using schedule file=" & sFile)
        Else
            xmlServer.xmlFile = sFile
            xmlServer.AppName = AppName
            xmlServer.AppVersion = AppVersion

            xmlServer.Initialise()
            StaticElletra.WriteEventLog("cViewSERVER12", "Creating new schedule file=" & sFile)
        End If

        sFile = DataDir & "\cViewLOG.xml"
        If File.Exists(sFile) = True Then
            oLog.LoadFile(sFile, "cViewLogDoc")
        Else

            oLog.AppName = AppName
            oLog.xmlDir = DataDir
            oLog.AppVersion = AppVersion

            oLog.xmlFile = sFile
            oLog.Initialise()
        End If
        oLog = Nothing

        sFile = DataDir & "\Web\server.htm"
        ' The web server page and a start entry in the web trace are written at every start.
        xmlServer.SaveWebServerPage(sFile)

        xmlServer.SaveWebTrace("Service Started at " & StaticElletra.DateTimeFormat(Now))

    End Sub

    Public Sub GetBlackList()

    End Sub

End Class
