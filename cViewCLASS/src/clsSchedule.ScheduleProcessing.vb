' Runs scheduled report items and records how each run went. ProcessSchedule loops while the next
' scheduled run time has arrived: it loads each due item with GetReportID, moves its run time
' forward, saves it, and passes it to ProcessScheduleItem. ProcessScheduleItem picks a handler by
' the item's application type, writes the outcome to the run log, updates timing counters and
' sends an error or success email; ProcessServiceEvent runs every item whose frequency matches a
' code. These methods pass data through shared class fields, such as ReportID, ReportName and
' ServerProcess (a status text whose "ERR" prefix marks failure), so GetReportID must run before
' those fields are read. ProcessParameters fills the Crystal document's parameters from stored
' values, and the two email methods collect the distinct domains found in ReportEmail elements.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports Chelsea.StaticChelsea
Imports Microsoft.Win32
Imports System.Xml
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class clsSchedule

    Public Function CountEmailDomains() As Integer
        Dim bNewDomain As Boolean
        Dim nCount As Integer 'Domain array size
        ' Starts with 31 slots (indices 0 to 30) and grows in steps of 30 as more domains are
        ' found.
        Dim DomainList(30) As String 'List of domains that can be used
        Dim iDomain As Integer
        Dim iAt As Integer 'Location of the @ char
        Dim EmailAddresses() As String 'array of email addresses
        Dim EmailDomain As String 'Domain part of email address
        Dim EmailUser As String 'Single users email address
        Dim xList As XmlNodeList
        Dim xNode As XmlNode

        nCount = 0
        xList = xmlDoc.GetElementsByTagName("ReportEmail")
        ' Returns 0 when the node list is missing, before any element is scanned.
        If xList Is Nothing Then Return nCount

        For Each xNode In xList
            If xNode.InnerText <> "" Then 'Range of users found
                EmailAddresses = Split(CheckListString(xNode.InnerText, ";"), ";")
                For Each EmailUser In EmailAddresses
                    iAt = EmailUser.IndexOf("@")
                    ' IndexOf returns -1 when there is no "@" and 0 when "@" comes first, so both
                    ' cases are skipped, as are empty entries left by a trailing ";".
                    If iAt > 0 Then
                        ' Everything after the first "@" is kept, so an entry with two "@"
                        ' characters keeps the second one in its domain.
                        EmailDomain = EmailUser.Substring(iAt + 1)
                        If nCount = 0 Then
                            DomainList(0) = EmailDomain
                            nCount = 1
                        Else
                            ' Grows the array once nCount reaches its upper bound, so the write at
                            ' index nCount below always stays in range.
                            If DomainList.GetUpperBound(0) = nCount Then ReDim Preserve DomainList(nCount + 30)
                            ' bNewDomain stays True only when the domain is not already in the list,
                            ' so each domain is stored once.
                            bNewDomain = True
                            ' Linear search of the domains stored so far, so the time taken grows
                            ' with the square of the number of distinct domains.
                            For iDomain = 0 To nCount - 1
                                If EmailDomain = DomainList(iDomain) Then bNewDomain = False
                            Next iDomain
                            If bNewDomain Then
                                DomainList(nCount) = EmailDomain
                                nCount = nCount + 1
                            End If
                        End If
                    End If
                Next EmailUser
            End If
        Next xNode
        Return nCount
    End Function

    ''' <summary>
    ''' Uses the same scan as CountEmailDomains but returns the domain array itself. Only the first
    ''' n slots are filled, where n is what CountEmailDomains returns for the same document, and the
    ''' remaining slots stay Nothing. The array always has at least 31 slots, so callers must use
    ''' the count rather than the array length. For example, two domains give a 31-slot array with
    ''' only indices 0 and 1 set.
    ''' </summary>
    Public Function GetEmailDomains() As String()
        Dim bNewDomain As Boolean
        Dim nCount As Integer 'Domain array size
        Dim DomainList(30) As String 'List of domains that can be used
        Dim iDomain As Integer
        Dim iAt As Integer 'Location of the @ char
        Dim EmailAddresses() As String 'array of email addresses
        Dim EmailDomain As String 'Domain part of email address
        Dim EmailUser As String 'Single users email address
        Dim xList As XmlNodeList
        Dim xNode As XmlNode

        nCount = 0
        xList = xmlDoc.GetElementsByTagName("ReportEmail")
        ' Returns the unfilled 31-slot array when there is no node list to scan.
        If xList Is Nothing Then Return DomainList

        For Each xNode In xList
            If xNode.InnerText <> "" Then 'Range of users found
                EmailAddresses = Split(CheckListString(xNode.InnerText, ";"), ";")
                For Each EmailUser In EmailAddresses
                    iAt = EmailUser.IndexOf("@")
                    If iAt > 0 Then
                        EmailDomain = EmailUser.Substring(iAt + 1)
                        If nCount = 0 Then
                            DomainList(0) = EmailDomain
                            nCount = 1
                        Else
                            ' Applies the same growth rule as in CountEmailDomains, so the
                            ' returned array may have 61, 91 or more slots.
                            If DomainList.GetUpperBound(0) = nCount Then ReDim Preserve DomainList(nCount + 30)
                            bNewDomain = True
                            For iDomain = 0 To nCount - 1
                                If EmailDomain = DomainList(iDomain) Then bNewDomain = False
                            Next iDomain
                            If bNewDomain Then
                                DomainList(nCount) = EmailDomain
                                nCount = nCount + 1
                            End If
                        End If
                    End If
                Next EmailUser
            End If
        Next xNode
        Return DomainList
    End Function

    ''' <summary>
    ''' Main scheduling pass. When HaltReports is set, it logs that and does nothing else. Otherwise
    ''' FindNextRun sets NextScheduleRun and NextScheduleRunID, and each due item is run in turn.
    ''' Each step writes to Schedule.log through WriteLogMessage, whose return value is passed back
    ''' in as LogMsg on the next call.
    ''' </summary>
    Public Sub ProcessSchedule()
        Dim dStart As Date
        Dim sLogFile As String = xmlDir & "\Log\Schedule.log"
        Dim LogMsg As String = DateTimeFormat(VB.DateAndTime.Now) & " cViewSERVER Windows Service Schedule Log"

        If HaltReports = True Then
            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Schedule is currently set to halted", WriteEventFiles)
            Exit Sub
        End If

        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Calculating next run date", WriteEventFiles)
        FindNextRun()
        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Next run date is " & DateTimeFormat(NextScheduleRun), WriteEventFiles)
        ' The condition is checked again only after FindNextRun, at the end of each pass, has
        ' updated NextScheduleRun, so items due at the same time are run one after another in this
        ' single call.
        Do While NextScheduleRun <= VB.DateAndTime.Now
            ' Clears the current item and its status before each pass and publishes that through
            ' SaveWebStatus, so the web status shows no item while the next one is being picked.
            CurrentlyProcessingID = ""
            CurrentlyProcessing = ""
            ServerProcess = "" 'ServerProcess tracks errors in process
            SaveWebStatus(False, True)
            ClearGarbage()

            ' With no item ID, the next check is pushed one hour ahead (a check at 10:15 becomes
            ' 11:15). The sub then exits without the cleanup steps that follow the loop.
            If NextScheduleRunID = "" Then 'Failed to find something to process, sleep for an hour...
                NextScheduleRun = VB.DateAndTime.Now.AddHours(1)
                LogMsg = WriteLogMessage(sLogFile, LogMsg, "No item to process. Will next schedule at " & DateTimeFormat(NextScheduleRun), WriteEventFiles)
                Exit Sub
            End If

            dStart = VB.DateAndTime.Now
            LogMsg = WriteLogMessage(sLogFile, LogMsg, "ProcessSchedule: Getting ReportID=" & NextScheduleRunID, WriteEventFiles)
            ' GetReportID loads the item into the class fields. When it returns Nothing, the error
            ' goes to the event log and the sub exits, leaving NextScheduleRun as it was.
            If GetReportID(NextScheduleRunID) Is Nothing Then
                WriteEventError("cViewSERVER", "ProcesssSchedule: Cannot find scheduleID=" & NextScheduleRunID)
                Exit Sub
            End If

            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Setting next report run time", WriteEventFiles)
            ' The next run time is set and saved by SaveReport before the item runs, so an
            ' exception during processing still leaves the item's schedule moved forward.
            SetNextReportRunTime()
            ' These fields are set from the loaded item, not from NextScheduleRunID, so they match
            ' what GetReportID actually loaded.
            CurrentlyProcessingID = ReportID 'Need to know if it needs to be scheduled early
            CurrentlyProcessing = ReportName

            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Saving report run details", WriteEventFiles)
            SaveReport(CurrentlyProcessingID, True)
            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Saving web status", WriteEventFiles)
            SaveWebStatus(False, True)

            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Now processing ScheduleID=" & CurrentlyProcessingID, WriteEventFiles)
            ' Exceptions from the item are caught here and written to the run log with their stack
            ' trace, so one failing item does not stop the loop from reaching later due items.
            Try
                ProcessScheduleItem(CurrentlyProcessingID)
                LastRunMsg = ServerProcess 'Save this to update on webpage later
                LogMsg = WriteLogMessage(sLogFile, LogMsg, "Processing Successful. " & LastRunMsg, WriteEventFiles)
            Catch eX As Exception
                AddLog(CurrentlyProcessingID, dStart, VB.DateAndTime.Now, "ERROR:" & eX.Message & " Trace:" & eX.StackTrace, 0)
                LastRunMsg = "ERROR:" & eX.Message & " Trace:" & eX.StackTrace 'Save this to update on webpage later
                LogMsg = WriteLogMessage(sLogFile, LogMsg, "Processing encountered error. " & LastRunMsg, WriteEventFiles)
            End Try

            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Saving report run details", WriteEventFiles)
            ' Saves the item a second time so that any changes made while it ran are written out
            ' before the next item is chosen.
            SaveReport(CurrentlyProcessingID, True)
            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Calculating next run date", WriteEventFiles)
            FindNextRun()
            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Next run date is " & DateTimeFormat(NextScheduleRun), WriteEventFiles)
        Loop

        ' Once no item is due, clears the current item, publishes the idle status and runs
        ' ClearGarbage.
        CurrentlyProcessingID = ""
        CurrentlyProcessing = ""
        ServerProcess = "" 'ServerProcess tracks errors in process
        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Saving web status", WriteEventFiles)
        SaveWebStatus(False, True)
        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Clearing Garbage", WriteEventFiles)
        ClearGarbage()
        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Schedule Processing completed", WriteEventFiles)
    End Sub

    ''' <summary>
    ''' Runs one schedule item by ID. It loads the item, picks a handler by ItemApplication, and
    ''' reads the status that handler leaves in ServerProcess. It then writes the run log entry,
    ''' updates the Last* fields and timing counters, saves the item with SaveReport(sID, False),
    ''' and sends a notification email unless the handler path turned notification off. Each step is
    ''' also written to the log file Item-&lt;id&gt;.log.
    ''' </summary>
    Public Sub ProcessScheduleItem(ByVal sID As String)
        Dim bSendMsg As Boolean
        Dim ErrType As String
        Dim sLogFile As String = xmlDir & "\Log\Item-" & sID & ".log"
        Dim LogMsg As String = DateTimeFormat(VB.DateAndTime.Now) & " cViewSERVER Item Processing Log"
        Dim dStart As Date = VB.DateAndTime.Now

        ' Clears ServerProcess so the status checked after dispatch comes only from this item's
        ' handler.
        ServerProcess = ""
        LogMsg = WriteLogMessage(sLogFile, LogMsg, "ProcessScheduleItem: Getting ReportID=" & sID, WriteEventFiles)
        GetReportID(sID)
        ' An empty ReportID means the item was not found. The sub exits before any handler, run
        ' log entry, email or counter update.
        If ReportID = "" Then Exit Sub

        CurrentlyProcessingID = ReportID 'Need to know if it needs to be scheduled early
        CurrentlyProcessing = ReportName
        CurrentPageCount = 0 'Keep track of number of pages for statistics
        bSendMsg = True
        SaveWebStatus(False, True)

        ' A ReportFile of "COLLECTION" with no application set is treated as a collection.
        If ReportFile = "COLLECTION" And ItemApplication = "" Then ItemApplication = "Collection"
        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Process Application=" & ItemApplication, WriteEventFiles)
        ' An empty application name is handled as a Crystal report. Any name not listed falls to
        ' Case Else, where IsCrystal chooses between ProcesscViewBATCH and ProcessXML.
        Select Case ItemApplication
            Case "Collection"
                ProcessCollection(sID)
            Case "MailMessage"
                ProcessMailMessage()
            Case "Crystal Report", ""
                If ServerDebug > 0 Then WriteEventLog("cViewSERVER", "Processing report file=" & ReportFile)
                ProcessCrystal()
            Case "FileCommand"
                ProcessFileCommand()
            Case "EXE program", "Batch File"
                If ServerDebug > 0 Then WriteEventLog("cViewSERVER", "Processing program file=" & ReportFile)
                ProcessBAT()
            Case Else
                If IsCrystal() Then
                    ProcesscViewBATCH()
                    ' Turns off the email for this path only; the run log entry, Last* fields and
                    ' counters are still updated.
                    bSendMsg = False
                Else
                    ProcessXML()
                End If
        End Select

        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Processing completed=" & ServerProcess, WriteEventFiles)
        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Writing to Log File", WriteEventFiles)
        ' The run log records the handler's status text when there is one, and "Processing
        ' completed" otherwise.
        If ServerProcess = "" Then
            AddLog(sID, dStart, VB.DateAndTime.Now, "Processing completed", CurrentPageCount)
        Else
            AddLog(sID, dStart, VB.DateAndTime.Now, ServerProcess, CurrentPageCount)
        End If
        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Log File Completed", WriteEventFiles)

        LastRunMsg = ServerProcess 'Save this to update on webpage later
        LastReportID = sID 'Used to set status in schedule file
        LastReport = ReportName
        LastReportMsg = ServerProcess
        LastReportDate = Now
        LastRun = DateTimeFormat(dStart)
        ' Run time in whole seconds. A start at 10:00:05 and an end at 10:01:07 give 62, which is
        ' added to ReportProcessTime.
        ReportLastTime = VB.DateAndTime.DateDiff(VB.DateInterval.Second, dStart, VB.DateAndTime.Now)
        ReportProcessTime += ReportLastTime
        ReportProcessCount = ReportProcessCount + 1

        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Saving Report", WriteEventFiles)
        SaveReport(sID, False)
        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Report Saved", WriteEventFiles)
        'Send out the notify message
        If ServerProcess.Length >= 3 Then
            ErrType = ServerProcess.Substring(0, 3)
        Else
            ErrType = ""
        End If

        If bSendMsg Then
            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Sending Notify Messages", WriteEventFiles)

            If ErrType = "ERR" Then
                If EmailErrorTo <> "" Then
                    ' When SMTPMethod is "Suspended", no mail is sent and the skipped error email
                    ' is written to the run log.
                    If SMTPMethod = "Suspended" Then
                        AddLog(CurrentlyProcessingID, Now, Now, "SMTP Suspended. Cannot send errror notify message to " & EmailErrorTo, 0)
                    Else
                        ' A new mail object is used for each email, and ClearMsg runs before any
                        ' field is set. User and password are set only when SMTPUser is not empty.
                        Dim MailObject As New clsCViewMAIL
                        Try
                            MailObject.ClearMsg()
                            MailObject.Server = SMTPServer
                            MailObject.iPort = SMTPPort
                            If SMTPUser <> "" Then
                                MailObject.User = SMTPUser
                                MailObject.Password = SMTPPassword
                            End If
                            MailObject.MsgFrom = SMTPFrom
                            ' The recipient list is normalised with CheckListString using ";" as
                            ' the separator, as the email domain methods also do.
                            MailObject.MsgTo = CheckListString(EmailErrorTo, ";")
                            MailObject.MsgSubject = "Error Processing " & ReportID & ": " & ReportName
                            MailObject.MsgFormat = "Text"

                            ' A configured error message is passed through CheckText. Otherwise a
                            ' default body names the server, the schedule ID, the item name and
                            ' the status text.
                            If EmailErrorMsg <> "" Then
                                MailObject.MsgBody = CheckText(EmailErrorMsg)
                            Else
                                MailObject.MsgBody = "Error occurred on cViewSERVER " & ServerPC & vbCrLf & _
                                    "while processing ScheduleID=" & CurrentlyProcessingID & ": " & _
                                    CurrentlyProcessing & vbCrLf & ServerProcess
                            End If

                            MailObject.SendMsg()
                            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Error Notify Message sent", WriteEventFiles)
                            AddLog(CurrentlyProcessingID, Now, Now, "Notify (FAILURE) message sent to " & EmailErrorTo, 0)
                        Catch ex As Exception
                            AddLog(CurrentlyProcessingID, Now, Now, "Failed to send error message to " & EmailErrorTo, 0)
                        End Try
                    End If
                End If
            Else
                ' The recipient list is trimmed before the blank test, so a list of only spaces
                ' sends no success email.
                If EmailNotifyTo.Trim <> "" Then
                    If SMTPMethod = "Suspended" Then
                        AddLog(CurrentlyProcessingID, Now, Now, "SMTP Suspended. Cannot send success notify message to " & EmailNotifyTo, 0)
                    Else
                        Dim MailObject As New clsCViewMAIL
                        Try
                            MailObject.ClearMsg()
                            MailObject.Server = SMTPServer
                            MailObject.iPort = SMTPPort
                            If SMTPUser <> "" Then
                                MailObject.User = SMTPUser
                                MailObject.Password = SMTPPassword
                            End If
                            MailObject.MsgFrom = SMTPFrom
                            MailObject.MsgTo = CheckListString(EmailNotifyTo, ";")
                            MailObject.MsgSubject = "Completed Processing: " & ReportID & ": " & ReportName
                            MailObject.MsgFormat = "Text"

                            ' A configured success message is passed through CheckText. Otherwise
                            ' a default body names the server, the schedule ID, the item and the
                            ' status text.
                            If EmailNotifyMsg.Trim <> "" Then
                                MailObject.MsgBody = CheckText(EmailNotifyMsg)
                            Else
                                MailObject.MsgBody = "Report finished processing on cViewSERVER " & ServerPC & vbCrLf & _
                                    "ScheduleID=" & CurrentlyProcessingID & ": " & CurrentlyProcessing & vbCrLf & ServerProcess
                            End If

                            MailObject.SendMsg()
                            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Success Notify Message sent", WriteEventFiles)
                            AddLog(CurrentlyProcessingID, Now, Now, "Notify (SUCCESS) message sent to " & EmailNotifyTo, 0)
                        Catch ex As Exception
                            AddLog(CurrentlyProcessingID, Now, Now, "Failed to send completed message to " & EmailNotifyTo, 0)
                        End Try
                    End If
                End If
            End If
        End If
        ' Counters are updated whether or not an email went out, then saved by SaveVersionSettings
        ' before the final web status update.
        StatReportCount = StatReportCount + 1
        StatReportTime = StatReportTime + ReportLastTime
        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Saving System Settings", WriteEventFiles)
        SaveVersionSettings(True)
        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Item Processing Completed", WriteEventFiles)
        SaveWebStatus(False, True)
    End Sub

    ''' <summary>
    ''' Runs every item whose ReportFrequency text exactly equals FrequencyCode, in document order
    ''' and one after another. Each item's ReportID is read from the same parent element through
    ''' SearchForTag. Nothing runs while HaltReports is set, and NextScheduleRun is not changed
    ''' here.
    ''' </summary>
    Public Sub ProcessServiceEvent(ByVal FrequencyCode As String)
        Dim sReportID As String
        Dim xList As XmlNodeList
        Dim xNode As XmlNode

        If HaltReports = True Then
            Exit Sub
        End If

        xList = xmlDoc.GetElementsByTagName("ReportFrequency")
        For Each xNode In xList
            If xNode.InnerText = FrequencyCode Then
                sReportID = SearchForTag(xNode.ParentNode, "ReportID")
                ProcessScheduleItem(sReportID)
                ' Holds each item's status for the web page, so after the loop it holds the status
                ' of the last matching item.
                LastRunMsg = ServerProcess 'Save this to update on webpage later
            End If
        Next
        CurrentlyProcessingID = ""
        CurrentlyProcessing = ""
    End Sub

    ''' <summary>
    ''' Sets each parameter of crDoc from stored values. FindParmName(sRpt, name) is called first,
    ''' and the code then reads ParameterValue, ParameterValueType and ParameterRange. Each value is
    ''' first tried as a dynamic date through GetDynParameter; when that fails, it is passed through
    ''' CheckCollectionTag. Failures are written to ServerProcess with an "ERROR:" prefix, which is
    ''' the "ERR" test that ProcessScheduleItem applies; a later failure replaces an earlier one.
    ''' </summary>
    Private Sub ProcessParameters(ByVal sRpt As String)
        Dim dv As Date
        Dim nCount As Integer
        Dim iValue As Integer
        Dim PvalOrg As String
        Dim thisParam As ParameterFieldDefinition
        Dim sLogFile As String = xmlDir & "\Log\Parameters.log"
        Dim LogMsg As String = DateTimeFormat(VB.DateAndTime.Now) & " cViewSERVER Windows Service Parameter Log"
        Dim pValues As ParameterValues
        Dim dValue As ParameterDiscreteValue = New ParameterDiscreteValue
        Dim SingleValues As String
        Dim ArrSingleValues() As String
        Dim crRange As CrystalDecisions.Shared.ParameterRangeValue = New CrystalDecisions.Shared.ParameterRangeValue

        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Processing Report " & ReportID, WriteEventFiles)

        'Ensure that all parameters have a value before a report is reprocessed
        If EnableBlankParamVal = False AndAlso MissingValues(sRpt) Then
            ServerProcess = "ERROR: All parameters must have a value"
            LogMsg = WriteLogMessage(sLogFile, LogMsg, ServerProcess, WriteEventFiles)
            Exit Sub
        End If

        'nCount is the number of parameters
        'iValue is a parameter
        'thisParam is a missing or default value for the parameter
        nCount = crDoc.DataDefinition.ParameterFields.Count
        ' Parameters are handled by index, and each one gets a new ParameterValues list.
        For iValue = 0 To nCount - 1
            thisParam = crDoc.DataDefinition.ParameterFields(iValue)
            FindParmName(sRpt, thisParam.Name)
            pValues = New ParameterValues
            ' Writes an empty log line to separate the entries for each parameter.
            LogMsg = WriteLogMessage(sLogFile, LogMsg, "", WriteEventFiles)
            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Processing Parameter " & thisParam.Name, WriteEventFiles)
            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Parameter Type = " & thisParam.ParameterType, WriteEventFiles)
            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Starting with value of " & ParameterValue, WriteEventFiles)
            ' Normalises the value with "|" as the separator before the checks below look for "|"
            ' and empty text.
            ParameterValue = CheckListString(ParameterValue, "|")
            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Interpreted value = " & ParameterValue, WriteEventFiles)
            ' An optional prompt with no value is marked as having no value and gets no values
            ' from this code.
            If thisParam.IsOptionalPrompt And ParameterValue = "" Then 'Skip entirely.
                LogMsg = WriteLogMessage(sLogFile, LogMsg, "Optional Parameter with no value-ignored " & ParameterValue, WriteEventFiles)
                'You cannot skip a required prompt. However you can pass no value entirely.
                crDoc.DataDefinition.ParameterFields(iValue).CurrentValues.IsNoValue = True
            ElseIf Not (ParameterValue = "") And thisParam.ReportName = "" Then
                If thisParam.EnableAllowMultipleValue Then 'if the field allows for multiple values
                    LogMsg = WriteLogMessage(sLogFile, LogMsg, "Parameter is Multi Value", WriteEventFiles)
                    If ParameterValue.IndexOf("|") < 0 Then 'Old style is | not || for multi-value fields
                        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Single Value found", WriteEventFiles)
                        dValue = New ParameterDiscreteValue
                        ' The base date is today shifted by TodayAdjust days; LastReportDate is
                        ' also passed in. A result with a year above 1600 counts as a resolved
                        ' date; any other result means the text is used as a literal through
                        ' CheckCollectionTag.
                        dv = GetDynParameter(Today.AddDays(TodayAdjust), ParameterValue, LastReportDate)
                        If dv.Year > 1600 Then
                            ' Date-typed parameters, or any parameter when DynamicDateString is
                            ' empty, use DateTimeFormat. Otherwise the date is formatted with the
                            ' custom pattern in DynamicDateString.
                            If ParameterValueType.IndexOf("Date") >= 0 Or DynamicDateString = "" Then
                                dValue.Value = DateTimeFormat(dv)
                            Else
                                dValue.Value = dv.ToString(DynamicDateString)
                            End If
                        Else
                            dValue.Value = CheckCollectionTag(ParameterValue)
                        End If
                        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Using Value=" & dValue.Value.ToString, WriteEventFiles)
                        pValues.Add(dValue)
                    Else
                        ' Each piece between "|" characters becomes its own discrete value, so
                        ' "A|B|C" gives three values. Here resolved dates always use
                        ' DateTimeFormat, not DynamicDateString.
                        ArrSingleValues = Split(ParameterValue, "|")
                        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Multi Value found", WriteEventFiles)
                        For Each SingleValues In ArrSingleValues
                            dValue = New ParameterDiscreteValue
                            dv = GetDynParameter(Today.AddDays(TodayAdjust), SingleValues, LastReportDate)
                            If dv.Year > 1600 Then
                                dValue.Value = DateTimeFormat(dv)
                            Else
                                dValue.Value = CheckCollectionTag(SingleValues)
                            End If
                            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Using Value=" & dValue.Value.ToString, WriteEventFiles)
                            pValues.Add(dValue)
                        Next SingleValues
                    End If
                Else 'If single value 
                    LogMsg = WriteLogMessage(sLogFile, LogMsg, "Parameter is Single Value", WriteEventFiles)
                    ' A range is built only when the report defines the parameter as a range and
                    ' the stored ParameterRange also says "RangeValue"; otherwise a single
                    ' discrete value is used.
                    If thisParam.DiscreteOrRangeKind.ToString = "RangeValue" And ParameterRange = "RangeValue" Then 'If the value is a range
                        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Parameter is Range", WriteEventFiles)
                        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Extracting range from " & ParameterValue, WriteEventFiles)
                        crRange = New CrystalDecisions.Shared.ParameterRangeValue

                        'First set the start value of the range
                        PvalOrg = GetStartRange(ParameterValue)
                        dv = GetDynParameter(Today.AddDays(TodayAdjust), PvalOrg, LastReportDate)
                        If dv.Year > 1600 Then
                            If ParameterValueType.IndexOf("Date") >= 0 Or DynamicDateString = "" Then
                                crRange.StartValue = DateTimeFormat(dv)
                            Else
                                crRange.StartValue = dv.ToString(DynamicDateString)
                            End If
                        Else
                            crRange.StartValue = CheckCollectionTag(PvalOrg)
                        End If

                        'Allow for blanks on numerics in range " to 2"
                        Dim ENDValue As String = GetEndRange(ParameterValue)
                        dv = GetDynParameter(Today.AddDays(TodayAdjust), ENDValue, LastReportDate)
                        If dv.Year > 1600 Then
                            If ParameterValueType.IndexOf("Date") >= 0 Or DynamicDateString = "" Then
                                crRange.EndValue = DateTimeFormat(dv)
                            Else
                                crRange.EndValue = dv.ToString(DynamicDateString)
                            End If
                        Else
                            crRange.EndValue = CheckCollectionTag(ENDValue)
                        End If
                        LogMsg = WriteLogMessage(sLogFile, LogMsg, "Using a range value of " & crRange.StartValue.ToString & " to " & crRange.EndValue.ToString, WriteEventFiles)

                        'Clear the parameters before adding to it, very important! Otherwise, you will see the old parameters in the report.
                        thisParam.CurrentValues.Clear()
                        pValues.Add(crRange)
                    Else
                        dValue = New ParameterDiscreteValue
                        ' The literal "$NULL$" becomes a null value only when the parameter allows
                        ' nulls; otherwise it goes through the normal date or literal handling.
                        If ParameterValue = "$NULL$" And thisParam.EnableNullValue Then
                            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Parameter value is NULL", WriteEventFiles)
                            dValue.Value = Nothing
                            pValues.Add(dValue)
                        Else
                            dv = GetDynParameter(Today.AddDays(TodayAdjust), ParameterValue, LastReportDate)
                            If dv.Year > 1600 Then
                                If ParameterValueType.IndexOf("Date") >= 0 Or DynamicDateString = "" Then
                                    dValue.Value = DateTimeFormat(dv)
                                Else
                                    dValue.Value = dv.ToString(DynamicDateString)
                                End If
                            Else
                                dValue.Value = CheckCollectionTag(ParameterValue)
                            End If

                            'Clear the parameters before adding to it, very important! Otherwise, you will see the old parameters in the report.
                            thisParam.CurrentValues.Clear()
                            LogMsg = WriteLogMessage(sLogFile, LogMsg, "Using single value of " & dValue.Value.ToString, WriteEventFiles)
                            pValues.Add(dValue)
                        End If
                    End If
                End If
                'Assign the parameter after it is complete
                Try
                    ' Applies the built list to the parameter. An empty result, or an exception,
                    ' is recorded in ServerProcess, and the loop continues with the next
                    ' parameter.
                    thisParam.ApplyCurrentValues(pValues)
                    If thisParam.CurrentValues.Count = 0 Then
                        ServerProcess = "ERROR: (Parameters) no values"
                    End If

                Catch ex As Exception
                    ServerProcess = "ERROR: (Parameters) " & ex.Message
                    LogMsg = WriteLogMessage(sLogFile, LogMsg, ServerProcess, WriteEventFiles)
                End Try
            End If
        Next iValue
    End Sub


End Class
