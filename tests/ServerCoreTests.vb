Imports Xunit
Imports System.IO
Imports System.Xml
Imports System.Reflection
Imports cViewCLASS

' Server jobs S1 (start), S2 (remote requests) and S7 (stop), through the clsSchedule calls that
' OnStart, DoTimer and OnStop make, on a temporary data folder; requests are written the way the
' console writes them (ServerMsgNew, ServerMsgBuild, ServerMsgSave).
Public Class ServerCoreTests
    Implements IDisposable

    ''' <summary>
    ''' Each xUnit test gets a new instance, so each test works in its own random temp folder, which
    ''' Dispose deletes.
    ''' </summary>
    Private ReadOnly D As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private S As clsSchedule

    Public Sub New()
        Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(D, True)
    End Sub

    ' OnStart with CheckFolders, on a data folder that has no schedule yet.
    Private Sub Start()
        ' Later calls write pages, log, backups and requests into these folders; the failed-tick
        ' test removes Mail from this set.
        For Each sSub As String In {"Web", "Output", "html", "Remote", "Mail", "List", "Backup", "batch", "Log"}
            Directory.CreateDirectory(Path.Combine(D, sSub))
        Next
        S = New clsSchedule
        S.AppName = "cViewSERVER12.exe"
        S.xmlFile = D & "\cView.xml"
        S.Initialise()
        Dim oLog As New clsLog
        ' A separate log object on cViewLOG.xml in the same folder; AddLog entries land there and
        ' the tests read them back as plain text.
        oLog.AppName = S.AppName : oLog.xmlDir = D : oLog.xmlFile = D & "\cViewLOG.xml"
        oLog.Initialise()
        S.SaveWebServerPage(D & "\Web\server.htm")
        S.GetVersionSettings()
        S.GetDomainSettings()
        S.ResetCurrent()
        S.LoadConnect()
        S.SystemStart = Now : S.ScheduleState = "Started" : S.SystemStop = Nothing
        ' Both point at D, so the map, the Remote folder and Users.xml all resolve inside the temp
        ' folder.
        S.xmlDir = D : S.ServerApp = S.AppName : S.ServerDir = D
        S.LoadMap(S.xmlDir)
        S.RebuildUserCount()
        S.RefreshPrinterList()
        S.LoadServerFeatures()
        S.FindNextRun()
        S.SaveVersionSettings(True)
        S.HaltReports = False
        S.WebFolder = D & "\Web"
        S.SaveWebStatus(False, True)
        S.AddLog("SERVER", Now, Now, "cViewSERVER12 started", 0)
        ' Send and Saved read only this file from disk, so without it the console side would find
        ' no schedule.
        S.SaveFile(S.xmlFile)
        S.ServerMsgProcess(S.xmlDir & "\Remote")
    End Sub

    ' One request file, as the console queues it after opening the server's cView.xml.
    Private Sub Send(ParamArray kv() As String)
        ' A second clsSchedule loaded from disk plays the console; it shares nothing in memory
        ' with S, so a request reaches S only as a file in Remote.
        Dim c As New clsSchedule
        c.LoadFile(D & "/cView.xml", "Schedule")
        c.ServerMsgNew()
        For i As Integer = 0 To kv.Length - 1 Step 2
            c.ServerMsgBuild(kv(i), kv(i + 1))
        Next
        c.ServerMsgSave()
    End Sub

    ''' <summary>
    ''' Reloads the file on every call, so it reports what the server saved rather than S's document
    ''' in memory; a path that matches nothing gives Nothing, which Assert.Null relies on.
    ''' </summary>
    Private Function Saved(ByVal sPath As String) As String
        Dim x As New XmlDocument
        x.Load(D & "/cView.xml")
        Dim n As XmlNode = x.SelectSingleNode(sPath)
        Return If(n Is Nothing, Nothing, n.InnerText)
    End Function

    <Fact>
    Public Sub StartCreatesScheduleLogWebPagesAndTrialStatus()
        Assert.Equal("Started", Saved("/Schedule/Current_Version/ScheduleState"))
        Assert.Equal("", Saved("/Schedule/Current_Version/ScheduleStop").Trim)
        Assert.NotNull(Saved("/Schedule/ServerPrinters"))
        Assert.Contains("cViewSERVER12 started", File.ReadAllText(D & "/cViewLOG.xml"))
        Assert.True(File.Exists(D & "/Web/server.htm"))
        Assert.True(File.Exists(D & "/Users.xml"))
        ' No licence file: the trial the code grants.
        Assert.Contains("Trial license will expire on", File.ReadAllText(D & "/Web/livestat.htm"))
    End Sub

    <Fact>
    Public Sub ConsoleRequestsAreAppliedInTheOrderQueued()
        File.WriteAllText(D & "/sales.rpt", "<Report Name=""Sales""><Parameter Name=""Period"" Type=""DateParameter"" Kind=""RangeValue""/><Body>x</Body></Report>")
        ' Fields between GetCV and SaveCV form one settings edit; the asserts read Week-Start
        ' Monday back as 2 and Month-Length "4 Weeks" as 1.
        Send("GetCV", "", "SMTP-Server", "127.0.0.1", "Week-Start", "Monday", "Month-Length", "4 Weeks", "SaveCV", "")
        Send("LoadNewFile", D & "/sales.rpt")
        Send("NewCollection", "Month end")
        Send("NewGroupParent", "", "NewGroup", "Finance")
        Send("NewTimeZone", "NYC")
        Send("GetCV", "", "Timezone_0", "05:00", "SaveCV", "")
        ' Ten requests set the same field; only m10, the last, may remain, which checks that
        ' queued files are applied in the order they were written.
        For i As Integer = 1 To 10
            Send("GetCV", "", "TestMessage", "m" & i, "SaveCV", "")
        Next
        ' Items 1 (sales.rpt) and 2 (the collection) must exist after this pass, because the next
        ' requests refer to them by ID.
        Assert.True(S.ServerMsgProcess(D & "\Remote"))
        Send("GetRpt", "1", "ReportName", "Sales", "ReportGroup", "1", "SaveRpt", "1")
        ' GetParmRptID chooses the report and GetParm the parameter by its console label; the
        ' saved range end gains a leading tilde, as the assert below shows.
        Send("GetParmRptID", "1", "GetParm", "{?Period} To", "ParmValue", "2026-01-31", "SaveParm", "1")
        ' The bracketed 1 in "Sales [1]" picks item 1 as the member, so collection 2's
        ' CollectionItem reads "1".
        Send("GetRpt", "2", "NewMember", "Sales [1]", "SaveRpt", "2")
        ' A drive letter alone, then another letter; a removal that another console already made.
        Send("GetRpt", "1", "MappedDrive", "X:", "SaveRpt", "1")
        ' Both requests edit item 1; the saved "Y: " shows that the second letter replaced the
        ' first.
        Send("GetRpt", "1", "MappedDriveVol", "Y:", "SaveRpt", "1")
        ' Item 99 does not exist; LON being added shows that the rest of the request still
        ' applies.
        Send("RemoveScheduleID", "99", "NewTimeZone", "LON")
        S.ServerMsgProcess(D & "\Remote")

        Assert.Empty(Directory.GetFiles(D & "/Remote"))
        Dim c As New clsSchedule
        c.LoadFile(D & "/cView.xml", "Schedule")
        c.GetVersionSettings()
        Assert.Equal("127.0.0.1", c.SMTPServer)
        Assert.Equal(2, c.WeekStart)
        Assert.Equal(1, c.MonthLength)
        Assert.Equal("m10", c.TestMessage)
        Assert.Equal("05:00", c.GetTimeZoneValueByCode("NYC"))
        c.GetReportID("1")
        Assert.Equal("Sales", c.ReportName)
        Assert.Equal("1", c.ReportGroup)
        Assert.Equal("~2026-01-31", Saved("//Parameter[ParameterReportID='1' and ParameterName='Period']/ParameterValue"))
        Assert.Equal("1", Saved("//Collection[CollectionID='2']/CollectionItem"))
        ' A new item's output goes under the data folder's Output.
        Assert.StartsWith(D & "\Output\SCH2\", Saved("//Report[ReportID='2']/ReportLocation"))
        Assert.Equal("Finance", Saved("//GroupRecord[GroupID='1']/GroupName"))
        Assert.Equal("Y: ", Saved("//Report[ReportID='1']/MappedDrive"))
        Assert.True(c.TimeZoneExists("LON"))
        ' The request records the user name of the account running the test, which is the
        ' console's own.
        Assert.Contains("<RemoteUser>" & Environment.UserName & "<", File.ReadAllText(D & "/Users.xml"))
    End Sub

    ' Trigger fields name the trigger last fetched; an action field carries its step after a dot.
    <Fact>
    Public Sub TriggerRequestsAddStepsAndFollowARename()
        Send("NewTrigger", "T1")
        ' Processed in its own pass, so T1 exists before the next requests fetch it.
        S.ServerMsgProcess(D & "\Remote")
        ' The number after the dot is the step index: both fields edit step 0 of T1.
        Send("GetTrigger", "T1", "NewTriggerAction.0", "ServerLog", "TriggerActionMessage.0", "arrived", "SaveTrigger", "T1")
        ' SaveTrigger still names T1 after the rename; the asserts find the delay under T2.
        Send("GetTrigger", "T1", "RenameTrigger", "T2", "TriggerDelay", "9", "SaveTrigger", "T1")
        S.ServerMsgProcess(D & "\Remote")

        Assert.Equal("9", Saved("//TriggerItem[TriggerName='T2']/TriggerDelay"))
        Assert.Equal("ServerLog", Saved("//TriggerItem[TriggerName='T2']/TriggerActions/TriggerAction/TriggerActionType"))
        Assert.Equal("arrived", Saved("//TriggerItem[TriggerName='T2']/TriggerActions/TriggerAction/TriggerActionMessage"))
    End Sub

    ' A console still writing (its .lck file) holds the requests back without leaving the
    ' server marked busy, which would make every later tick return at once.
    <Fact>
    Public Sub LockedRemoteFolderWaitsWithoutBlockingTheTick()
        S.HaltReports = True
        Send("ResumeReports", "")
        ' Any .lck file in Remote, here written by hand, holds the whole queue back.
        File.WriteAllText(D & "/Remote/console.lck", "")
        ' The held pass returns False, leaves CurrentlyProcessingID empty and does not apply
        ' ResumeReports.
        Assert.False(S.ServerMsgProcess(D & "\Remote"))
        Assert.Equal("", S.CurrentlyProcessingID)
        Assert.True(S.HaltReports)
        File.Delete(D & "/Remote/console.lck")
        Assert.True(S.ServerMsgProcess(D & "\Remote"))
        Assert.False(S.HaltReports)
        ' A request that cannot be written leaves no lock behind.
        Directory.CreateDirectory(D & "/Remote/Update10000.xml")
        Assert.ThrowsAny(Of Exception)(Sub() Send("ResumeReports", ""))
        Assert.Empty(Directory.GetFiles(D & "/Remote", "*.lck"))
    End Sub

    ' An older schedule file with no parameters section takes and removes items.
    <Fact>
    Public Sub ScheduleWithoutAParametersSectionTakesAndRemovesItems()
        ' Removed from S's document and saved, so the console side loads a file without the
        ' section.
        S.xmlDoc.DocumentElement.RemoveChild(S.xmlDoc.SelectSingleNode("Schedule/Report_Parameters"))
        S.SaveFile(S.xmlFile)
        File.WriteAllText(D & "/plain.rpt", "<Report Name=""Plain""><Body>x</Body></Report>")
        File.WriteAllText(D & "/sales.rpt", "<Report Name=""Sales""><Parameter Name=""Region""/><Body>x</Body></Report>")
        Send("LoadNewFile", D & "/plain.rpt")
        ' Item 1 is removed and LON added in one request; the next LoadNewFile gets ID 1 again,
        ' per the last assert.
        Send("RemoveScheduleID", "1", "NewTimeZone", "LON")
        Send("LoadNewFile", D & "/sales.rpt")
        S.ServerMsgProcess(D & "\Remote")

        ' contains() matches any report whose file path includes plain.rpt; Null means that node
        ' is gone.
        Assert.Null(Saved("//Report[contains(ReportFile, 'plain.rpt')]"))
        Assert.True(S.TimeZoneExists("LON"))
        Assert.Equal("Region", Saved("/Schedule/Report_Parameters/Parameter[ParameterReportID='1']/ParameterName"))
    End Sub

    ' The service's timer tick: a tick that fails (here the Mail folder is gone) leaves the next
    ' tick free to do its work.
    <Fact>
    Public Sub AFailedTickDoesNotStopTheNextTicks()
        Dim svc As New cViewSERVER12.cViewServer12
        Dim f As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        ' Reflection sets the private fields and fetches the private TriggerTick, so a tick runs
        ' on this S without starting the service; the 30-second timer is never started here.
        GetType(cViewSERVER12.cViewServer12).GetField("xmlServer", f).SetValue(svc, S)
        GetType(cViewSERVER12.cViewServer12).GetField("Trigger", f).SetValue(svc, New Timers.Timer(30000))
        Dim tick As MethodInfo = GetType(cViewSERVER12.cViewServer12).GetMethod("TriggerTick", f)
        Directory.Delete(D & "/Mail")
        ' Invoke wraps whatever the tick throws in TargetInvocationException, hence ThrowsAny
        ' rather than a specific type.
        Assert.ThrowsAny(Of Exception)(Sub() tick.Invoke(svc, {Nothing, EventArgs.Empty}))
        Directory.CreateDirectory(D & "/Mail")
        Send("NewTimeZone", "LON")
        ' With Mail back, this tick must process Remote; LON appearing shows the failed tick left
        ' nothing blocking.
        tick.Invoke(svc, {Nothing, EventArgs.Empty})
        Assert.True(S.TimeZoneExists("LON"))
    End Sub

    <Fact>
    Public Sub StopSavesStateSettingsAndLog()
        ' Set in memory only, so the assert shows the stop sequence saved it.
        S.ExcelFormat = "xls"
        ' OnStop's calls.
        S.ProcessServiceEvent("Service Stop")
        S.ResetCurrent()
        S.SaveWebStatus(True, True)
        S.AddLog("SERVER", Now, Now, "cViewSERVER12 stopped", 0)
        ' Set just before saving, so the saved stop time falls inside the minute that InRange
        ' allows.
        S.SystemStop = Now
        S.ScheduleState = "Stopped"
        S.SaveVersionSettings(True)

        Assert.Contains("cViewSERVER12 stopped", File.ReadAllText(D & "/cViewLOG.xml"))
        ' The test expects shutdown text now that SaveWebStatus got True as its first argument,
        ' and trial text after start, when it got False.
        Assert.Contains("shutdown at", File.ReadAllText(D & "/Web/livestat.htm"))
        Dim c As New clsSchedule
        c.LoadFile(D & "/cView.xml", "Schedule")
        c.GetVersionSettings()
        Assert.Equal("Stopped", c.ScheduleState)
        Assert.InRange(c.SystemStop, Now.AddMinutes(-1), Now)
        Assert.Equal("xls", c.ExcelFormat)
    End Sub

End Class
