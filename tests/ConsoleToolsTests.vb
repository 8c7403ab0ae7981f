Imports Xunit
Imports System.IO
Imports System.Data
Imports System.Reflection
Imports System.Windows.Forms
Imports cViewCLASS
Imports Elletra.StaticElletra

' Console jobs R6, R7, R8, R10 and R12 through the menu handlers and the clsSchedule calls behind
' them. Message and input boxes the handlers open are answered as a user would.
Public Class ConsoleToolsTests
    Inherits ConsoleFixture

    ''' <summary>
    ''' Each test instance gets its own loopback server. Its port goes into the schedule in the
    ''' constructor, and it is stopped in Dispose. The mail the handlers send lands in its Messages.
    ''' </summary>
    Private ReadOnly Smtp As New LoopbackSmtp

    ' A server schedule with reports sales (1, Region North) and stock (2), collection Month End (3) holding
    ' stock, projects Finance (1) and Stores (2), and mail to the loopback SMTP server.
    Public Sub New()
        ' The pairs are applied in the order given. This way the collection and projects exist
        ' before GetRpt, NewMember and the parameter nodes refer to them by number.
        Apply("SMTP-Server", "127.0.0.1", "SMTPPort", Smtp.Port.ToString, "SMTP-From", "cview@test", "SMTPMethod", "cViewSERVER", "TestMessageTo", "admin@test",
              "LoadNewFile", Report("sales"), "LoadNewFile", Report("stock"), "NewCollection", "Month End", "NewGroup", "Finance", "NewGroup", "Stores",
              "GetRpt", "3", "NewMember", "[2] stock", "GetParmRptID", "1", "GetParm", "{?Region}", "ParmValue", "North")
        Srv.SaveVersionSettings(True)
        ' The window opens on the stored schedule, so that its tree and grid take clicks.
        SetUserReg(SysKey, "Server", D & "\cView.xml")
        ' The window is shown before any test body runs, so every Fact can click its controls.
        ' Answer skips this window when it looks for boxes to answer.
        F.Show()
    End Sub

    ''' <summary>
    ''' The SMTP listener is stopped first, then the fixture's own cleanup runs.
    ''' </summary>
    Public Overrides Sub Dispose()
        Smtp.Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Writes a small report file with one table, a Region parameter and a body that uses
    ''' {?Region}. It returns the path for LoadNewFile, and a test later edits that file in place to
    ''' add a second table.
    ''' </summary>
    Private Function Report(ByVal sName As String) As String
        Dim sFile As String = D & "/rpt/" & sName & ".rpt"
        File.WriteAllText(sFile, "<Report Name=""" & sName & """><Table Name=""Orders"" Server=""SQL1"" Database=""Sales""/>" &
            "<Parameter Name=""Region"" Type=""StringParameter""/><Body>{?Region}</Body></Report>")
        Return sFile
    End Function

    ' Key/value pairs applied by the server as the nodes of one remote request.
    Private Sub Apply(ByVal ParamArray kv() As String)
        ' The array holds name/value pairs, so it must have an even length. With four items, i
        ' takes 0 and 2.
        For i As Integer = 0 To kv.Length - 1 Step 2
            ' Every pair is offered to all three parsers, so one list can mix remote,
            ' version-setting and report nodes.
            Srv.ParseRemoteNode(kv(i), kv(i + 1)) : Srv.ParseVersionSettings(kv(i), kv(i + 1)) : Srv.ParseRptNode(kv(i), kv(i + 1))
        Next
        ' The file is written once, after the last pair.
        Srv.SaveFile(Srv.xmlFile)
    End Sub

    ' Clicks a tree node, as the user does before a menu.
    Private Function Pick(ByVal sTag As String) As TreeNode
        ' Setting SelectedNode raises the tree's own select events, as a user click would. The
        ' node is also returned, so callers can inspect it.
        Pick = Node(sTag)
        CType(Ctl("tvSchedule"), TreeView).SelectedNode = Pick
    End Function

    ' Runs a handler and answers each box it opens with the next reply (a button, or the text
    ' of an input box), "OK" when none is left; returns "caption: text" of each box.
    Private Function Answer(ByVal sHandler As String, ByVal ParamArray sReplies() As String) As List(Of String)
        ' Holds the caption and text of each box, in the order the boxes were answered.
        Dim seen As New List(Of String)
        Dim q As New Queue(Of String)(sReplies)
        ' A WinForms Timer ticks on the UI thread. It keeps firing while a handler's modal box
        ' pumps messages, so it can close that box.
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick, Sub()
                                   ' The open-forms list is copied first, because closing a modal
                                   ' box while iterating would change the collection.
                                   For Each fo As Form In Application.OpenForms.Cast(Of Form).ToArray
                                       ' Skips the main window, hidden forms, and any box already
                                       ' given a result on an earlier tick, so no box is answered
                                       ' twice.
                                       If fo Is F OrElse Not fo.Visible OrElse fo.DialogResult <> DialogResult.None Then Continue For
                                       ' The box text is read from the private field msgbox_text.
                                       ' A form without that field records an empty text.
                                       Dim fi As FieldInfo = fo.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                       seen.Add(fo.Text & ": " & If(fi Is Nothing, "", CStr(fi.GetValue(fo))))
                                       ' Once the replies run out, each further box gets OK. So
                                       ' Answer(handler) with no replies accepts every box.
                                       Dim sReply As String = If(q.Count > 0, q.Dequeue, "OK")
                                       ' Mono's file dialog: the reply is typed as the file name, then Open.
                                       If fo.Text = "Open" Then fo.Controls.OfType(Of ComboBox)()(1).Text = sReply : fo.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick() : Continue For
                                       Dim tb As TextBox = fo.Controls.OfType(Of TextBox).FirstOrDefault
                                       ' A box with a text field takes the reply as its text and
                                       ' is then closed with OK. So for such a box the reply is
                                       ' text, not a button name.
                                       If tb IsNot Nothing Then tb.Text = sReply : sReply = "OK"
                                       ' The reply is parsed as a DialogResult member name:
                                       ' "Cancel" gives DialogResult.Cancel, and "Yes" gives
                                       ' DialogResult.Yes.
                                       fo.DialogResult = CType([Enum].Parse(GetType(DialogResult), sReply), DialogResult)
                                   Next
                               End Sub
            ' The timer starts before Run, so any box the handler opens is answered. The Using
            ' block stops it once the handler returns.
            t.Start()
            Run(sHandler)
        End Using
        Return seen
    End Function

    Private Function Queued() As Integer
        ' Counts the request files waiting in the Remote folder. The tests use it to show whether
        ' a handler queued its change before the tick.
        Return Directory.GetFiles(D & "\Remote", "*.xml").Length
    End Function

    <Fact>
    Public Sub RemoveTakesItemMemberProjectAndParameterValueOffOnTheTick()
        ' The sort is stored before Open, so the tree is built with reports grouped under their
        ' projects.
        SetUserReg(FormKey, "ScheduleSort", "ReportGroup")
        Open()
        Pick("Report:2")
        ' Report 2 is a member of collection 3, so its removal is refused with exactly one box.
        Assert.Equal({"Remove Schedule Item 2: You cannot remove an item that is a member of a collection"}, Answer("mnuRemove_Click"))
        Pick("Report:1")
        ' Cancelling the confirm box must leave nothing queued.
        Answer("mnuRemove_Click", "Cancel")
        Assert.Equal(0, Queued())
        Answer("mnuRemove_Click", "OK")
        Pick("Members:3")
        Answer("mnuRemoveMember_Click", "OK")
        Pick("Group:1")
        Answer("mnuRenameGroup_Click", "Head Office")
        Pick("Group:2")
        Answer("mnuRemoveGroup_Click", "Yes")
        ' Four requests, one each: remove report 1, remove the member, rename project 1, remove
        ' project 2.
        Assert.Equal(4, Queued())

        Dim C As clsSchedule = Tick()
        ' Removing report 1 leaves report 2 and collection 3, so the count is 2. The collection is
        ' empty, project 1 carries its new name, and project 2 no longer has a name.
        Assert.Equal(New Object() {2, 0, "Head Office", ""}, New Object() {C.ReportCount, C.CollectionCount("3"), C.FindGroupName("1"), C.FindGroupName("2")})

        ' A second value of a parameter is removed from the grid; the last one stays.
        Apply("GetParmRptID", "2", "GetParm", "{?Region}", "ParmValue", "East|West")
        Run("mnuRefreshServer_Click")
        Pick("Parm:2")
        Dim dg As DataGrid = CType(Ctl("dgSchedule"), DataGrid)
        ' DataGridCell is (row, column). Row 1 holds the second value, West.
        dg.CurrentCell = New DataGridCell(1, 1)
        Run("mnuRemoveParm_Click")
        Run("SaveDatatoServer")
        ' After the save only East is left in row 0. Removing it again leaves the grid unchanged,
        ' as the assert on row 0 shows.
        dg.CurrentCell = New DataGridCell(0, 1)
        Run("mnuRemoveParm_Click")
        Assert.Equal("{?Region}", Grid.Rows(0)("Property"))
        C = Tick()
        C.FindParm("2", 0)
        Assert.Equal("East", C.ParameterValue)

        ' Two rows that hold the same value save it once.
        Apply("GetParmRptID", "2", "GetParm", "{?Region}", "ParmValue", "East|West")
        Run("mnuRefreshServer_Click")
        Pick("Parm:2")
        ' Row 0 changes from East to West, so both rows hold West before the save.
        Grid.Rows(0)("Value") = "West"
        Run("SaveDatatoServer")
        C = Tick()
        C.FindParm("2", 0)
        Assert.Equal("West", C.ParameterValue)
    End Sub

    ' Insert > Project with no node selected puts the project at the top.
    <Fact>
    Public Sub InsertProjectWithNoNodeSelected()
        Open()
        CType(Ctl("tvSchedule"), TreeView).SelectedNode = Nothing
        Answer("mnuInsertGroup_Click", "Depot")
        ' Projects 1 and 2 already exist, so the new one is numbered 3.
        Assert.Equal("Depot", Tick().FindGroupName("3"))
    End Sub

    <Fact>
    Public Sub RunNowRunLocalRefreshReportAndTestConnection()
        Dim X As clsSchedule = Open()
        Pick("Report:1")
        ' Run Now only queues the run. The output file appears after the tick.
        Answer("mnuRunNow_Click", "OK")
        Tick()
        Assert.True(File.Exists(D & "\Output\sales.rpt"))
        File.Delete(D & "\Output\sales.rpt")
        ' Run Local writes the output without a tick, using the Region value North stored in the
        ' constructor.
        Answer("mnuRunLocal_Click", "OK")
        Assert.Contains("<Value>North</Value>", File.ReadAllText(D & "\Output\sales.rpt"))

        ' Inserts a second table on another server before the parameter. Refresh Report then
        ' records that server in Connect.xml on the next tick.
        File.WriteAllText(D & "/rpt/sales.rpt", File.ReadAllText(D & "/rpt/sales.rpt").Replace("<Parameter", "<Table Name=""Stock"" Server=""SQL2"" Database=""Stock""/><Parameter"))
        Run("mnuRefreshReport_Click")
        Tick()
        Assert.Contains("<ConnectServer>SQL2</ConnectServer>", File.ReadAllText(D & "\Connect.xml"))
        Run("mnuTestConnection_Click")
        ' Test Connection mails exactly one message that names the table and its server.
        Assert.Contains("Table=Stock" & vbCrLf & "Server=SQL2", Smtp.Messages.Single)

        ' An e-mailed item with no address is not sent to run.
        X.ReportDest = "E"
        ' Destination E with no address opens one box and queues nothing.
        Assert.Equal({"Need more information: Please enter an email address to send report to"}, Answer("mnuRunNow_Click"))
        Assert.Equal(0, Queued())
    End Sub

    <Fact>
    Public Sub TheTreeShowsWhatTheServerWroteAtTheNextClick()
        Open()
        Apply("NewTrigger", "Inbox")
        Dim t As Date = Now.AddSeconds(5)
        ' Polls for up to five seconds. Each pass selects the other report, so every pass is a
        ' fresh click that can reload the tree.
        Do While Node("Trigger:Inbox") Is Nothing And Now < t
            Threading.Thread.Sleep(100)
            Pick(If(Node("Report:1").IsSelected, "Report:2", "Report:1"))
        Loop
        Assert.NotNull(Node("Trigger:Inbox"))
    End Sub

    <Fact>
    Public Sub AClickOnTheServerNodeAfterTheServerWroteReloadsTheTreeWithTheServerNodeSelected()
        Open()
        Pick("Report:1")
        Apply("NewTrigger", "Inbox")
        ' RefreshView is a private field of the window. Once it is non-empty, the test treats the
        ' server's write as noticed.
        Dim fView As FieldInfo = GetType(cView.frmcViewMain).GetField("RefreshView", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim t As Date = Now.AddSeconds(5)
        Do While CStr(fView.GetValue(F)) = "" And Now < t
            Threading.Thread.Sleep(100)
        Loop
        Pick("Server")
        Assert.NotNull(Node("Trigger:Inbox"))
        ' The reloaded tree must keep the Server node selected, and Node looks it up anew after
        ' the click.
        Assert.Same(Node("Server"), CType(Ctl("tvSchedule"), TreeView).SelectedNode)
    End Sub

    <Fact>
    Public Sub ARefusedOpenIsNotStoredAndLeavesTheConsoleClosedOnANewStart()
        Pick("Report:1")
        ' The stored server path is cleared first, so the check on it can only pass if the refused
        ' open leaves it empty.
        SetUserReg(SysKey, "Server", "")
        ' Connect.xml is not a schedule, so OpenConnect refuses it.
        Assert.Contains("Invalid Schedule: That is not a valid schedule database file", Answer("OpenConnect", D & "/Connect.xml"))
        Assert.Equal("(Closed)", CType(Ctl("tvSchedule"), TreeView).Nodes(0).Text)
        Run("cmdSave_Click")
        ' Loading the window again is what a new start does. The tree must still show the closed
        ' state.
        Answer("frmcViewMain_Load")
        Assert.Equal("(Closed)", CType(Ctl("tvSchedule"), TreeView).Nodes(0).Text)
        Assert.Equal("", GetUserReg(SysKey, "Server"))
    End Sub

    <Fact>
    Public Sub ListEntriesAreAddedRemovedAndSaved()
        Open()
        Dim sList As String = D & "/List/people.lst"
        File.WriteAllLines(sList, {"ann@test", "bob@test"})
        ' Edit List with this file chosen in its dialog.
        Run("DisplayListFile", sList)
        ' The current list file is set directly, so that Save List writes back to this path.
        GetType(cView.frmcViewMain).GetField("sCurrentListFile", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(F, sList)
        Run("mnuNewListEntry_Click")
        ' The two existing entries fill rows 0 and 1, so the new entry is row 2.
        Grid.Rows(2)("Value") = "cy@test"
        ' Row 0 is ann@test, which is the entry removed.
        CType(Ctl("dgSchedule"), DataGrid).CurrentCell = New DataGridCell(0, 1)
        Run("mnuRemoveListEntry_Click")
        Run("mnuSaveList_Click")
        Assert.Equal({"bob@test", "cy@test"}, File.ReadAllLines(sList))
    End Sub

    <Fact>
    Public Sub MultiRunLinesAreWrittenMovedCommentedRemovedAndRunFromALine()
        Apply("GetRpt", "2", "ReportDestName", "Multirun", "ReportPrompt", D & "/List/stock-mr.txt", "MultiRunParameter", "{?Region}", "MultiRunDest", "Disk", "SaveRpt", "2")
        Open()
        Pick("Multirun:2")
        ' Adds three lines: North at index 0, South at 1 and West at 2.
        For Each sRegion As String In {"North", "South", "West"}
            Pick("NewMultiLine:2")
            GridRow("{?Region}")("Value") = sRegion
            GridRow("FileName")("Value") = D & "/Output/" & sRegion & ".rpt"
            Run("SaveDatatoServer")
        Next
        Pick("MultiLine:2.2")
        Run("mnuMultiLineUp_Click")
        Pick("MultiLine:2.0")
        Run("mnuMultiLineDown_Click")
        Pick("MultiLine:2.1")
        Run("mnuRemoveMultiLine_Click")
        Pick("MultiLine:2.0")
        Run("mnuNewMultiComment_Click")
        ' The comment text is stored behind "//", so " checked" becomes the line "// checked".
        GridRow("Comment")("Value") = " checked"
        Run("SaveDatatoServer")
        Dim sLines() As String = File.ReadAllLines(D & "/List/stock-mr.txt")
        Assert.Equal(3, sLines.Length)
        ' Each line starts with the quoted parameter, its value and the destination.
        Assert.StartsWith("""{?Region}"",""West"",""Disk""", sLines(0))
        Assert.StartsWith("""{?Region}"",""South""", sLines(1))
        Assert.Equal("// checked", sLines(2))

        Pick("Multirun:2")
        Pick("MultiLine:2.1")
        Run("mnuMultiRunFrom_Click")
        Tick()
        Assert.Equal({"South.rpt"}, Directory.GetFiles(D & "/Output").Select(Function(s) Path.GetFileName(s)))
    End Sub

    <Fact>
    Public Sub MultiRunNewLineFromTheMenuIsTheLineRunFrom()
        Apply("GetRpt", "2", "ReportDestName", "Multirun", "ReportPrompt", D & "/List/stock-mr.txt", "MultiRunParameter", "{?Region}", "MultiRunDest", "Disk", "SaveRpt", "2")
        Open()
        Pick("Multirun:2")
        For Each sRegion As String In {"North", "Late"}
            ' The second line comes from the menu handler rather than the tree node. Run From then
            ' uses that new line with no pick.
            If sRegion = "North" Then Pick("NewMultiLine:2") Else Run("mnuNewMultiLine_Click")
            GridRow("{?Region}")("Value") = sRegion
            GridRow("FileName")("Value") = D & "/Output/" & sRegion & ".rpt"
            Run("SaveDatatoServer")
        Next
        Run("mnuMultiRunFrom_Click")
        Tick()
        Assert.Equal({"Late.rpt"}, Directory.GetFiles(D & "/Output").Select(Function(s) Path.GetFileName(s)))
    End Sub

    <Fact>
    Public Sub ToolRequestsChangeTheServerOnItsTick()
        ' An existing remote user is written first, so the reset can be seen to remove it.
        File.WriteAllText(D & "\Users.xml", "<UserDoc><UserNode><RemoteUser>old</RemoteUser></UserNode></UserDoc>")
        Open()
        For Each sHandler As String In {"mnuRefreshPrinter_Click", "mnuDebugOn_Click", "mnuSuspendReports_Click", "mnuWriteEventLogs_Click", "mnuResetRemUsers_Click", "mnuSendTestMessage_Click"}
            Run(sHandler)
        Next
        ' One tick applies every queued tool request. Debug reads back as 1, and reports are
        ' halted.
        Dim C As clsSchedule = Tick()
        Assert.Equal(New Object() {1, True, True}, New Object() {Srv.ServerDebug, Srv.HaltReports, C.WriteEventFiles})
        Assert.Equal(Drawing.Printing.PrinterSettings.InstalledPrinters.Count, C.CountPrinters)
        Assert.DoesNotContain("<RemoteUser>old", File.ReadAllText(D & "\Users.xml"))
        Assert.Equal({"cViewSERVER Test Message"}, Smtp.Subjects)

        ' Running Write Event Logs a second time turns it off again.
        For Each sHandler As String In {"mnuDebugOff_Click", "mnuResumeReports_Click", "mnuWriteEventLogs_Click"}
            Run(sHandler)
        Next
        C = Tick()
        Assert.Equal(New Object() {0, False, False}, New Object() {Srv.ServerDebug, Srv.HaltReports, C.WriteEventFiles})
    End Sub

    <Fact>
    Public Sub LocalToolsPurgeSaveAndMail()
        Dim X As clsSchedule = Open()
        File.WriteAllText(D & "/Backup/cView20200101.xml", "")
        ' The old file's write time is set years back, while the other keeps the current time.
        ' Purge removes only the old one.
        File.SetLastWriteTime(D & "/Backup/cView20200101.xml", New Date(2020, 1, 1))
        File.WriteAllText(D & "/Backup/cView20991231.xml", "")
        Run("mnuPurgeBackup_Click")
        Assert.Equal({"cView20991231.xml"}, Directory.GetFiles(D & "/Backup").Select(Function(s) Path.GetFileName(s)))
        Answer("mnuSaveDiagnostics_Click")
        ' Save Diagnostics copies cView.xml into a subfolder of Diagnostics.
        Assert.Single(Directory.GetFiles(D & "/Diagnostics", "cView.xml", SearchOption.AllDirectories))
        Answer("mnuSetTackTrace_Click")
        Assert.True(X.StackTrace)

        X.LogEmailTo = "stats@test"
        Answer("mnuSendStats_Click")
        ' Sending the schedule files asks for confirmation, answered Yes, and then reports
        ' success. That makes two boxes.
        Assert.Equal({"Send Files: Confirm you want to send the schedule files to Contoso Systems?", "Send Files: Files sent to Contoso Systems"}, Answer("mnuSendChelsea_Click", "Yes"))
        ' The statistics mail is message 0, so message 1 is the support mail with Connect.xml
        ' attached.
        Assert.Contains("filename=Connect.xml", Smtp.Messages(1))
        ' Process Mail sends what waits in the Outbox beside the cViewMAIL program.
        X.InsertServerApplication("cViewMAIL", D & "/mail/cViewMAIL.exe")
        Directory.CreateDirectory(D & "/mail/Outbox")
        Dim M As New clsCViewMAIL
        ' The message is saved into the Outbox, which sits in the folder of the cViewMAIL path
        ' inserted above.
        M.ClearMsg() : M.Server = "127.0.0.1" : M.MsgFrom = "cview@test" : M.MsgTo = "ops@test" : M.MsgSubject = "Queued"
        M.SaveMsg(D & "/mail/Outbox/Mail10000.xml")
        Run("mnuProcessMail_Click")
        ' Processing sends the queued message after the two earlier mails and then empties the
        ' Outbox.
        Assert.Equal({"cViewSERVER Statistics report", "Support Files from srv1", "Queued"}, Smtp.Subjects)
        Assert.Empty(Directory.GetFiles(D & "/mail/Outbox"))
    End Sub

    <Fact>
    Public Sub ViewsShowDrivesIconsDomainsCalendarAndHideMembers()
        Apply("GetRpt", "1", "ReportEmail", "ann@sales.test;bob@hq.test", "NextRun", "2030-01-07 09:00:00", "SaveRpt", "1")
        Open()
        Run("mnuShowDrives_Click")
        ' The drive list shows "/", the root on this platform.
        Assert.Contains(Grid.Rows.Cast(Of DataRow), Function(r) r("Value").ToString = "/")
        Run("mnuShowIcons_Click")
        ' Running the handler twice still leaves a single Icons node.
        Run("mnuShowIcons_Click")
        Assert.Single(CType(Ctl("tvSchedule"), TreeView).Nodes.Cast(Of TreeNode).Where(Function(n) n.Text = "Icons"))
        Run("mnuViewDestinationDomains_Click")
        ' One domain per address, in the order of the e-mail list.
        Assert.Equal({"sales.test", "hq.test"}, Grid.Rows.Cast(Of DataRow).Select(Function(r) r("Value").ToString))
        Pick("Report:1")
        Run("mnuViewCalendar_Click")
        ' The calendar grid holds 23 rows, and row 3 is one week after NextRun.
        Assert.Equal(New Object() {23, "2030-01-14 09:00:00"}, New Object() {Grid.Rows.Count, Grid.Rows(3)("Value")})

        Run("mnuHideMembers_Click")
        Assert.Equal("True", GetUserReg(FormKey, "HideMembers"))
        Run("LoadRptTree")
        ' With HideMembers stored, a reloaded tree puts report 2 under a Members node.
        Assert.Equal("Members", Pick("Report:2").Parent.Text)
    End Sub

    ' Each sort key orders the schedule tree (the latest run first).
    <Theory>
    <InlineData("mnuSortName_Click", "3,1,2")>
    <InlineData("mnuSortScheduleID_Click", "1,2,3")>
    <InlineData("mnuSortLastRun_Click", "2,")>
    Public Sub SortOrdersTheScheduleTree(ByVal sHandler As String, ByVal sOrder As String)
        ' Only report 2 gets a last run, so it comes first under that sort. The rest of the order
        ' is not checked.
        Apply("GetRpt", "2", "LastRun", "2030-01-01 00:00:00", "SaveRpt", "2")
        Open()
        Run(sHandler)
        Dim nSchedule As TreeNode = CType(Ctl("tvSchedule"), TreeView).Nodes(0).Nodes(0)
        ' Substring(7) drops the seven-character tag prefix, such as "Report:", leaving the id. By
        ' name, Month End sorts before sales and stock, which gives 3,1,2.
        Assert.StartsWith(sOrder, String.Join(",", nSchedule.Nodes.Cast(Of TreeNode).Select(Function(n) n.Tag.ToString.Substring(7))))
    End Sub

    ' Every wrong entry is refused with its own error and no licence file is written.
    <Theory>
    <InlineData("", "R1234", "Activate Product: You must enter a name for the license file")>
    <InlineData("AB", "R1234", "Activate Product: License name too short")>
    <InlineData("Test Co", "R1234", "Activate Product (Error=01): Invalid Activation Code")>
    <InlineData("Test Co", "R1ABCDEFGHIXX132900100", "Activate Product (Error=02): Invalid Activation Code")>
    <InlineData("Test Co", "R1ABCDEFGHIXX132900141", "Registration Error=03: Invalid Activation code")>
    <InlineData("Test Co", "R1ABCDEFGHIXX012000144", "Registration Error=04: Expired Activation code")>
    <InlineData("Test Co", "R1ABCDEFGHIXX1229ABC18", "Activate Product Error=05: Invalid Activation code")>
    <InlineData("Test Co", "XXABCDEFGHIXX122900169", "Activate Product Error=06: Invalid Activation code")>
    Public Sub ActivateProductRefusesEachWrongEntry(ByVal sName As String, ByVal sCode As String, ByVal sError As String)
        Open()
        Run("mnuActivateProd_Click")
        GridRow("License Name")("Value") = sName
        GridRow("Activation Code")("Value") = sCode
        ' Each wrong entry opens exactly one box with its own message.
        Assert.Equal({sError}, Answer("SaveDatatoServer"))
        Assert.Empty(Directory.GetFiles(D, "license*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub BlackListAndPurchaseReportWhatIsNotThere()
        Open()
        ' The download is pointed at a closed port of this machine, so no lookup leaves it.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:9")
        Assert.StartsWith("Error Retrieving BlackList: ", Answer("mnuGetBlackList_Click").Single)
        ' A failed download writes no licence file.
        Assert.False(File.Exists(D & "\License.000"))
        Dim R As New clsReseller With {.ResellerSite = ""}
        R.SaveXML(D & "\Reseller.xml")
        ' An empty reseller site stops Purchase with a single box.
        Assert.Equal({"cView: Reseller site information not available"}, Answer("mnuPurchase_Click"))
    End Sub

End Class
