' Copies one schedule-XML key/value pair at a time into the fields of a single current report
' item, resets those fields to defaults, and builds new report, disk-file-command and mail-message
' items. Because ParseRptNode only overwrites the fields whose keys arrive, ClearRptNode is run
' before a new item is filled, so keys that are absent keep their defaults. Each New* routine
' takes the next ID, clears the fields, sets its own defaults and saves the item under that ID.
' For a Crystal report file, NewConnections then opens the report into crDoc, rebuilds the stored
' parameter entries from the report's current parameter definitions and logs each table's server
' and database.
Option Strict Off
Option Explicit On

Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Net.Mail
Imports Chelsea.StaticChelsea


Partial Public Class clsSchedule


    ''' <summary>
    ''' Matches sKey exactly against the known element names, so a key not listed here is ignored.
    ''' Some cases convert or validate the text, and others act on connection state or membership
    ''' instead of storing a plain field.
    ''' </summary>
    Public Sub ParseRptNode(ByVal sKey As String, ByVal sText As String)
        'Place XML file items with key=sText to RptSched key or internal variables

        Select Case sKey
            Case "ReportID"
                ReportID = sText
            Case "ReportName"
                ReportName = sText
            Case "ReportFile"
                ReportFile = sText
            Case "ReportDescription"
                ReportDesc = sText
            Case "ItemApplication"
                ItemApplication = sText
            Case "ReportSchedule"
                ReportSchedule = sText
            Case "ReportScheduleName"
                ReportScheduleName = sText
            Case "ReportFrequency"
                ReportFrequency = sText
            Case "FreqTimes"
                ' Converted with CInt with no guard or fallback, so the text is expected to be
                ' numeric.
                FreqTimes = CInt(sText)
            Case "ReportDest"
                ReportDest = sText
                ' Both checks run right after ReportDest is assigned, so they see the new
                ' destination rather than the previous one.
                Call CheckOutputName()
                Call CheckMultiRunName()
            Case "ReportDestName"
                ReportDestName = sText
            Case "ReportLocation"
                ReportLocation = sText
            Case "ReportFormat"
                ReportFormat = sText
                'added to set extension to correct value based on selected output format.
                If ReportLocation <> "" Then ReportLocation = CheckExt(ReportLocation, ReportFormat)
            Case "ReportPrompt"
                ' The "ReportPrompt" key fills MultiRunFile, not a field with the key's own name.
                MultiRunFile = sText
            Case "MultiRunParameter"
                MultiRunParameter = sText
            Case "MultiRunFormat"
                MultiRunFormat = sText
            Case "MultiRunDest"
                MultiRunDest = sText
            Case "MultiRunTableMap"
                MultiRunTableMap = sText
            Case "MultiRunAttach"
                MultiRunAttach = sText
            Case "MailAttach"
                MailAttach = sText
            Case "ReportParameters"
                ReportParameters = sText
            Case "ReportSubReports"
                ReportSubReports = sText
            Case "ReportAlerts"
                ReportAlerts = sText
            Case "ReportPrinter"
                ReportPrinter = sText
            Case "PrinterOrientation"
                PrinterOrientation = sText
            Case "PrinterCopies"
                ' Text that CInt cannot convert falls back to 1, and the next line also turns 0
                ' into 1. "abc" gives 1, "0" gives 1 and "3" gives 3.
                Try
                    PrinterCopies = CInt(sText)
                Catch ex As Exception
                    PrinterCopies = 1
                End Try

                If PrinterCopies = 0 Then PrinterCopies = 1
            Case "ReportGroup"
                ReportGroup = sText
            Case "ReportSelectionFormula"
                ReportSelectionFormula = sText
            Case "NextRun"
                NextRun = sText
                ' NextRun is always stored as text, but only a parseable date takes part in the
                ' earliest-run comparison and marks the item as scheduled.
                If IsDate(sText) Then
                    Dim dTime As Date = CDate(sText)
                    ' NextScheduleRun is kept across calls as the earliest date seen, so an item
                    ' replaces it only when its date is earlier. With NextScheduleRun at 10:00, an
                    ' item at 09:30 replaces it and records its ID and name, while an item at
                    ' 11:00 leaves it unchanged.
                    If dTime < NextScheduleRun Then
                        NextScheduleRun = dTime
                        NextScheduleRunID = ReportID
                        NextScheduleRunName = ReportName
                    End If
                    ReportScheduleName = "Yes (Scheduled)"
                End If
            Case "Custom-Calendar-File"
                CustomCalendarFile = sText
            Case "ReportDynamicTimeZone"
                ReportDynamicTimeZone = sText
            Case "LastRun"
                LastRun = sText
            Case "LastRunMsg"
                LastRunMsg = sText
            Case "ReportProcessCount"
                ' Non-numeric text leaves the previous value in place, which is 0 after
                ' ClearRptNode.
                If IsNumeric(sText) Then
                    ReportProcessCount = CInt(sText)
                End If
            Case "ReportProcessTime"
                If IsNumeric(sText) Then
                    ReportProcessTime = CLng(sText)
                End If
            Case "ReportLastTime"
                If IsNumeric(sText) Then
                    ReportLastTime = CLng(sText)
                End If
            Case "NoRecords"
                NoRecords = sText
            Case "EMailAttach"
                EMailAttach = sText
            Case "EMailDateStamp"
                EMailDateStamp = sText
            Case "HTMLPages"
                HTMLPages = sText
            Case "HTMLDeleteMask"
                HTMLDeleteMask = sText
            Case "ReportEmail"
                EmailReportTo = sText
            Case "Report-ToCC"
                EmailReportToCC = sText
            Case "Report-ToBCC"
                EmailReportToBCC = sText
            Case "Report-Subject"
                EmailReportSubject = sText
            Case "Report-Message"
                EmailReportMessage = sText
            Case "Report-From"
                EmailReportFrom = sText
            Case "Notify-To"
                EmailNotifyTo = sText
            Case "Notify-Msg"
                EmailNotifyMsg = sText
            Case "Error-To"
                EmailErrorTo = sText
            Case "Error-Msg"
                EmailErrorMsg = sText
            Case "EmailAddressType"
                EmailAddressType = sText
            Case "EmailAddressFile"
                EmailAddressFile = sText
            Case "HTMLMessageFile"
                HTMLMessageFile = sText
            Case "MultiRunSuccessTo"
                MultiRunSuccessTo = sText
            Case "MultiRunSuccessMsg"
                MultiRunSuccessMsg = sText
            Case "MultiRunErrorTo"
                MultiRunErrorTo = sText
            Case "MultiRunErrorMsg"
                MultiRunErrorMsg = sText
            Case "RetainData"
                RetainData = sText
            ' "CollectionName" is accepted as an alternative key for slot 0. Slots 0 to 9 match
            ' the range that ClearRptNode resets.
            Case "CollectionField-0", "CollectionName"
                CollectionName(0) = sText
            Case "CollectionField-1"
                CollectionName(1) = sText
            Case "CollectionField-2"
                CollectionName(2) = sText
            Case "CollectionField-3"
                CollectionName(3) = sText
            Case "CollectionField-4"
                CollectionName(4) = sText
            Case "CollectionField-5"
                CollectionName(5) = sText
            Case "CollectionField-6"
                CollectionName(6) = sText
            Case "CollectionField-7"
                CollectionName(7) = sText
            Case "CollectionField-8"
                CollectionName(8) = sText
            Case "CollectionField-9"
                CollectionName(9) = sText
            Case "CollectionOnCompletion"
                CollectionOnCompletion = sText
            Case "EnableBlankParamVal"
                ' Only the exact text "Yes" sets True. Any other value, such as "No" or empty
                ' text, gives False.
                If sText = "Yes" Then
                    EnableBlankParamVal = True
                Else
                    EnableBlankParamVal = False
                End If
            Case "MappedDrive"
                MappedDrive = sText
            Case "MappedDriveVol"
                ' MappedDrive holds volume and path joined by one space. An empty volume clears
                ' the whole value. Otherwise, for "X:" the result is "X: " followed by whatever
                ' MappedDrivePath() returns.
                If sText = "" Then
                    MappedDrive = ""
                Else
                    MappedDrive = sText & " " & MappedDrivePath()
                End If
            Case "MappedDrivePath"
                ' Rebuilds the combined value with the current volume from MappedDriveVol() in
                ' front of the new path text.
                MappedDrive = MappedDriveVol() & " " & sText
            Case "DiskFileCommand"
                DiskFileCommand = sText
            Case "DiskFileFrom"
                DiskFileFrom = sText
            Case "DiskFileTo"
                DiskFileTo = sText
            Case "DiskFileEditFrom"
                DiskFileEditFrom = sText
            Case "DiskFileEditTo"
                DiskFileEditTo = sText
            Case "DiskFileReplaceExisting"
                DiskFileReplaceExisting = sText
            Case "NewMember"
                ' Membership changes act on CurrentRemoteID rather than storing anything in the
                ' current item's fields.
                Call AssignMember(sText, CurrentRemoteID)
            Case "RemoveMember"
                Call RemoveMember(sText, CurrentRemoteID)

            Case "ConnectDLL"
                ' Each connection key sets one property on xmlConnect and saves the node at
                ' iCurrentConnect straight away, so iCurrentConnect must point at the intended
                ' connection before these keys are parsed.
                xmlConnect.ConnectDLL = sText
                xmlConnect.SaveConnectNode(iCurrentConnect)
            Case "ConnectServer"
                xmlConnect.ConnectServer = sText
                xmlConnect.SaveConnectNode(iCurrentConnect)
            Case "ConnectDB"
                xmlConnect.ConnectDB = sText
                xmlConnect.SaveConnectNode(iCurrentConnect)
            Case "ConnectUser"
                xmlConnect.ConnectUser = sText
                xmlConnect.SaveConnectNode(iCurrentConnect)
            Case "RemotePassword"
                ' RemotePassword is stored as given, while ConnectPassword below is first passed
                ' through Decrypt with the current Encryption value.
                xmlConnect.ConnectPassword = sText
                xmlConnect.SaveConnectNode(iCurrentConnect)
            Case "ConnectPassword"
                xmlConnect.ConnectPassword = Decrypt(sText, Encryption)
                xmlConnect.SaveConnectNode(iCurrentConnect)
            Case "ConnectEncryption"
                xmlConnect.Encryption = sText

        End Select

    End Sub

    ''' <summary>
    ''' Sets every field that ParseRptNode can fill, apart from a few, back to its empty value or
    ''' default. A new or freshly parsed item therefore starts as unscheduled (N), with a weekly
    ''' frequency of 1, destination D and Crystal Report format, and all ten collection names
    ''' cleared.
    ''' </summary>
    Private Sub ClearRptNode()
        'Clear RptSched node items and XML collections
        Dim i As Integer
        ReportID = ""
        ReportName = ""
        ReportDesc = ""
        ReportFile = ""
        ItemApplication = ""
        ReportSchedule = "N"
        ReportScheduleName = ""
        ReportFrequency = "Week(s)"
        FreqTimes = 1
        ReportDest = "D"
        ReportDestName = ""
        ReportLocation = ""
        ReportFormat = "Crystal Report"
        MultiRunFile = ""
        MultiRunParameter = ""
        MultiRunFormat = "Crystal Report"
        MultiRunDest = "Disk"
        MultiRunAttach = ""
        MailAttach = ""
        MultiRunTableMap = "No"
        ReportPrinter = ""
        PrinterOrientation = ""
        ReportGroup = ""
        ReportSelectionFormula = ""
        ReportParameters = ""
        ReportSubReports = ""
        ReportAlerts = ""
        NextRun = ""
        LastRun = ""
        CustomCalendarFile = ""
        LastRunMsg = ""
        ReportProcessCount = 0
        ReportProcessTime = 0
        ReportLastTime = 0
        NoRecords = ""
        EMailAttach = ""
        EMailDateStamp = "N"
        HTMLPages = "Separate Pages"
        EmailReportTo = ""
        EmailReportToCC = ""
        EmailReportToBCC = ""
        EmailReportSubject = ""
        EmailReportMessage = ""
        EmailReportFrom = ""
        EmailNotifyTo = ""
        EmailNotifyMsg = ""
        EmailErrorTo = ""
        EmailErrorMsg = ""
        EmailAddressType = "Standard Address"
        EmailAddressFile = ""
        HTMLMessageFile = ""
        MultiRunSuccessTo = ""
        MultiRunSuccessMsg = ""
        MultiRunErrorTo = ""
        MultiRunErrorMsg = ""
        MappedDrive = ""
        ReportDynamicTimeZone = ""
        DiskFileCommand = ""
        DiskFileFrom = ""
        DiskFileTo = ""
        DiskFileEditFrom = ""
        DiskFileEditTo = ""
        DiskFileReplaceExisting = "Skip"
        For i = 0 To 9
            CollectionName(i) = ""
        Next
        CollectionOnCompletion = ""

    End Sub

    ''' <summary>
    ''' A missing file is logged against SERVER, and the routine exits before an ID is taken or
    ''' anything is saved.
    ''' </summary>
    Public Sub NewReport(ByVal RptFile As String)
        'Add new Crystal report
        Dim Id As String
        Dim name As String
        If Not File.Exists(RptFile) Then
            Call AddLog("SERVER", Now(), Now(), "Cannot find file: " & RptFile, 0)
            Exit Sub
        End If

        'Need to set Id fist NextID reads Rpt Schedule file
        Id = NextReportID()
        ' For a file such as Sales.RPT, the name becomes "Sales" and the default output location
        ' is xmlDir & "\Output\Sales.RPT", keeping the source file's extension.
        name = Path.GetFileNameWithoutExtension(RptFile)
        ' Clearing comes after NextReportID, so the ID is drawn before the fields are reset, and
        ' the fields set below then override the defaults.
        Call ClearRptNode()
        ReportID = Id
        ReportName = name
        ReportFile = RptFile
        ItemApplication = GetAppName(RptFile)
        ReportSchedule = "N"
        ReportFrequency = "Week(s)"
        FreqTimes = 1
        ReportDest = "D"
        ReportLocation = xmlDir & "\Output\" & Path.GetFileName(RptFile)
        NextRun = ""
        LastRun = ""
        ' The item is saved before NewConnections runs, and NewConnections is given the same ID
        ' that the parameters will be stored under.
        Call SaveNewReport(Id)
        'Update connection file
        Dim sExt As String = RptFile.ToLower
        ' The extension check works on the lower-cased path, so ".RPT" and ".rpt" both lead to
        ' loading connections. Files with any other extension are saved without parameters.
        If sExt.EndsWith(".rpt") Or sExt.EndsWith(".rpp") Then
            Call NewConnections(ReportID, RptFile)
        End If

    End Sub

    ''' <summary>
    ''' ReportDest is not set here, so it keeps the "D" default from ClearRptNode. ReportFile and
    ''' ItemApplication both hold "FileCommand" to mark the item's kind.
    ''' </summary>
    Private Sub NewFileCommand()
        'Add new File Command
        Dim Id As String
        'Need to set Id fist NextID reads Rpt Schedule file
        Id = NextReportID()
        Call ClearRptNode()
        ReportID = Id
        ReportName = "New Disk File Command"
        ReportFile = "FileCommand"
        ItemApplication = "FileCommand"
        ReportSchedule = "N"
        ReportFrequency = "Week(s)"
        FreqTimes = 1
        ReportLocation = ""
        NextRun = ""
        LastRun = ""
        Call SaveNewReport(Id)

    End Sub

    ''' <summary>
    ''' Creates an unscheduled text-format item addressed to sTo. For sTo "ops", the name becomes
    ''' "Message to ops".
    ''' </summary>
    Private Sub NewMailMessage(ByVal sTo As String)
        'Add new Mail Message Command
        Dim Id As String
        'Need to set Id fist NextID reads Rpt Schedule file
        Id = NextReportID()
        Call ClearRptNode()
        ReportID = Id
        ReportName = "Message to " & sTo
        ReportFile = "MailMessage"
        ItemApplication = "MailMessage"
        EmailReportTo = sTo
        ReportFormat = "Text"
        ReportSchedule = "N"
        ReportFrequency = "Week(s)"
        FreqTimes = 1
        ReportDest = "D"
        ReportLocation = ""
        NextRun = ""
        LastRun = ""
        Call SaveNewReport(Id)

    End Sub

    ''' <summary>
    ''' Writes progress to a log file named after sRptID under xmlDir\Log. Each WriteLogMessage call
    ''' gets the message returned by the previous call, so the messages build up in order.
    ''' </summary>
    Public Sub NewConnections(ByVal sRptID As String, ByVal sFile As String)
        'Load connections and parameters of a Crystal report
        Dim i As Integer
        Dim j As Integer
        Dim sName As String
        Dim sDB As String
        Dim sSvr As String
        Dim sUser As String
        Dim sPwd As String
        Dim sParmNm As String
        Dim sMulti As String
        Dim sParmVal As String
        Dim sDRType As String
        Dim sPVType As String
        Dim bNewSvr As Boolean
        Dim oParm As ParameterFieldDefinition
        Dim crTableLogonInfos As TableLogOnInfos = New TableLogOnInfos
        Dim crTableLogonInfo As TableLogOnInfo = New TableLogOnInfo
        Dim crConnectionInfo As ConnectionInfo = New ConnectionInfo
        Dim sLog As String
        Dim sLogMsg As String
        sLog = xmlDir & "\Log\NewConnection-" & sRptID & ".log"
        sLogMsg = DateTimeFormat(Now) & " cViewSERVER Load Report Connections and Parameters"
        sLogMsg = WriteLogMessage(sLog, sLogMsg, "Opening Report", WriteEventFiles)

        ' crDoc is a class field, and here it is replaced by a fresh document loaded from sFile,
        ' which the rest of this routine reads.
        Me.crDoc = New ReportDocument
        Me.crDoc.Load(sFile)

        ' The parameter count is taken before VerifyParm runs. The loop below uses this count, and
        ' a count of 0 skips it.
        i = Me.crDoc.DataDefinition.ParameterFields.Count
        sLogMsg = WriteLogMessage(sLog, sLogMsg, "Verifying Parameters", WriteEventFiles)
        ' VerifyParm receives the whole document before any per-parameter entry is rebuilt.
        Call VerifyParm(sRptID, Me.crDoc)
        sLogMsg = WriteLogMessage(sLog, sLogMsg, "Verifying Parameters completed", WriteEventFiles)
        If i > 0 Then
            For j = 0 To i - 1
                oParm = Me.crDoc.DataDefinition.ParameterFields.Item(j)
                sName = oParm.ReportName
                ' A parameter with a non-empty ReportName belongs to a subreport, and no stored
                ' entry is created or changed for it.
                If sName = "" Then 'move on if not subreport
                    ' The value kind, multi-value flag and discrete/range kind are stored as their
                    ' enum names through ToString.
                    sPVType = oParm.ParameterValueKind.ToString
                    sMulti = oParm.EnableAllowMultipleValue.ToString
                    sParmNm = oParm.Name
                    sDRType = oParm.DiscreteOrRangeKind.ToString
                    sLogMsg = WriteLogMessage(sLog, sLogMsg, "Processing Parameter=" & sParmNm, WriteEventFiles)
                    ' sParmVal is taken from ParameterValue after FindParmName and before
                    ' RemoveParmName, when FindParmName found sParmNm; a new parameter starts empty.
                    ' This carries any stored value into the entry that NewParam
                    ' recreates with the report's current type settings.
                    Call FindParmName(sRptID, sParmNm)
                    If ParameterName = sParmNm Then sParmVal = ParameterValue Else sParmVal = ""
                    Call RemoveParmName(sRptID, sParmNm)
                    Call NewParam(sRptID, sParmNm, sPVType, sMulti, sParmVal, sDRType)

                End If

            Next

        End If
        sLogMsg = WriteLogMessage(sLog, sLogMsg, "Checking database tables", WriteEventFiles)

        'Get tables
        i = Me.crDoc.Database.Tables.Count
        If i > 0 Then
            For j = 0 To i - 1
                sSvr = ""
                sDB = ""
                sPwd = ""
                bNewSvr = False
                sName = ""
                ' Server, database and user ID come from each table's logon information. They are
                ' passed to xmlConnect.FindPassword together with an empty name, and each
                ' server/database pair is logged.
                sSvr = Me.crDoc.Database.Tables.Item(j).LogOnInfo.ConnectionInfo.ServerName
                sDB = Me.crDoc.Database.Tables.Item(j).LogOnInfo.ConnectionInfo.DatabaseName
                sUser = Me.crDoc.Database.Tables.Item(j).LogOnInfo.ConnectionInfo.UserID
                sPwd = Me.xmlConnect.FindPassword(sName, sSvr, sDB, sUser)
                sLogMsg = WriteLogMessage(sLog, sLogMsg, "completed server=" & sSvr & " Database=" & sDB, WriteEventFiles)
            Next

        End If

        sLogMsg = WriteLogMessage(sLog, sLogMsg, "New Connection processing completed", WriteEventFiles)

    End Sub

End Class
