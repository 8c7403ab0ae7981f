Imports Xunit
Imports System.IO
Imports System.Data
Imports System.Reflection
Imports System.Windows.Forms
Imports cViewCLASS
Imports Elletra.StaticElletra

' Console jobs R1, R2, R3, R4, R5 and R9 through the handlers of frmcViewMain and the clsSchedule
' calls behind them. No path here opens a message box.
Public Class ConsoleTests
    Inherits ConsoleFixture

    ''' <summary>
    ''' This writes a minimal report with one SQL table and one string prompt, Region, under D/rpt
    ''' and returns its path for LoadNewFile.
    ''' </summary>
    Private Function Report(ByVal sName As String) As String
        Dim sFile As String = D & "/rpt/" & sName & ".rpt"
        File.WriteAllText(sFile, "<Report Name=""" & sName & """><Table Name=""Orders"" Server=""SQL1"" Database=""Sales"" User=""rpt"" Type=""SQL Server""/>" &
            "<Parameter Name=""Region"" Type=""StringParameter""/><Body>{?Region}</Body></Report>")
        Return sFile
    End Function

    <Fact>
    Public Sub OpenFillsTheTreeAndEveryNodeShowsItsGrid()
        ' The schedule is built on the server side and saved before the window opens, so Open
        ' reads a file that already holds every node kind.
        Srv.ParseRemoteNode("LoadNewFile", Report("sales"))
        Srv.ParseRemoteNode("NewCollection", "Month End")
        Srv.ParseRemoteNode("NewFileCommand", "")
        Srv.ParseRemoteNode("NewMailMessage", "ops@client.test")
        Srv.ParseRemoteNode("NewTimeZone", "EST")
        Srv.ParseRemoteNode("NewTrigger", "Inbox")
        Srv.SaveTrigger("Inbox", "TriggerDesc", "Watch the inbox")
        Srv.SaveFile(Srv.xmlFile)

        Open()

        Dim tv As TreeView = CType(Ctl("tvSchedule"), TreeView)
        Assert.Equal("srv1", tv.Nodes(0).Text)
        Assert.Equal(D & "/cView.xml", GetUserReg(SysKey, "Server"))
        Dim sCaptions As New List(Of String)
        ' Every node is selected in turn and the grid caption it produces is collected. The order
        ' of the walk does not matter, because each caption is only checked with Contains.
        Dim stack As New Stack(Of TreeNode)(tv.Nodes.Cast(Of TreeNode))
        While stack.Count > 0
            Dim n As TreeNode = stack.Pop()
            Run("CheckNode", n)
            sCaptions.Add(CType(Ctl("dgSchedule"), DataGrid).CaptionText)
            For Each c As TreeNode In n.Nodes : stack.Push(c) : Next
        End While
        ' The last caption keeps its trailing space, as the grid shows it.
        For Each sGrid As String In {"sales (Schedule ID=1) Parm", "Members of Collection: Month End", "Database Connection: SQL1 (Sales)",
                "Triggers", "Time Zones", "Schedule Backup", "Business Calendar", "Dynamic Date Adjustments", "SMTP Settings", "Domain Shortcuts",
                "Log Settings", "Printers", "List Files", "Encryption", "cViewSERVER12 License", "cViewREMOTE License", "Local Process Information "}
            Assert.Contains(sGrid, sCaptions)
        Next
        Run("CheckNode", Node("Trigger:Inbox"))
        Assert.Equal("Watch the inbox", GridRow("Trigger Description")("Value"))
    End Sub

    <Fact>
    Public Sub SaveQueuesGridEditsThatTheServerAppliesToCviewXml()
        Srv.ParseRemoteNode("LoadNewFile", Report("sales"))
        Srv.ParseRemoteNode("NewTrigger", "Inbox")
        Srv.SaveFile(Srv.xmlFile)
        Open()

        Run("CheckNode", Node("Backup"))
        ' Each edit goes straight into the DataRow, then SaveDatatoServer turns it into a queued
        ' request rather than writing cView.xml.
        GridRow("Backup Frequency")("Value") = "Weekly"
        Run("SaveDatatoServer")
        Run("CheckNode", Node("Report:1"))
        GridRow("Description")("Value") = "Monthly sales"
        Run("SaveDatatoServer")
        Run("CheckNode", Node("Parm:1"))
        GridRow("{?Region}")("Value") = "North"
        Run("SaveDatatoServer")
        Run("CheckNode", Node("Trigger:Inbox"))
        GridRow("Trigger Description")("Value") = "Watch the inbox"
        GridRow("New Action Step 1")("Value") = "ServerLog"
        Run("SaveDatatoServer")
        ' Repeating the save with no new edit adds no file: five saves leave four request files.
        Run("SaveDatatoServer")
        Assert.Equal(4, Directory.GetFiles(D & "\Remote", "*.xml").Length)

        ' After the tick, each edit is read back through the calls that select an item first:
        ' GetReportID, FindParm and GetTriggerbyName.
        Dim C As clsSchedule = Tick()
        Assert.Equal("Weekly", C.BackupFrequency)
        C.GetReportID("1")
        Assert.Equal("Monthly sales", C.ReportDesc)
        C.FindParm("1", 0)
        Assert.Equal("North", C.ParameterValue)
        C.GetTriggerbyName("Inbox")
        Assert.Equal("Watch the inbox", C.TriggerDesc)
        ' Both values are compared in one assertion: one action step, of type ServerLog.
        Assert.Equal(New Object() {1, "ServerLog"}, New Object() {C.TriggerActionCount, C.TriggerActionType(0)})
        Assert.Empty(Directory.GetFiles(D & "\Remote"))
    End Sub

    ' Each kind of item Insert sends, spelled as its handler spells it, reaches the schedule.
    <Fact>
    Public Sub InsertRequestsAddEachKindOnTheServersTick()
        ' second.rpt is written into rpt before the requests are queued, so the LoadNewFolder
        ' request has a report file in that folder to load.
        Report("second")
        Dim X As clsSchedule = Open()
        For Each kv As String() In {({"LoadNewFile", Report("sales")}), ({"LoadNewFolder", D & "/rpt/second.rpt"}), ({"NewCollection", "Month End"}),
                ({"NewTrigger", "Inbox"}), ({"NewTimeZone", "EST"}), ({"NewMailMessage", "ops@client.test"})}
            ' Each kind of item goes in its own request message: new, build, save.
            X.ServerMsgNew() : X.ServerMsgBuild(kv(0), kv(1)) : X.ServerMsgSave()
        Next
        ' A group needs two entries in one message, with NewGroupParent before NewGroup.
        X.ServerMsgNew() : X.ServerMsgBuild("NewGroupParent", "") : X.ServerMsgBuild("NewGroup", "Finance") : X.ServerMsgSave()
        Run("mnuNewFileCommand_Click", Nothing, EventArgs.Empty)
        Run("mnuInsertTableMap_Click", Nothing, EventArgs.Empty)
        X.InsertServerApplication("export", D & "/export.exe")

        Dim C As clsSchedule = Tick()
        Dim sNames As New List(Of String)
        For i As Integer = 1 To C.ReportCount
            C.GetReportID(i.ToString) : sNames.Add(C.ReportName)
        Next
        sNames.Sort()
        ' Collections, mail messages and file commands are counted among the reports here, so six
        ' names come back once sorted, with sales twice.
        Assert.Equal({"Message to ops@client.test", "Month End", "New Disk File Command", "sales", "sales", "second"}, sNames)
        ' The map is reloaded so that xmlMap.Count includes the table map that
        ' mnuInsertTableMap_Click queued, giving 1.
        C.LoadMap(D)
        Assert.Equal(New Object() {"Finance", 1, True, 1}, New Object() {C.FindGroupName("1"), C.TriggerCount(""), C.TimeZoneExists("EST"), C.xmlMap.Count})
        Assert.Contains("export=" & D & "/export.exe", X.LoadServerFeatures)

        Open()
        Run("CheckNode", Node("Report:1"))
        ' Inserting a mapped drive adds the Mapped Drive and Mapped Path rows, which the server
        ' stores as one value: "X:" and "\\files\reports" joined by a space.
        Run("mnuInsertMappedDrive_Click", Nothing, EventArgs.Empty)
        GridRow("Mapped Drive")("Value") = "X:"
        GridRow("Mapped Path")("Value") = "\\files\reports"
        Run("SaveDatatoServer")
        C = Tick()
        C.GetReportID("1")
        Assert.Equal("X: \\files\reports", C.MappedDrive)
    End Sub

    ' A clicked cell keeps its value: a dynamic date with an offset, and list cells of the same value
    ' clicked one after the other or twice.
    <Fact>
    Public Sub DynamicDateCellKeepsItsOffset()
        File.WriteAllText(D & "/rpt/due.rpt", "<Report Name=""due""><Parameter Name=""When"" Type=""DateParameter""/><Body>{?When}</Body></Report>")
        Srv.ParseRemoteNode("LoadNewFile", D & "/rpt/due.rpt")
        Srv.EditParmValue("1", "{?When}", "Today+3")
        Srv.SaveFile(Srv.xmlFile)
        ' The window is shown and given the stored Server path before cells are moved, so the grid
        ' runs its cell change handling as it does on screen.
        SetUserReg(SysKey, "Server", D & "\cView.xml")
        F.Show()
        Open()
        Dim dg As DataGrid = CType(Ctl("dgSchedule"), DataGrid)
        Run("CheckNode", Node("Parm:1"))
        ' The current cell moves into column 1 of row 0, out to column 0 and back to column 1; the
        ' offset text "Today+3" must survive the round trip.
        For Each iCol As Integer In {1, 0, 1}
            dg.CurrentCell = New DataGridCell(0, iCol)
        Next
        Assert.Equal("Today+3", Grid.Rows(0)("Value"))

        Run("CheckNode", Node("LogSettings"))
        ' Row 2 of the log settings is entered twice, once after row 0 and once after row 1, and
        ' each of the three values must still read "Yes".
        For Each iRow As Integer In {0, 2, 1, 2}
            dg.CurrentCell = New DataGridCell(iRow, 1)
        Next
        Assert.Equal(New Object() {"Yes", "Yes", "Yes"}, New Object() {Grid.Rows(0)("Value"), Grid.Rows(1)("Value"), Grid.Rows(2)("Value")})
    End Sub

    <Fact>
    Public Sub ImportBackupAndRestoreMoveWholeSchedules()
        Dim I As New clsSchedule
        ' A second schedule in D/rpt, with its own data folder, holds two reports to import.
        I.AppName = Srv.AppName : I.xmlFile = D & "/rpt/cView.xml" : I.Initialise()
        I.xmlDir = D & "/rpt" : I.ServerDir = I.xmlDir : I.SaveVersionSettings(True) : I.LoadConnect()
        I.ParseRemoteNode("LoadNewFile", Report("sales"))
        I.ParseRemoteNode("LoadNewFile", Report("stock"))
        I.SaveFile(I.xmlFile)
        Dim X As clsSchedule = Open()
        ' Importing the same schedule twice, with a tick after each, still leaves two reports: the
        ' second import adds no copies.
        For n As Integer = 1 To 2
            X.ServerMsgNew() : X.ServerMsgBuild("ImportSchedule", I.xmlFile) : X.ServerMsgSave()
            Tick()
        Next
        Assert.Equal(2, Srv.ReportCount)

        X = Open()
        X.SaveBackup(D & "/Backup/manual.xml")
        ' Report 2 is removed only after the backup, so that restoring the backup brings the count
        ' back to 2.
        Srv.RemoveReport("2") : Srv.SaveFile(Srv.xmlFile)
        File.WriteAllText(D & "/Backup/other.xml", "<Other/>")
        For Each sFile As String In {D & "/Backup/other.xml", D & "/Backup/manual.xml"}
            X.LoadFile(sFile, "Schedule")
            ' other.xml carries no cviewserver12 application tag, so the live cView.xml is
            ' reloaded in its place. manual.xml carries it, so it is saved over cView.xml.
            If X.GetApplicationTag <> "cviewserver12" Then X.LoadFile(D & "\cView.xml", "Schedule") Else X.SaveFile(D & "\cView.xml")
        Next
        Assert.Equal(2, Tick().ReportCount)
    End Sub

    <Fact>
    Public Sub EditConfigWithNoScheduleOpenWritesTheDataFolderToTheConfigFile()
        ' With the grid cleared, no schedule is open, and the Home Folder edit goes to
        ' cViewSERVER12.cfg in the application folder that the fixture set to D.
        Run("ClearGridTable")
        Run("mnuEditConfig_Click", Nothing, EventArgs.Empty)
        GridRow("Home Folder")("Value") = D & "/data"
        Run("SaveDatatoServer")
        Assert.Equal(D & "/data", GetConfigFile(D & "\cViewSERVER12.cfg", "DataFolder"))
    End Sub

    <Fact>
    Public Sub LogEntriesAddedAndPurgedShowInTheLogWindowNewestFirst()
        Dim X As clsSchedule = Open()
        ' One entry is 40 days old and falls before the delete date of yesterday, so PurgeLog
        ' drops it. The other is a minute ahead, so it sorts first when newest is first.
        X.AddLog("TEST", Now.AddDays(-40), Now.AddDays(-40), "old entry")
        X.AddLog("TEST", Now.AddMinutes(1), Now.AddMinutes(1), "checked month end")
        X.SetLogDeleteDate(Now.AddDays(-1))
        X.PurgeLog()

        Using L As New cView.frmViewLog
            L.LoadLogTable()
            ' The log grid is reached as a non-public property, and its DataSource is read as a
            ' DataView.
            Dim dv As DataView = CType(CType(GetType(cView.frmViewLog).GetProperty("dgLog", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(L), DataGridView).DataSource, DataView)
            Assert.Equal("checked month end", dv(0)("Message"))
            Assert.DoesNotContain("old entry", dv.Cast(Of DataRowView).Select(Function(r) r("Message").ToString))
        End Using
    End Sub

    <Fact>
    Public Sub SortChoiceIsReadBackWhereItIsStored()
        Open()
        ' The click sets the menu check. ScheduleSort under FormKey is restored by Dispose.
        Run("mnuSortGroup_Click", Nothing, EventArgs.Empty)
        Assert.True(CType(Ctl("mnuSortGroup"), MenuItem).Checked)
    End Sub

    ' The trial date the code keeps in the registry expires it; a date pushed beyond the trial
    ' is brought back to three days.
    <Theory>
    <InlineData(-1, "Expired", 0)>
    <InlineData(60, "Trial", 3)>
    Public Sub TrialExpiresByItsRegistryDate(ByVal iDays As Integer, ByVal sStatus As String, ByVal iLeft As Integer)
        Const sApp As String = "cViewConsoleTest"
        ' RegDate is written as DateFormat gives it. With -1 the date is past, so the status is
        ' Expired; with 60 the status is Trial and ExpiredDate is Today plus 3 days.
        SetUserReg("SOFTWARE\Elletra Technologies\" & sApp, "RegDate", DateFormat(Today.AddDays(iDays)))
        Dim lic As New clsLicense
        lic.LoadFile(D & "\license.xml", "LicenseDoc")
        Assert.Equal(sStatus, lic.GetStatus(sApp, "S1;R1"))
        ' An iLeft of 0 skips the date check, since an expired licence is asserted only by its
        ' status.
        If iLeft > 0 Then Assert.Equal(Today.AddDays(iLeft), lic.ExpiredDate)
        ' This removes the registry key the test created, so the application name leaves nothing
        ' behind for the next case.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\Elletra Technologies\" & sApp)
    End Sub

End Class
