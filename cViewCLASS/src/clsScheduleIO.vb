Imports Chelsea.StaticChelsea

Partial Public Class clsSchedule

    ''' <summary>
    ''' Carries out one remote command, given as a key and its text. A suffix after the first ":"
    ''' or, if there is none, after the first "." is split off into sServiceKey, so
    ''' "TriggerActionType.2" becomes key "TriggerActionType" with suffix "2". Keys that match no
    ''' case do nothing. Several commands only stage a value in a field (CurrentRemoteID,
    ''' CurrentRemoteParmID, CurrentRemoteGroupID, ParameterEdit, RemoveServer, RemoveDB,
    ''' TriggerName) for a later command to use, so the order of calls matters, for example GetRpt
    ''' before SaveRpt.
    ''' </summary>
    Public Sub ParseRemoteNode(ByVal sKey As String, ByVal sText As String)
        Dim iPos As Integer
        Dim sFolder As String
        Dim sFiles() As String
        Dim i As Integer
        Dim sServiceKey As String
        ' The colon is looked for first, so in "A.B:C" the key is "A.B" and the suffix is "C".
        iPos = sKey.IndexOf(":")
        If iPos >= 0 Then
            sServiceKey = sKey.Substring(iPos + 1)
            sKey = sKey.Substring(0, iPos)
        Else
            iPos = sKey.IndexOf(".")
            If iPos >= 0 Then
                sServiceKey = sKey.Substring(iPos + 1)
                sKey = sKey.Substring(0, iPos)
            Else
                sServiceKey = ""
            End If
        End If
        Select Case sKey
            Case "RemoteUser"
                RemoteUser = sText
            Case "RemotePC"
                RemotePC = sText
            Case "RemoteLicense"
                RemoteLicense = sText
            Case "RemoteLicenseName"
                RemoteLicenseName = Decrypt(sText, Encryption)
            Case "LoadNewFile"
                NewReport(sText)
            Case "LoadNewFolder"
                ' The text is treated as a file path and only its directory is kept, so
                ' "C:\Reports\x.rpt" scans "C:\Reports". Only .rpt files directly in that folder
                ' are added, not those in subfolders.
                sFolder = System.IO.Path.GetDirectoryName(sText)
                sFiles = System.IO.Directory.GetFiles(sFolder, "*.rpt")
                ' iPos is reused as the loop counter. With no matching files UBound is -1, so the
                ' loop body never runs.
                For iPos = 0 To UBound(sFiles)
                    NewReport(sFiles(iPos))
                Next iPos
            Case "RemoveScheduleID"
                RemoveReport(sText)
            Case "RunNowID"
                AddLog(sText, Now, Now, "REMOTE Request to run report now")
                ' A failing run is caught and written to the web trace, so the status fields below
                ' are always cleared and the web status is saved even after an error.
                Try
                    ProcessScheduleItem(sText)
                Catch ex As Exception
                    SaveWebTrace(ex.Message & "<br>" & ex.StackTrace)
                End Try
                Me.CurrentlyProcessingID = ""
                Me.CurrentlyProcessing = ""
                ServerProcess = ""
                SaveWebStatus(False, True)
            Case "MultiRunFromReportID"
                ' Only stages the report ID. A following MultiRunFromLine uses it to run the
                ' report.
                CurrentRemoteID = sText
            Case "MultiRunFromLine"
                ' Runs the item as RunNowID does, its multirun file read from this line on.
                MultiRunStart = CInt(sText)
                ParseRemoteNode("RunNowID", CurrentRemoteID)
                MultiRunStart = 0
                CurrentRemoteID = ""
            Case "RefreshXMLHeader"
                RefreshXMLHeader()
                AddLog("REMOTE", Now, Now, "Schedule XML header refreshed")
            Case "GetCV"
                GetVersionSettings()
            Case "SaveCV"
                SaveVersionSettings(True)
            Case "GetRpt"
                ' The ID stays set until SaveRpt clears it, so edits sent in between apply to this
                ' report.
                CurrentRemoteID = sText
                If Me.ServerDebug > 0 Then
                    WriteEventLog("cViewSERVER", "ParseRemoteNode: Getting ReportID=" & sText)
                End If
                GetReportID(CurrentRemoteID)
            Case "SaveRpt"
                ' With no GetRpt before it there is no report to save, so an error is logged and
                ' nothing is written.
                If CurrentRemoteID = "" Then
                    WriteEventError("cViewSERVER", "ERROR Cannot save ReportID=" & sText)
                    Exit Sub
                End If
                SaveReport(CurrentRemoteID, True)
                CurrentRemoteID = ""
            Case "GetTrigger"
                GetTriggerbyName(sText)
            Case "TimeZone"
                ' The zone slot comes from the key suffix, so "TimeZone:3" with text "X" sets slot
                ' 3 to "X". A suffix that is not a number is ignored.
                If IsNumeric(sServiceKey) Then
                    SetTimeZoneValue(CInt(sServiceKey), sText)
                End If
            Case "RenameTrigger"
                ' The trigger is saved under its old name before TriggerName is changed, so
                ' trigger commands that follow are applied to the renamed trigger.
                SaveTrigger(TriggerName, "TriggerName", sText)
                TriggerName = sText
            Case "TriggerType"
                SaveTrigger(TriggerName, "TriggerType", sText)
            Case "TriggerDesc"
                SaveTrigger(TriggerName, "TriggerDesc", sText)
            Case "TriggerDelay"
                If IsNumeric(sText) Then
                    SaveTrigger(TriggerName, "TriggerDelay", sText)
                End If
            Case "TriggerEnabled"
                SaveTrigger(TriggerName, "TriggerEnabled", sText)
            Case "TriggerFilePath"
                SaveTrigger(TriggerName, "TriggerFilePath", sText)
            Case "TriggerActionName", "TriggerActionType", "TriggerActionValue", "TriggerActionMessage", "NewTriggerAction"
                If IsNumeric(sServiceKey) Then
                    ' "NewTriggerAction.2" clears slot 2, sets the action count to 3 and is then
                    ' stored as a TriggerActionType. That holds the step in memory and also in the
                    ' trigger file under "TriggerActionType.2".
                    i = CType(sServiceKey, Integer)
                    ' A new step (the console's "New Action Step" row) is added with its type.
                    If sKey = "NewTriggerAction" Then
                        ResetActionValues(i)
                        TriggerActionCount = i + 1
                        sKey = "TriggerActionType"
                    End If
                    SaveTriggerAction(i, sKey, sText)
                    SaveTrigger(TriggerName, sKey & "." & sServiceKey, sText)
                End If
            Case "RemoveTrigger"
                RemoveTrigger(sText)
            Case "GetParmRptID"
                CurrentRemoteParmID = sText
                If Me.ServerDebug > 0 Then
                    WriteEventLog("cViewSERVER", "ParseRemoteNode: Getting Parameter ReportID=" & sText)
                End If
            Case "SaveParm"
                ' Both GetParmRptID and GetParm must have come first. After a save both values are
                ' cleared, so each new edit must select them again.
                If CurrentRemoteParmID = "" Or ParameterEdit = "" Then
                    WriteEventError("cViewSERVER", "ERROR Cannot save ReportID=" & sText)
                    Exit Sub
                End If
                SaveReport(CurrentRemoteID, True)
                CurrentRemoteParmID = ""
                ParameterEdit = ""
            Case "GetParm"
                ParameterEdit = sText
            Case "ParmValue"
                ' Each value is written to the schedule file straight away, without waiting for
                ' SaveParm.
                EditParmValue(CurrentRemoteParmID, ParameterEdit, sText)
                SaveFile(xmlFile)
            Case "GetDB"
                'load Connect.xml document
                xmlConnect.LoadFile(xmlDir & "\Connect.xml", "ConnectionDoc")
                iCurrentConnect = CType(sText, Integer)
                xmlConnect.ScanConnectNode(iCurrentConnect)
            Case "SaveDB"
                xmlConnect.SaveFile(xmlDir & "\Connect.xml")
                SaveFile(xmlFile)
            Case "RemoveServer"
                RemoveServer = sText
            Case "RemoveDB"
                RemoveDB = sText
            Case "RemoveConnection"
                If IsNumeric(sText) Then
                    ' RemoveServer and RemoveDB must be sent before this. They are cleared
                    ' afterwards even when the connection number is not numeric, so each removal
                    ' needs them sent again.
                    xmlConnect.RemoveNode(CInt(sText), RemoveServer, RemoveDB)
                    AddLog("REMOTE", Now, Now, "Database Connection " & sText & " removed. (" & RemoveServer & ")")
                    xmlConnect.SaveFile(xmlConnect.xmlFile)
                End If
                RemoveServer = ""
                RemoveDB = ""
            Case "SendTestMessage"
                SendTestMessage()
            Case "RefreshPrinters"
                RefreshPrinterList()
            Case "HaltReports"
                HaltReports = True
                ' The web status is saved so the halt or resume is published at once.
                SaveWebStatus(False, True)
            Case "ResumeReports"
                HaltReports = False
                SaveWebStatus(False, True)
            Case "SetDebug"
                ' CType throws on text that is not a number. Any value above 0 turns on the extra
                ' event-log output used elsewhere in this class.
                ServerDebug = CType(sText, Integer)
                If ServerDebug = 0 Then
                    WriteEventLog("cViewSERVER", "Debug Mode set off")
                Else
                    WriteEventLog("cViewSERVER", "Debug mode set to " & ServerDebug.ToString)
                End If
            Case "RefreshReportID"
                RefreshReport(sText)
            Case "NewGroupParent"
                NewGroupParent = sText
            Case "NewGroup"
                NewGroup(sText)
            Case "NewTimeZone"
                NewTimeZone(sText)
            Case "NewFileCommand"
                NewFileCommand()
            Case "NewMailMessage"
                NewMailMessage(sText)
            Case "GetGroupID"
                CurrentRemoteGroupID = sText
            Case "RenameGroupID"
                ' Renames the group chosen by the last GetGroupID. DeleteGroupID, by contrast,
                ' takes its ID directly from its own text.
                RenameGroup(CurrentRemoteGroupID, sText)
            Case "DeleteGroupID"
                RemoveGroup(sText)
            Case "NewCollection"
                NewCollection(sText)
            Case "GetMap"
                ' Selects a map entry. The ReportMapID, OriginalTable, MapType and NewTable
                ' commands then fill xmlMap's fields, and SaveMap writes them to xmlMap.CurrentID.
                xmlMap.ScanNode(CType(sText, Integer))
            Case "SaveMap"
                xmlMap.SaveMapNode(xmlMap.CurrentID)
            Case "NewMap"
                ' The map file path is set before adding, so a new entry goes to TableMap.xml in
                ' ServerDir.
                xmlMap.xmlFile = ServerDir & "\TableMap.xml"
                xmlMap.Add("", "New", "Replacement")
            Case "ReportMapID"
                xmlMap.ReportMapID = sText
            Case "OriginalTable"
                xmlMap.Find = sText
            Case "MapType"
                xmlMap.MapType = sText
            Case "DeleteMapID"
                If IsNumeric(sText) Then
                    xmlMap.RemoveNode(CType(sText, Integer))
                End If
            Case "NewTable"
                xmlMap.Replace = sText
            Case "NewTrigger"
                NewTrigger(sText)
            Case "ResetRemoteUsers"
                ResetRemoteUsers()
                ' After the user list is cleared, the remote user name is blanked as well.
                RemoteUser = ""
            Case "ImportSchedule"
                ImportSchedule(sText)
        End Select
    End Sub

    ''' <summary>
    ''' Sets one field of the log entry from one key and returns the entry, so a caller can pass
    ''' each child node's key and text through in turn. CDate throws on a date it cannot parse. An
    ''' empty LogPages and any unknown key leave the entry unchanged.
    ''' </summary>
    Private Function ParseLogNode(ByVal sKey As String, ByVal sText As String, ByVal xLg As NewLog) As NewLog
        Select Case sKey
            Case "LogReportID"
                xLg.LogReportID = sText
            Case "LogDate"
                xLg.LogStart = CDate(sText)
            Case "LogFinish"
                xLg.LogFinish = CDate(sText)
            Case "LogText"
                xLg.LogText = sText
            Case "LogPages"
                If sText <> "" Then
                    xLg.LogPages = CInt(sText)
                End If
        End Select
        Return xLg
    End Function

    Public Sub SendTestMessage()
        Dim xMail As clsCViewMAIL
        ' Without a recipient nothing is built; the attempt is only logged.
        If Me.TestMessageTo = "" Then
            AddLog("SERVER", Now, Now, "Cannot send test message- no recipient specified")
            Exit Sub
        End If
        xMail = New clsCViewMAIL
        xMail.ClearMsg()
        xMail.Server = Me.SMTPServer
        xMail.iPort = SMTPPort
        xMail.MsgFrom = SMTPFrom
        ' sCurrentLists is cleared before each CheckListString call, as SendLog also does.
        sCurrentLists = ""
        xMail.MsgTo = CheckListString(Me.TestMessageTo, ";")
        xMail.MsgSubject = "cViewSERVER Test Message"
        xMail.MsgBody = Me.TestMessage
        ' "cViewSERVER" sends the message directly. "cViewMAIL" saves it to a mail file instead,
        ' adding credentials only when a user name is set. For any other method no message is sent
        ' or saved, yet the log line below is still written.
        Select Case SMTPMethod
            Case "cViewSERVER"
                xMail.SendMsg()
            Case "cViewMAIL"
                If SMTPUser <> "" Then
                    xMail.User = SMTPUser
                    xMail.Password = SMTPPassword
                End If
                xMail.SaveMsg(MailFileName())
        End Select
        AddLog("SERVER", Now, Now, "Test message sent to " & Me.TestMessageTo)
        xMail = Nothing
    End Sub

    Public Sub ProcessMailFolder(ByVal sFolder As String)
        ' In "cViewSERVER" mode the folder is processed in this process, and the success entry is
        ' logged before processing starts.
        If SMTPMethod = "cViewSERVER" Then
            AddLog("SERVER", Now, Now, "Success mail folder processing: " & sFolder)
            ServerMsgProcess(sFolder)
            Me.CurrentlyProcessingID = ""
            Me.CurrentlyProcessing = ""
            Exit Sub
        End If
        Try
            Dim sProgram As String
            Dim p As System.Diagnostics.Process
            sProgram = GetFeatureEXE("cViewMAIL")
            If sProgram = "" Then
                AddLog("cViewMAIL", Now, Now, "Error: Not configured as a cViewSERVER application")
                Exit Sub
            End If
            ' The folder is quoted so that paths with spaces reach the external program as one
            ' argument. WaitForExit blocks this thread until that program ends.
            p = System.Diagnostics.Process.Start(sProgram, """" & sFolder & """")
            p.WaitForExit()
            AddLog("cViewMAIL", Now, Now, "Success mail folder processing: " & sFolder)
        Catch ex As Exception
            AddLog("cViewMAIL", Now, Now, "ERROR Processing mail: " & ex.Message)
        End Try
    End Sub


    Public Sub RebuildUserCount()
        Dim xUsers As clsUsers
        xUsers = New clsUsers
        xUsers.AppName = AppName
        xUsers.AppVersion = AppVersion
        xUsers.LoadFile(ServerDir & "\Users.xml", "UserDoc")
        xUsers.RebuildCount()
        xUsers.SaveFile(xUsers.xmlFile)
        xUsers = Nothing
    End Sub

    Public Sub GetUserCount()
        Dim xUsers As clsUsers
        xUsers = New clsUsers
        xUsers.AppName = AppName
        xUsers.AppVersion = AppVersion
        xUsers.LoadFile(ServerDir & "\Users.xml", "UserDoc")
        ' A license count of 0 or 1 is treated as the default of 2 users. A count of 5 gives 5.
        If xUsers.LicenseCount <= 1 Then
            'default single license
            Me.RemoteUserAvailable = 2
        Else
            Me.RemoteUserAvailable = xUsers.LicenseCount
        End If
        Me.RemoteUserUsed = xUsers.Count
        xUsers = Nothing
    End Sub

    Private Sub ResetRemoteUsers()
        Dim xUsers As clsUsers
        xUsers = New clsUsers
        xUsers.AppName = AppName
        xUsers.AppVersion = AppVersion
        xUsers.LoadFile(ServerDir & "\Users.xml", "UserDoc")
        ' Users.xml is loaded, cleared and saved back, so the stored user count starts again.
        xUsers.Clear(ServerDir & "\Users.xml", "UserDoc")
        xUsers.SaveFile(xUsers.xmlFile)
        xUsers = Nothing
        AddLog("SERVER", Now, Now, "Remote User License Count Reset")
    End Sub

    Public Function GetApplicationTag() As String
        Dim xNodes As System.Xml.XmlNodeList
        Dim sApp As String
        Dim iDot As Integer
        Try
            ' Takes the first Application element anywhere in the document, lowercased and cut at
            ' its first dot, so "Report.Viewer" gives "report". With no such element, xNodes(0) is
            ' Nothing, so reading InnerText throws, and the catch returns "".
            xNodes = xmlDoc.GetElementsByTagName("Application")
            If xNodes Is Nothing Then Return ""
            sApp = xNodes(0).InnerText.ToLower
            iDot = sApp.IndexOf(".")
            If iDot = -1 Then
                Return sApp
            Else
                Return sApp.Substring(0, iDot)
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Sub RefreshPrinterList()
        Dim sPrinter As String
        Dim xPrinters As System.Xml.XmlNode
        Dim xSchedule As System.Xml.XmlNode
        xSchedule = xmlDoc.SelectSingleNode("Schedule")
        ' Any existing ServerPrinters element is removed and rebuilt, so the list holds only the
        ' printers installed when this runs.
        xPrinters = xmlDoc.SelectSingleNode("Schedule/ServerPrinters")
        If xPrinters IsNot Nothing Then
            xSchedule.RemoveChild(xPrinters)
        End If
        xPrinters = AddXMLElement(xmlDoc, xSchedule, "ServerPrinters", "")
        Try
            For Each sPrinter In System.Drawing.Printing.PrinterSettings.InstalledPrinters()
                AddXMLElement(xmlDoc, xPrinters, "MyPrinter", sPrinter)
            Next sPrinter
            AddLog("SERVER", Now, Now, "Printer list rebuilt. " & _
            System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count.ToString _
            & " printers available in the schedule")
        Catch ex As Exception
            SaveWebTrace(ex.Message & "<br>" & ex.StackTrace)
            AddLog("SERVER", Now, Now, "Error building Printer list. " & ex.Message)
        End Try
        ' Runs whether or not the printer scan failed.
        RefreshXMLHeader()
    End Sub

    Public Sub GetPrinters()
        ' Searches the whole document, so MyPrinter elements outside ServerPrinters are counted
        ' too. ServerPrinter reads the list left by the last call of this.
        xmlPrinters = xmlDoc.GetElementsByTagName("MyPrinter")
    End Sub

    Public Function CountPrinters() As Integer
        GetPrinters()
        If xmlPrinters Is Nothing Then Return 0
        Return xmlPrinters.Count
    End Function

    ''' <summary>
    ''' Does not reload the list, so call CountPrinters or GetPrinters first. An index at or beyond
    ''' the count gives "".
    ''' </summary>
    Public Function ServerPrinter(ByVal Index As Integer) As String
        If xmlPrinters Is Nothing Then Return ""
        If Index < xmlPrinters.Count Then
            Return xmlPrinters(Index).InnerText
        Else
            Return ""
        End If
    End Function

    Public Function PrinterExists(ByVal sPrinter As String) As Boolean
        Dim i As Integer
        GetPrinters()
        If xmlPrinters Is Nothing Then Return False
        For i = 0 To xmlPrinters.Count - 1
            ' The match is exact and case-sensitive.
            If sPrinter = xmlPrinters(i).InnerText Then Return True
        Next
        Return False
    End Function

    Public Sub SavePrintersToFile(ByVal sFile As String)
        Dim i As Integer
        Dim s As String
        s = ""
        GetPrinters()
        If xmlPrinters Is Nothing Then
            PutFileString(sFile, "")
        Else
            ' Names are joined one per line with no trailing line break. An empty list writes an
            ' empty file.
            For i = 0 To xmlPrinters.Count - 1
                If s = "" Then
                    s = xmlPrinters(i).InnerText
                Else
                    s = s & vbNewLine & xmlPrinters(i).InnerText
                End If
            Next
        End If
        PutFileString(sFile, s)
    End Sub

    ''' <summary>
    ''' Each entry builds a new log object, rebuilds the report name list from the schedule and
    ''' loads cViewLOG.xml, so every call pays for a full load of the log.
    ''' </summary>
    Public Sub AddLog(ByVal LogReportID As String, ByVal dtStart As Date, ByVal dtFinish As Date, ByVal sEntry As String, Optional ByVal iPage As Long = 0)
        Dim xLog As clsLog
        xLog = New clsLog
        xLog.ReportList = NameList()
        xLog.AppName = AppName
        xLog.AppVersion = AppVersion
        xLog.LoadFile(xmlDir & "\cViewLOG.xml", "cViewLogDoc")
        xLog.Add(LogReportID, dtStart, dtFinish, sEntry, iPage, WriteEventFiles)
        xLog = Nothing
    End Sub

    Public Sub AddLogEntry(ByVal oLogEntry As NewLog)
        Dim xLog As clsLog
        xLog = New clsLog
        xLog.ReportList = NameList()
        xLog.AppName = AppName
        xLog.AppVersion = AppVersion
        xLog.LoadFile(xmlDir & "\cViewLOG.xml", "cViewLogDoc")
        xLog.Add(oLogEntry.LogReportID, oLogEntry.LogStart, oLogEntry.LogFinish, oLogEntry.LogText, oLogEntry.LogPages, WriteEventFiles)
        xLog = Nothing
    End Sub

    Public Sub SetLogDeleteDate(ByVal dtValue As Date)
        Dim xLog As clsLog
        xLog = New clsLog
        xLog.AppName = AppName
        xLog.AppVersion = AppVersion
        xLog.LoadFile(xmlDir & "\cViewLOG.xml", "cViewLogDoc")
        ' The header is read before the date is changed, so its other values are written back
        ' unchanged.
        xLog.ProcessHeader()
        xLog.DeleteLogDate = dtValue
        xLog.SaveLogHeader()
        xLog.SaveFile(xmlDir & "\cViewLOG.xml")
    End Sub


    ' Obsolete - now uses compact memory process

    Public Sub PurgeLogOld02()
        Dim xLog As clsLog
        xLog = New clsLog
        xLog.AppName = AppName
        xLog.AppVersion = AppVersion
        xLog.LoadFile(xmlDir & "\cViewLOG.xml", "cViewLogDoc")
        xLog.ProcessHeader()
        ' The date that PurgeLog returns becomes the next review date.
        LogReviewDate = xLog.PurgeLog()
        If Me.ServerDebug > 0 Then
            WriteEventLog("cViewSERVER", "Log file purged (" & xLog.PurgeCount.ToString & " entries). Next Purge Date is " & DateTimeFormat(LogReviewDate))
        End If
    End Sub

    Public Sub PurgeLog()
        Dim xLog As clsLog
        xLog = New clsLog
        xLog.AppName = AppName
        xLog.AppVersion = AppVersion
        xLog.xmlDir = xmlDir
        ' The returned date becomes LogReviewDate, the next purge date.
        LogReviewDate = xLog.PurgeLogNew(xmlDir & "\cViewLOG.xml")
    End Sub

    Public Function SendLog() As Date
        Dim xMail As clsCViewMAIL
        Dim xLog As clsLog
        ' With no recipient, the next check is set 7 days from now and saved, and no mail is sent.
        If LogEmailTo = "" Then
            LogNextEmailDate = Now.AddDays(7)
            AddLog("SERVER", Now, Now, "No name to send log file to.  Will confirm this next on " & DateTimeFormat(LogNextEmailDate))
            SaveVersionSettings(True)
            Return LogNextEmailDate
        End If
        xMail = New clsCViewMAIL
        xLog = New clsLog
        xLog.LoadFile(xmlDir & "\cViewLOG.xml", "cViewLogDoc")
        xLog.ReportList = NameList()
        ' The log for the chosen period is written to MyLog.html, and that file's content becomes
        ' the HTML mail body.
        xLog.SaveLogStatus(xmlDir & "\MyLog.html", LogEmailFrequency, False)
        xLog = Nothing

        xMail.ClearMsg()
        xMail.Server = Me.SMTPServer
        xMail.iPort = SMTPPort
        If SMTPUser <> "" Then
            xMail.User = SMTPUser
            xMail.Password = SMTPPassword
        End If
        xMail.MsgFrom = SMTPFrom
        sCurrentLists = ""
        xMail.MsgTo = CheckListString(Me.LogEmailTo, ";")
        xMail.MsgSubject = "cViewSERVER log report"
        xMail.MsgFormat = "HTML"
        xMail.MsgBody = GetFileString(xmlDir & "\MyLog.html")
        xMail.SendMsg()

        LogLastEmailDate = Now
        If Me.ServerDebug > 0 Then
            WriteEventLog("cViewSERVER", "Log File emailed to " & Me.LogEmailTo)
        End If
        xMail = Nothing

        'set next schedule
        While LogNextEmailDate <= Now()
            Select Case LogEmailFrequency
                Case "Today", "Yesterday"
                    LogNextEmailDate = LogNextEmailDate.AddDays(1)
                Case "Last 7 Days"
                    LogNextEmailDate = LogNextEmailDate.AddDays(7)
                Case "Last Month"
                    LogNextEmailDate = LogNextEmailDate.AddMonths(1)
                Case Else
                    LogNextEmailDate = LogNextEmailDate.AddDays(7)
            End Select
        End While

        ' Saves the new next and last email dates so they are kept after a restart.
        SaveVersionSettings(True)
        AddLog("SERVER", Now, Now, "Log file sent to " & LogEmailTo)
        AddLog("SERVER", Now, Now, "Next log file will be sent on " & DateTimeFormat(LogNextEmailDate))
        Return LogNextEmailDate
    End Function

End Class
