Imports System.Xml
Imports Elletra.StaticElletra
Imports System.IO
Imports System.Security.Principal
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Class clsSchedule



    ''' <summary>
    ''' Fills report text placeholders, writes HTML status pages into the Web folder under xmlDir,
    ''' and runs a file-based message exchange with remote clients. Outgoing messages are built in
    ''' xmlRemoteDoc: ServerMsgNew creates it, ServerMsgBuild adds items, and ServerMsgSave writes
    ''' it as an UpdateNNNNN.xml file while a .lck file named after RemotePC is held; ServerMsgClear
    ''' drops it. Incoming messages go the other way. ServerMsgProcess leaves a folder alone while
    ''' any .lck file is present, hands each .xml file in name order to ProcessRemote, and then
    ''' deletes them all. While this runs, CurrentlyProcessingID and CurrentlyProcessing stay set so
    ''' the status page can report the remote work. CheckText replaces a %c token with
    ''' CollectionField(0) and each {?Name} token with the value of that report parameter.
    ''' </summary>
    Private Function CheckText(ByVal sText As String) As String
        Dim iLoop As Integer
        Dim iPos As Integer
        Dim sTestText, sParmTest As String

        CheckText = sText
        If crDoc Is Nothing Then Exit Function
        ' The search runs on a lowercased copy so "%C" also matches, and the index it finds is
        ' applied to the original text. Only the first %c is replaced.
        sTestText = LCase(CheckText)
        iPos = sTestText.IndexOf("%c")
        'If we have %c in our text
        If iPos >= 0 And CollectionField(0) <> "" Then
            ' Substring(iPos + 2) skips the two token characters, so "Sales %c" with
            ' CollectionField(0) = "North" becomes "Sales North". An empty CollectionField(0)
            ' leaves the token in place.
            CheckText = CheckText.Substring(0, iPos) & CollectionField(0) & CheckText.Substring(iPos + 2)
        End If

        ' Without parameter fields there are no {?Name} tokens to fill, so the text after %c
        ' handling is the result.
        If crDoc.ParameterFields.Count = 0 Then Exit Function

        For iLoop = 0 To crDoc.ParameterFields.Count - 1
            ' A parameter named Region gives the token "{?Region}". The test looks in the original
            ' sText, but Replace works on CheckText after %c handling and swaps every occurrence.
            ' It uses ParameterValue as it stands after the FindParmName call for this ReportID
            ' and name.
            sParmTest = "{?" & crDoc.ParameterFields(iLoop).ParameterFieldName & "}"
            If InStr(sText, sParmTest) > 0 Then
                FindParmName(ReportID, crDoc.ParameterFields(iLoop).ParameterFieldName)
                CheckText = Replace(CheckText, sParmTest, ParameterValue)
            End If
        Next

    End Function


    ''' <summary>
    ''' SecurityElement.Escape turns &lt;, &gt;, &amp;, " and ' into entities so that values appear
    ''' as text on the pages. Nothing becomes "".
    ''' </summary>
    Private Shared Function HtmlText(ByVal sText As String) As String
        If sText Is Nothing Then Return ""
        Return System.Security.SecurityElement.Escape(sText)
    End Function

    Public Sub SaveWebServerPage(ByVal ServerPage As String)
        If Directory.Exists(xmlDir & "\Web") = False Then Exit Sub
        Dim wFile As New StreamWriter(ServerPage)
        wFile.WriteLine("<html>")
        wFile.WriteLine(WebHeading(ServerPC & ": cViewSERVER Web Status Pages", True))
        wFile.WriteLine("<p><font face=""Arial"" size=""2"">")
        wFile.WriteLine("cViewSERVER started at " & DateTimeFormat(Now()) & "<br>")
        wFile.WriteLine("Click on the links above to view live cViewSERVER information<br></font>")
        wFile.WriteLine("<hr><font size=""1"" face=""Arial"">cViewSERVER (c) " & Today.Year.ToString & " Elletra Technologies Ltd</font></p>")
        wFile.WriteLine("</html>")
        wFile.Close()
    End Sub

    Public Sub SaveWebStatus(ByVal bShutdown As Boolean, ByVal bShowLinks As Boolean)
        If Directory.Exists(xmlDir & "\Web") = False Then Exit Sub
        ' livestat.htm is rewritten in full on each call. bShowLinks goes to WebHeading, and when
        ' it is False the page also gets the email domain section.
        Dim wFile As New StreamWriter(xmlDir & "\Web\livestat.htm")
        Dim laListOfDomains() As String
        Dim sDomain As String
        Dim sLicCode As String
        Dim oLicense As clsLicense
        wFile.WriteLine("<html>")
        wFile.WriteLine(WebHeading(ServerPC & ": cViewSERVER Current Status", bShowLinks))
        wFile.WriteLine("<p><font face=""Arial"" size=""2"">")
        wFile.WriteLine("<b>Server Status</b><br>")
        wFile.WriteLine("Server Status as at " & DateTimeFormat(Now()) & "<br>")
        wFile.WriteLine("cViewSERVER Application " & HtmlText(ServerApp) & "<br>")
        wFile.WriteLine("cViewSERVER version " & HtmlText(ServerVersion) & "<br>")
        wFile.WriteLine("cViewSERVER directory " & HtmlText(ServerDir) & "<br>")
        wFile.WriteLine("cViewSERVER started at " & DateTimeFormat(SystemStart) & "<br>")
        If bShutdown Then wFile.WriteLine("cViewSERVER shutdown at " & DateTimeFormat(Now()) & "<br>")
        If HaltReports Then wFile.WriteLine("Processing of schedule currently halted<br>")
        wFile.WriteLine("</p><p><b>License Information</b><br>")
        ' With an empty xmlDir the license block stays empty. A status other than the four listed
        ' cases prints nothing.
        If xmlDir <> "" Then
            oLicense = New clsLicense
            oLicense.LoadFile(xmlDir & "\" & "license.xml", "LicenseDoc")
            sLicCode = oLicense.GetStatus("cViewSERVER", "S1")
            Select Case sLicCode
                Case "Valid"
                    wFile.WriteLine("License Name: " & HtmlText(oLicense.DisplayName))
                Case "Expired"
                    wFile.WriteLine("Expired License")
                Case "Invalid"
                    wFile.WriteLine("Invalid License")
                Case "Trial", "Temporary"
                    wFile.WriteLine(sLicCode & " license will expire on " & DateFormat(oLicense.ExpiredDate))
            End Select
        End If
        wFile.WriteLine("</p><p><b>Schedule Information</b><br>")
        ' ReportCount() = 1 gives "1 item". Zero or two give "items".
        If ReportCount() = 1 Then
            wFile.WriteLine("cViewSERVER has " & ReportCount() & " item in the schedule<br>")
        Else
            wFile.WriteLine("cViewSERVER has " & ReportCount() & " items in the schedule<br>")
        End If
        If LastReport <> "" Then
            wFile.WriteLine("Most recent schedule item was ScheduleID=" & HtmlText(LastReportID) & " Schedule=" & HtmlText(LastReport) & "<br>")
            wFile.WriteLine("processed at " & DateTimeFormat(LastReportDate) & "<br>")
            wFile.WriteLine("<i>" & HtmlText(LastReportMsg) & "</i><br>")
        End If
        If CurrentlyProcessingID <> "" Then
            wFile.WriteLine("Currently Processing ScheduleID= " & HtmlText(CurrentlyProcessingID) & "<br>Schedule=" & HtmlText(CurrentlyProcessing) & "<br>")
        End If

        ' When nothing is scheduled, NextScheduleRun is still shown, as the time of the next
        ' check.
        If NextScheduleRunID <> "" Then
            wFile.WriteLine("The next item will run at " & DateTimeFormat(NextScheduleRun) & "<br>")
            wFile.WriteLine("ScheduleID=" & HtmlText(NextScheduleRunID) & " Schedule=" & HtmlText(NextScheduleRunName) & "<br>")
        Else
            wFile.WriteLine("No items currently scheduled. Will check schedule again at " & DateTimeFormat(NextScheduleRun) & "<br>")
        End If

        wFile.WriteLine("</p><p><b>Accounting Period</b><br>")
        wFile.WriteLine("Accounting period currently set to " & MonthLengthDesc() & "<br>")
        wFile.WriteLine("Reporting year starts on " & DateFormat(YearStart) & "<br>")
        wFile.WriteLine("Today is currently set to " & DateFormat(GetDynDate(Now, "today")) & "<br>")
        wFile.WriteLine("The current month starts at " & DateFormat(GetDynDate(Now, "month.start.ty")) & " and ends on " & DateFormat(GetDynDate(Now, "month.end.ty")) & "<br>")
        wFile.WriteLine("The previous month starts at " & DateFormat(GetDynDate(Now, "lastmth.start.ty")) & " and ends on " & DateFormat(GetDynDate(Now, "lastmth.end.ty")) & "<br>")
        wFile.WriteLine("First period this year starts on " & DateFormat(PeriodOne) & "<br>")
        wFile.WriteLine("First period last year started on " & DateFormat(PeriodOneLY) & "<br>")
        wFile.WriteLine("First period next year will start on " & DateFormat(PeriodOneNY) & "<br>")

        wFile.WriteLine("</p><p><b>Log File</b><br>")
        ' A year before 2000 marks a log email that was never sent, so an unset Date (year 1)
        ' takes this branch.
        If LogLastEmailDate.Year < 2000 Then
            wFile.WriteLine("Log report has not been emailed to anybody<br>")
        Else
            wFile.WriteLine("Log report has been sent to " & HtmlText(LogEmailTo) & " on " & DateTimeFormat(LogLastEmailDate) & "<br>")
        End If
        If LogEmailTo = "" Then
            wFile.WriteLine("Log report will not be sent to anyone</p>")
        Else
            wFile.WriteLine("Log report will next be sent to " & HtmlText(LogEmailTo) & " at " & DateTimeFormat(LogNextEmailDate) & "<br>")
        End If
        ' Email domain lines are written only when links are hidden. Empty entries from
        ' GetEmailDomains are skipped.
        If bShowLinks = False Then
            wFile.WriteLine("<br><b>Email Statistics</b><br>")
            wFile.WriteLine("Email reports currently being sent to " & CountEmailDomains.ToString & " domains<br>")
            laListOfDomains = GetEmailDomains()
            For Each sDomain In laListOfDomains
                If sDomain <> "" Then wFile.WriteLine(HtmlText(sDomain) & "<br>")
            Next
        End If

        wFile.WriteLine("</p><p><b>Statistics</b><br>")
        wFile.WriteLine("Statistics set to " & HtmlText(StatRefreshFrequency) & "<br>")
        ' "Never" hides the counts and the reset time. A reset is reported as overdue once
        ' StatRefreshNext is no later than Now.
        If StatRefreshFrequency <> "Never" Then
            If StatRefreshDate <> "" Then wFile.WriteLine("Statistics reset on " & HtmlText(StatRefreshDate) & "<br>")
            wFile.WriteLine("Number of schedule items processed " & StatReportCount & "<br>")
            wFile.WriteLine("Average Processing Time " & DisplayTimeInterval(StatProcessAverage()) & "<br>")
            If StatRefreshNext <= Now() Then
                wFile.WriteLine("Reset overdue and will be done shortly<br>")
            Else
                wFile.WriteLine("Reset planned for " & DateTimeFormat(StatRefreshNext) & "<br>")
            End If
        End If

        wFile.WriteLine("</p><p><b>Backup</b><br>")
        wFile.WriteLine("Schedule Backup set to " & HtmlText(BackupFrequency) & "<br>")
        ' As with statistics, "Never" hides the previous backup and the next planned date.
        If BackupFrequency <> "Never" Then
            If BackupPrevious <> "" Then wFile.WriteLine("Previous Backup performed on " & HtmlText(BackupPrevious) & "<br>")
            If BackupPreviousFile <> "" Then wFile.WriteLine("Schedule saved to file " & HtmlText(BackupPreviousFile) & "<br>")
            wFile.WriteLine("Next Backup planned for " & DateTimeFormat(BackupDate) & "</p>")
        End If

        wFile.WriteLine("</p><p><b>Event Logging</b><br>")
        If WriteEventFiles Then
            wFile.WriteLine("Event Log Files will be written for event tracing<br>")
        Else
            wFile.WriteLine("Event Log Files not activated<br>")
        End If
        wFile.WriteLine("</font></p>")
        wFile.WriteLine("<hr><font size=""1"" face=""Arial"">cViewSERVER (c) " & Today.Year.ToString & " Elletra Technologies Ltd</font></p>")
        wFile.WriteLine("</html>")
        wFile.Close()

    End Sub

    ''' <summary>
    ''' DebugMessage is written without escaping, so callers may pass markup such as "&lt;br&gt;";
    ''' ProcessRemote escapes its own parts before it calls this.
    ''' </summary>
    Public Sub SaveWebTrace(ByVal DebugMessage As String)
        If Directory.Exists(xmlDir & "\Web") = False Then Exit Sub
        Dim wFile As New StreamWriter(xmlDir & "\Web\trace.htm")
        wFile.WriteLine("<html>")
        wFile.WriteLine(WebHeading(ServerPC & ": cViewSERVER - Diagnostics", True))
        wFile.WriteLine("<p><font face=""Arial"" size=""2"">")
        wFile.WriteLine("<b>Server Status</b><br>")
        wFile.WriteLine("Server Debug Status as at " & DateTimeFormat(Now()) & "<br>")
        wFile.WriteLine("cViewSERVER Application " & HtmlText(ServerApp) & "<br>")
        wFile.WriteLine("cViewSERVER version " & HtmlText(ServerVersion) & "<br>")
        wFile.WriteLine("cViewSERVER directory " & HtmlText(ServerDir) & "<br>")
        wFile.WriteLine("cViewSERVER data stored in " & HtmlText(xmlDir) & "<br>")
        ' Drives are joined with ", ", for example "C:\, D:\".
        wFile.WriteLine("Logical drives available are " & HtmlText(Join(Directory.GetLogicalDrives, ", ")) & "<br>")
        wFile.WriteLine("SMTP method is " & HtmlText(SMTPMethod) & "<br>")
        wFile.WriteLine("Service running under " & HtmlText(WindowsIdentity.GetCurrent.Name) & "<br>")
        wFile.WriteLine("Debug Message= " & DebugMessage & "<br>")
        wFile.WriteLine("</font></p>")
        wFile.WriteLine("<hr><font size=""1"" face=""Arial"">cViewSERVER (c) " & Today.Year.ToString & " Elletra Technologies Ltd</font></p>")
        wFile.WriteLine("</html>")
        wFile.Close()
    End Sub

    ''' <summary>
    ''' Replaces any earlier unsaved message. This method and ServerMsgBuild find the root by the
    ''' name "Remote" that is passed to XMLHeader. Of the sender fields, only the license name is
    ''' stored encrypted, with Encryption.
    ''' </summary>
    Public Sub ServerMsgNew()

        xmlRemoteDoc = New XmlDocument
        xmlRemoteDoc.LoadXml(XMLHeader("Remote", "cViewREMOTE", AppVersion))
        Dim xmlRoot As XmlNode = xmlRemoteDoc.SelectSingleNode("Remote")
        AddXMLElement(xmlRemoteDoc, xmlRoot, "RemoteUser", RemoteUser)
        AddXMLElement(xmlRemoteDoc, xmlRoot, "RemotePC", RemotePC)
        AddXMLElement(xmlRemoteDoc, xmlRoot, "RemoteLicense", LicenseCode)
        AddXMLElement(xmlRemoteDoc, xmlRoot, "RemoteLicenseName", Encrypt(LicenseName, Encryption))
    End Sub

    Public Sub ServerMsgClear()
        xmlRemoteDoc = Nothing
    End Sub

    ''' <summary>
    ''' Needs ServerMsgNew first, because after ServerMsgClear xmlRemoteDoc is Nothing. Each call
    ''' appends one child named sMsgType, so a repeated type becomes a repeated element.
    ''' </summary>
    Public Sub ServerMsgBuild(ByVal sMsgType As String, ByVal sMsgVal As String)
        Dim xmlRoot As XmlNode = xmlRemoteDoc.SelectSingleNode("Remote")
        AddXMLElement(xmlRemoteDoc, xmlRoot, sMsgType, sMsgVal)
    End Sub

    ''' <summary>
    ''' The Remote folder sits beside xmlFile, not under xmlDir. If it is missing, an error is
    ''' logged and nothing is saved.
    ''' </summary>
    Public Sub ServerMsgSave()
        Dim sRemotePath, sRemoteFile As String
        Dim iFileNo As Integer
        sRemotePath = Path.GetDirectoryName(xmlFile) & "\Remote"
        If Directory.Exists(sRemotePath) = False Then
            WriteEventError("cViewSERVER", "Cannot communicate with remote server")
            Exit Sub
        End If

        'We need a unique file name
        For iFileNo = 10000 To 99999
            ' Names run from Update10000.xml to Update99999.xml and the first free number is used.
            ' Fixed five-digit numbers make name order match creation order for ServerMsgProcess.
            ' If every number is taken, the loop ends without writing.
            sRemoteFile = sRemotePath & "\Update" & iFileNo & ".xml"
            If File.Exists(sRemoteFile) = False Then
                ' The .lck file exists for the whole save, and ServerMsgProcess skips any folder
                ' that holds one, so a partly written file is not read. Finally removes the lock
                ' even when Save throws.
                ServerLock()
                Try
                    xmlRemoteDoc.Save(sRemoteFile)
                Finally
                    ServerUnlock()
                End Try
                Exit Sub
            End If
        Next
    End Sub

    Private Sub ServerLock()
        Dim sLockFile As String
        ' The lock is per RemotePC, so different clients use different lock files. ServerUnlock
        ' builds the same path.
        sLockFile = Path.GetDirectoryName(xmlFile) & "\Remote\" & RemotePC & ".lck"
        PutFileString(sLockFile, "Lock for cViewREMOTE write at " & DateTimeFormat(Now()))
    End Sub

    Private Sub ServerUnlock()
        Dim sLockFile As String
        sLockFile = Path.GetDirectoryName(xmlFile) & "\Remote\" & RemotePC & ".lck"
        Try
            ' Errors from the delete are swallowed so that a failed unlock cannot hide the result
            ' of the save.
            File.Delete(sLockFile)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Counts every file in xmlDir\Remote, including .lck and non-xml files. UBound of an empty
    ''' array is -1, so an empty folder gives 0.
    ''' </summary>
    Public Function ServerMsgCount() As Integer
        Dim laFiles() As String
        If Directory.Exists(xmlDir & "\Remote") = False Then Return 0

        laFiles = Directory.GetFiles(xmlDir & "\Remote")
        ServerMsgCount = UBound(laFiles) + 1
    End Function

    Public Function ServerMsgProcess(ByVal sRemoteFolder As String) As Boolean
        Dim laFiles() As String
        Dim iLoop As Integer

        ServerMsgProcess = False
        If Directory.Exists(sRemoteFolder) = False Then Exit Function

        'If we have any lck files then exit
        laFiles = Directory.GetFiles(sRemoteFolder, "*.lck")
        ' Any lock means a writer may be in the middle of a save, so the whole folder waits for a
        ' later call and the result stays False.
        If laFiles.Length <> 0 Then Exit Function

        CurrentlyProcessingID = "REMOTE"
        CurrentlyProcessing = "Processing Remote Folder=" & sRemoteFolder

        laFiles = Directory.GetFiles(sRemoteFolder, "*.xml")
        ' In the order the requests were queued (UpdateNNNNN.xml); the file system does not sort them.
        Array.Sort(laFiles)
        ' With no .xml files, the status fields are cleared and False is returned.
        If laFiles.Length = 0 Then
            CurrentlyProcessingID = ""
            CurrentlyProcessing = ""
            Exit Function
        End If

        ' True is set once at least one file has been handed over. ProcessRemote catches errors
        ' from loading and handling the file, so a failed file still counts.
        For iLoop = 0 To UBound(laFiles)
            ProcessRemote(laFiles(iLoop))
            ServerMsgProcess = True
        Next

        ' Deletion starts only after every file has been handled. Files that arrive meanwhile are
        ' not in laFiles and wait for the next call. A file that failed is deleted too.
        For iLoop = 0 To UBound(laFiles)
            File.Delete(laFiles(iLoop))
        Next
        CurrentlyProcessingID = ""
        CurrentlyProcessing = ""
    End Function

    ''' <summary>
    ''' Handles one request file and clears the processing status when it finishes, so
    ''' ServerMsgProcess shows each file in turn.
    ''' </summary>
    Public Sub ProcessRemote(ByVal sFile As String)
        Dim xmlRequest As XmlDocument = New XmlDocument
        Dim xNode, xNode1 As XmlNode
        Dim oLogEntry As NewLog
        Dim oMail As clsCViewMAIL

        CurrentlyProcessingID = "REMOTE"
        CurrentlyProcessing = "Processing Remote Folder " & sFile

        Try
            ' With no resolver, Load does not fetch external DTDs or entities named in the file.
            xmlRequest.XmlResolver = Nothing
            xmlRequest.Load(sFile)
            ' Dispatches on the top-level node name. The XML declaration and any other names fall
            ' through without effect.
            For Each xNode In xmlRequest.ChildNodes
                Select Case xNode.Name
                    Case "Remote"
                        For Each xNode1 In xNode.ChildNodes
                            ' Every child goes to all three parsers, each of which is given every
                            ' name and value.
                            ParseRemoteNode(xNode1.Name, xNode1.InnerText)
                            ParseVersionSettings(xNode1.Name, xNode1.InnerText)
                            ParseRptNode(xNode1.Name, xNode1.InnerText)
                        Next
                        ' Settings are written to xmlFile before the sender is recorded in
                        ' Users.xml.
                        Me.SaveFile(xmlFile)
                        UpdateRemoteUsers()
                        If LogShowRemote = "Yes" Then
                            AddLog("REMOTE", Now, Now, "cViewSERVER: Processed cViewREMOTE request from " & RemoteUser & " on " & RemotePC, 0)
                        End If
                    Case "NewLogEntry"
                        oLogEntry.Clear()
                        For Each xNode1 In xNode.ChildNodes
                            ' ParseLogNode returns the updated entry, which is passed back in for
                            ' the next child, so one log entry is built from all the children.
                            oLogEntry = ParseLogNode(xNode1.Name, xNode1.InnerText, oLogEntry)
                        Next
                        AddLogEntry(oLogEntry)
                        If ServerDebug > 0 Then WriteEventLog("cViewSERVER", "Message added to log")

                    Case "cViewMAILDoc"
                        oMail = New clsCViewMAIL
                        oMail.LogFile = xmlDir & "\cViewLOG.xml"
                        oMail.xmlServer = xmlDir
                        ' The mail object reloads the whole file from sFile. Port and logging
                        ' settings are set before SendMsg.
                        oMail.LoadMsg(sFile)
                        oMail.iPort = SMTPPort
                        oMail.LogShowMail = LogShowMail
                        oMail.SendMsg()
                        oMail = Nothing
                        If LogShowMail = "Yes" Then
                            AddLog("REMOTE", Now, Now, "cViewSERVER: Processed cViewREMOTE file =" & sFile, 0)
                        End If

                End Select
            Next
        Catch ex As Exception
            'If we have a catastrophic error then exit...
            SaveWebTrace("Error processing file=" & HtmlText(sFile) & "<br>" & HtmlText(ex.Message) & "<br>" & HtmlText(ex.StackTrace))
            WriteEventError("cViewSERVER", "ERROR: processing sfile=" & sFile & "Error=" & ex.Message)
            WriteEventError("cViewSERVER", "ERRORSTACK: " & ex.StackTrace)
            ' The failing file is handed to SaveDiagnosticsFile. ServerMsgProcess still deletes it
            ' afterwards.
            SaveDiagnosticsFile(sFile)
        End Try
        ' Runs whether or not an error occurred, so changes made before a failure are kept.
        Me.SaveFile(xmlFile)

        CurrentlyProcessingID = ""
        CurrentlyProcessing = ""

    End Sub

    ''' <summary>
    ''' An empty RemoteUser adds no one. Encryption is set only when Users.xml does not exist yet,
    ''' and it is set before LoadFile.
    ''' </summary>
    Private Sub UpdateRemoteUsers()
        If RemoteUser = "" Then Exit Sub
        Dim oUsers As New clsUsers
        oUsers.AppName = AppName
        oUsers.AppVersion = AppVersion
        If File.Exists(ServerDir & "\Users.xml") = False Then
            oUsers.Encryption = "ENCRYPTION_KEY_PLACEHOLDER"
        End If
        oUsers.LoadFile(ServerDir & "\Users.xml", "UserDoc")
        ' An existing user is left as it is, so a new PC or license for that name is not stored.
        If oUsers.UserExists(RemoteUser) = False Then oUsers.AddUser(RemoteUser, RemotePC, RemoteLicense, RemoteLicenseName)
    End Sub

End Class
