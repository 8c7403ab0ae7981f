' Event handlers and helpers for a schedule editor form, which fill and place pop-up editors over
' the current cell of dgSchedule and run the File and Help menu commands. The Load*List routines
' each clear and refill the shared cmbRemote combo from xmlServer data or fixed lists, then select
' the entry that matches the cell's current value. The TextChanged and ValueChanged handlers of
' cmbRemote, udRemote, txtRemote and dtRemote write the edited value straight back into the
' current grid cell, so the grid updates as the user types. The menu handlers open, close, import,
' back up and restore the schedule held in xmlServer.
Imports System.IO
Imports Chelsea.StaticChelsea

Partial Public Class frmcViewMain

    ''' <summary>
    ''' Lists a blank entry and then the drive letters D: to Z:, 24 items in all. The index is taken
    ''' right after each add, so sFind "F:" selects index 3 (blank 0, D: 1, E: 2). An unmatched or
    ''' empty sFind leaves the blank entry selected.
    ''' </summary>
    Private Sub LoadDriveList(ByVal sFind As String)
        Dim i As Integer
        Dim iSelected As Integer = 0
        Dim sDriveLetter As String
        cmbRemote.Items.Clear()
        cmbRemote.Items.Add("")
        For i = Asc("D") To Asc("Z")
            sDriveLetter = Chr(i) & ":"
            cmbRemote.Items.Add(sDriveLetter)
            If sDriveLetter = sFind Then iSelected = cmbRemote.Items.Count - 1
        Next
        If cmbRemote.Items.Count > 0 Then cmbRemote.SelectedIndex = iSelected
    End Sub

    ''' <summary>
    ''' A literal date or "$NULL$" is put at the top so the cell's current value stays selectable
    ''' next to the keyword list. The match ignores case and falls back to index 0, so "today"
    ''' selects "Today".
    ''' </summary>
    Private Sub LoadDynamicList(ByVal sFind As String)
        Dim i As Integer
        Dim iSelected As Integer = 0

        cmbRemote.Items.Clear()
        If IsDate(sFind) Then cmbRemote.Items.Add(sFind)
        If sFind = "$NULL$" Then cmbRemote.Items.Add("$NULL$")
        cmbRemote.Items.Add("Calendar")
        cmbRemote.Items.Add("Today")
        cmbRemote.Items.Add("Week.Start.TY")
        cmbRemote.Items.Add("Week.End.TY")
        cmbRemote.Items.Add("Month.Start.TY")
        cmbRemote.Items.Add("Month.End.TY")
        cmbRemote.Items.Add("LastMth.Start.TY")
        cmbRemote.Items.Add("LastMth.End.TY")
        cmbRemote.Items.Add("NextMth.Start.TY")
        cmbRemote.Items.Add("NextMth.End.TY")
        cmbRemote.Items.Add("Year.Start.TY")
        cmbRemote.Items.Add("Period1.End.TY")
        cmbRemote.Items.Add("Period1.End.NY")
        cmbRemote.Items.Add("Year.End.TY")
        cmbRemote.Items.Add("PreviousRun")
        cmbRemote.Items.Add("Today.LY")
        cmbRemote.Items.Add("Week.Start.LY")
        cmbRemote.Items.Add("Week.End.LY")
        cmbRemote.Items.Add("Month.Start.LY")
        cmbRemote.Items.Add("Month.End.LY")
        cmbRemote.Items.Add("LastMth.Start.LY")
        cmbRemote.Items.Add("LastMth.End.LY")
        cmbRemote.Items.Add("NextMth.Start.LY")
        cmbRemote.Items.Add("NextMth.End.LY")
        cmbRemote.Items.Add("Year.Start.LY")
        cmbRemote.Items.Add("Period1.End.LY")
        cmbRemote.Items.Add("Year.Start.LY")
        cmbRemote.Items.Add("Year.End.LY")

        For i = 0 To cmbRemote.Items.Count - 1
            If cmbRemote.Items.Item(i).ToString.ToLower = sFind.ToLower Then
                iSelected = i
                Exit For
            End If
        Next
        cmbRemote.SelectedIndex = iSelected
        ' The combo sits over the cell but is narrowed by the spinner's width, which leaves room
        ' for udRemote next to it so an offset can be entered.
        cmbRemote.Top = dgSchedule.GetCurrentCellBounds().Top
        cmbRemote.Left = dgSchedule.GetCurrentCellBounds().Left
        cmbRemote.Width = dgSchedule.GetCurrentCellBounds().Width - udRemote.Width
        cmbRemote.Visible = True
    End Sub

    Private Sub DisplayCollectionFields()
        Dim sCollection As String
        Dim i As Integer
        Dim iSelected As Integer = 0

        ' Editing always moves to column 1 of the current row, whichever column was clicked.
        dgSchedule.CurrentCell = New DataGridCell(dgSchedule.CurrentCell.RowNumber, 1)
        sCollection = dgSchedule.Item(dgSchedule.CurrentCell.RowNumber, dgSchedule.CurrentCell.ColumnNumber).ToString.ToUpper
        'Load %Cn collection options
        cmbRemote.Items.Clear()
        ' "%C#" comes first, then %C0 to %C9, giving 11 entries; the cell value was upper-cased,
        ' so "%c3" matches "%C3" at index 4.
        cmbRemote.Items.Add("%C#")
        For i = 0 To 9
            cmbRemote.Items.Add("%C" & i.ToString)
        Next
        For i = 0 To cmbRemote.Items.Count - 1
            If cmbRemote.Items.Item(i).ToString = sCollection Then
                iSelected = i
                Exit For
            End If
        Next
        cmbRemote.SelectedIndex = iSelected
        cmbRemote.Top = dgSchedule.GetCurrentCellBounds().Top
        cmbRemote.Left = dgSchedule.GetCurrentCellBounds().Left
        cmbRemote.Width = dgSchedule.GetCurrentCellBounds().Width - udRemote.Width
        cmbRemote.Visible = True
    End Sub

    Private Sub LoadGroupList(ByVal sFind As String)
        Dim sItem As String
        Dim sPath As String = ""
        Dim i As Integer
        Dim iSelected As Integer = 0
        Dim _GroupList() As String
        cmbRemote.Items.Clear()
        ' The leading blank entry lets the user clear the group.
        cmbRemote.Items.Add("")
        _GroupList = xmlServer.GroupList
        For i = 0 To UBound(_GroupList)
            sItem = ""
            If _GroupList(i) IsNot Nothing Then sItem = _GroupList(i)
            If sItem <> "" Then
                ' Groups are listed and matched by their full path from FindGroupPath, not by the
                ' bare name, so sFind must be a path.
                sPath = xmlServer.FindGroupPath(sItem)
                cmbRemote.Items.Add(sPath)
            End If
            If sPath = sFind Then
                iSelected = cmbRemote.Items.Count - 1
            End If
        Next
        If cmbRemote.Items.Count > 0 Then cmbRemote.SelectedIndex = iSelected
    End Sub

    ''' <summary>
    ''' Lists the collection names after a blank entry and selects the one equal to sFind, with an
    ''' exact, case-sensitive match.
    ''' </summary>
    Private Sub LoadCollectionList(ByVal sFind As String)
        Dim i As Integer
        Dim sItem As String
        Dim iSelected As Integer = 0
        Dim _CollectionList() As String

        cmbRemote.Items.Clear()
        cmbRemote.Items.Add("")
        _CollectionList = xmlServer.CollectionList
        For i = 0 To UBound(_CollectionList)
            sItem = ""
            If _CollectionList(i) IsNot Nothing Then sItem = _CollectionList(i)
            If sItem <> "" Then
                cmbRemote.Items.Add(sItem)
            End If
            If sItem = sFind Then
                iSelected = cmbRemote.Items.Count - 1
            End If
        Next
        If cmbRemote.Items.Count > 0 Then cmbRemote.SelectedIndex = iSelected
    End Sub

    Private Sub LoadParameterList(ByVal SID As String, ByVal sCurrentParm As String, ByVal bAll As Boolean)
        Dim iItems As Integer
        Dim i As Integer
        Dim iSelected As Integer = 0
        Dim sParamName As String
        iItems = xmlServer.ParamCount(SID)
        cmbRemote.Items.Clear()
        ' With no parameters the combo is left empty and no index is set.
        If iItems <= 0 Then Exit Sub
        ' "*ALL*" is offered only when it is allowed and there is more than one parameter. The
        ' default is then index 1, the first real parameter, unless the current value is "*ALL*".
        If bAll And iItems > 1 Then
            cmbRemote.Items.Add("*ALL*")
            If sCurrentParm = "*ALL*" Then iSelected = 0 Else iSelected = 1
        End If
        For i = 0 To iItems - 1
            ' FindParm positions xmlServer on parameter i, and ParameterName then reads that
            ' parameter, so the two calls must stay in this order.
            xmlServer.FindParm(SID, i)
            sParamName = "{?" & xmlServer.ParameterName & "}"
            cmbRemote.Items.Add(sParamName)
            If sParamName = sCurrentParm Then
                iSelected = cmbRemote.Items.Count - 1
            End If
        Next
        If cmbRemote.Items.Count > 0 Then cmbRemote.SelectedIndex = iSelected
    End Sub

    Private Sub LoadFormatList(ByVal sCurrentFormat As String)
        Dim i As Integer
        Dim iSelected As Integer
        Dim sPrintFormatList As String = _
            "Crystal Report|Excel Worksheet|Excel Data|Acrobat File|Text File|Rich Text|HTML Document|DHTML Document|MS Word Doc"
        ' CSV output is offered only when the item's application is not a Crystal Report, so
        ' Crystal items get 9 formats and others get 10.
        If xmlServer.ItemApplication <> "Crystal Report" Then sPrintFormatList = sPrintFormatList & "|CSV File"
        Dim _FormatList() As String = Split(sPrintFormatList, "|")
        cmbRemote.Items.Clear()
        iSelected = 0
        For i = 0 To UBound(_FormatList)
            cmbRemote.Items.Add(_FormatList(i))
            ' There is no leading blank entry here, so the array index i is also the combo index.
            If _FormatList(i) = sCurrentFormat Then iSelected = i
        Next
        If cmbRemote.Items.Count > 0 Then cmbRemote.SelectedIndex = iSelected
        cmbRemote.Visible = True
    End Sub

    Private Sub LoadNotifyList(ByVal sFind As String)
        Dim i As Integer
        Dim iSelected As Integer = 0
        Dim _NotifyList() As String
        cmbRemote.Items.Clear()
        cmbRemote.Items.Add("")
        _NotifyList = xmlServer.NotifyList
        For i = 0 To UBound(_NotifyList)
            ' Blank names are skipped, but matching is still tested on every entry and ignores
            ' case.
            If _NotifyList(i) <> "" Then cmbRemote.Items.Add(_NotifyList(i))
            If _NotifyList(i).ToLower = sFind.ToLower Then iSelected = cmbRemote.Items.Count - 1
        Next
        If cmbRemote.Items.Count > 0 Then cmbRemote.SelectedIndex = iSelected
    End Sub

    Private Sub LoadReportList(ByVal sRptID As String)
        Dim i As Integer
        Dim _ReportList() As String
        ' Text and selection are both cleared so no report shows as chosen until the user picks
        ' one.
        cmbRemote.Text = ""
        cmbRemote.Items.Clear()
        _ReportList = xmlServer.GetReportList(sRptID)
        For i = 0 To UBound(_ReportList)
            If _ReportList(i) <> "" Then cmbRemote.Items.Add(_ReportList(i))
        Next
        cmbRemote.SelectedIndex = -1
    End Sub

    Private Sub LoadFileList(ByVal sFind As String)
        Dim i As Integer
        ' -1 marks "not found", because index 0 is the blank entry and could be a real match.
        Dim iSelected As Integer = -1
        Dim _FileList() As String
        cmbRemote.Items.Clear()
        cmbRemote.Items.Add("")
        ' Only file names from the List folder under xmlDir are shown, with the directory part
        ' removed.
        _FileList = Directory.GetFiles(xmlServer.xmlDir & "\List")
        For i = 0 To UBound(_FileList)
            _FileList(i) = Path.GetFileName(_FileList(i))
            cmbRemote.Items.Add(_FileList(i))
            If _FileList(i) = sFind Then iSelected = cmbRemote.Items.Count - 1
        Next
        ' A value that is not in the folder is appended and selected, so the cell keeps its
        ' current value. For example, "Holidays.txt" missing from the folder becomes the last
        ' item.
        If cmbRemote.Items.Count > 0 And iSelected >= 0 Then
            cmbRemote.SelectedIndex = iSelected
        Else
            cmbRemote.Items.Add(sFind)
            cmbRemote.SelectedIndex = cmbRemote.Items.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' Shows the date picker when the cell holds a real date or when the caller forces it;
    ''' otherwise shows the list of dynamic date keywords. A forced picker with no valid date starts
    ''' at today.
    ''' </summary>
    Private Sub DisplayCalendar(ByVal bForceCalendar As Boolean)
        Dim sDate As String
        dgSchedule.CurrentCell = New DataGridCell(dgSchedule.CurrentCell.RowNumber, 1)
        sDate = dgSchedule.Item(dgSchedule.CurrentCell.RowNumber, dgSchedule.CurrentCell.ColumnNumber).ToString
        If IsDate(sDate) Or bForceCalendar Then
            dtRemote.Format = DateTimePickerFormat.Custom
            dtRemote.CustomFormat = "dd-MMM-yyyy"
            dtRemote.Top = dgSchedule.GetCurrentCellBounds().Top
            dtRemote.Left = dgSchedule.GetCurrentCellBounds().Left
            dtRemote.Width = dgSchedule.GetCurrentCellBounds().Width
            ' The picker is shown only after its value is set, and the combo and text box are
            ' hidden so only one editor covers the cell.
            If IsDate(sDate) Then dtRemote.Value = CDate(sDate) Else dtRemote.Value = Today()
            cmbRemote.Visible = False
            txtRemote.Visible = False
            dtRemote.Visible = True
        Else
            LoadDynamicList(sDate)
        End If
    End Sub

    ''' <summary>
    ''' Reads the custom calendar file, resolves each line to a date, and fills the grid with one
    ''' row per line in date order. Lines that resolve to a year of 1900 or earlier show "Invalid
    ''' Format".
    ''' </summary>
    Private Sub DisplayItemCalendar()
        'Load active Customer Calendar File
        Dim sCalFile As String = xmlServer.CustomCalendarFile
        Dim iLine As Integer
        Dim dtDate() As Date
        If sCalFile = "" Then
            MsgBox("No Customer Calendar File Specified", MsgBoxStyle.Exclamation, "Display Custom Calendar")
            Exit Sub
        End If
        ' A bare file name with no backslash is taken as relative to the List folder under
        ' ServerDir.
        If InStr(sCalFile, "\") = 0 Then sCalFile = xmlServer.ServerDir & "\List\" & sCalFile
        If Not File.Exists(sCalFile) Then
            MsgBox("No Customer Calendar File Not Found", MsgBoxStyle.Exclamation, "Display Custom Calendar")
            Exit Sub
        End If
        ClearGridTable()
        ' The first grid row shows the calendar file itself and is tagged to edit through the file
        ' list.
        LoadGridRow("Custom Calendar File", sCalFile, "", "FileList")
        ' A read or parse error is shown. The grid still shows the rows loaded before the failure.
        Try
            Dim objReader As New StreamReader(sCalFile)
            Dim sCalendarText As String = objReader.ReadToEnd
            objReader.Close()
            ' Lines are split on CR+LF, so a trailing newline gives a final empty line; that line
            ' is left out of the grid further down.
            Dim _Dates() As String = Split(sCalendarText, vbCrLf)
            Dim sDate As String
            ReDim dtDate(UBound(_Dates))
            For iLine = 0 To UBound(_Dates)
                ' Each slot starts at year 1500 before parsing, so an unresolved line sorts first
                ' and fails the year test below.
                dtDate(iLine) = DateSerial(1500, 1, 1)
                sDate = _Dates(iLine)
                ' A line is parsed literally only if IsDate accepts it and it contains no "day ".
                ' Any other line goes to CheckDateField, resolved against Now.
                If IsDate(sDate) And (sDate.IndexOf("day ") = -1) Then
                    dtDate(iLine) = CDate(sDate)
                Else
                    dtDate(iLine) = xmlServer.CheckDateField(sDate, Now)
                End If
            Next
            ' Array.Sort sorts by date and moves each line text along with its date, so the grid
            ' is in date order.
            Array.Sort(dtDate, _Dates)
            For iLine = 0 To UBound(_Dates)
                ' Years above 1900 count as resolved dates and are shown in DateTimeFormat; the
                ' rest are reported unless the line is blank.
                If Year(dtDate(iLine)) > 1900 Then
                    LoadGridRow(_Dates(iLine), DateTimeFormat(dtDate(iLine)), "", "")
                Else
                    If _Dates(iLine) <> "" Then LoadGridRow(_Dates(iLine), "Invalid Format", "", "")
                End If
            Next
        Catch Ex As Exception
            MsgBox(Ex.Message, MsgBoxStyle.Exclamation, "Display Custom Calendar")
        End Try
        DisplayGrid("Custom Calendar")

    End Sub

    Private Sub cmbRemote_TextChanged(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles cmbRemote.TextChanged
        ' Choosing "Calendar" swaps the keyword list for the picker, starting at today. Any other
        ' choice is written to the cell.
        If cmbRemote.Text = "Calendar" Then
            DisplayCalendar(True)
        Else
            ShowDateField()
        End If
    End Sub

    Private Sub ShowDateField()
        ' Literal dates and "Calendar" are not written here; those values reach the cell through
        ' dtRemote_ValueChanged.
        If IsDate(cmbRemote.Text) Or cmbRemote.Text = "Calendar" Then Exit Sub
        ' A non-zero spinner adds a signed offset to the keyword: "Today" with -3 gives "Today-3",
        ' with 2 gives "Today+2". Negative values already carry their own minus sign, so only the
        ' plus sign is added by hand.
        If udRemote.Visible = True And udRemote.Value <> 0 Then
            If udRemote.Value < 0 Then
                dgSchedule.Item(dgSchedule.CurrentCell.RowNumber, dgSchedule.CurrentCell.ColumnNumber) = cmbRemote.Text & udRemote.Value.ToString
            Else
                dgSchedule.Item(dgSchedule.CurrentCell.RowNumber, dgSchedule.CurrentCell.ColumnNumber) = cmbRemote.Text & "+" & udRemote.Value.ToString
            End If
        Else
            dgSchedule.Item(dgSchedule.CurrentCell.RowNumber, dgSchedule.CurrentCell.ColumnNumber) = cmbRemote.Text
        End If
        ' Once a keyword is written, the picker is hidden.
        dtRemote.Visible = False

    End Sub

    Private Sub udRemote_TextChanged(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles udRemote.TextChanged
        ' Changing the offset rewrites the cell with the current keyword and the new offset.
        ShowDateField()
    End Sub

    Private Sub txtRemote_TextChanged(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles txtRemote.TextChanged
        ' Each keystroke is written straight into the current cell, so the grid always holds the
        ' text box contents.
        dgSchedule.Item(dgSchedule.CurrentCell.RowNumber, dgSchedule.CurrentCell.ColumnNumber) = txtRemote.Text
    End Sub

    Private Sub dtRemote_ValueChanged(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles dtRemote.ValueChanged
        Dim iRow As Integer
        iRow = dgSchedule.CurrentCell.RowNumber
        ' Column 3 of the row holds the edit type, which chooses how the picker value is written
        ' to the cell.
        Dim sTag As String = dgSchedule.Item(iRow, 3).ToString
        Select Case sTag
            Case "Date", "DateParameter"
                dgSchedule.Item(dgSchedule.CurrentCell.RowNumber, dgSchedule.CurrentCell.ColumnNumber) = _
                    Chelsea.StaticChelsea.DateFormat(dtRemote.Value)
            Case "Time", "TimeParameter"
                dgSchedule.Item(dgSchedule.CurrentCell.RowNumber, dgSchedule.CurrentCell.ColumnNumber) = _
                    dtRemote.Value.ToString("HH:mm")
            Case Else
                dgSchedule.Item(dgSchedule.CurrentCell.RowNumber, dgSchedule.CurrentCell.ColumnNumber) = _
                    Chelsea.StaticChelsea.DateTimeFormat(dtRemote.Value)
        End Select
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles mnuExit.Click
        ' Window settings are saved before the application exits, since nothing runs after
        ' Application.Exit.
        SaveFormSettings()
        Application.Exit()
    End Sub

    Private Sub mnuViewLog_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles mnuViewLog.Click
        Try
            ' The log window is rebuilt on each open rather than reused, and it is shown before
            ' its table is loaded.
            fLog = Nothing
            GC.WaitForPendingFinalizers()
            fLog = New frmViewLog
            fLog.Show()
            fLog.LoadLogTable()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "View Log")
        End Try
    End Sub

    Private Sub mnuOpenReport_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles mnuOpenReport.Click
        ' Opens the report location with the shell's default handler for that path.
        Process.Start(xmlServer.ReportLocation)
    End Sub

    Private Sub mnuGetBlackList_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles mnuGetBlackList.Click
        ' GetWebFile reports failure through its return value, not by throwing; an empty string
        ' means the download succeeded.
        Dim sResult As String = Chelsea.StaticChelsea.GetWebFile("http://downloads.example/Data/License.000", _
            xmlServer.xmlDir & "\License.000")
        If sResult <> "" Then
            MsgBox(sResult, MsgBoxStyle.Exclamation, "Error Retrieving BlackList")
        End If
    End Sub

    Private Sub mnuDeleteLog_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles mnuDeleteLog.Click
        Dim sFiles() As String
        Dim iDeleted As Integer = 0
        ' Only *.log files directly in xmlDir are removed. A file that cannot be deleted is
        ' reported and the others are still deleted.
        sFiles = Directory.GetFiles(xmlServer.xmlDir, "*.log")
        If sFiles.Length > 0 Then
            Dim sFile As String
            For Each sFile In sFiles
                Try
                    File.Delete(sFile)
                    iDeleted += 1
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Delete Log Files")
                End Try
            Next
        End If
        ' Only successful deletions are counted, so the total can be lower than the number of
        ' files found.
        MsgBox(iDeleted.ToString & " log files deleted", MsgBoxStyle.OkOnly, "Delete Log Files")
    End Sub

    Private Sub mnuImport_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles mnuImport.Click
        Dim sFile As String
        Dim sApp As String
        Dim xmlImport As New cViewCLASS.clsSchedule
        dlgOpen.Filter = "Schedule File (cView.xml)|cView.xml|All Files|*.*"
        If dlgOpen.ShowDialog = Windows.Forms.DialogResult.Cancel Then Exit Sub
        sFile = dlgOpen.FileName
        ' The schedule that is already open cannot be imported into itself.
        If sFile = xmlServer.xmlFile Then
            MsgBox("Schedule database file already in use", MsgBoxStyle.Critical, "Invalid Schedule")
            Exit Sub
        End If
        xmlImport.LoadFile(sFile, "Schedule")
        ' The application tag is lower-cased before the check, so any casing of the three accepted
        ' names passes.
        sApp = xmlImport.GetApplicationTag.ToLower
        If sApp <> "cviewserver" And sApp <> "cviewserver12" And sApp <> "cviewmanager" Then
            MsgBox("That is not a valid schedule database file", MsgBoxStyle.Critical, "Invalid Schedule")
            Exit Sub
        End If
        ' The import is not done here. A server message is built and saved so the server processes
        ' it later, which is why the message says it is "being processed".
        xmlServer.ServerMsgNew()
        ' GetUNCName turns the path into a network name, so the server can reach the file from
        ' another machine.
        xmlServer.ServerMsgBuild("ImportSchedule", GetUNCName(sFile))
        xmlServer.ServerMsgSave()
        MsgBox("Import now being processed", MsgBoxStyle.OkOnly, "Schedule Import")
        xmlImport = Nothing
    End Sub

    Private Sub mnuCloseSchedule_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles mnuCloseSchedule.Click
        ' The closed schedule is no longer watched, and no node stays selected.
        ScheduleWatch = Nothing
        ' The tree is replaced by one "(Closed)" node tagged "NoServer", and xmlServer is
        ' released, so a schedule must be opened again before xmlServer is used.
        RefreshView = ""
        tvSchedule.SelectedNode = Nothing
        tvSchedule.Nodes.Clear()
        Dim tn As New TreeNode("(Closed)")
        tn.Tag = "NoServer"
        tvSchedule.Nodes.Add(tn)
        xmlServer = Nothing
        HideMenus(False)
        dtGrid.Rows.Clear()

    End Sub

    Private Sub mnuOpenSchedule_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles mnuOpenSchedule.Click
        OpenConnect()
    End Sub

    Private Sub mnuAbout_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles mnuAbout.Click
        MsgBox("cViewREMOTE version " & AppVersion & vbCrLf & "(c) " & _
            Now.Year.ToString & " Example Software Ltd", _
            MsgBoxStyle.OkOnly, "About cViewREMOTE")
    End Sub

    Private Sub mnuBackupSchedule_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles mnuBackupSchedule.Click
        Dim sAnswer As String
        Dim sMessage As String
        Dim sState As String

        Try
            ' The service is queried locally when the schedule's server is this machine, and
            ' remotely by server name otherwise. If the status cannot be read, no backup is made.
            If xmlServer.ServerName = System.Net.Dns.GetHostName Then
                sState = ServiceStatus("cViewSERVER12")
            Else
                sState = ServiceStatusRemote("cViewSERVER12", xmlServer.ServerName)
            End If
        Catch ex As Exception
            MsgBox("Error interrogating service status so cannot backup schedule" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "cViewSERVER12 Status")
            Exit Sub
        End Try

        ' The backup is allowed only when the service reports exactly "Stopped".
        If sState <> "Stopped" Then
            sMessage = "cViewSERVER must be stopped before you can backup the schedule"
            MsgBox(sMessage, MsgBoxStyle.OkOnly, xmlServer.ServerName & ": cViewSERVER12 status")
            Exit Sub
        End If


        dlgSave.InitialDirectory = Path.GetDirectoryName(Application.ExecutablePath)
        dlgSave.Filter = "cViewServer|*.xml"
        ' The suggested name follows the pattern cView plus the current yyyyMMdd date plus .xml,
        ' in the application's own folder.
        dlgSave.FileName = "cView" & Now.ToString("yyyyMMdd") & ".xml"
        'Exit if user selects cancel
        If dlgSave.ShowDialog = Windows.Forms.DialogResult.Cancel Then Exit Sub
        sAnswer = dlgSave.FileName
        ' After the backup file is written, its time and path are recorded and the version
        ' settings saved, so the last manual backup is remembered.
        xmlServer.SaveBackup(sAnswer)
        xmlServer.BackupManualDate = DateTimeFormat(Now)
        xmlServer.BackupManualFile = sAnswer
        xmlServer.SaveVersionSettings(True)
    End Sub

    Private Sub mnuRestoreSchedule_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles mnuRestoreSchedule.Click
        Dim sMessage As String
        Dim sFile As String
        Dim sCurrent As String
        Dim sState As String


        Try
            ' Restore uses the same stopped-service check as backup, because the schedule file is
            ' about to be replaced.
            If xmlServer.ServerName = System.Net.Dns.GetHostName Then
                sState = ServiceStatus("cViewSERVER12")
            Else
                sState = ServiceStatusRemote("cViewSERVER12", xmlServer.ServerName)
            End If
        Catch ex As Exception
            MsgBox("Error interrogating service status so cannot restore schedule" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "cViewSERVER12 Status")
            Exit Sub
        End Try

        If sState <> "Stopped" Then
            sMessage = "cViewSERVER must be stopped before you can restore the schedule"
            MsgBox(sMessage, MsgBoxStyle.OkOnly, xmlServer.ServerName & ": cViewSERVER12 status")
            Exit Sub
        End If

        'Exit if user does not select yes
        If MsgBox("Warning:  This will replace your existing schedule" & vbCrLf & _
            "Are you sure you want to restore the schedule?", _
            MsgBoxStyle.YesNo, "Restore Schedule") <> MsgBoxResult.Yes Then Exit Sub
        dlgOpen.InitialDirectory = Path.GetDirectoryName(Application.ExecutablePath)
        dlgOpen.Filter = "cViewServer|cView*.xml"
        dlgOpen.FileName = "cView" & Now.ToString("yyyyMMdd") & ".xml"
        'Exit if user selects cancel
        If dlgOpen.ShowDialog = Windows.Forms.DialogResult.Cancel Then Exit Sub
        sFile = dlgOpen.FileName
        If MsgBox("Are you sure you want to restore from " & sFile, _
            MsgBoxStyle.YesNo, "Restore Schedule") <> MsgBoxResult.Yes Then Exit Sub
        'Store current database file
        sCurrent = xmlServer.xmlFile
        'Load the backup file as active schedule
        xmlServer.LoadFile(sFile, "Schedule")
        'Check backup file is Server12
        If xmlServer.GetApplicationTag <> "cviewserver12" Then
            'Invalid file, reload current database
            MsgBox("That is not a valid schedule database", MsgBoxStyle.Critical, "Restore Database")
            ' The rejected file is discarded by reloading the original schedule from its saved
            ' path.
            xmlServer.LoadFile(sCurrent, "Schedule")
        Else
            'Valid Server12 database, save it as the current file
            xmlServer.SaveFile(sCurrent)
        End If
        ' The tree is rebuilt in both cases, so it shows whichever schedule ended up loaded.
        LoadTree()

    End Sub

End Class
