' Keeps the report schedule held in xmlDoc and saved to xmlFile: it writes the current report's
' properties into a Report element, adds, finds and removes Report elements by ReportID text,
' builds an empty schedule, imports another schedule file, resets statistics and works out run
' times. Most methods act on one current report whose fields live in class properties, so those
' must be filled, for example by ScanReportNode, before SaveReport or SaveNewReport writes them.
' SetNextReportRunTime advances NextRun through repeated CalcReportRunTime calls, and FindNextRun
' picks the earliest NextRun in the document.
Imports System.Xml
Imports Elletra.StaticElletra


Partial Public Class clsSchedule

    ''' <summary>
    ''' Copies each property of the current report into a child of xNode through SaveXMLElement, one
    ''' fixed tag per property, then writes the whole document to xmlFile when bSaveFile is True. A
    ''' failed write is logged as an event error, not thrown, so callers cannot tell from here
    ''' whether the file was written.
    ''' </summary>
    Public Sub SaveReportNode(ByVal xNode As XmlNode, ByVal bSaveFile As Boolean)
        CheckOutputName()
        CheckMultiRunName()
        If ServerDebug > 0 Then
            WriteEventLog("cViewSERVER", "saving report information.  ReportID=" & _
            ReportID & " CurrentlyProcessing=" & CurrentlyProcessingID & " ReportName= " & ReportName)
        End If
        SaveXMLElement(xNode, "ReportName", ReportName)
        SaveXMLElement(xNode, "ReportFile", ReportFile)
        SaveXMLElement(xNode, "ReportDescription", ReportDesc)
        SaveXMLElement(xNode, "ItemApplication", ItemApplication)
        SaveXMLElement(xNode, "ReportSchedule", ReportSchedule)
        SaveXMLElement(xNode, "ReportFrequency", ReportFrequency)
        SaveXMLElement(xNode, "FreqTimes", FreqTimes.ToString)
        SaveXMLElement(xNode, "ReportDest", ReportDest)
        SaveXMLElement(xNode, "ReportLocation", ReportLocation)
        SaveXMLElement(xNode, "ReportFormat", ReportFormat)
        ' The tag is ReportPrompt but the value is MultiRunFile; code reading the node back must
        ' use the same pairing.
        SaveXMLElement(xNode, "ReportPrompt", MultiRunFile)
        SaveXMLElement(xNode, "MultiRunParameter", MultiRunParameter)
        SaveXMLElement(xNode, "MultiRunFormat", MultiRunFormat)
        SaveXMLElement(xNode, "MultiRunDest", MultiRunDest)
        SaveXMLElement(xNode, "MultiRunTableMap", MultiRunTableMap)
        SaveXMLElement(xNode, "MultiRunAttach", MultiRunAttach)
        SaveXMLElement(xNode, "MailAttach", MailAttach)
        SaveXMLElement(xNode, "ReportParameters", ReportParameters)
        SaveXMLElement(xNode, "ReportSubReports", ReportSubReports)
        SaveXMLElement(xNode, "ReportAlerts", ReportAlerts)
        SaveXMLElement(xNode, "ReportPrinter", ReportPrinter)
        SaveXMLElement(xNode, "PrinterOrientation", PrinterOrientation)
        SaveXMLElement(xNode, "PrinterCopies", PrinterCopies.ToString)
        SaveXMLElement(xNode, "ReportGroup", ReportGroup)
        SaveXMLElement(xNode, "ReportSelectionFormula", ReportSelectionFormula)
        ' Only scheduled reports ("Y") keep a NextRun value; any other setting stores an empty
        ' string, which FindNextRun skips because it fails IsDate.
        If ReportSchedule = "Y" Then
            SaveXMLElement(xNode, "NextRun", NextRun)
        Else
            SaveXMLElement(xNode, "NextRun", "")
        End If
        SaveXMLElement(xNode, "LastRun", LastRun)
        SaveXMLElement(xNode, "LastRunMsg", LastRunMsg)
        SaveXMLElement(xNode, "ReportProcessCount", ReportProcessCount.ToString)
        SaveXMLElement(xNode, "ReportProcessTime", ReportProcessTime.ToString)
        SaveXMLElement(xNode, "ReportLastTime", ReportLastTime.ToString)

        SaveXMLElement(xNode, "Custom-Calendar-File", CustomCalendarFile)
        SaveXMLElement(xNode, "ReportDynamicTimeZone", ReportDynamicTimeZone)
        SaveXMLElement(xNode, "NoRecords", NoRecords)
        SaveXMLElement(xNode, "EMailAttach", EMailAttach)
        SaveXMLElement(xNode, "EMailDateStamp", EMailDateStamp)
        SaveXMLElement(xNode, "HTMLPages", HTMLPages)
        SaveXMLElement(xNode, "HTMLDeleteMask", HTMLDeleteMask)
        SaveXMLElement(xNode, "ReportEmail", EmailReportTo)
        SaveXMLElement(xNode, "Report-ToCC", EmailReportToCC)
        SaveXMLElement(xNode, "Report-ToBCC", EmailReportToBCC)
        SaveXMLElement(xNode, "Report-Subject", EmailReportSubject)
        SaveXMLElement(xNode, "Report-Message", EmailReportMessage)
        SaveXMLElement(xNode, "Report-From", EmailReportFrom)
        SaveXMLElement(xNode, "Notify-To", EmailNotifyTo)
        SaveXMLElement(xNode, "Notify-Msg", EmailNotifyMsg)
        SaveXMLElement(xNode, "Error-To", EmailErrorTo)
        SaveXMLElement(xNode, "Error-Msg", EmailErrorMsg)
        SaveXMLElement(xNode, "EmailAddressType", EmailAddressType)
        SaveXMLElement(xNode, "EmailAddressFile", EmailAddressFile)
        SaveXMLElement(xNode, "HTMLMessageFile", HTMLMessageFile)
        SaveXMLElement(xNode, "MultiRunSuccessTo", MultiRunSuccessTo)
        SaveXMLElement(xNode, "MultiRunSuccessMsg", MultiRunSuccessMsg)
        SaveXMLElement(xNode, "MultiRunErrorTo", MultiRunErrorTo)
        SaveXMLElement(xNode, "MultiRunErrorMsg", MultiRunErrorMsg)
        ' With an empty RetainData no call is made, so any RetainData element already in the node
        ' is left as it was.
        If RetainData <> "" Then
            SaveXMLElement(xNode, "RetainData", RetainData)
        End If
        If EnableBlankParamVal = True Then
            SaveXMLElement(xNode, "EnableBlankParamVal", "Yes")
        Else
            SaveXMLElement(xNode, "EnableBlankParamVal", "No")
        End If
        SaveXMLElement(xNode, "MappedDrive", MappedDrive)
        ' The disk-file elements are written only for FileCommand items; for other items they are
        ' neither written nor cleared here.
        If ItemApplication = "FileCommand" Then
            SaveXMLElement(xNode, "DiskFileCommand", DiskFileCommand)
            SaveXMLElement(xNode, "DiskFileFrom", DiskFileFrom)
            SaveXMLElement(xNode, "DiskFileTo", DiskFileTo)
            SaveXMLElement(xNode, "DiskFileEditFrom", DiskFileEditFrom)
            SaveXMLElement(xNode, "DiskFileEditTo", DiskFileEditTo)
            SaveXMLElement(xNode, "DiskFileReplaceExisting", DiskFileReplaceExisting)
        End If
        Dim intFld As Integer
        ' Ten slots, indexes 0 to 9, become CollectionField-0 to CollectionField-9, so
        ' CollectionName must allow index 9.
        For intFld = 0 To 9
            SaveXMLElement(xNode, "CollectionField-" & intFld.ToString, CollectionName(intFld))
        Next
        SaveXMLElement(xNode, "CollectionOnCompletion", CollectionOnCompletion)
        If bSaveFile = True Then
            Try
                SaveFile(xmlFile)
            Catch ex As Exception
                WriteEventError("cViewSERVER", "Fail to save file=" & xmlFile)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes the current properties into the first Report whose ReportID text equals RptID; if
    ''' none matches, nothing is saved and no error is raised.
    ''' </summary>
    Public Sub SaveReport(ByVal RptID As String, ByVal bSaveFile As Boolean)
        xmlReports = xmlDoc.GetElementsByTagName("ReportID")
        Dim xRpt As XmlNode
        For Each xRpt In xmlReports
            If xRpt.InnerText = RptID Then
                SaveReportNode(xRpt.ParentNode, bSaveFile)
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' Appends a Report under Schedule/Report_Schedule with a ReportID child, fills it from the
    ''' current properties and always writes the file. No duplicate-ID check happens here;
    ''' ImportSchedule checks itself, and NextReportID gives an unused number.
    ''' </summary>
    Public Sub SaveNewReport(ByVal RptID As String)
        Dim xmlRpts As XmlNode
        Dim xmlRpt As XmlNode
        xmlRpts = xmlDoc.SelectSingleNode("Schedule/Report_Schedule")
        If xmlRpts Is Nothing Then
            WriteEventError("cViewSERVER", "Cannot add new report=" & RptID)
            Exit Sub
        End If
        xmlRpt = AddXMLElement(xmlDoc, xmlRpts, "Report", "")
        AddXMLElement(xmlDoc, xmlRpt, "ReportID", RptID)
        SaveReportNode(xmlRpt, True)
    End Sub
    ''' <summary>
    ''' For each Report, walks its children to the ReportID child; a different ID ends that walk
    ''' with Exit For and moves to the next report. On a match the whole Report is removed, its
    ''' parameters go through RemoveParm, the document is saved and the removal logged.
    ''' Schedule/Report_Schedule must exist, as its children are read without a check.
    ''' </summary>
    Public Sub RemoveReport(ByVal sID As String)
        Dim xRpts As XmlNode
        Dim xRpt As XmlNode
        Dim xRptID As XmlNode
        xRpts = xmlDoc.SelectSingleNode("Schedule/Report_Schedule")
        For Each xRpt In xRpts.ChildNodes
            For Each xRptID In xRpt.ChildNodes
                If xRptID.Name = "ReportID" Then
                    If xRptID.InnerText <> sID Then
                        Exit For
                    Else
                        xRpts.RemoveChild(xRpt)
                        RemoveParm(sID)
                        xmlDoc.Save(xmlFile)
                        AddLog(sID, Now, Now, "Report removed from schedule", 0)
                        Exit Sub
                    End If
                End If
            Next
            If xRpt.InnerText = sID Then
                xRptID = xRpt.ParentNode
                Exit For
            End If
        Next
        ' No report has that ID: nothing to remove.
        If xRptID Is Nothing OrElse xRpt.InnerText <> sID Then Exit Sub
        xmlDoc.RemoveChild(xRptID)
        xmlDoc.Save(xmlFile)
    End Sub
    ''' <summary>
    ''' Returns one more than the largest ReportID, never less than 1. With IDs 1, 4 and 2 the
    ''' maximum moves 2, 5, 5 and "5" is returned; with no ReportID elements, "1". CInt throws on
    ''' non-numeric ID text.
    ''' </summary>
    Private Function NextReportID() As String
        Dim iCurrentMaxId As Integer = 1
        Dim iReportID As Integer
        Dim xmlRpts As XmlNodeList
        Dim xmlRpt As XmlNode
        xmlRpts = xmlDoc.GetElementsByTagName("ReportID")
        If xmlRpts Is Nothing Then Return "1"
        For Each xmlRpt In xmlRpts
            iReportID = CInt(xmlRpt.InnerText)
            If iReportID >= iCurrentMaxId Then
                iCurrentMaxId = iReportID + 1
            End If
        Next
        Return iCurrentMaxId.ToString
    End Function
    ''' <summary>
    ''' Calls Clear with xmlFile and the root name Schedule, then appends the five empty sections
    ''' under that root and saves; SaveNewReport and RemoveReport rely on the Report_Schedule
    ''' section made here.
    ''' </summary>
    Public Sub Initialise()
        'Intialise file
        Dim xmlRoot As XmlNode
        Dim xmlNewElement As XmlElement

        Clear(xmlFile, "Schedule")
        xmlRoot = xmlDoc.SelectSingleNode("Schedule")

        xmlNewElement = xmlDoc.CreateElement("Current_Version")
        xmlRoot.AppendChild(xmlNewElement)

        xmlNewElement = xmlDoc.CreateElement("Report_Schedule")
        xmlRoot.AppendChild(xmlNewElement)

        xmlNewElement = xmlDoc.CreateElement("Report_Parameters")
        xmlRoot.AppendChild(xmlNewElement)

        xmlNewElement = xmlDoc.CreateElement("Collections")
        xmlRoot.AppendChild(xmlNewElement)

        xmlNewElement = xmlDoc.CreateElement("Groups")
        xmlRoot.AppendChild(xmlNewElement)
        SaveFile(xmlFile)

    End Sub
    ''' <summary>
    ''' Uses a separate clsLog given this object's name and version, loads cViewLOG.xml from xmlDir
    ''' with root cViewLogDoc and initialises it; xmlDoc is not touched.
    ''' </summary>
    Public Sub InitialiseLog()
        Dim xLogDoc As New clsLog
        xLogDoc.AppName = AppName
        xLogDoc.AppVersion = AppVersion
        xLogDoc.LoadFile(xmlDir & "\cViewLOG.xml", "cViewLogDoc")
        xLogDoc.Initialise()
        xLogDoc = Nothing
    End Sub


    Public Sub ResetStats()
        Dim xmlStat As XmlNode
        Dim xmlStats As XmlNodeList
        GetVersionSettings()
        StatRefreshDate = DateTimeFormat(Now)

        Select Case StatRefreshFrequency
            ' Never: the next check moves a month ahead and the method returns, so no counter is
            ' zeroed.
            Case "Never"
                StatRefreshNext = Now.AddMonths(1)
                SaveVersionSettings(True)
                Exit Sub
            Case "Monthly"
                ' Monthly: any day in March gives DateSerial = 1 March, then AddMonths(1) = 1
                ' April.
                StatRefreshNext = DateSerial(Today.Year, Today.Month, 1).AddMonths(1)
            Case Else
                StatRefreshNext = GetDynDate(Today, "year.end.ty").AddDays(1)
        End Select
        ' Server totals are zeroed and saved with the settings first; the per-report counters
        ' below change only in xmlDoc, which this method does not write to xmlFile.
        StatReportCount = 0
        StatReportTime = 0
        SaveVersionSettings(True)

        'Reset the report stats
        xmlStats = xmlDoc.GetElementsByTagName("ReportProcessCount")
        If Not xmlStats Is Nothing Then
            For Each xmlStat In xmlStats
                xmlStat.InnerText = "0"
            Next
        End If

        xmlStats = xmlDoc.GetElementsByTagName("ReportProcessTime")
        If Not xmlStats Is Nothing Then
            For Each xmlStat In xmlStats
                xmlStat.InnerText = "0"
            Next
        End If

        xmlStats = xmlDoc.GetElementsByTagName("ReportLastTime")
        If Not xmlStats Is Nothing Then
            For Each xmlStat In xmlStats
                xmlStat.InnerText = "0"
            Next
        End If
        AddLog("SERVER", Now, Now, _
            "Statistics reset back to zero", 0)
    End Sub

    ''' <summary>
    ''' Total time over count as a Long, or 0 when no runs are counted, avoiding division by zero.
    ''' "/" is floating-point and CLng rounds halves to even: 125 over 10 is 12.5, returned as 12.
    ''' </summary>
    Public Function ReportProcessAverage() As Long
        If ReportProcessCount = 0 Then
            Return 0
        Else
            Return CLng(ReportProcessTime / ReportProcessCount)
        End If
    End Function
    Public Function StatProcessAverage() As Long
        If StatReportCount = 0 Then
            Return 0
        Else
            Return CLng(StatReportTime / StatReportCount)
        End If
    End Function
    ''' <summary>
    ''' Merges another schedule file in three passes: reports, parameters, then collection
    ''' memberships. The import is refused if any imported ReportID already exists. Any exception is
    ''' logged under IMPORT and ends the import, but reports already added stay, since SaveNewReport
    ''' saves the file after each one.
    ''' </summary>
    Private Sub ImportSchedule(ByVal sFile As String)
        Dim sCollectionID As String
        Dim sCollectionItem As String
        Dim xmlField As XmlNode
        Dim xmlCollections As XmlNode
        Dim xmlExisting As XmlNode = Nothing
        Dim xmlExistingIDs As XmlNodeList
        Dim xmlImportDoc As XmlDocument
        Dim xmlImportIDs As XmlNodeList = Nothing
        Dim xmlImport As XmlNode = Nothing
        Try
            xmlImportDoc = New XmlDocument
            ' With no resolver, Load does not fetch external DTDs or entities named in the import
            ' file.
            xmlImportDoc.XmlResolver = Nothing
            xmlExistingIDs = xmlDoc.GetElementsByTagName("ReportID")
            If Not xmlExistingIDs Is Nothing Then
                xmlImportDoc.Load(sFile)
                xmlImportIDs = xmlImportDoc.GetElementsByTagName("ReportID")
                If xmlImportIDs Is Nothing AndAlso xmlImport.InnerText = xmlExisting.InnerText Then
                    AddLog("IMPORT", Now, Now, "ERROR: Schedule Import Failed: No schedule items to import", 0)
                    Exit Sub
                End If
                ' Every imported ID is compared with every existing ID; the first clash is logged
                ' and the method returns before anything is added.
                For Each xmlImport In xmlImportIDs
                    For Each xmlExisting In xmlExistingIDs
                        If xmlImport.InnerText = xmlExisting.InnerText Then
                            AddLog("IMPORT", Now, Now, "ERROR: Schedule Import Failed: Item " & xmlImport.InnerText & " already in schedule", 0)
                            Exit Sub
                        End If
                    Next
                Next
            End If
            For Each xmlImport In xmlImportIDs
                ' ScanReportNode loads the imported report into the current properties that
                ' SaveNewReport then writes, so this order must stay; ScanParmNode feeds NewParam
                ' the same way below.
                ScanReportNode(xmlImport.ParentNode)
                SaveNewReport(xmlImport.InnerText)
                AddLog("IMPORT", Now, Now, "Schedule Import completed for item " & xmlImport.InnerText, 0)
            Next
            xmlImportIDs = xmlImportDoc.GetElementsByTagName("Parameter")
            If Not xmlImportIDs Is Nothing Then
                For Each xmlImport In xmlImportIDs
                    ScanParmNode(xmlImport)
                    NewParam(ParameterReportID, ParameterName, ParameterValueType, ParameterMulti, ParameterValue, ParameterRange)
                    AddLog("IMPORT", Now, Now, "Parameter " & ParameterName & " import completed for report " & ParameterReportID, 0)
                Next
            End If
            xmlCollections = xmlImportDoc.SelectSingleNode("Schedule/Collections")
            If Not xmlCollections Is Nothing Then
                For Each xmlImport In xmlCollections.ChildNodes
                    sCollectionID = ""
                    sCollectionItem = ""
                    ' An entry needs both CollectionID and CollectionItem text; otherwise it is
                    ' logged as an error and skipped.
                    For Each xmlField In xmlImport
                        Select Case xmlField.Name
                            Case "CollectionID"
                                sCollectionID = xmlField.InnerText
                            Case "CollectionItem"
                                sCollectionItem = xmlField.InnerText
                        End Select
                    Next
                    If Not sCollectionID = "" And Not sCollectionItem = "" Then
                        AssignMember(sCollectionItem, sCollectionID)
                        AddLog("IMPORT", Now, Now, "Item " & sCollectionItem & " added to collection " & sCollectionID, 0)
                    Else
                        AddLog("IMPORT", Now, Now, "ERROR: Item " & sCollectionItem & " cannot be added to collection - incomplete information " & sCollectionID, 0)
                    End If
                Next
            End If
        Catch ex As Exception
            AddLog("IMPORT", Now, Now, "Error during Import: " & ex.Message, 0)
        End Try
    End Sub
    Public Sub ClearGarbage()
        System.GC.Collect(0)
    End Sub


    ''' <summary>
    ''' Moves NextRun forward past Now. If NextRun is not a date, the schedule is switched off and
    ''' the date cleared. Otherwise each pass adds one interval to the NextRun the last pass stored:
    ''' hourly from 08:00 with Now at 10:30 gives 09:00, 10:00, then 11:00, where the loop ends.
    ''' </summary>
    Public Sub SetNextReportRunTime()
        Dim datNext As Date
        If IsDate(NextRun) Then
            datNext = CDate(NextRun)
        Else
            NextRun = ""
            ReportSchedule = "N"
            AddLog(ReportID, Now, Now, "Schedule completed.  Next run date cleared.", 0)
            Exit Sub
        End If
        ' A year before 2000 also ends the loop, so the year-1500 marker from CalcReportRunTime,
        ' which clears the schedule below, stops it after one pass.
        Do Until datNext > Now Or datNext.Year < 2000
            datNext = CalcReportRunTime(NextRun)
            If datNext.Year < 1900 Then
                NextRun = ""
                ReportSchedule = "N"
                AddLog(ReportID, Now, Now, _
                    "Schedule completed.  Next run date cleared.", 0)
            Else
                NextRun = DateTimeFormat(datNext)
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Returns sNextRun plus one step of ReportFrequency. Hours, minutes, days, weeks and months
    ''' are multiplied by FreqTimes; the business, custom-calendar and last-day cases ignore it.
    ''' Each stage goes to WriteLogMessage for NextRun.log, threading sLogMsg through the calls. If
    ''' sNextRun is not a date, no case runs and the unset Date is returned.
    ''' </summary>
    Public Function CalcReportRunTime(ByVal sNextRun As String) As Date
        Dim datStart As Date = Now
        Dim datNextRun As Date
        Dim datTemp As Date
        Dim iMonth As Integer
        Dim iYear As Integer
        Dim sLogMsg As String
        Dim sLogFile As String = xmlDir & "\Log\NextRun.log"

        sLogMsg = DateTimeFormat(Now) & " cViewSERVER Calculate Run Time Log For Item=" & ReportID

        ' A zero multiplier would leave plain-unit dates unchanged so SetNextReportRunTime could
        ' never pass Now; 1 January 1500 is returned instead as the marker that ends the schedule.
        If FreqTimes = 0 Then
            sLogMsg = WriteLogMessage(sLogFile, sLogMsg, "Frequency is Zero - Ignore", WriteEventFiles)
            Return DateSerial(1500, 1, 1)
        End If


        Try
            If IsDate(sNextRun) Then
                sLogMsg = WriteLogMessage(sLogFile, sLogMsg, "Calculating next run from " & sNextRun, WriteEventFiles)
                sLogMsg = WriteLogMessage(sLogFile, sLogMsg, "Using a Frequency of " & ReportFrequency & " and a multiplier of " & FreqTimes.ToString, WriteEventFiles)
                datNextRun = CDate(sNextRun)
                Select Case ReportFrequency
                    Case "H", "Hour(s)"
                        datNextRun = datNextRun.AddHours(FreqTimes)
                    Case "Minute(s)"
                        datNextRun = datNextRun.AddMinutes(FreqTimes)
                    Case "D", "Day(s)"
                        datNextRun = datNextRun.AddDays(FreqTimes)
                    Case "Business Minute"
                        datNextRun = GetNextBusMin(datNextRun)
                    Case "B", "Business Day", "Business day"
                        datTemp = datNextRun
                        ' The original hour and minute are added to the date GetNextBusDay
                        ' returns, carrying the time of day across.
                        datNextRun = GetNextBusDay(datNextRun).AddHours(datTemp.Hour).AddMinutes(datTemp.Minute)
                    Case "Business Hour"
                        datNextRun = GetNextBusHr(datNextRun)
                    Case "Business Month"
                        datNextRun = GetNextBusMonth(datNextRun)
                    Case "Custom Calendar"
                        datNextRun = NextCustomDate(CustomCalendarFile)
                    Case "W", "Week(s)"
                        datNextRun = datNextRun.AddDays(FreqTimes * 7)
                    Case "M", "Month(s)"
                        ' DateAdd clamps to the last valid day: 31 January plus one month gives 28
                        ' or 29 February.
                        datNextRun = DateAdd("m", FreqTimes, datNextRun)
                    Case "L", "Last day of month"
                        ' A date before the 28th first snaps to the last day of the previous
                        ' month; then the 1st two months later, less a day, is taken. From 15
                        ' March: 28 or 29 February, then 1 April minus a day, 31 March. From 31
                        ' January: last day of February. From a December month-end: 31 January
                        ' next year.
                        If datNextRun.Day < 28 Then
                            datTemp = DateSerial(datNextRun.Year, datNextRun.Month, 1).AddDays(-1)
                        Else
                            datTemp = datNextRun
                        End If
                        iMonth = datTemp.Month
                        iYear = datTemp.Year
                        If iMonth = 12 Then
                            iMonth = 2
                            iYear += 1
                        ElseIf iMonth = 11 Then
                            iMonth = 1
                            iYear += 1
                        Else
                            iMonth += 2
                        End If
                        ' The date is rebuilt as text and parsed by CDate, keeping hour and minute
                        ' and dropping seconds, so DateFormat's output must be a form CDate
                        ' accepts.
                        datNextRun = CDate(DateFormat(DateSerial(iYear, iMonth, 1).AddDays(-1)) & " " & _
                            TimeSerial(Hour(datNextRun), Minute(datNextRun), 0).ToString("HH:mm"))
                    Case "Service Start", "Service Stop"
                        datNextRun = Now.AddYears(1)
                    Case Else
                        sLogMsg = WriteLogMessage(sLogFile, sLogMsg, "Error during calculation - Frequency <" & ReportFrequency & "> not found", WriteEventFiles)
                        datNextRun = DateSerial(1500, 1, 1)
                        Exit Function
                End Select
            End If
        Catch ex As Exception
            sLogMsg = WriteLogMessage(sLogFile, sLogMsg, "Error during calculation " & ex.Message, WriteEventFiles)
            sLogMsg = WriteLogMessage(sLogFile, sLogMsg, "Stack Trace " & ex.Message & ex.StackTrace, WriteEventFiles)
        End Try
        If DateDiff(DateInterval.Minute, datStart, Now) > 2 Then
            sLogMsg = WriteLogMessage(sLogFile, sLogMsg, "Warning - Took longer than 2 minutes", WriteEventFiles)
        End If
        sLogMsg = WriteLogMessage(sLogFile, sLogMsg, "Next Run Calculated as " & DateTimeFormat(datNextRun), WriteEventFiles)
        Return datNextRun

    End Function

    ''' <summary>
    ''' Takes the earliest NextRun that parses as a date across all reports, with its ReportID and
    ''' ReportName from the same Report. Three years ahead caps the search, ties keep the first in
    ''' document order, and past dates count. With none found, the next check is one hour from now
    ''' with an empty ID.
    ''' </summary>
    Public Sub FindNextRun()
        Dim xmlNextRuns As XmlNodeList
        Dim xmlNextRun As XmlNode
        Dim datTemp As Date
        xmlNextRuns = xmlDoc.GetElementsByTagName("NextRun")
        NextScheduleRun = Now.AddYears(3)
        NextScheduleRunID = ""
        NextScheduleRunName = ""
        If xmlNextRuns Is Nothing Then Exit Sub
        For Each xmlNextRun In xmlNextRuns
            If IsDate(xmlNextRun.InnerText) Then
                datTemp = CDate(xmlNextRun.InnerText)
                If datTemp < NextScheduleRun Then
                    NextScheduleRun = datTemp
                    NextScheduleRunID = SearchForTag(xmlNextRun.ParentNode, "ReportID")
                    NextScheduleRunName = SearchForTag(xmlNextRun.ParentNode, "ReportName")
                End If
            End If
        Next
        If NextScheduleRunID = "" Then
            NextScheduleRun = Now.AddHours(1)
        End If

    End Sub

End Class
