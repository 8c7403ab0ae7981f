' Menu and button handlers for the main form, most of which turn a user choice into a request for
' the server. Each request is built by calling xmlServer.ServerMsgNew, then one or more
' ServerMsgBuild name/value pairs, then ServerMsgSave, always in that order. Some handlers also
' change xmlServer's local copy and rebuild the schedule tree. Others fill the editing grid with
' ClearGridTable, LoadGridRow and DisplayGrid. The selected tree node's "Kind:ID" tag and
' xmlServer.ReportID decide what remove, run and refresh act on. The list handlers share
' sCurrentListFile, which must be set before entries can be added.
Imports Elletra
Imports cViewCLASS

Partial Public Class frmcViewMain

#Region " Command Menu Code "
    ''' <summary>
    ''' Registers a server application locally rather than by message, so it is refused for remote
    ''' users. The entry is keyed by the file name without its extension: for example,
    ''' C:\Apps\Run.exe is stored as "Run" with the full path, and then DisplayServerFeatures
    ''' redraws.
    ''' </summary>
    Private Sub mnuInsertApplication_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsertApplication.Click
        Dim sName As String
        If xmlServer.IsRemoteUser Then
            MsgBox("Error - this can only be used if you are on the cViewSERVER machine", , "Insert Server Applications")
            Return
        End If

        dlgOpen.Filter = "Executable (*.EXE)|*.EXE"
        If dlgOpen.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sName = dlgOpen.FileName
            xmlServer.InsertServerApplication(System.IO.Path.GetFileNameWithoutExtension(sName), sName)
            DisplayServerFeatures()
        End If
    End Sub

    Private Sub mnuInsertRpt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsertRpt.Click
        Dim sName As String
        dlgOpen.Filter = "Crystal Report (*.rpt)|*.rpt|All Files (*.*)|*.*"
        If dlgOpen.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sName = dlgOpen.FileName
            xmlServer.ServerMsgNew()
            ' The chosen path goes through GetUNCName before it is sent. The same LoadNewFile
            ' message name is used here for report files and in mnuLoadProgram_Click for programs
            ' and application XML.
            xmlServer.ServerMsgBuild("LoadNewFile", GetUNCName(sName))
            xmlServer.ServerMsgSave()
        End If
    End Sub

    Private Sub mnuLoadProgram_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLoadProgram.Click
        Dim sName As String
        dlgOpen.Filter = "Program (*.exe;*.bat)|*.exe;*.bat|cView Application(*.xml)|*.xml|All Files (*.*)|*.*"
        If dlgOpen.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sName = dlgOpen.FileName
            xmlServer.ServerMsgNew()
            xmlServer.ServerMsgBuild("LoadNewFile", GetUNCName(sName))
            xmlServer.ServerMsgSave()
        End If
    End Sub

    Private Sub mnuInsertFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsertFolder.Click
        Dim sName As String
        dlgOpen.Filter = "Crystal Report (*.rpt)|*.rpt|All Files (*.*)|*.*"
        If dlgOpen.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sName = dlgOpen.FileName
            xmlServer.ServerMsgNew()
            ' Sends LoadNewFolder with the path of the file picked in the dialog, run through
            ' GetUNCName as the file handlers do.
            xmlServer.ServerMsgBuild("LoadNewFolder", GetUNCName(sName))
            xmlServer.ServerMsgSave()
        End If
    End Sub

    Private Sub mnuInsertCollection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsertCollection.Click
        Dim sName As String
        sName = InputBox("Enter Name of Collection", "New Collection")
        ' InputBox returns an empty string both on Cancel and on blank input, so either one aborts
        ' without sending anything.
        If sName = "" Then Exit Sub
        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("NewCollection", sName)
        xmlServer.ServerMsgSave()
    End Sub

    Private Sub mnuInsertGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsertGroup.Click
        ' New group schedule - attach to parent folder which must be group or nothing
        Dim pos As Integer
        Dim sTag As String
        Dim sText As String
        Dim sID As String
        Dim sParent As String

        Dim tnCur As TreeNode

        ' The new project's parent comes from the selected node's tag, which has the form
        ' "Kind:ID".
        tnCur = tvSchedule.SelectedNode
        ' With no node selected, or a node without a tag, the project goes in at the top.
        If tnCur IsNot Nothing AndAlso tnCur.Tag IsNot Nothing Then sTag = tnCur.Tag.ToString

        If sTag Is Nothing Then
            sTag = ""
        End If

        sID = ""
        ' For example, the tag "Group:12" gives pos 5, sParent "Group" and sID "12". The tag
        ' "Report:7" has another prefix, so sID stays "" and the project is created with no
        ' parent.
        pos = sTag.IndexOf(":")
        If pos = -1 Then
            sID = ""
        Else
            sParent = sTag.Substring(0, pos)
            If sParent = "Group" Then
                sID = sTag.Substring(pos + 1)
            End If
        End If
        sText = InputBox("Enter name of project", "New Project")
        If sText = "" Then Exit Sub

        xmlServer.ServerMsgNew()
        ' The parent ID and the new name travel in one message, parent first. An empty parent
        ' value is sent when no group was selected.
        xmlServer.ServerMsgBuild("NewGroupParent", sID)
        xmlServer.ServerMsgBuild("NewGroup", sText)
        xmlServer.ServerMsgSave()

    End Sub

    Private Sub mnuInsertTrigger_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsertTrigger.Click
        ' New Trigger
        Dim sText As String
        sText = InputBox("Enter Name for Trigger", "New Trigger")
        If sText = "" Then Exit Sub

        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("NewTrigger", sText)
        xmlServer.ServerMsgSave()

    End Sub

    Private Sub mnuInsertMappedDrive_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsertMappedDrive.Click
        ' New Mapped Drive
        If xmlServer.MappedDrive <> "" Then
            MsgBox("Mapped drive already exists", MsgBoxStyle.Exclamation, "Insert Mapped Drive")
            Exit Sub
        End If

        ' Nothing is sent from here. The grid is filled with two rows, a caption, the current
        ' value, a tag and a format, for the user to edit and later save with cmdSave.
        ClearGridTable()

        LoadGridRow("Mapped Drive", xmlServer.MappedDriveVol, "Rpt\MappedDriveVol", "Drive")
        LoadGridRow("Mapped Path", xmlServer.MappedDrivePath, "Rpt\MappedDrivePath", "")

        DisplayGrid("New Mapped Drive for Schedule ID=" & xmlServer.ReportID)

    End Sub

    Private Sub mnuInsertTimeZone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsertTimeZone.Click
        ' New Time Zone
        Dim sText As String
        sText = InputBox("Enter Code for Timezone", "New Time Zone")
        If sText = "" Then Exit Sub
        ' A code containing "|" is refused, and so is one that TimeZoneExists already reports.
        ' Only a new, non-empty code reaches the server.
        If sText.IndexOf("|") >= 0 Then
            MsgBox("Cannot use | in the name of a time zone", , "Invalid Time Zone Code")
            Exit Sub
        End If
        If xmlServer.TimeZoneExists(sText) Then
            MsgBox("Time zone already present", , "Invalid Time Zone Code")
            Exit Sub
        End If
        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("NewTimeZone", sText)
        xmlServer.ServerMsgSave()
    End Sub

    Private Sub mnuRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemove.Click
        Dim sTag As String
        ' The tag prefix selects the kind of item to remove. Each Substring length equals its
        ' prefix length: "DB:" 3, "Group:" 6, "Map:" 4, "Trigger:" 8, "TriggerAction:" 14, so
        ' "Group:12" yields "12". "TriggerAction:" does not start with "Trigger:", so the two
        ' branches cannot overlap.
        sTag = tvSchedule.SelectedNode.Tag.ToString
        Dim sID As String

        If sTag.StartsWith("DB:") Then
            sID = sTag.Substring(3)
            ' Every branch asks for confirmation first, then sends its message, and only then
            ' updates the local copy.
            If MsgBox("Confirm Remove Database Connection=" & sID, MsgBoxStyle.OkCancel, "Remove Database Connection") <> MsgBoxResult.Ok Then Exit Sub
            xmlServer.ServerMsgNew()
            ' The message names the current server and database from xmlConnect as well as the
            ' connection ID. CInt needs sID to be numeric for the local removal that follows.
            xmlServer.ServerMsgBuild("RemoveServer", xmlServer.xmlConnect.ConnectServer)
            xmlServer.ServerMsgBuild("RemoveDB", xmlServer.xmlConnect.ConnectDB)
            xmlServer.ServerMsgBuild("RemoveConnection", sID)
            xmlServer.ServerMsgSave()
            xmlServer.xmlConnect.RemoveNode(CInt(sID), xmlServer.xmlConnect.ConnectServer, xmlServer.xmlConnect.ConnectDB)
        ElseIf sTag.StartsWith("Group:") Then
            sID = sTag.Substring(6)
            If MsgBox("Confirm remove project=" & sID & vbNewLine & xmlServer.FindGroupName(sID), MsgBoxStyle.OkCancel, "Remove Project") <> MsgBoxResult.Ok Then Exit Sub
            xmlServer.ServerMsgNew()
            xmlServer.ServerMsgBuild("DeleteGroupID", sID)
            xmlServer.ServerMsgSave()
            xmlServer.RemoveGroup(sID)
            LoadRptTree()
        ElseIf sTag.StartsWith("Map:") Then
            sID = sTag.Substring(4)
            If MsgBox("Confirm remove table mapping=" & sID & vbNewLine & tvSchedule.SelectedNode.Text, MsgBoxStyle.OkCancel, "Remove Map") <> MsgBoxResult.Ok Then Exit Sub
            xmlServer.ServerMsgNew()
            xmlServer.ServerMsgBuild("DeleteMapID", sID)
            xmlServer.ServerMsgSave()
            xmlServer.RemoveGroup(sID)
            LoadRptTree()
        ElseIf sTag.StartsWith("Trigger:") Then
            sID = sTag.Substring(8)
            If MsgBox("Confirm remove trigger=" & sID, MsgBoxStyle.OkCancel, "Remove Trigger") <> MsgBoxResult.Ok Then Exit Sub
            xmlServer.ServerMsgNew()
            xmlServer.ServerMsgBuild("RemoveTrigger", sID)
            xmlServer.ServerMsgSave()
            xmlServer.RemoveGroup(sID)
        ElseIf sTag.StartsWith("TriggerAction:") Then
            sID = sTag.Substring(14)
            If MsgBox("Confirm remove trigger=" & sID, MsgBoxStyle.OkCancel, "Remove Trigger Action") <> MsgBoxResult.Ok Then Exit Sub
            xmlServer.ServerMsgNew()
            xmlServer.ServerMsgBuild("RemoveTrigger", sID)
            xmlServer.ServerMsgSave()
            xmlServer.RemoveGroup(sID)
        Else
            ' Schedule items are removed only when a report is current and the selected tag is
            ' "Report:". Anything else falls through silently.
            If xmlServer.ReportID = "" Then
                Exit Sub
            End If
            If Not sTag.StartsWith("Report:") Then
                Exit Sub
            End If
            ' Items that are members of a collection are refused before the confirmation prompt.
            If xmlServer.BelongsToCollection(xmlServer.ReportID) Then
                MsgBox("You cannot remove an item that is a member of a collection", MsgBoxStyle.Exclamation, "Remove Schedule Item " + xmlServer.ReportID)
                Exit Sub
            End If

            If MsgBox("Confirm Remove ScheduleID=" & xmlServer.ReportID & vbNewLine & xmlServer.ReportName, MsgBoxStyle.OkCancel, "Remove Schedule Item") <> MsgBoxResult.Ok Then Exit Sub

            xmlServer.ServerMsgNew()
            xmlServer.ServerMsgBuild("RemoveScheduleID", xmlServer.ReportID)
            xmlServer.ServerMsgSave()

            ' The local copy is updated to match the sent request, and then the tree is rebuilt
            ' from it.
            xmlServer.RemoveReport(xmlServer.ReportID)
            LoadRptTree()
        End If
    End Sub

#End Region

#Region " Test Menu "
    Private Sub mnuRefreshServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefreshServer.Click
        ' Refresh server document - ONLY ON SERVER MACHINE
        xmlServer.LoadFile(xmlServer.xmlFile, "Schedule")
        xmlServer.LoadConnect()
        xmlServer.LoadMap(xmlServer.xmlDir)
        LoadTree()
    End Sub

    Private Sub mnuRefreshPrinter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefreshPrinter.Click
        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("RefreshPrinters", "")
        xmlServer.ServerMsgSave()
    End Sub

    Private Sub mnuResetRemUsers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuResetRemUsers.Click
        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("ResetRemoteUsers", "")
        xmlServer.ServerMsgSave()
    End Sub

    Private Sub mnuHideTestMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHideTestMenu.Click
        mnuTest.Visible = False
        ' The hidden state is stored as "No" in a per-user registry value. The "ShowTestMenu"
        ' command in mnuSetTest_Click writes "Yes" and makes the menu visible again.
        SetUserReg("Software\Elletra Technologies\cViewREMOTE12\System", "Test Menu", "No")
    End Sub

    Private Sub mnuShowIcons_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowIcons.Click
        Dim tn As TreeNode

        ' Only top-level nodes are checked. If an "Icons" node is already there, the icon tree is
        ' not loaded a second time.
        For Each tn In tvSchedule.Nodes
            If tn.Text = "Icons" Then Exit Sub
        Next

        LoadIconTree()

    End Sub

    Private Sub mnuShowDrives_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowDrives.Click
        Dim slist() As String
        Dim sName As String

        ' Each logical drive becomes one grid row with only the value column filled.
        slist = IO.Directory.GetLogicalDrives
        ClearGridTable()
        For Each sName In slist
            LoadGridRow("", sName, "", "")
        Next
        DisplayGrid("Logical Drives")
    End Sub

    Private Sub mnuRebuildUsers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRebuildUsers.Click
        'Force rebuild of user count
        xmlServer.RebuildUserCount()

    End Sub

    Private Sub mnuPurgeBackup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPurgeBackup.Click
        xmlServer.PurgeBackup()
    End Sub

    Private Sub mnuSendStats_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSendStats.Click
        xmlServer.SendStats()
        MsgBox("Stats sent to " & xmlServer.LogEmailTo, MsgBoxStyle.OkOnly, "Send Statistics")
    End Sub

    Private Sub mnuSetTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetTest.Click
        Dim sValue As String
        sValue = InputBox("Enter debug command", "Show Test Options")
        ' Commands must match exactly. Unknown or empty input, including Cancel, falls through
        ' every case and does nothing.
        Select Case sValue
            Case "ShowTestMenu"
                mnuTest.Visible = True
                SetUserReg("Software\Elletra Technologies\cViewREMOTE12\System", "Test Menu", "Yes")
            Case "HideTestMenu"
                mnuTest.Visible = False
                SetUserReg("Software\Elletra Technologies\cViewREMOTE12\System", "Test Menu", "No")
            Case "ProcessRemote"
                ProcessServer()
            Case "ProcessSchedule"
                ProcessSchedule()
            Case "ProcessAll"
                ' ProcessAll runs ProcessServer and then ProcessSchedule.
                ProcessServer()
                ProcessSchedule()

            Case "ShowIcons"
                LoadIconTree()
            Case "RebuildUsers"
                xmlServer.RebuildUserCount()
            Case "PurgeBackup"
                xmlServer.PurgeBackup()
            Case "SendStats"
                xmlServer.SendStats()
                MsgBox("Stats sent to " & xmlServer.LogEmailTo, MsgBoxStyle.OkOnly, "Send Statistics")
            Case "SendMail"
                ' Processes the Mail subfolder under xmlServer.ServerDir and then confirms with a
                ' message.
                xmlServer.ProcessMailFolder(xmlServer.ServerDir & "\Mail")
                MsgBox("Mail folder processed", MsgBoxStyle.OkOnly, "Send Mail")
        End Select

    End Sub

    Private Sub mnuInsert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsert.Click

    End Sub

    Private Sub mnuSaveDiagnostics_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSaveDiagnostics.Click
        xmlServer.SaveDiagnosticsFile(xmlServer.xmlFile)
        MsgBox("Diagnostics File Created")
    End Sub

    Private Sub mnuServiceStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuServiceStatus.Click
        Try
            ' If the configured server name equals this machine's host name, the service is
            ' queried locally. Otherwise it is queried on that server. Any exception from either
            ' query is shown rather than raised.
            If xmlServer.ServerName = Net.Dns.GetHostName Then
                MsgBox("cViewSERVER is currently " & ServiceStatus("cViewSERVER12"), MsgBoxStyle.OkOnly, xmlServer.ServerName & ": cViewSERVER12 status")
            Else
                MsgBox("Remote cViewSERVER is currently " & ServiceStatusRemote("cViewSERVER12", xmlServer.ServerName), MsgBoxStyle.OkOnly, xmlServer.ServerName & ": cViewSERVER12 status")
            End If

        Catch ex As Exception
            MsgBox("Error interrogating service" & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "cViewSERVER12 Status")
        End Try
    End Sub

    Private Sub mnuServiceInstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuServiceInstall.Click
        ' On the IsVista path the user is only told to run the batch file, with no chance to
        ' cancel, and InstallService(True) still runs. Elsewhere, Cancel stops the install.
        If IsVista() Then
            MsgBox("Vista Users will need to run the InstallService.bat file manually", MsgBoxStyle.OkOnly, "Install Service")
            MsgBox("You will need to run the InstallService.BAT file as Administrator", MsgBoxStyle.OkOnly, "Install Service")
        Else
            If MsgBox("This Requires Administration Rights", MsgBoxStyle.OkCancel, "Install Windows Service") = MsgBoxResult.Cancel Then
                Exit Sub
            End If
        End If

        InstallService(True)
        ShowStartup("")

    End Sub

    Private Sub mnuServiceUninstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuServiceUninstall.Click
        If IsVista() Then
            MsgBox("Vista Users will need to run the RemoveService.bat file manually", MsgBoxStyle.OkOnly, "Remove Service")
        Else
            If MsgBox("This Requires Administration Rights", MsgBoxStyle.OkCancel, "UnInstall Windows Service") = MsgBoxResult.Cancel Then
                Exit Sub
            End If
        End If

        ' InstallService(False) removes the service, and the user may then close the whole
        ' application.
        InstallService(False)
        If MsgBox("Service is removed, exit from Schedule Administration?", MsgBoxStyle.YesNo, "Remove Service") = MsgBoxResult.Yes Then
            Application.Exit()
        End If
    End Sub

    Private Sub mnuHelpCVR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpCVR.Click
        ' Help pages are opened from the Help folder under AppDir with the default handler for
        ' .htm files.
        Process.Start(AppDir & "\Help\Remote.htm")
    End Sub

    Private Sub mnuHelpCTL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpCTL.Click
        Process.Start("http://www.elletratech.example")
    End Sub

    Private Sub mnuHelpCVS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpCVS.Click
        Process.Start(AppDir & "\Help\Server.htm")
    End Sub

    Private Sub mnuKnowledgebase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuKnowledgebase.Click
        Process.Start("http://kb.support.example/getfaq.asp?id=270")
    End Sub

    Private Sub mnuPurchase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPurchase.Click
        xmlReseller = New clsReseller
        xmlReseller.LoadFile(AppDir & "\Reseller.xml", "ResellerDoc")
        xmlReseller.ParseXML()

        If xmlReseller.ResellerSite = "" Then
            MsgBox("Reseller site information not available")
        Else
            Process.Start("http://" & xmlReseller.ResellerSite)
        End If

    End Sub
#End Region

#Region "Grid Menu Routines"
    Private Sub mnuAddParm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddParm.Click
        ' A negative row number means no grid row is current, so nothing is added.
        If dgSchedule.CurrentCell.RowNumber < 0 Then Exit Sub
        AddParmToGrid()
    End Sub

    ''' <summary>
    ''' Duplicates the current parameter row so a parameter can take more than one value. Grid
    ''' columns 0 to 3 are read as key, value, tag and format.
    ''' </summary>
    Private Sub AddParmToGrid()
        Dim row As Integer
        Dim sKey As String
        Dim sLabel As String
        Dim sTag As String
        Dim sFormat As String

        row = dgSchedule.CurrentCell.RowNumber
        sKey = dgSchedule(row, 0).ToString
        sLabel = dgSchedule(row, 1).ToString
        sTag = dgSchedule(row, 2).ToString
        sFormat = dgSchedule(row, 3).ToString

        ' Only keys that start with "{?" can be duplicated. For example, the row "{?Region}" gets
        ' a copy with the same key, tag and format and an empty value.
        If Not sKey.StartsWith("{?") Then Exit Sub

        LoadGridRow(sKey, "", sTag, sFormat)
        DisplayGrid(dgSchedule.CaptionText)

        ' After the grid is redrawn under its existing caption, the cursor moves to the value
        ' column of the new last row, at index Rows.Count - 1.
        dgSchedule.CurrentCell = New DataGridCell(dtGrid.Rows.Count - 1, 1)

    End Sub

    Private Sub mnuNewFileCommand_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewFileCommand.Click
        ' New File Command
        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("NewFileCommand", "")
        xmlServer.ServerMsgSave()

    End Sub

    Private Sub mnuInsertMailMessage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsertMailMessage.Click
        ' New mail message from server to specified person
        Dim sText As String
        sText = InputBox("Who do you want to send the message to?", "New Mail Message")
        If sText = "" Then Exit Sub
        ' The only check on the address is that it contains "@".
        If sText.IndexOf("@") < 0 Then
            MsgBox("That does not appear to be a valid email address", , "Invalid Email address")
            Exit Sub
        End If
        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("NewMailMessage", sText)
        xmlServer.ServerMsgSave()
    End Sub

    Private Sub mnuGridDynamicDate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGridDynamicDate.Click
        If dgSchedule.CurrentCell.RowNumber < 0 Then Exit Sub
        ' Hides the date picker and opens the date list with the current cell's text.
        ' mnuDateParm_Click does exactly the same thing.
        dtRemote.Visible = False
        ShowDateList(dgSchedule(dgSchedule.CurrentCell.RowNumber, dgSchedule.CurrentCell.ColumnNumber).ToString)
    End Sub

    Private Sub mnuDateParm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDateParm.Click
        If dgSchedule.CurrentCell.RowNumber < 0 Then Exit Sub
        dtRemote.Visible = False
        ShowDateList(dgSchedule(dgSchedule.CurrentCell.RowNumber, dgSchedule.CurrentCell.ColumnNumber).ToString)
    End Sub

    Private Sub mnuNULLValue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNULLValue.Click
        If dgSchedule.CurrentCell.RowNumber < 0 Then Exit Sub
        ' Hides all three in-place editors and then writes the marker "$NULL$" into the current
        ' cell.
        dtRemote.Visible = False
        udRemote.Visible = False
        cmbRemote.Visible = False
        dgSchedule(dgSchedule.CurrentCell.RowNumber, dgSchedule.CurrentCell.ColumnNumber) = "$NULL$"
    End Sub

    Private Sub mnuRemoveParm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemoveParm.Click
        Dim row As Integer
        Dim rows As Integer
        Dim iRow As Integer
        Dim sKey As String

        ' Row 0 can never be removed, because the guard is <= 0 rather than < 0.
        If dgSchedule.CurrentCell.RowNumber <= 0 Then Exit Sub

        row = dgSchedule.CurrentCell.RowNumber
        sKey = dgSchedule(row, 0).ToString
        If Not sKey.StartsWith("{?") Then Exit Sub

        rows = 0
        ' Counts the rows that share this key. The row is marked only if at least two exist, so
        ' one copy of each parameter always remains. For example, with "{?Region}" at rows 3 and
        ' 5, removing row 5 counts 2 and marks it. Removing row 3 afterwards counts 1 and does
        ' nothing.
        For iRow = 0 To dtGrid.Rows.Count - 1
            If dgSchedule(iRow, 0).ToString = sKey Then rows += 1
        Next

        If rows <= 1 Then Exit Sub

        ' The row is marked with placeholder text rather than deleted from the table.
        dgSchedule(row, 0) = "[DELETED PARAMETER]"
        dgSchedule(row, 1) = "[DELETED VALUE]"

    End Sub

    Private Sub mnuRunNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRunNow.Click
        Dim sMissing As String
        ' CheckOutputOK returns text describing what is missing, and an empty string means the
        ' item is ready. RunNowID is sent only after that check and the user's confirmation.
        sMissing = xmlServer.CheckOutputOK
        If sMissing <> "" Then
            MsgBox(sMissing, MsgBoxStyle.Exclamation, "Need more information")
            Exit Sub
        End If
        If MsgBox("Confirm Run ScheduleID=" & xmlServer.ReportID & vbNewLine & xmlServer.ReportName, MsgBoxStyle.OkCancel, "Server run of schedule item") <> MsgBoxResult.Ok Then Exit Sub
        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("RunNowID", xmlServer.ReportID)
        xmlServer.ServerMsgSave()

    End Sub

    Private Sub mnuRunLocal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRunLocal.Click
        Dim sMissing As String
        sMissing = xmlServer.CheckOutputOK
        If sMissing <> "" Then
            MsgBox(sMissing, MsgBoxStyle.Exclamation, "Need more information")
            Exit Sub
        End If
        If MsgBox("Confirm Local run of ScheduleID=" & xmlServer.ReportID & vbNewLine & xmlServer.ReportName, MsgBoxStyle.OkCancel, "Local Run of Schedule Item") <> MsgBoxResult.Ok Then Exit Sub
        Try
            ' Runs the item in this process instead of messaging the server. Any exception is
            ' written by SaveWebTrace as the message, "<br>" and the stack trace, and then shown.
            xmlServer.ProcessScheduleItem(xmlServer.ReportID)
        Catch ex As Exception
            xmlServer.SaveWebTrace(ex.Message & "<br>" & ex.StackTrace)
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub mnuRefreshReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefreshReport.Click
        xmlServer.ServerMsgNew()
        ' Asks the server to refresh the current ReportID. No check is made here that an item is
        ' selected.
        xmlServer.ServerMsgBuild("RefreshReportID", xmlServer.ReportID)
        xmlServer.ServerMsgSave()
    End Sub

#End Region

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        ' Saves the grid's data first, then calls CheckNode on the selected tree node.
        SaveDatatoServer()
        CheckNode(tvSchedule.SelectedNode)
    End Sub

#Region " List Code "

    Private Sub mnuSaveList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSaveList.Click
        SaveListFile()
    End Sub

    Private Sub mnuNewList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewList.Click
        Dim sName As String

        ' The dialog starts in the List folder under xmlDir. The chosen name becomes
        ' sCurrentListFile only after DisplayListFile has shown it.
        dlgSave.InitialDirectory = xmlServer.xmlDir & "\List"
        dlgSave.Filter = "List File (*.lst)|*.lst"

        If dlgSave.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sName = dlgSave.FileName
            DisplayListFile(sName)
            sCurrentListFile = sName
        End If

    End Sub

    Private Sub mnuNewPrinterList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewPrinterList.Click
        Dim sName As String

        dlgSave.InitialDirectory = xmlServer.xmlDir & "\List"
        dlgSave.Filter = "List File (*.lst)|*.lst"

        If dlgSave.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sName = dlgSave.FileName
            ' The printer list is written to the chosen file first and then displayed from that
            ' file.
            xmlServer.SavePrintersToFile(sName)
            DisplayListFile(sName)
            sCurrentListFile = sName
        End If

    End Sub

    Private Sub mnuNewListEntry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewListEntry.Click
        ' Does nothing until a list file has been created or opened. It appends an empty row and
        ' redraws with the file path as the caption.
        If sCurrentListFile = "" Then Exit Sub

        LoadGridRow("", "", "", "")
        DisplayGrid(sCurrentListFile)

    End Sub

    Private Sub mnuEditList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditList.Click
        Dim sName As String

        ' Opens an existing list file from the same List folder and makes it the current one for
        ' later entries and saves.
        dlgOpen.InitialDirectory = xmlServer.xmlDir & "\List"
        dlgOpen.Filter = "List File (*.lst)|*.lst"

        If dlgOpen.ShowDialog() = Windows.Forms.DialogResult.OK Then
            sName = dlgOpen.FileName
            DisplayListFile(sName)
            sCurrentListFile = sName
        End If

    End Sub

#End Region

End Class
