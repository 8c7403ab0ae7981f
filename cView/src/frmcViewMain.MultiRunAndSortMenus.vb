' Menu handlers for the main form: multi-run line editing, support and test tools, project group
' and member upkeep, the parameter grid's context menu, and schedule sorting. Many actions are not
' applied directly but sent to the server as a message: ServerMsgNew opens it, ServerMsgBuild adds
' name/value pairs in the order written, and ServerMsgSave writes it. Some handlers then also
' change the local xmlServer copy and rebuild the tree so the view matches. Multi-run edits share
' sCurrentMultiArray and iCurrentMultiLine with the rest of the form and follow one sequence:
' change the array, reset the current line, save, then reload from the parent node.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel

Imports Microsoft.VisualBasic
Imports System

Imports System.IO
Imports System.Data
Imports Microsoft.Win32

Imports Chelsea

Imports cViewCLASS

Partial Public Class frmcViewMain

#Region " this region is a customer Support section "

    Private Sub mnuRemoveListEntry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemoveListEntry.Click
        ' Deletes the row of the backing DataTable at the grid's current row number. An empty
        ' table exits first so no row is indexed, and the refresh redraws the grid without the
        ' removed row.
        Dim Row As DataRow

        If dtGrid.Rows.Count <= 0 Then Exit Sub
        Row = dtGrid.Rows(dgSchedule.CurrentCell.RowNumber)
        dtGrid.Rows.Remove(Row)

        dgSchedule.Refresh()

    End Sub

    ''' <summary>
    ''' Adds a comment line to the selected multi-run by walking forward through sibling nodes to
    ''' the NewMultiLine placeholder, then shows the new line returned by NewMultiLineComment. Only
    ''' selected tags starting with MultiLine or NewMultiLine start the walk. Any other selection
    ''' does nothing, and so does running out of siblings without meeting the placeholder.
    ''' </summary>
    Private Sub mnuNewMultiComment_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewMultiComment.Click
        Dim nNode As TreeNode
        Dim sTag As String
        Dim iNewLine As Integer

        'Which node is the currently selected one?
        nNode = tvSchedule.SelectedNode

        sTag = nNode.Tag.ToString
        If sTag.StartsWith("MultiLine") Or sTag.StartsWith("NewMultiLine") Then
            'Loop through until reach the New line
            Do While sTag.StartsWith("NewMultiLine") = False
                ' NextNode moves to the following sibling under the same parent, so the
                ' placeholder must come after the selected line; Nothing means it was not found.
                nNode = nNode.NextNode
                If nNode Is Nothing Then Exit Sub

                sTag = nNode.Tag.ToString
                If sTag.StartsWith("NewMultiLine") Then
                    ' The placeholder takes its line before it is selected, so that the selection
                    ' shows this line instead of adding another.
                    iNewLine = NewMultiLineComment(nNode)

                    tvSchedule.SelectedNode = nNode

                    ' DisplayMultiLine is given the index returned for the new line, so it shows
                    ' that entry.
                    DisplayMultiLine(iNewLine)

                    Exit Sub
                End If
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Same walk as mnuNewMultiComment_Click, but it accepts any selected tag starting with Multi
    ''' or NewMulti and creates an ordinary line through NewMultiLine.
    ''' </summary>
    Private Sub mnuNewMultiLine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewMultiLine.Click
        Dim nNode As TreeNode
        Dim sTag As String
        Dim iNewLine As Integer

        'Which node is the currently selected one?
        nNode = tvSchedule.SelectedNode

        sTag = nNode.Tag.ToString
        If sTag.StartsWith("Multi") Or sTag.StartsWith("NewMulti") Then
            'Loop through until reach the New line
            Do While sTag.StartsWith("NewMultiLine") = False
                nNode = nNode.NextNode
                If nNode Is Nothing Then Exit Sub

                sTag = nNode.Tag.ToString
                If sTag.StartsWith("NewMultiLine") Then
                    ' The placeholder takes its line before it is selected, so that the selection
                    ' shows this line instead of adding another.
                    iNewLine = NewMultiLine(nNode)

                    tvSchedule.SelectedNode = nNode

                    DisplayMultiLine(iNewLine)

                    Exit Sub
                End If
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Removes a line by blanking its entry in sCurrentMultiArray rather than shrinking the array,
    ''' so UBound and the other lines' indexes are unchanged.
    ''' </summary>
    Private Sub mnuRemoveMultiLine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemoveMultiLine.Click
        Dim sTag As String
        Dim iLine As Integer

        sTag = tvSchedule.SelectedNode.Tag.ToString
        If sTag.StartsWith("MultiLine") Then
            'Get the line number
            iLine = GetLineVal(tvSchedule.SelectedNode.Tag.ToString)
            If iLine >= 0 And iLine <= UBound(sCurrentMultiArray) Then
                sCurrentMultiArray(iLine) = ""

                ' The current line is reset to -1 before saving because the entry it pointed at no
                ' longer holds what it did.
                iCurrentMultiLine = -1

                Call SaveMultiRunFile()

                ' Selecting the parent and passing it to LoadMultiRun rebuilds the multi-run
                ' display after the save, so the tree shows the changed array.
                tvSchedule.SelectedNode = tvSchedule.SelectedNode.Parent
                LoadMultiRun(tvSchedule.SelectedNode)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Moves a multi-run line up one place by swapping it with the entry before it, then resets,
    ''' saves and reloads in the same order as the remove handler.
    ''' </summary>
    Private Sub mnuMultiLineUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMultiLineUp.Click
        Dim sTag As String
        Dim iLine As Integer
        Dim sTemp As String

        sTag = tvSchedule.SelectedNode.Tag.ToString
        If sTag.StartsWith("MultiLine") Then
            'Get the line number
            iLine = GetLineVal(tvSchedule.SelectedNode.Tag.ToString)
            If iLine >= 1 And iLine <= UBound(sCurrentMultiArray) Then
                'Swap the line with the one above
                sTemp = sCurrentMultiArray(iLine)
                sCurrentMultiArray(iLine) = sCurrentMultiArray(iLine - 1)
                sCurrentMultiArray(iLine - 1) = sTemp

                iCurrentMultiLine = -1

                Call SaveMultiRunFile()

                tvSchedule.SelectedNode = tvSchedule.SelectedNode.Parent
                LoadMultiRun(tvSchedule.SelectedNode)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Mirror of mnuMultiLineUp_Click that swaps the line with the entry after it.
    ''' </summary>
    Private Sub mnuMultiLineDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMultiLineDown.Click
        Dim sTag As String
        Dim iLine As Integer
        Dim sTemp As String

        sTag = tvSchedule.SelectedNode.Tag.ToString
        If sTag.StartsWith("MultiLine") Then
            'Get the line number
            iLine = GetLineVal(tvSchedule.SelectedNode.Tag.ToString)
            If iLine >= 0 And iLine <= UBound(sCurrentMultiArray) - 1 Then
                'Swap the line with the one below
                sTemp = sCurrentMultiArray(iLine)
                sCurrentMultiArray(iLine) = sCurrentMultiArray(iLine + 1)
                sCurrentMultiArray(iLine + 1) = sTemp

                iCurrentMultiLine = -1

                Call SaveMultiRunFile()

                tvSchedule.SelectedNode = tvSchedule.SelectedNode.Parent
                LoadMultiRun(tvSchedule.SelectedNode)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Asks the server to run the current report's multi-run starting at the selected line. The
    ''' message carries the report ID first, then the line index from GetLineVal, which is -1 when
    ''' the tag holds no number.
    ''' </summary>
    Private Sub mnuMultiRunFrom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMultiRunFrom.Click
        Dim sTag As String
        Dim iLine As Integer

        sTag = tvSchedule.SelectedNode.Tag.ToString
        If sTag.StartsWith("MultiLine") Then
            iLine = GetLineVal(tvSchedule.SelectedNode.Tag.ToString)
            xmlServer.ServerMsgNew()
            xmlServer.ServerMsgBuild("MultiRunFromReportID", xmlServer.ReportID)
            xmlServer.ServerMsgBuild("MultiRunFromLine", iLine.ToString)
            xmlServer.ServerMsgSave()
        End If

    End Sub

    ''' <summary>
    ''' Extracts a line index from a node tag: it takes the text after the first colon, then the
    ''' text after the first dot in that remainder, and converts it if numeric. For example,
    ''' MultiLine:7.3 gives 3. A tag with no colon, with no dot after the colon, or with a
    ''' non-numeric tail gives -1.
    ''' </summary>
    Private Function GetLineVal(ByVal sText As String) As Integer
        Dim sNumber As String
        Dim iPos As Integer
        Dim iNum As Integer

        sNumber = ""

        ' -1 is the not-found result that the callers range-check against.
        iNum = -1
        iPos = sText.IndexOf(":")
        If iPos > -1 Then
            'Get the line number
            sNumber = sText.Substring(iPos + 1)
            iPos = sNumber.IndexOf(".")
            If iPos > -1 Then
                sNumber = sNumber.Substring(iPos + 1)
                If IsNumeric(sNumber) Then
                    iNum = CType(sNumber, Integer)
                End If
            End If
        End If

        Return iNum

    End Function


    Private Sub mnuTestProcessServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTestProcessServer.Click

        ProcessServer()

    End Sub

    ''' <summary>
    ''' Processes queued server messages from the Remote folder under xmlDir and clears the record
    ''' of what is being processed. It then reloads the Schedule section of the file and rebuilds
    ''' the tree, so the screen shows the result.
    ''' </summary>
    Private Sub ProcessServer()

        xmlServer.ServerMsgProcess(xmlServer.xmlDir & "\Remote")
        xmlServer.CurrentlyProcessingID = ""
        xmlServer.CurrentlyProcessing = ""

        xmlServer.LoadFile(xmlServer.xmlFile, "Schedule")

        LoadTree()

        MsgBox("Server Messages processed")

    End Sub


    Private Sub mnuTestProcessSchedule_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTestProcessSchedule.Click
        ProcessSchedule()
    End Sub

    ''' <summary>
    ''' Runs one schedule pass through xmlServer, then reloads the Schedule section and rebuilds the
    ''' tree in the same order as ProcessServer.
    ''' </summary>
    Private Sub ProcessSchedule()
        xmlServer.ProcessSchedule()

        xmlServer.LoadFile(xmlServer.xmlFile, "Schedule")

        LoadTree()

        MsgBox("Schedule Processed")

    End Sub

    ''' <summary>
    ''' Shows the selected report's run calendar. Custom calendars use their own display; otherwise
    ''' the grid lists the frequency, the multiplier, the next run date and up to 20 projected run
    ''' times.
    ''' </summary>
    Private Sub mnuViewCalendar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewCalendar.Click
        Dim sNextRun As String
        Dim dNextRun As Date
        Dim iLoop As Integer

        If xmlServer.ReportFrequency = "Custom Calendar" Then
            Call DisplayItemCalendar()
        Else

            'Clear the table
            Call ClearGridTable()
            Call LoadGridRow("Schedule Frequency", xmlServer.ReportFrequency, "", "")
            Call LoadGridRow("Frequency multiplier", xmlServer.FreqTimes.ToString, "", "")

            sNextRun = xmlServer.NextRun

            ' A next run value that is not a date is shown with a note and the handler stops here,
            ' since no projection can start from it.
            If Not IsDate(sNextRun) Then
                Call LoadGridRow("Next Run Date", sNextRun & " (Not a valid date)", "", "")
                Call DisplayGrid("Item Calendar")
                Exit Sub
            End If
            dNextRun = CType(sNextRun, Date)
            ' A next run earlier than the current time is flagged as overdue but is still used as
            ' the starting point for the projection.
            If dNextRun < Now Then
                Call LoadGridRow("Next Run Date", sNextRun & " (Overdue)", "", "")
            Else
                Call LoadGridRow("Next Run Date", sNextRun, "", "")
            End If

            ' Each pass feeds the last shown time into CalcReportRunTime to get the following one.
            ' A result dated 1900 or earlier is skipped and leaves sNextRun unchanged, so the next
            ' pass recalculates from the same time; this is how fewer than 20 rows can appear.
            For iLoop = 1 To 20
                dNextRun = xmlServer.CalcReportRunTime(sNextRun)
                If DateAndTime.Year(dNextRun) > 1900 Then
                    sNextRun = DateTimeFormat(dNextRun)
                    Call LoadGridRow("", sNextRun, "", "")
                End If
            Next

            Call DisplayGrid("Item Calendar")
        End If

    End Sub

#Region " send the schedule.xml to support "
    ''' <summary>
    ''' After a Yes/No confirmation, mails the schedule file, the log file and the connection file
    ''' from xmlDir to support. It uses the SMTP server, port and sender held by xmlServer.
    ''' </summary>
    Private Sub mnuSendChelsea_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSendChelsea.Click
        'Send the schedule file to support for faults analysis
        Dim clsMail As New clsCViewMAIL

        If MsgBox("Confirm you want to send the schedule files to Contoso Systems?", _
                            MsgBoxStyle.YesNo, "Send Files") <> MsgBoxResult.Yes Then
            Exit Sub
        End If

        Try
            clsMail.ClearMsg()
            clsMail.Server = xmlServer.SMTPServer
            clsMail.iPort = xmlServer.SMTPPort
            clsMail.MsgFrom = xmlServer.SMTPFrom
            clsMail.MsgTo = "cViewSUPPORT@contoso.example"
            clsMail.MsgSubject = "Support Files from " & xmlServer.ServerName
            ' MsgAttach takes the three paths as one string separated by pipe characters.
            clsMail.MsgAttach = xmlServer.xmlFile & "|" & xmlServer.xmlDir & "\cViewLOG.xml|" & xmlServer.xmlDir & "\Connect.xml"
            clsMail.SendMsg()

            MsgBox("Files sent to Contoso Systems", MsgBoxStyle.OkOnly, "Send Files")

        Catch ex As Exception
            ' Exceptions raised while building or sending the mail are written to the web trace
            ' with their stack trace, then shown to the user.
            xmlServer.SaveWebTrace(ex.Message & "<br>" & ex.StackTrace)
            MsgBox("ERROR sending mail: " & ex.Message, MsgBoxStyle.OkOnly, "Cannot Send Files")
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' This handler and the three after it each queue a single command for the server and change
    ''' nothing locally.
    ''' </summary>
    Private Sub mnuDebugOff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDebugOff.Click
        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("SetDebug", "0")
        xmlServer.ServerMsgSave()
    End Sub

    Private Sub mnuDebugOn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDebugOn.Click
        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("SetDebug", "1")
        xmlServer.ServerMsgSave()
    End Sub

    Private Sub mnuSuspendReports_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSuspendReports.Click
        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("HaltReports", "")
        xmlServer.ServerMsgSave()
    End Sub

    Private Sub mnuResumeReports_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuResumeReports.Click
        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("ResumeReports", "")
        xmlServer.ServerMsgSave()
    End Sub

    ''' <summary>
    ''' A test message needs a recipient set in the SMTP settings, so no command is queued without
    ''' one.
    ''' </summary>
    Private Sub mnuSendTestMessage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSendTestMessage.Click
        If xmlServer.TestMessageTo = "" Then
            MsgBox("Please enter a test Message recipient on the SMTP Setting", MsgBoxStyle.OkOnly, "Test Message")
            Exit Sub
        End If
        
        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("SendTestMessage", "")
        xmlServer.ServerMsgSave()

    End Sub

	''' <summary>
	''' Loads the report file, sends its database information, then unloads it; the unload comes
	''' last so it follows the send.
	''' </summary>
	Private Sub mnuTestConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTestConnection.Click

		xmlServer.LoadCrystal(xmlServer.ReportFile)
		xmlServer.SendDatabaseInfo()
		xmlServer.UnloadCrystal()

	End Sub

    ''' <summary>
    ''' Sets the visibility of the six main menus together. Passing True shows them and False hides
    ''' them.
    ''' </summary>
    Private Sub HideMenus(ByVal bVisible As Boolean)

        mnuInsert.Visible = bVisible
        mnuEdit.Visible = bVisible
        mnuView.Visible = bVisible
        mnuRun.Visible = bVisible
        mnuSort.Visible = bVisible
        mnuFilter.Visible = bVisible

    End Sub

    ''' <summary>
    ''' Renames a project group only when the selected node's tag has the form Group:ID; any other
    ''' tag, or an empty answer from the input box, exits without change. The rename is queued for
    ''' the server and also applied to the local xmlServer copy before the report tree is rebuilt.
    ''' </summary>
    Private Sub mnuRenameGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRenameGroup.Click
        Dim nNode As TreeNode
        Dim sTag As String
        Dim sTitle As String
        Dim iPos As Integer
        Dim sType As String
        Dim sGroupID As String
        Dim sInput As String

        nNode = tvSchedule.SelectedNode
        sTag = nNode.Tag.ToString
        sTitle = nNode.Text

        If sTag Is Nothing Then sTag = ""

        sGroupID = ""
        iPos = sTag.IndexOf(":")
        If iPos = -1 Then
            sGroupID = ""
        Else
            sType = sTag.Substring(0, iPos)
            If sType = "Group" Then
                sGroupID = sTag.Substring(iPos + 1)
            Else
                sGroupID = ""
            End If
        End If
        If sGroupID = "" Then Exit Sub  'Not a valid Group 

        sInput = InputBox("Enter New Name for Project=" & sTitle, "Rename Project")
        If sInput = "" Then Exit Sub     'Cancelled

        ' The GetGroupID pair is built before RenameGroupID, so the message names the group before
        ' giving its new name.
        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("GetGroupID", sGroupID)
        xmlServer.ServerMsgBuild("RenameGroupID", sInput)
        xmlServer.ServerMsgSave()

        'Now update the xmlServer
        xmlServer.RenameGroup(sGroupID, sInput)

        Call LoadRptTree()

    End Sub

    ''' <summary>
    ''' Deletes a project group using the same Group:ID tag check as the rename handler. The
    ''' confirmation shows the ID and the name from FindGroupName. On Yes it queues DeleteGroupID,
    ''' removes the group from the local copy and rebuilds the report tree.
    ''' </summary>
    Private Sub mnuRemoveGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemoveGroup.Click
        Dim nNode As TreeNode
        Dim sTag As String
        Dim iPos As Integer
        Dim sType As String
        Dim sGroupID As String

        nNode = tvSchedule.SelectedNode
        sTag = nNode.Tag.ToString

        If sTag Is Nothing Then sTag = ""

        sGroupID = ""
        iPos = sTag.IndexOf(":")
        If iPos = -1 Then
            sGroupID = ""
        Else
            sType = sTag.Substring(0, iPos)
            If sType = "Group" Then
                sGroupID = sTag.Substring(iPos + 1)
            Else
                sGroupID = ""
            End If
        End If
        If sGroupID = "" Then Exit Sub  'Not a valid Group 

        If MsgBox("Confirm remove project=" & sGroupID & vbCrLf & xmlServer.FindGroupName(sGroupID), MsgBoxStyle.YesNo, "Delete Project " & sGroupID) <> MsgBoxResult.Yes Then Exit Sub

        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("DeleteGroupID", sGroupID)
        xmlServer.ServerMsgSave()

        'Now update the xmlServer
        xmlServer.RemoveGroup(sGroupID)

        Call LoadRptTree()

    End Sub

    ''' <summary>
    ''' Removes a report member shown in the grid, only when the selected tree node's tag starts
    ''' with Members and the grid has rows. The member text comes from column 1 of the current grid
    ''' row. The dialog title uses the 1-based row number, so the first row shows as Remove Member
    ''' 1.
    ''' </summary>
    Private Sub mnuRemoveMember_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemoveMember.Click
        Dim sTag As String
        Dim sMember As String
        Dim sRowNum As String


        sTag = tvSchedule.SelectedNode.Tag.ToString
        If dtGrid Is Nothing Then Exit Sub
        If dtGrid.Rows.Count < 1 Then Exit Sub
        If xmlServer Is Nothing Then Exit Sub
        If Not sTag.StartsWith("Members") Then Exit Sub

        sMember = sTag.Substring(8)
        sMember = dgSchedule.Item(dgSchedule.CurrentRowIndex, 1).ToString
        sRowNum = (dgSchedule.CurrentRowIndex + 1).ToString
        If sMember = "" Then Exit Sub  'Not a valid Member

        If MsgBox("Confirm remove member from " & xmlServer.ReportName & vbCrLf & sMember, MsgBoxStyle.OkCancel, "Remove Member " & sRowNum) <> MsgBoxResult.Ok Then Exit Sub

        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("GetRpt", xmlServer.ReportID)
        ' GetRpt with the report ID comes before RemoveMember in the message. The same member is
        ' then removed locally before the member list is redisplayed.
        xmlServer.ServerMsgBuild("RemoveMember", sMember)
        xmlServer.ServerMsgSave()

        'Now update the xmlServer
        xmlServer.RemoveMember(sMember, xmlServer.ReportID)

        Call DisplayMembers(xmlServer.ReportID)

    End Sub

    ''' <summary>
    ''' Builds an input grid with blank License Name and Activation Code rows keyed ActivateName and
    ''' ActivateCode. It adds a warning row when license.xml already exists in DataDir.
    ''' </summary>
    Private Sub mnuActivateProd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuActivateProd.Click

        Call ClearGridTable()
        Call LoadGridRow("License Name", "", "ActivateName", "")
        Call LoadGridRow("Activation Code", "", "ActivateCode", "")
        If File.Exists(DataDir & "\license.xml") Then
            Call LoadGridRow("Warning", "License file already present", "", "")
        End If
        Call DisplayGrid("Activate Product")

    End Sub

    ''' <summary>
    ''' Lets the user pick a file and writes its full path into column 1 of the current grid row. As
    ''' in the other value-setting handlers below, the three in-place editor controls are hidden
    ''' first.
    ''' </summary>
    Private Sub mnuGridBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGridBrowse.Click

        If dgSchedule.CurrentCell.RowNumber < 0 Then Exit Sub   'No Row selected

        dlgSave.Filter = "All Files (*.*)|*.*|All Files (*.*)|*.*"
        Select Case dlgSave.ShowDialog()
            ' Both OK and Yes count as acceptance; any other result leaves the cell as it was.
            Case System.Windows.Forms.DialogResult.OK, DialogResult.Yes
                dtRemote.Visible = False
                udRemote.Visible = False
                cmbRemote.Visible = False
                dgSchedule.Item(dgSchedule.CurrentCell.RowNumber, 1) = dlgSave.FileName

        End Select

    End Sub

    ''' <summary>
    ''' Writes the literal marker $NULL$ as the parameter value, as distinct from an empty cell.
    ''' </summary>
    Private Sub mnuGridNULL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGridNULL.Click

        If dgSchedule.CurrentCell.RowNumber < 0 Then Exit Sub   'No Row selected
        dtRemote.Visible = False
        udRemote.Visible = False
        cmbRemote.Visible = False
        dgSchedule.Item(dgSchedule.CurrentCell.RowNumber, 1) = "$NULL$"

    End Sub

    ''' <summary>
    ''' Prompts for a free-text value, pre-filled with the cell's current text. Whatever InputBox
    ''' returns is written back, including an empty string when the user cancels.
    ''' </summary>
    Private Sub mnuGridSpecific_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGridSpecific.Click
        Dim sResult As String

        If dgSchedule.CurrentCell.RowNumber < 0 Then Exit Sub   'No Row selected
        dtRemote.Visible = False
        udRemote.Visible = False
        cmbRemote.Visible = False

        sResult = InputBox("Enter a value for this parameter", "Specific Parameter Value", dgSchedule.Item(dgSchedule.CurrentCell.RowNumber, 1).ToString)

        dgSchedule.Item(dgSchedule.CurrentCell.RowNumber, 1) = sResult

    End Sub

	Private Sub mnuGridCalendar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGridCalendar.Click

		Call DisplayCalendar(True)

	End Sub

    ''' <summary>
    ''' Sets the log deletion cutoff to one day before now, then purges; the cutoff is set first so
    ''' PurgeLog runs with it.
    ''' </summary>
    Private Sub mnuPurgeLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPurgeLog.Click

        xmlServer.SetLogDeleteDate(Now.AddDays(-1))
        xmlServer.PurgeLog()
        MsgBox("Log File Purged", MsgBoxStyle.OkOnly, "Purge Log")

    End Sub

    ''' <summary>
    ''' Writes the typed text as a TEST log entry, stamped with the current time for both time
    ''' arguments.
    ''' </summary>
    Private Sub mnuAddLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddLog.Click
        Dim sMessage As String

        sMessage = InputBox("Enter the log message")
        xmlServer.AddLog("TEST", Now, Now, sMessage, 0)

    End Sub

    ''' <summary>
    ''' Shows the format string held in column 3 of the current grid row, the same value
    ''' GridMenu_Popup uses to choose which menu items appear.
    ''' </summary>
    Private Sub mnuShowTags_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShowTags.Click
        Dim iRow As Integer
        Dim sTag As String

        iRow = dgSchedule.CurrentCell.RowNumber
        sTag = dgSchedule.Item(iRow, 3).ToString

        MsgBox("Current Cell Format is " & sTag, MsgBoxStyle.OkOnly, "Cell Format")

    End Sub

    Private Sub mnuCollectionFieldP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCollectionFieldP.Click
        Call DisplayCollectionFields()
    End Sub

    Private Sub mnuCollectionFieldG_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCollectionFieldG.Click
        Call DisplayCollectionFields()
    End Sub

    ''' <summary>
    ''' Toggles whether the server writes event files. The message loads settings with GetCV, sets
    ''' WriteEventFiles to Yes or No, and saves with SaveCV. The local flag is flipped to match, so
    ''' the menu tick shows the new state.
    ''' </summary>
    Private Sub mnuWriteEventLogs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWriteEventLogs.Click

        If xmlServer.WriteEventFiles Then
            xmlServer.ServerMsgNew()
            xmlServer.ServerMsgBuild("GetCV", "")
            xmlServer.ServerMsgBuild("WriteEventFiles", "No")
            xmlServer.ServerMsgBuild("SaveCV", "")
            xmlServer.ServerMsgSave()
            xmlServer.WriteEventFiles = False
        Else
            xmlServer.ServerMsgNew()
            xmlServer.ServerMsgBuild("GetCV", "")
            xmlServer.ServerMsgBuild("WriteEventFiles", "Yes")
            xmlServer.ServerMsgBuild("SaveCV", "")
            xmlServer.ServerMsgSave()
            xmlServer.WriteEventFiles = True
        End If
        mnuWriteEventLogs.Checked = xmlServer.WriteEventFiles

    End Sub

    Private Sub mnuSetTackTrace_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetTackTrace.Click
        Call SetStackTrace()
    End Sub

    Private Sub mnuInsertTableMap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsertTableMap.Click
        xmlServer.ServerMsgNew()
        xmlServer.ServerMsgBuild("NewMap", "")
        xmlServer.ServerMsgSave()
    End Sub

    ''' <summary>
    ''' Before the grid's context menu opens, reads the current row's format from column 3 and
    ''' passes it to ShowGridMenus.
    ''' </summary>
    Private Sub GridMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridMenu.Popup
        Dim iRowNum As Integer
        Dim sTag As String

        iRowNum = dgSchedule.CurrentCell.RowNumber
        sTag = dgSchedule.Item(iRowNum, 3).ToString
        Call ShowGridMenus(sTag)

    End Sub

    ''' <summary>
    ''' Chooses the grid menu items for a format. Disk offers Browse only, and date and string
    ''' parameters offer every value option. Number parameters start from the hidden set, then
    ''' re-show NULL, Specific and Collection Field. Any other format shows only the Not Available
    ''' item.
    ''' </summary>
    Private Sub ShowGridMenus(ByVal sTag As String)

        Select Case sTag
            Case "Disk"
                mnuGridNotAvailable.Visible = False
                mnuGridBrowse.Visible = True
                mnuGridCalendar.Visible = False
                mnuGridDynamicDate.Visible = False
                mnuGridNULL.Visible = False
                mnuCollectionFieldG.Visible = False
                mnuGridSpecific.Visible = False

            Case "DateParameter", "DateTimeParameter", "StringParameter"
                mnuGridNotAvailable.Visible = False
                mnuGridBrowse.Visible = False
                mnuGridCalendar.Visible = True
                mnuGridDynamicDate.Visible = True
                mnuGridNULL.Visible = True
                mnuCollectionFieldG.Visible = True
                mnuGridSpecific.Visible = True

            Case "NumberParameter"
                ' HideGridMenus also makes Not Available visible, and it stays visible here
                ' alongside the three items shown next.
                Call HideGridMenus()
                mnuGridNULL.Visible = True
                mnuGridSpecific.Visible = True
                mnuCollectionFieldG.Visible = True

            Case Else
                'Disable all the Grid Menus
                Call HideGridMenus()

        End Select

    End Sub

    ''' <summary>
    ''' Hides every value option and shows the Not Available item. Show Tags follows the Test menu,
    ''' so it appears only when that menu is visible.
    ''' </summary>
    Private Sub HideGridMenus()

        mnuGridNotAvailable.Visible = True
        mnuGridBrowse.Visible = False
        mnuGridCalendar.Visible = False
        mnuGridDynamicDate.Visible = False
        mnuGridNULL.Visible = False
        mnuCollectionFieldG.Visible = False
        mnuGridSpecific.Visible = False

        If mnuTest.Visible = True Then
            mnuShowTags.Visible = True
        Else
            mnuShowTags.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Flips xmlServer.StackTrace and reports the new state; no server message is sent from here.
    ''' </summary>
    Private Sub SetStackTrace()

        xmlServer.StackTrace = Not xmlServer.StackTrace

        If xmlServer.StackTrace Then
            MsgBox("Stack Trace is set ON", MsgBoxStyle.OkOnly, "Stack Trace")
        Else
            MsgBox("Stack Trace is set OFF", MsgBoxStyle.OkOnly, "Stack Trace OFF")
        End If

    End Sub

    Private Sub mnuProcessMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProcessMail.Click

        xmlServer.ProcesscViewMAIL()

    End Sub

    ''' <summary>
    ''' Shows whether the configuration file exists in AppDir and lists the data folder with the
    ''' Disk format, which is the case ShowGridMenus matches to offer Browse on that row.
    ''' </summary>
    Private Sub mnuEditConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditConfig.Click
        Call ClearGridTable()

        If File.Exists(AppDir & "\cViewSERVER12.cfg") Then
            Call LoadGridRow("Configuration File", "Installed", "", "")
        Else
            Call LoadGridRow("Configuration File", "Not used", "", "")
        End If

        Call LoadGridRow("Home Folder", DataDir, "Config\DataFolder", "Disk")
        Call DisplayGrid("Configuration Settings")

    End Sub

    ''' <summary>
    ''' The user has selected the schedule sort 
    '''  by report name method.
    ''' </summary>

    Private Sub mnuSortName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSortName.Click
        ' The current node key is kept in a local while LoadRptTree rebuilds the tree, then put
        ' back so RefreshCurrentNode shows the same item after re-sorting.
        Dim sNode As String

        sNode = sCurrentNode

        ' The sort choice is stored as ScheduleSort under the user's registry key before the tree
        ' is rebuilt. The other sort handlers below differ only in the stored value.
        SetUserReg("Software\Chelsea Technologies\cViewREMOTE12\MainForm", "ScheduleSort", "ReportName")
        LoadRptTree()
        sCurrentNode = sNode
        RefreshCurrentNode()

    End Sub

    Private Sub mnuSortScheduleID_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSortScheduleID.Click
        Dim sNode As String

        sNode = sCurrentNode

        SetUserReg("Software\Chelsea Technologies\cViewREMOTE12\MainForm", "ScheduleSort", "ReportID")
        LoadRptTree()
        sCurrentNode = sNode
        RefreshCurrentNode()

    End Sub

    Private Sub mnuSortNextRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSortNextRun.Click
        Dim sNode As String

        sNode = sCurrentNode

        SetUserReg("Software\Chelsea Technologies\cViewREMOTE12\MainForm", "ScheduleSort", "NextRun")
        LoadRptTree()
        sCurrentNode = sNode
        RefreshCurrentNode()

    End Sub

    Private Sub mnuSortFreq_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSortFreq.Click
        Dim sNode As String

        sNode = sCurrentNode

        SetUserReg("Software\Chelsea Technologies\cViewREMOTE12\MainForm", "ScheduleSort", "ReportFrequency")
        LoadRptTree()
        sCurrentNode = sNode
        RefreshCurrentNode()

    End Sub

    Private Sub mnuSortLastRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSortLastRun.Click
        Dim sNode As String

        sNode = sCurrentNode

        SetUserReg("Software\Chelsea Technologies\cViewREMOTE12\MainForm", "ScheduleSort", "LastRun")
        LoadRptTree()
        sCurrentNode = sNode
        RefreshCurrentNode()

    End Sub

    Private Sub mnuSortGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSortGroup.Click
        Dim sNode As String

        sNode = sCurrentNode

        SetUserReg("Software\Chelsea Technologies\cViewREMOTE12\MainForm", "ScheduleSort", "ReportGroup")
        LoadRptTree()
        sCurrentNode = sNode
        RefreshCurrentNode()

    End Sub

    Private Sub mnuSortDest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSortDest.Click
        Dim sNode As String

        sNode = sCurrentNode

        SetUserReg("Software\Chelsea Technologies\cViewREMOTE12\MainForm", "ScheduleSort", "ReportDest")
        LoadRptTree()
        sCurrentNode = sNode
        RefreshCurrentNode()

    End Sub

    ''' <summary>
    ''' Clears all seven sort ticks, then ticks the one matching the sort value; an unrecognised
    ''' value leaves none ticked.
    ''' </summary>
    Private Sub TickSortKey(ByVal sSort As String)

        mnuSortName.Checked = False
        mnuSortScheduleID.Checked = False
        mnuSortNextRun.Checked = False
        mnuSortDest.Checked = False
        mnuSortLastRun.Checked = False
        mnuSortFreq.Checked = False
        mnuSortGroup.Checked = False

        Select Case sSort
            Case "ReportName"
                mnuSortName.Checked = True
            Case "ReportID"
                mnuSortScheduleID.Checked = True
            Case "NextRun"
                mnuSortNextRun.Checked = True
            Case "ReportDest"
                mnuSortDest.Checked = True
            Case "LastRun"
                mnuSortLastRun.Checked = True
            Case "ReportFrequency"
                mnuSortFreq.Checked = True
            Case "ReportGroup"
                mnuSortGroup.Checked = True
        End Select

    End Sub

    ''' <summary>
    ''' Flips the menu tick and stores the new state as the text True or False under HideMembers in
    ''' the user's registry; the tree is not reloaded here.
    ''' </summary>
    Private Sub mnuHideMembers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHideMembers.Click
        mnuHideMembers.Checked = Not mnuHideMembers.Checked

        If mnuHideMembers.Checked Then
            SetUserReg("Software\Chelsea Technologies\cViewREMOTE12\MainForm", "HideMembers", "True")
        Else
            SetUserReg("Software\Chelsea Technologies\cViewREMOTE12\MainForm", "HideMembers", "False")
        End If

    End Sub

#End Region

End Class
