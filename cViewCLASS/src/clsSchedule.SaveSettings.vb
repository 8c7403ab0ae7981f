' Copies the schedule's in-memory settings into the shared xmlDoc and reads report entries back
' out of it. SaveVersionSettings writes the fields into the Current_Version child of the Schedule
' root, rebuilds DefaultDomains through SaveDomainNode, and writes the file when asked.
' PurgeBackup and SetNextBackup both end by calling SaveVersionSettings(True), so their changes
' reach disk right away. Report lookups go through ScanReportNode, which clears the report fields
' before filling them from one Report node. GetReportNode indexes the xmlReports list, which
' ReportCount fills, so ReportCount has to run first.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Xml
Imports System.IO
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports Boards = Chelsea.clsBoards
Imports Chelsea

Partial Public Class clsSchedule

    '-----------------------------------------------------
    Public Sub SaveVersionSettings(ByVal bSaveFile As Boolean)
        Dim xNode As XmlNode
        Dim xSchedule As XmlNode
        Dim sLogFile As String
        Dim sMsg As String


        sLogFile = xmlDir & "\Log\" & "Version.log"
        sMsg = DateTimeFormat(Now) & " cViewSERVER Saving Version Settings"
        ' Each WriteLogMessage call gets the running message and returns it, and sMsg takes the
        ' result, so the steps build up one log entry in order.
        sMsg = WriteLogMessage(sLogFile, sMsg, "Searching for Schedule Node", WriteEventFiles)

        xSchedule = xmlDoc.SelectSingleNode("Schedule")
        If xSchedule Is Nothing Then
            Exit Sub
        End If

        ' Only the first Current_Version child is written, because the method exits inside the
        ' match. If there is none, nothing is changed or saved and only the last log line runs.
        For Each xNode In xSchedule.ChildNodes
            If xNode.Name = "Current_Version" Then
                sMsg = WriteLogMessage(sLogFile, sMsg, "Found Current-Version Node", WriteEventFiles)

                SaveXMLElement(xNode, "Application", AppName)
                SaveXMLElement(xNode, "ApplicationVersion", AppVersion)
                SaveXMLElement(xNode, "ScheduleState", ScheduleState)
                ' A DateTime that was never set has year 1, so the year test skips unset start
                ' times. ScheduleStart is then left alone, but ScheduleStop is written empty so an
                ' old stop time does not remain.
                If SystemStart.Year > 2000 Then
                    SaveXMLElement(xNode, "ScheduleStart", DateTimeFormat(SystemStart))
                End If
                If SystemStop.Year > 2000 Then
                    SaveXMLElement(xNode, "ScheduleStop", DateTimeFormat(SystemStop))
                Else
                    SaveXMLElement(xNode, "ScheduleStop", "")
                End If
                sMsg = WriteLogMessage(sLogFile, sMsg, "Schedule Start and Stop Nodes Saved", WriteEventFiles)

                SaveXMLElement(xNode, "CurentlyProcessingID", CurrentlyProcessingID)
                SaveXMLElement(xNode, "CurentlyProcessing", CurrentlyProcessing)
                SaveXMLElement(xNode, "ServerName", ServerName)
                SaveXMLElement(xNode, "RegisterDate", RegisterDate)
                SaveXMLElement(xNode, "WindowsVersion", WindowsVersion)
                sMsg = WriteLogMessage(sLogFile, sMsg, "Currently Processing Details Saved", WriteEventFiles)

                ' The SMTP elements are written only when a server name is set, so a blank server
                ' leaves any stored SMTP values as they were.
                If SMTPServer <> "" Then
                    SaveXMLElement(xNode, "SMTP-Server", SMTPServer)
                    SaveXMLElement(xNode, "SMTPPort", SMTPPort.ToString)
                    SaveXMLElement(xNode, "SMTP-Welcome", SMTPWelcome)
                    SaveXMLElement(xNode, "SMTP-From", SMTPFrom)
                    SaveXMLElement(xNode, "SMTP-Wait", SMTPWait.ToString)
                    SaveXMLElement(xNode, "SMTP-StdMessage", SMTPStdMessage)
                    SaveXMLElement(xNode, "SMTPMethod", SMTPMethod)
                    SaveXMLElement(xNode, "SMTPUser", SMTPUser)
                    ' The password goes through Encrypt with the Encryption setting before it is
                    ' stored.
                    SaveXMLElement(xNode, "SMTPPassword", Encrypt(SMTPPassword, Encryption))
                    sMsg = WriteLogMessage(sLogFile, sMsg, "SMTP Details Saved", WriteEventFiles)
                End If

                SaveXMLElement(xNode, "Today-Adjust", TodayAdjust.ToString)
                SaveXMLElement(xNode, "Week-Start", WeekStart.ToString)
                SaveXMLElement(xNode, "Month-Length", MonthLength.ToString)
                ' The period dates use a 1900 cutoff, not the 2000 used for the schedule times,
                ' and are written as dates only, without the time.
                If YearStart.Year > 1900 Then
                    SaveXMLElement(xNode, "Year-Start", DateFormat(YearStart))
                End If
                If PeriodOne.Year > 1900 Then
                    SaveXMLElement(xNode, "Period-One", DateFormat(PeriodOne))
                End If
                If PeriodOneLY.Year > 1900 Then
                    SaveXMLElement(xNode, "Period-OneLY", DateFormat(PeriodOneLY))
                End If
                If PeriodOneNY.Year > 1900 Then
                    SaveXMLElement(xNode, "Period-OneNY", DateFormat(PeriodOneNY))
                End If

                SaveXMLElement(xNode, "Business-Week", BusinessWeek)
                SaveXMLElement(xNode, "Business-Month", BusinessMonth)
                SaveXMLElement(xNode, "BusinessHour-Start", BusinessHourStart)
                SaveXMLElement(xNode, "BusinessHour-End", BusinessHourEnd)
                SaveXMLElement(xNode, "BusinessHour-Schedule", BusinessHourSchedule.ToString)
                SaveXMLElement(xNode, "Holiday-List", HolidayList)
                sMsg = WriteLogMessage(sLogFile, sMsg, "Business Period Details Saved", WriteEventFiles)

                SaveXMLElement(xNode, "Excel-Format", ExcelFormat)
                SaveXMLElement(xNode, "Crystal-Format", CrystalFormat)
                SaveXMLElement(xNode, "Text-FormatCPI", TextFormatCPI)
                SaveXMLElement(xNode, "Text-FormatPage", TextFormatPage)
                SaveXMLElement(xNode, "DynamicDateString", DynamicDateString)
                SaveXMLElement(xNode, "DynamicAdjustmentRange", DynamicAdjustmentRange.ToString)
                sMsg = WriteLogMessage(sLogFile, sMsg, "Export Format Details Saved", WriteEventFiles)

                SaveXMLElement(xNode, "LastReportID", LastReportID)
                SaveXMLElement(xNode, "LastReport", LastReport)
                If LastReportDate.Year > 2000 Then
                    SaveXMLElement(xNode, "LastReportDate", DateTimeFormat(LastReportDate))
                End If
                SaveXMLElement(xNode, "LastReportMsg", LastReportMsg)
                SaveXMLElement(xNode, "BackupDate", DateTimeFormat(BackupDate))
                sMsg = WriteLogMessage(sLogFile, sMsg, "Processing Details Saved", WriteEventFiles)

                SaveXMLElement(xNode, "BackupFrequency", BackupFrequency)
                SaveXMLElement(xNode, "BackupPrevious", BackupPrevious)
                SaveXMLElement(xNode, "BackupPreviousFile", BackupPreviousFile)
                SaveXMLElement(xNode, "BackupPurge", BackupPurge.ToString)
                SaveXMLElement(xNode, "BackupLastPurge", BackupLastPurge)
                SaveXMLElement(xNode, "BackupManualDate", BackupManualDate)
                SaveXMLElement(xNode, "BackupManualFile", BackupManualFile)
                sMsg = WriteLogMessage(sLogFile, sMsg, "Backup Details Saved", WriteEventFiles)

                SaveXMLElement(xNode, "StatRefreshDate", StatRefreshDate)
                SaveXMLElement(xNode, "StatRefreshFrequency", StatRefreshFrequency)
                SaveXMLElement(xNode, "StatRefreshNext", DateTimeFormat(StatRefreshNext))
                SaveXMLElement(xNode, "StatReportCount", StatReportCount.ToString)
                SaveXMLElement(xNode, "StatReportTime", StatReportTime.ToString)
                sMsg = WriteLogMessage(sLogFile, sMsg, "Statistics Details Saved", WriteEventFiles)

                SaveXMLElement(xNode, "LogShowSchedule", LogShowSchedule)
                SaveXMLElement(xNode, "LogShowMail", LogShowMail)
                SaveXMLElement(xNode, "LogShowRemote", LogShowRemote)
                SaveXMLElement(xNode, "LogShowServer", LogShowServer)
                SaveXMLElement(xNode, "LogEmailTo", LogEmailTo)
                SaveXMLElement(xNode, "LogNextEmailDate", DateTimeFormat(LogNextEmailDate))
                SaveXMLElement(xNode, "LogLastEmailDate", DateTimeFormat(LogLastEmailDate))
                SaveXMLElement(xNode, "LogEmailFrequency", LogEmailFrequency)
                sMsg = WriteLogMessage(sLogFile, sMsg, "Log Details Saved", WriteEventFiles)

                SaveXMLElement(xNode, "TestMessageTo", TestMessageTo)
                SaveXMLElement(xNode, "TestMessage", TestMessage)
                sMsg = WriteLogMessage(sLogFile, sMsg, "Test Message Details Saved", WriteEventFiles)

                ' The Boolean is stored as "Yes" or "No", not as True or False.
                If WriteEventFiles Then
                    SaveXMLElement(xNode, "WriteEventFiles", "Yes")
                Else
                    SaveXMLElement(xNode, "WriteEventFiles", "No")
                End If
                sMsg = WriteLogMessage(sLogFile, sMsg, "Event Files Details Saved", WriteEventFiles)
                ' Domains are rebuilt even when bSaveFile is False, so the document always changes
                ' in memory. Only the file write below depends on the flag.
                SaveDomainNode()
                sMsg = WriteLogMessage(sLogFile, sMsg, "Domain Node Details Saved", WriteEventFiles)

                If bSaveFile = True Then
                    SaveFile(xmlFile)
                    sMsg = WriteLogMessage(sLogFile, sMsg, "Version Settings Saved to " & xmlFile, WriteEventFiles)
                End If
                Exit Sub
            End If
        Next
        sMsg = WriteLogMessage(sLogFile, sMsg, "Didn't find node to save", WriteEventFiles)
    End Sub

    Public Sub CheckChild(ByVal sNode As String)
        Dim xNodeList As XmlNodeList
        Dim xAppend As XmlElement

        ' Tag names are matched anywhere in the document. A new element is created only when none
        ' exists, and it is added at the document level.
        xNodeList = xmlDoc.GetElementsByTagName(sNode)
        If xNodeList.Count = 0 Then
            xAppend = xmlDoc.CreateElement(sNode)
            xmlDoc.AppendChild(xAppend)
        End If
    End Sub

    '-----------------------------------------------------
    Private Sub CheckOutputName()
        Dim sOutput As String

        ' Printer output has no file, so ReportLocation is left as it is.
        If ReportDestName = "Printer" Then Exit Sub
        sOutput = ReportLocation
        If sOutput = "" Then
            ' ReportID "12" and ReportFile "Sales.rpt" give xmlDir & "\Output\SCH12\Sales.rpt",
            ' and CheckExt then applies ReportFormat.
            sOutput = xmlDir & "\Output\SCH" & ReportID & "\" & ReportFile
        End If
        ReportLocation = CheckExt(sOutput, ReportFormat)
    End Sub

    '-----------------------------------------------------
    Public Function CheckOutputOK() As String
        ' An empty string means the destination is valid. Any other result is a message for the
        ' user. Destinations other than "E" and "D" are never rejected.
        Select Case ReportDest
            Case "E"
                If EmailReportTo = "" Then
                    Return "Please enter an email address to send report to"
                End If
                ' A colon is treated as invalid in an email address, and an "@" is treated as
                ' invalid in a disk path.
                If EmailReportTo.IndexOf(":") >= 0 Then
                    Return "Invalid email address"
                End If
                Return ""

            Case "D"
                If ReportLocation = "" Then
                    Return "Please enter a disk file"
                End If
                If ReportLocation.IndexOf("@") >= 0 Then
                    Return "Invalid disk file"
                End If
                Return ""

            Case Else
                Return ""

        End Select
    End Function

    'Called to define Report MultiRunFile from ReportFile if it is empty
    Private Sub CheckMultiRunName()
        If ReportDestName <> "Multirun" Then Exit Sub
        If MultiRunFile <> "" Then Exit Sub

        ' For example, a ReportFile of "Reports\Sales.rpt" gives "Reports\Sales-mr.txt".
        MultiRunFile = IO.Path.GetDirectoryName(ReportFile) _
            & "\" & IO.Path.GetFileNameWithoutExtension(ReportFile) & "-mr.txt"
    End Sub

    '-----------------------------------------------------
    Public Sub RefreshSchedule(ByVal sFileName As String)
        Dim sName As String

        ' Both sides are lowercased, so the path test ignores case. A file that matches neither
        ' the schedule file nor Connect.xml does nothing.
        sName = sFileName.ToLower
        If sName = xmlFile.ToLower Then
            LoadFile(xmlFile, "Schedule")
        ElseIf sName = (xmlDir & "\Connect.xml").ToLower Then
            LoadConnect()
        End If
    End Sub

    'Returns a list of notifypeople and errorpeople from the xml doc
    Public Function NotifyList() As String()
        Dim sEmail As String = ""
        Dim s As String
        Dim xNodeList As XmlNodeList
        Dim xNode As XmlNode

        xNodeList = xmlDoc.GetElementsByTagName("Notify-To")
        If xNodeList.Count > 0 Then
            For Each xNode In xNodeList
                s = xNode.InnerText
                If InStr(sEmail, s) = 0 Then
                    sEmail = sEmail & "|" & s
                End If
            Next
        End If

        xNodeList = xmlDoc.GetElementsByTagName("Error-To")
        If xNodeList.Count > 0 Then
            For Each xNode In xNodeList
                s = xNode.InnerText
                If InStr(sEmail, s) = 0 Then
                    sEmail = sEmail & "|" & s
                End If
            Next
        End If

        If sEmail = "" Then
            Return New String() {}
        End If
        ' Each address was added with a "|" in front of it, so Substring(1) drops the first "|"
        ' before the split. For example, "|a|b" becomes {"a","b"}.
        Return Split(sEmail.Substring(1), "|")
    End Function

    '-----------------------------------------------------
    Private Sub SaveDomainNode()
        Dim xNode As XmlNode
        Dim xSchedule As XmlNode
        Dim bLoop As Boolean
        Dim i As Integer

        xSchedule = xmlDoc.SelectSingleNode("Schedule")
        bLoop = True
        ' The loop runs until no DefaultDomains node is left, so duplicates are removed as well.
        ' One new node is then added below.
        Do While bLoop = True
            xNode = xmlDoc.SelectSingleNode("Schedule/DefaultDomains")
            If xNode Is Nothing Then
                bLoop = False
            Else
                xSchedule.RemoveChild(xNode)
            End If
        Loop
        xNode = AddXMLElement(xmlDoc, xSchedule, "DefaultDomains", "")

        ' Slots 0 to 9 of sDomain are checked. Each non-empty slot keeps its own index in the
        ' element name, so when slot 3 is empty there is simply no Domain_3.
        For i = 0 To 9
            If sDomain(i) <> "" Then
                AddXMLElement(xmlDoc, xNode, "Domain_" & i.ToString, sDomain(i))
            End If
        Next
    End Sub

    '-----------------------------------------------------
    Public Sub SaveBackup(ByVal sFileName As String)
        If sFileName = "" Then
            Throw New clsCViewError("No File Name")
        End If
        Try
            ' Any failure to save is rethrown as clsCViewError, with the full exception text in
            ' the message.
            xmlDoc.Save(sFileName)
        Catch exError As Exception
            Throw New clsCViewError("Cannot save XML document: " & exError.ToString)
        End Try
    End Sub


    '-----------------------------------------------------
    Public Sub PurgeBackup()
        Dim dBackup As DateTime
        Dim dPurge As DateTime
        Dim sFiles() As String
        Dim sFile As String
        Dim i As Integer
        Dim sLog As String
        Dim sLogFile As String

        sLogFile = xmlDir & "\Log\" & "PurgeBackup.log"
        sLog = DateTimeFormat(Now) & " cViewSERVER PurgeBackup Log"
        ' The cutoff is midnight BackupPurge days ago. With BackupPurge = 30, a file last written
        ' at 10:00 on that day is later than the cutoff and is kept, while anything older is
        ' deleted.
        dPurge = Today.AddDays(-BackupPurge)
        sLog = WriteLogMessage(sLogFile, sLog, "Purge date is " & DateFormat(dPurge), WriteEventFiles)
        i = 0

        ' Only files matching cView*.xml in the Backup folder are considered, so other files there
        ' are never deleted.
        sFiles = Directory.GetFiles(xmlDir & "\Backup\", "cView*.xml")
        sLog = WriteLogMessage(sLogFile, sLog, "Backup Folder has " & sFiles.Length.ToString & " files", WriteEventFiles)

        For Each sFile In sFiles
            dBackup = File.GetLastWriteTime(sFile)
            sLog = WriteLogMessage(sLogFile, sLog, "File=" & sFile & " was last written on " & DateFormat(dBackup), WriteEventFiles)
            If dBackup <= dPurge Then
                File.Delete(sFile)
                sLog = WriteLogMessage(sLogFile, sLog, sFile & " deleted", WriteEventFiles)
                i += 1
            End If
        Next
        ' A summary log entry is added only when at least one file was deleted, but the last-purge
        ' time is always updated and saved.
        If i > 0 Then
            AddLog("SERVER", Now, Now, i.ToString & " files removed from backup folder", 0L)
        End If
        BackupLastPurge = DateTimeFormat(Now)
        SaveVersionSettings(True)
    End Sub

    'Called by SERVER to set the next backup when it is completed
    Public Sub SetNextBackup()
        ' The stored settings are loaded again first, so the loop starts from the saved BackupDate
        ' and BackupFrequency.
        GetVersionSettings()
        ' "Never" and "Monthly" move the date forward a month at a time, "Weekly" a week, and
        ' "Daily" or any other value a day, so the loop always ends.
        Do While BackupDate <= Now
            Select Case BackupFrequency
                Case "Never", "Monthly"
                    BackupDate = BackupDate.AddMonths(1)
                Case "Daily"
                    BackupDate = BackupDate.AddDays(1)
                Case "Weekly"
                    BackupDate = BackupDate.AddDays(7)
                Case Else
                    BackupDate = BackupDate.AddDays(1)
            End Select
        Loop
        ' The loop leaves BackupDate at the first step after Now. For example, a Weekly date two
        ' days in the past moves forward one week, to five days from now.
        SaveVersionSettings(True)
    End Sub

    '-----------------------------------------------------
    Public Function ReportCount() As Integer
        ' Stores the list in xmlReports, which GetReportNode indexes later, so this must run
        ' before GetReportNode.
        xmlReports = xmlDoc.GetElementsByTagName("Report")
        If xmlReports Is Nothing Then
            Return 0
        End If
        Return xmlReports.Count
    End Function

    Public Function ReportCountActive() As Integer
        Dim xNode As XmlNode
        Dim xNextRuns As XmlNodeList
        Dim i As Integer

        i = 0
        xNextRuns = xmlDoc.GetElementsByTagName("NextRun")
        If xNextRuns Is Nothing Then
            Return 0
        End If

        For Each xNode In xNextRuns
            ' A report counts as active when its NextRun text can be read as a date. Empty or
            ' other text does not count.
            If IsDate(xNode.InnerText) Then
                i += 1
            End If
        Next

        Return i
    End Function

    '-----------------------------------------------------
    Public Function GetReportID(ByVal sID As String) As XmlNode
        Dim xNodeList As XmlNodeList
        Dim xNode As XmlNode

        xNodeList = xmlDoc.GetElementsByTagName("ReportID")
        For Each xNode In xNodeList
            ' The match is exact and case-sensitive, and the first matching ReportID wins. Its
            ' parent Report node is loaded into the report fields before it is returned.
            If xNode.InnerText = sID Then
                ScanReportNode(xNode.ParentNode)
                Return xNode.ParentNode
            End If
        Next
        ' When no ID matches, the report fields are cleared, so values from an earlier report are
        ' not left behind.
        ClearRptNode()
        Return Nothing
    End Function

    Public Sub GetReportNode(ByVal ReportIndex As Integer)
        ' ReportIndex is zero-based into the list that ReportCount last stored.
        ScanReportNode(xmlReports.Item(ReportIndex))
    End Sub

    '-----------------------------------------------------
    Private Sub ScanReportNode(ByVal xRpt As XmlNode)
        Dim xNode As XmlNode

        ' Clearing first means any field that this Report node does not contain ends up reset, not
        ' left with the previous report's value.
        ClearRptNode()
        For Each xNode In xRpt.ChildNodes
            ParseRptNode(xNode.Name, xNode.InnerText)
        Next
    End Sub

    '-----------------------------------------------------
    Public Sub RefreshReport(ByVal sID As String)
        If ServerDebug > 0 Then
            WriteEventLog("cViewSERVER", "RefreshReport: Getting ReportID=" & sID)
        End If
        ' Loads the report's fields first, so NewConnections gets this report's ReportFile.
        ' SaveReport then writes the result back under the same ID.
        ScanReportNode(GetReportID(sID))
        NewConnections(sID, ReportFile)
        SaveReport(sID, True)
    End Sub

End Class
