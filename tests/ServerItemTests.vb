Imports Xunit
Imports System.IO
Imports cViewCLASS
Imports Elletra.StaticElletra

' Server jobs S4 (other items when due, file triggers) and S5 (mail), through the clsSchedule calls
' that the tick, the remote requests and OnStart make, on a temporary data folder; mail goes to a
' loopback SMTP server started here.
Public Class ServerItemTests
    Implements IDisposable

    ''' <summary>
    ''' Each test works in its own random temp folder, which Dispose deletes after stopping the SMTP
    ''' listener.
    ''' </summary>
    Private ReadOnly D As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly S As New clsSchedule
    Private ReadOnly Smtp As New LoopbackSmtp

    Public Sub New()
        ' in/a.txt, written last with the text new, is the source most file, mail and trigger
        ' tests use; out receives copies and script output.
        For Each sSub As String In {"Web", "Output", "html", "Remote", "Mail", "List", "Backup", "Log", "batch", "in", "out"}
            Directory.CreateDirectory(Path.Combine(D, sSub))
        Next
        S.xmlFile = D & "\cView.xml"
        S.Initialise()
        S.GetVersionSettings()
        S.xmlDir = D : S.ServerDir = D : S.WebFolder = D & "\Web"
        ' Mail settings point at the loopback listener and are saved before the log is set up.
        S.SMTPServer = "127.0.0.1" : S.SMTPPort = Smtp.Port : S.SMTPFrom = "cview@server.test"
        S.SaveVersionSettings(True)
        S.InitialiseLog()
        File.WriteAllText(D & "/in/a.txt", "new")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Smtp.Dispose()
        Directory.Delete(D, True)
    End Sub

    ''' <summary>
    ''' Writes a shell script, .bat-named where an item expects that, and marks it executable; these
    ''' tests need sh and chmod on the host.
    ''' </summary>
    Private Function Script(ByVal sName As String, ByVal sBody As String) As String
        Dim sFile As String = D & "/" & sName
        File.WriteAllText(sFile, "#!/bin/sh" & vbLf & sBody & vbLf)
        Process.Start("chmod", "+x """ & sFile & """").WaitForExit()
        Return sFile
    End Function

    ' An item as the console adds it (LoadNewFile, NewFileCommand, NewMailMessage, NewCollection),
    ' left loaded in S for its settings; bDue schedules it a day late.
    Private Function NewItem(ByVal sKey As String, ByVal sText As String, ByVal bDue As Boolean) As String
        ' ParseRemoteNode applies one console request to S directly and leaves the new item
        ' current, so its ID is read straight after.
        S.ParseRemoteNode(sKey, sText)
        Dim sID As String = S.ReportID
        ' Due settings change only the current item in memory, so callers still call SaveReport; a
        ' NextRun a day back makes ProcessSchedule take it as due.
        If bDue Then S.ReportSchedule = "Y" : S.ReportFrequency = "Day(s)" : S.NextRun = DateTimeFormat(Now.AddDays(-1))
        Return sID
    End Function

    Private Function LastRunMsg(ByVal sID As String) As String
        S.GetReportID(sID)
        Return S.LastRunMsg
    End Function

    <Fact>
    Public Sub DueProgramItemsRunOnTheTickAndMailTheirNotices()
        Dim sOut As String = D & "/out/ran.txt"
        ' All programs append to one file, so the asserted line order is the order in which the
        ' items ran.
        Script("job.bat", "echo batch >> " & sOut)
        ' Server.xml maps application names to programs: MyApp takes a job file path as its
        ' argument, and cViewBATCH an argument naming a file, possibly with a leading @, whose
        ' RemoteID line rptapp.sh copies after turning backslashes into slashes.
        File.WriteAllText(D & "/Server.xml", "<ServerDoc><ApplicationEntry><ApplicationName>MyApp</ApplicationName><ApplicationEXE>" &
            Script("app.sh", "printf 'app %s\n' ""$1"" >> " & sOut) & "</ApplicationEXE></ApplicationEntry>" &
            "<ApplicationEntry><ApplicationName>cViewBATCH</ApplicationName><ApplicationEXE>" &
            Script("rptapp.sh", "grep RemoteID ""$(printf '%s' ""${1#@}"" | tr '\\' '/')"" >> " & sOut) & "</ApplicationEXE></ApplicationEntry></ServerDoc>")
        ' The job file's path contains a space, yet it must reach app.sh as a single argument.
        File.WriteAllText(D & "/my job.xml", "<Job><Application>MyApp</Application></Job>")
        Dim sBat As String = NewItem("LoadNewFile", D & "/job.bat", True)
        S.EmailNotifyTo = "ops@client.test" : S.SaveReport(sBat, True)
        Dim sApp As String = NewItem("LoadNewFile", D & "/my job.xml", True)
        S.SaveReport(sApp, True)
        Dim sRpt As String = NewItem("LoadNewFile", D & "/job.bat", True)
        ' Switching file and application makes this item run through cViewBATCH rather than as a
        ' program.
        S.ReportFile = D & "/sales.rpt" : S.ItemApplication = "cViewBATCH" : S.SaveReport(sRpt, True)
        Dim sBad As String = NewItem("LoadNewFile", D & "/job.bat", True)
        ' missing.bat does not exist, so the item fails and EmailErrorTo gets the Error Processing
        ' mail.
        S.ReportFile = D & "/missing.bat" : S.EmailErrorTo = "ops@client.test" : S.SaveReport(sBad, True)

        ' All four items are due; they run in the order they were added.
        S.ProcessSchedule()

        Assert.Equal({"batch", "app " & D & "/my job.xml", "RemoteID=" & sRpt}, File.ReadAllLines(sOut))
        Assert.Equal("Success with program: " & D & "/job.bat", LastRunMsg(sBat))
        Assert.InRange(CDate(S.NextRun), Now, Now.AddDays(1))
        Assert.Equal("ERROR: Cannot find file=" & D & "/missing.bat", LastRunMsg(sBad))
        ' Both subjects end in job, the name taken from job.bat when each item was added; the
        ' failed item's later file change does not alter it.
        Assert.Equal({"Completed Processing: " & sBat & ": job", "Error Processing " & sBad & ": job"}, Smtp.Subjects)
    End Sub

    ''' <summary>
    ''' Each row gives command, destination subfolder, replace rule, the start of the expected
    ''' message, and path=text pairs for afterwards, where an empty text means the file is absent.
    ''' </summary>
    <Theory>
    <InlineData("Copy File", "out", "Skip", "Completed copy", "in/a.txt=new|out/a.txt=old")>
    <InlineData("Copy File", "out", "Replace", "Completed copy", "in/a.txt=new|out/a.txt=new|out/a,1.txt=comma")>
    <InlineData("Move File", "out", "Replace", "Completed move", "in/a.txt=|out/a.txt=new|out/a,1.txt=comma")>
    <InlineData("Move File", "out", "Skip", "Completed move", "in/a.txt=new|out/a.txt=old")>
    <InlineData("Rename File", "", "Skip", "Completed rename", "in/a.txt=|in/b.txt=new|in/a,1.txt=comma")>
    <InlineData("Delete File", "", "Skip", "Completed Delete", "in/a.txt=|out/a.txt=old")>
    <InlineData("Copy File", "", "Skip", "ERROR: No destination folder specified", "in/a.txt=new")>
    <InlineData("Zap File", "out", "Skip", "ERROR: Do not recognise file command=Zap File", "in/a.txt=new")>
    Public Sub FileCommandRules(ByVal sCommand As String, ByVal sTo As String, ByVal sReplace As String, ByVal sMsg As String, ByVal sFiles As String)
        ' out/a.txt starts as old: Skip keeps it, Replace overwrites it with new.
        File.WriteAllText(D & "/out/a.txt", "old")
        ' A name with a comma keeps it.
        File.WriteAllText(D & "/in/a,1.txt", "comma")
        Dim sID As String = NewItem("NewFileCommand", "", False)
        S.DiskFileCommand = sCommand : S.DiskFileFrom = D & "/in/a*.txt" : S.DiskFileReplaceExisting = sReplace
        If sTo <> "" Then S.DiskFileTo = D & "/" & sTo
        S.DiskFileEditFrom = "a.txt" : S.DiskFileEditTo = "b.txt"
        S.SaveReport(sID, True)

        S.ProcessScheduleItem(sID)

        Assert.StartsWith(sMsg, LastRunMsg(sID))
        For Each sFile As String In sFiles.Split("|"c)
            Dim aPart() As String = sFile.Split("="c)
            Assert.Equal(aPart(1), If(File.Exists(D & "/" & aPart(0)), File.ReadAllText(D & "/" & aPart(0)), ""))
        Next
    End Sub

    <Fact>
    Public Sub DueMailItemsGoToTheSettingsServerWithLogin()
        ' Credentials go on S in memory only; the password is expected among the listener's logins
        ' in base64, the form SMTP AUTH LOGIN sends.
        S.SMTPUser = "mailer" : S.SMTPPassword = "secret"
        File.WriteAllText(D & "/List/staff.txt", "ann@client.test" & vbLf & "bob@client.test" & vbLf)
        ' The address given here is replaced by the address file set next; the To line holds only
        ' the file's two addresses.
        Dim sMsg As String = NewItem("NewMailMessage", "nobody@client.test", True)
        S.EmailAddressType = "Address File" : S.EmailAddressFile = D & "/List/staff.txt"
        S.EmailReportSubject = "Weekly" : S.EmailReportMessage = "Hello" : S.MailAttach = D & "/in/a.txt"
        S.SaveReport(sMsg, True)
        Dim sDir As String = NewItem("NewFileCommand", "", True)
        ' List Directory mails a listing of the matching files; the full path of in/a.txt appears
        ' in the body.
        S.DiskFileCommand = "List Directory" : S.DiskFileFrom = D & "/in/*.txt"
        ' A name in angle brackets is a list file under List; its addresses join the one given
        ' directly, which then appears only once.
        S.EmailReportTo = "ann@client.test;<staff.txt>" : S.EmailReportSubject = "Files"
        S.SaveReport(sDir, True)

        S.ProcessSchedule()

        Assert.Equal({"Weekly", "Files"}, Smtp.Subjects)
        Assert.Contains("To: ann@client.test, bob@client.test", Smtp.Messages(0))
        Assert.Contains("Hello", Smtp.Messages(0))
        Assert.Contains("filename=a.txt", Smtp.Messages(0))
        Assert.Contains(D & "/in/a.txt", Smtp.Messages(1))
        Assert.Contains("To: ann@client.test, bob@client.test", Smtp.Messages(1))
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("secret")), Smtp.Logins)
    End Sub

    <Fact>
    Public Sub SuspendedMailSendsNothing()
        ' With the method Suspended the item sends nothing, not even its EmailNotifyTo notice, and
        ' logs the address it skipped.
        S.SMTPMethod = "Suspended"
        Dim sMsg As String = NewItem("NewMailMessage", "ann@client.test", False)
        S.EmailNotifyTo = "ops@client.test" : S.SaveReport(sMsg, True)
        S.ProcessScheduleItem(sMsg)
        Assert.Empty(Smtp.Messages)
        Assert.Contains("SMTP Suspended. Cannot send message to ann@client.test", File.ReadAllText(D & "/cViewLOG.xml"))
    End Sub

    <Fact>
    Public Sub CollectionRunsMembersInTurnWithItsTagsAndMailsOnCompletion()
        Script("member.bat", "echo member >> " & D & "/out/ran.txt")
        Dim sCopy As String = NewItem("NewFileCommand", "", False)
        ' %c1 stands for the collection's first tag, so the copy goes to out/alpha once the
        ' collection sets tag 1.
        S.DiskFileCommand = "Copy File" : S.DiskFileFrom = D & "/in/a.txt" : S.DiskFileTo = D & "/out/%c1"
        S.SaveReport(sCopy, True)
        Dim sBat As String = NewItem("LoadNewFile", D & "/member.bat", False)
        Dim sCol As String = NewItem("NewCollection", "Nightly", True)
        S.CollectionName(1) = "alpha" : S.CollectionOnCompletion = "Send Email"
        ' The attachment path uses the same tag, so the completion mail carries the copied file.
        S.EmailReportTo = "ops@client.test" : S.EmailReportSubject = "Nightly done" : S.MailAttach = D & "/out/%c1/a.txt"
        S.SaveReport(sCol, True)
        S.ParseRemoteNode("GetRpt", sCol)
        ' A member may be given as its ID in brackets followed by text, or as the bare ID.
        S.ParseRptNode("NewMember", "[" & sCopy & "] copy")
        S.ParseRptNode("NewMember", sBat)

        S.ProcessSchedule()

        Assert.Equal("new", File.ReadAllText(D & "/out/alpha/a.txt"))
        Assert.Equal({"member"}, File.ReadAllLines(D & "/out/ran.txt"))
        Assert.Equal("Collection Processing completed. 2 members in collection", LastRunMsg(sCol))
        Assert.StartsWith("Completed copy", LastRunMsg(sCopy))
        Assert.Equal({"Nightly done"}, Smtp.Subjects)
        Assert.Contains("filename=a.txt", Smtp.Messages(0))
    End Sub

    <Fact>
    Public Sub ServiceEventRunsOnlyItsOwnItems()
        Dim sOut As String = D & "/out/ran.txt"
        Script("start.bat", "echo start >> " & sOut)
        Script("stop.bat", "echo stop >> " & sOut)
        For Each sEvent As String In {"start", "stop"}
            Dim sID As String = NewItem("LoadNewFile", D & "/" & sEvent & ".bat", False)
            ' ProperCase turns start into Start, giving the frequencies Service Start and Service
            ' Stop.
            S.ReportFrequency = "Service " & StrConv(sEvent, VbStrConv.ProperCase) : S.SaveReport(sID, True)
        Next
        ' Each event runs only the item whose frequency names it; the stop line appears only after
        ' the stop event.
        S.ProcessServiceEvent("Service Start")
        Assert.Equal({"start"}, File.ReadAllLines(sOut))
        S.ProcessServiceEvent("Service Stop")
        Assert.Equal({"start", "stop"}, File.ReadAllLines(sOut))
    End Sub

    <Fact>
    Public Sub CreateFileTriggerDoesItsActions()
        Script("target.bat", "echo target >> " & D & "/out/ran.txt")
        Dim sID As String = NewItem("LoadNewFile", D & "/target.bat", False)
        ' The trigger as the console stores it, one action of each type it offers.
        S.ParseRemoteNode("NewTrigger", "Drop")
        ' SaveTrigger stores one named field of a named trigger: Drop watches in for *.go files
        ' with no delay.
        S.SaveTrigger("Drop", "TriggerType", "Create File")
        S.SaveTrigger("Drop", "TriggerFilePath", D & "/in/*.go")
        S.SaveTrigger("Drop", "TriggerDelay", "0")
        S.ParseRemoteNode("NewTrigger", "Off")
        S.SaveTrigger("Off", "TriggerEnabled", "Disabled")
        S.GetTriggerbyName("Drop")
        ' The four arrays are parallel, one entry per action; they are set in memory, then a
        ' SaveTrigger on step 0 stores the trigger before the loop reloads it with GetTrigger.
        S.TriggerActionCount = 4
        S.TriggerActionName = {"run", "mail", "log", "event"}
        S.TriggerActionType = {"Run Schedule Item", "Send Email", "ServerLog", "WindowsLog"}
        S.TriggerActionValue = {sID, "ops@client.test", "", ""}
        S.TriggerActionMessage = {"", "A file came", "Trigger fired", "Trigger fired"}
        S.SaveTrigger("Drop", "TriggerActionType.0", "Run Schedule Item")

        ' As OnStart joins them: one watcher per enabled "Create File" trigger.
        Dim lTriggers As New List(Of clsTrigger)
        For i As Integer = 0 To S.TriggerCount("") - 1
            S.GetTrigger(i)
            If S.TriggerType = "Create File" And S.TriggerEnabled = "Enabled" Then
                Dim oTrigger As New clsTrigger
                ' The stored delay is multiplied by 1000 here, so a delay of 9 would be passed as
                ' 9000.
                oTrigger.Schedule = S : oTrigger.TriggerFilepath = S.TriggerFilePath : oTrigger.TriggerDelay = S.TriggerDelay * 1000
                oTrigger.TriggerActionCount = S.TriggerActionCount : oTrigger.TriggerActionType = S.TriggerActionType
                oTrigger.TriggerActionValue = S.TriggerActionValue : oTrigger.TriggerActionMessage = S.TriggerActionMessage
                oTrigger.SetTrigger()
                lTriggers.Add(oTrigger)
            End If
        Next
        Assert.Single(lTriggers)

        File.WriteAllText(D & "/in/x.go", "")
        Dim dEnd As Date = Now.AddSeconds(20)
        ' AndAlso binds tighter than OrElse: polling every 200 ms stops once both the mail and the
        ' log line exist, or after 20 seconds.
        Do Until Smtp.Messages.Count > 0 AndAlso File.ReadAllText(D & "/cViewLOG.xml").Contains("Trigger fired") OrElse Now > dEnd
            Threading.Thread.Sleep(200)
        Loop
        lTriggers(0).StopTrigger()

        Assert.Equal({"cViewSERVER trigger: " & D & "/in/x.go"}, Smtp.Subjects)
        ' The target's line is checked only after this pass over Remote, so Run Schedule Item
        ' reaches the item as a queued request.
        Assert.True(S.ServerMsgProcess(D & "\Remote"))
        Assert.Equal({"target"}, File.ReadAllLines(D & "/out/ran.txt"))
    End Sub

    <Fact>
    Public Sub QueuedMailAndTestMessageReachTheSmtpServer()
        ' The two-line list file is expected to produce two Queued messages.
        File.WriteAllText(D & "/List/names.txt", "first" & vbCrLf & "second" & vbCrLf)
        Dim oMail As New clsCViewMAIL
        oMail.ClearMsg()
        oMail.Server = "127.0.0.1" : oMail.MsgFrom = "app@client.test" : oMail.MsgTo = "list@client.test"
        oMail.MsgToList = D & "/List/names.txt" : oMail.MsgSubject = "Queued" : oMail.MsgAttach = D & "/in/a.txt"
        ' Queued as a file in Mail, which ProcessMailFolder sends and then leaves empty.
        oMail.SaveMsg(D & "/Mail/Mail10000.xml")
        S.TestMessageTo = "admin@client.test" : S.TestMessage = "Test body"

        S.ProcessMailFolder(D & "\Mail")
        S.SendTestMessage()

        Assert.Equal({"Queued", "Queued", "cViewSERVER Test Message"}, Smtp.Subjects)
        Assert.Contains("filename=a.txt", Smtp.Messages(1))
        Assert.Contains("Test body", Smtp.Messages(2))
        Assert.Empty(Directory.GetFiles(D & "/Mail"))
    End Sub

End Class
