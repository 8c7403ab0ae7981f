' Turns selections in the tvSchedule tree into grid pages. Each node's Tag has the form "Action",
' "Action:Selected" or "Action:Selected.Optional". CheckNode splits the tag and passes it to a
' Display routine, which clears the grid table, loads label/value rows from xmlServer and shows
' the grid under a title. Selecting a node first saves the previous node's data, then rebuilds the
' tree if RefreshView is pending, then runs CheckNode. The multiline helpers add one slot to the
' shared sCurrentMultiArray and retag the clicked "New" node to point at it. CheckExpired shuts
' the view down to a single closed node when the license status is not accepted.
Option Strict Off
Option Explicit On

Imports cViewCLASS
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports System.IO
Imports System.Math
Imports System.Xml
Imports Elletra
Imports Microsoft.Win32

Partial Public Class frmcViewMain

    ''' <summary>
    ''' Rebuilds the children of the "Triggers" node from xmlServer's trigger list. Each child is
    ''' tagged "Trigger:&lt;name&gt;" so that CheckNode routes it to DisplayTrigger(name).
    ''' </summary>
    Private Sub LoadTriggerTree()
        Try
            ' A failure reloading the connection file is written to the web trace and the REMOTE
            ' log, then ignored, so the trigger subtree is still rebuilt.
            xmlServer.LoadConnect()
        Catch xe As Exception
            xmlServer.SaveWebTrace(xe.Message & "<br>" & xe.StackTrace)
            xmlServer.AddLog("REMOTE", Now(), Now(), "Invalid format for Connect.xml- file will be rebuilt", 0)
        End Try

        'Populate system triggers
        Dim iCount As Integer = xmlServer.TriggerCount("")
        ' Nodes.Clear is called on the result without a check, so tvSchedule must already contain
        ' a node that SearchTree finds as "Triggers".
        Dim TriggerNode As TreeNode = SearchTree(tvSchedule, "Triggers")

        'This is used to clea out entries in the trigger subtree
        TriggerNode.Nodes.Clear()

        ' When there are no triggers, the subtree stays empty after the clear.
        If iCount > 0 Then
            Dim i As Integer
            Dim sTrigger As String
            For i = 0 To iCount - 1
                sTrigger = xmlServer.GetTrigger(i)
                ' Image 5 is used for both the normal and the selected state of every trigger
                ' node.
                AddNodeToTree(TriggerNode, sTrigger, "Trigger:" & sTrigger, 5, 5)
            Next
        End If
    End Sub

    ''' <summary>
    ''' SaveDatatoServer runs while sCurrentNode still holds the previously selected path, so the
    ''' pending edits are saved against the node being left rather than the new one.
    ''' </summary>
    Private Sub tvSchedule_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvSchedule.AfterSelect
        'See if the previous node was saved

        SaveDatatoServer()

        'Save the new View node
        sCurrentNode = tvSchedule.SelectedNode.FullPath

        'This is a very clumsy way of reloading the schedule. 
        'All the information is current, cViewSERVER is not

        If RefreshView <> "" Then
            ' A pending RefreshView reloads the schedule and rebuilds the tree. The flag is
            ' cleared before LoadTree, so each request triggers one refresh only.
            xmlServer.RefreshSchedule(RefreshView)
            RefreshView = ""
            LoadTree()
            sbRemote.Text = "Schedule has been updated"
        Else
            ' With no refresh pending, the status bar message from an earlier refresh is removed.
            sbRemote.Text = ""
        End If

        'Setup the toolbar icons
        CheckNode(tvSchedule.SelectedNode)

        'Save the new View node
        sCurrentNode = tvSchedule.SelectedNode.FullPath
    End Sub


    ''' <summary>
    ''' The suspended-email message is only a warning and never sets e.Cancel, so the form always
    ''' closes and its settings are saved. Without a server object nothing is done at all.
    ''' </summary>
    Private Sub frmcViewMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If xmlServer Is Nothing Then Exit Sub
        If xmlServer.SMTPMethod = "Suspended" Then
            MsgBox("Warning - Email processing is currently suspended", MsgBoxStyle.OkOnly, "SMTP Processing")
        End If
        SaveFormSettings()
    End Sub


    ''' <summary>
    ''' Double-click handling depends on sCurrentAction, which is the action of the tree node
    ''' CheckNode last dispatched.
    ''' </summary>
    Private Sub dgSchedule_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgSchedule.DoubleClick
        Dim iRow As Integer
        Dim sKey As String
        Dim iPos As Integer

        Select Case sCurrentAction
            Case "ListFiles"
            Case "Schedule"
                iRow = dgSchedule.CurrentCell.RowNumber
                ' Column 0 of the current row holds the row label set by LoadGridRow.
                sKey = dgSchedule.Item(iRow, 0).ToString
                ' DisplayAllReports labels its rows "[ReportID] ReportName", so a "]" after the
                ' first character identifies a row from the schedule listing.
                iPos = sKey.IndexOf("]")
                If iPos > 0 Then
                    'This was a scheduled task- lets open it up and display
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Splits the node tag at the first ":" and then at the first "." of the remainder. For
    ''' example, "MultiLine:12.3" gives action "MultiLine", selected "12" and optional "3".
    ''' "Schedule" gives action "Schedule" with both parts empty. The action is stored in
    ''' sCurrentAction and the node path in sCurrentNode, and the matching Display routine is then
    ''' called.
    ''' </summary>
    Private Sub CheckNode(ByVal sNode As TreeNode)
        Dim iPos, iPos2 As Integer
        Dim sSelected As String = ""
        Dim sAction As String
        Dim sOptional As String
        sOptional = ""
        If sNode Is Nothing Then Exit Sub
        If sNode.Tag Is Nothing Then Exit Sub
        Dim sFullTag As String = sNode.Tag.ToString
        If sFullTag Is Nothing Then sFullTag = ""

        ' A name containing a dot is cut at its first dot: "Map:a.b" passes "a" to DisplayMap and
        ' leaves "b" in sOptional.
        iPos = sFullTag.IndexOf(":")
        If iPos = -1 Then
            sAction = sFullTag
        Else
            sAction = sFullTag.Substring(0, iPos)
            sSelected = sFullTag.Substring(iPos + 1)
            iPos2 = sSelected.IndexOf(".")
            If iPos2 >= 0 Then
                sOptional = sSelected.Substring(iPos2 + 1)
                sSelected = sSelected.Substring(0, iPos2)
            Else
                sOptional = ""
            End If
        End If
        sCurrentNode = sNode.FullPath
        sCurrentAction = sAction

        ' An action with no case here still updates sCurrentNode and sCurrentAction but leaves the
        ' grid as it was. The "NoServer" tag set by CheckExpired is one such action.
        Select Case sAction
            Case "DB"
                DisplayConnect(sSelected)
            ' The five report sub-pages all jump to DisplayIt, which passes the action on so that
            ' DisplayReport can choose which page of the report to show.
            Case "Report" : GoTo DisplayIt
            Case "Where" : GoTo DisplayIt
            Case "When" : GoTo DisplayIt
            Case "Parm" : GoTo DisplayIt
            Case "Notify" : GoTo DisplayIt
            Case "Server"
                DisplayServer()
            Case "ServerLicense" : DisplayServerLicense()
            Case "RemoteLicense" : DisplayRemoteLicense()
            Case "Encryption" : DisplayEncryption()
            Case "Backup" : DisplayBackup()
            Case "BusCal" : DisplayBusinessCal()
            Case "DateAdj" : DisplayDynamicDateAdj()
            Case "DateValTY" : DisplayDynamicDateValuesTY("")
            Case "DateValLY" : DisplayDynamicDateValuesLY("")
            ' The "DateString" variants differ from the "DateVal" ones only in passing the
            ' server's DynamicDateString instead of an empty string.
            Case "DateStringTY" : DisplayDynamicDateValuesTY(xmlServer.DynamicDateString)
            Case "DateStringLY" : DisplayDynamicDateValuesLY(xmlServer.DynamicDateString)
            Case "ServerApp" : DisplayServerFeatures()
            Case "AppFormats" : DisplayAppFormat()
            Case "Printers" : DisplayPrinters()
            Case "TimeZones" : DisplayTimeZones()
            Case "LogSettings" : DisplayLogSettings()
            Case "SMTP" : DisplaySMTP()
            Case "Domain" : DisplayDomain()
            Case "Schedule" : DisplayAllReports()
            Case "Map" : DisplayMap(sSelected)
            Case "Triggers" : DisplayAllTriggers()
            Case "Trigger" : DisplayTrigger(sSelected)
            Case "Database" : DisplayAllConnects()
            Case "ListFiles" : ShowListFiles()
            ' A multirun node shows the report page first and then its multirun detail below it.
            Case "Multirun"
                DisplayReport(sSelected, sAction)
                DisplayMultiRun(sSelected)
            Case "MultiLine"
                ' The optional part is the line's index into sCurrentMultiArray; a tag without a
                ' numeric index displays nothing.
                If IsNumeric(sOptional) Then
                    DisplayMultiLine(CInt(sOptional))
                End If

            Case "NewMultiLine"
                ' Clicking the "New" placeholder creates the line and then displays it under its
                ' new index.
                DisplayMultiLine(NewMultiLine(sNode))
            Case "Members" : DisplayMembers(sSelected)
            Case "CollectionFields" : DisplayCollectionFields(sSelected)
            Case "Group" : DisplayGroup(sSelected)
            Case "ProcessNode" : DisplayProcess("")
            Case "Process" : DisplayProcess(sSelected)

        End Select

        ' Needed so that a matched case does not continue into the DisplayIt label below.
        Exit Sub

DisplayIt:
        DisplayReport(sSelected, sAction)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Adds a slot to sCurrentMultiArray and turns the clicked placeholder into that line's node.
    ''' The node is retagged "MultiLine:&lt;ReportID&gt;.&lt;index&gt;", shown as "?" with image 19,
    ''' and a fresh "New" node is appended if needed. With slots 0 to 2 already in use, the result
    ''' is index 3 and tag "MultiLine:&lt;ReportID&gt;.3".
    ''' </summary>
    Private Function NewMultiLine(ByVal sNode As TreeNode) As Integer

        'Get a new reference for the report's multiline report
        Dim iLineID As Integer = NewMultiLineIndex()
        ' ReportID comes from whichever report xmlServer currently holds, so that report must be
        ' the one the node belongs to.
        sNode.Tag = "MultiLine:" & xmlServer.ReportID & "." & iLineID.ToString
        sNode.ImageIndex = 19
        sNode.SelectedImageIndex = 19
        sNode.Text = "?"
        Dim nsNode As TreeNode
        ' sNode must have a parent. Because the node was retagged above, the check below sees a
        ' MultiLine tag when the node was the last child, and appends a new "New" entry so the
        ' list always ends with one.
        Dim bsNode As TreeNode = sNode.Parent.LastNode
        Dim sTag As String = sNode.Tag.ToString
        If bsNode Is Nothing Then
            nsNode = AddNodeToTree(sNode.Parent, "New", "NewMultiLine:" & xmlServer.ReportID, 18, 18)
        Else
            sTag = bsNode.Tag.ToString
            If Not sTag.StartsWith("NewMultiLine") Then
                nsNode = AddNodeToTree(sNode.Parent, "New", "NewMultiLine:" & xmlServer.ReportID, 18, 18)
            End If
        End If

        Return iLineID
    End Function

    ''' <summary>
    ''' Same as NewMultiLine, except the new node is shown as "Comment" with a different image and
    ''' its line starts as a "//" comment.
    ''' </summary>
    Private Function NewMultiLineComment(ByVal sNode As TreeNode) As Integer

        'Get a new reference for the report's multiline report
        Dim iLineID As Integer = NewMultiLineIndex()
        ' Unlike NewMultiLine, which leaves the new slot as Nothing, this fills the slot with text
        ' before the node is retagged.
        sCurrentMultiArray(iLineID) = "//Comment"
        sNode.Tag = "MultiLine:" & xmlServer.ReportID & "." & iLineID.ToString
        sNode.ImageIndex = 7
        sNode.SelectedImageIndex = 7
        sNode.Text = "Comment"
        Dim nsNode As TreeNode
        Dim bsNode As TreeNode = sNode.Parent.LastNode
        Dim sTag As String = sNode.Tag.ToString
        If bsNode Is Nothing Then
            nsNode = AddNodeToTree(sNode.Parent, "New", "NewMultiLine:" & xmlServer.ReportID, 18, 18)
        Else
            sTag = bsNode.Tag.ToString
            If Not sTag.StartsWith("NewMultiLine") Then
                nsNode = AddNodeToTree(sNode.Parent, "New", "NewMultiLine:" & xmlServer.ReportID, 18, 18)
            End If
        End If

        Return iLineID
    End Function

    ''' <summary>
    ''' Appends a child as the last node of Parent, sets its tag and images, and returns it so
    ''' callers can keep working with it.
    ''' </summary>
    Private Function AddNodeToTree(ByVal Parent As TreeNode, ByVal sNode As String, ByVal sTag As String, ByVal Image As Integer, ByVal SelImage As Integer) As TreeNode
        Dim ChildNode As TreeNode
        ChildNode = New TreeNode(sNode)
        Parent.Nodes.Add(ChildNode)
        ChildNode.Tag = sTag
        ChildNode.SelectedImageIndex = SelImage
        ChildNode.ImageIndex = Image
        Return ChildNode
    End Function


    ''' <summary>
    ''' Grows sCurrentMultiArray by exactly one slot and returns that slot's index. The new slot
    ''' holds Nothing until the caller fills it. If the array is Nothing, it becomes a single-slot
    ''' array and the index is 0. If its upper bound is 4, the result is index 5 and the array then
    ''' has six slots.
    ''' </summary>
    Private Function NewMultiLineIndex() As Integer

        Dim iLineID As Integer

        If sCurrentMultiArray Is Nothing Then
            iLineID = 0
            ReDim Preserve sCurrentMultiArray(0)
        Else
            iLineID = UBound(sCurrentMultiArray) + 1
            ReDim Preserve sCurrentMultiArray(iLineID)
        End If

        Return iLineID
    End Function

    Public Sub CheckExpired(ByVal sStatus As String, ByVal sLicenseName As String, ByVal DisplayWarning As Boolean)
        Dim dtNow As DateTime
        Dim newNode As TreeNode

        'Check for TRIAL usage

        If sStatus = "Trial" And DisplayWarning = True Then
            ' The warning appears only while Today is earlier than seven days before the date in
            ' sLicenseName. For an expiry on the 20th, it shows on days up to the 12th. A name
            ' that is not a date gives no warning.
            If IsDate(sLicenseName) Then
                dtNow = CDate(sLicenseName)
                If Today < dtNow.AddDays(-7) Then
                    MsgBox("Warning:  This product will expire on " & sLicenseName & vbCrLf & "Please contact your reseller to renew your product", MsgBoxStyle.Exclamation, "cViewREMOTE")
                End If
            End If
        End If

        ' The statuses "Valid", "Trial" and "Temporary" leave the form untouched. Any other
        ' status, such as "Expired" or "Invalid", shuts the view down below.
        If sStatus = "Valid" Or sStatus = "Trial" Or sStatus = "Temporary" Then Exit Sub

        MsgBox("Your license has expired or is invalid", MsgBoxStyle.Exclamation, "cViewREMOTE license")

        ' The whole tree is replaced by one "(Closed)" node tagged "NoServer", and the grid is
        ' emptied.
        Me.tvSchedule.Nodes.Clear()
        newNode = New System.Windows.Forms.TreeNode("(Closed)")
        newNode.Tag = "NoServer"
        Me.tvSchedule.Nodes.Add(newNode)
        HideMenus(False)
        dtGrid.Rows.Clear()
        ' Only opening a schedule stays available. The editing menus are hidden and the
        ' expired-license menu is shown.
        Me.mnuOpenSchedule.Enabled = True
        Me.mnuCloseSchedule.Enabled = False
        Me.mnuRefreshServer.Enabled = False
        Me.mnuInsert.Visible = False
        Me.mnuEdit.Visible = False
        Me.mnuView.Visible = False
        Me.mnuSort.Visible = False
        Me.mnuTools.Visible = False
        Me.mnuExpired.Visible = True
    End Sub

    ''' <summary>
    ''' Lists every connection as "Connection &lt;n&gt;" with n starting at 0. The value shows the
    ''' server name, followed by the database in parentheses when one is set, for example "SQL01
    ''' (Sales)".
    ''' </summary>
    Private Sub DisplayAllConnects()
        Dim iConnects As Integer
        Dim iConnect As Integer
        Dim sName As String

        iConnects = xmlServer.ConnectCount()

        ClearGridTable()
        For iConnect = 0 To iConnects - 1
            ' This positions xmlConnect on connection iConnect before its fields are read.
            xmlServer.ConnectSetNode(iConnect)
            sName = xmlServer.xmlConnect.ConnectServer
            If xmlServer.xmlConnect.ConnectDB <> "" Then sName = sName & " (" & xmlServer.xmlConnect.ConnectDB & ")"
            LoadGridRow("Connection " & iConnect, sName, "", "")
        Next

        DisplayGrid("Database Connections")

    End Sub

    ''' <summary>
    ''' Lists the schedule in the order saved in the user's ScheduleSort registry value. The second
    ''' column shows the field named by that sort key. A ReportID or ReportName sort shows the
    ''' report file instead.
    ''' </summary>
    Private Sub DisplayAllReports()
        Dim iCount As Integer
        Dim sRowName As String
        Dim sScheduleSort As String
        Dim sSchedule() As String
        Dim sValue As String = ""
        sScheduleSort = StaticElletra.GetUserReg("Software\Chelsea Technologies\cViewREMOTE12\MainForm", "ScheduleSort")
        ' sSchedule must have at least ReportCount entries, because it is indexed from 0 to
        ' ReportCount - 1.
        sSchedule = xmlServer.GetSortedList(sScheduleSort)

        ClearGridTable()

        If xmlServer.ReportCount() > 0 Then
            For iCount = 0 To xmlServer.ReportCount() - 1
                ' The row reads ReportID, ReportName and the sort field from xmlServer straight
                ' after this call, so the call must leave xmlServer positioned on the listed
                ' report.
                xmlServer.GetReportID(sSchedule(iCount))
                sRowName = "[" & xmlServer.ReportID & "] " & xmlServer.ReportName
                ' sValue is declared outside the loop. An unrecognised sort key, or an unknown
                ' destination code, repeats the previous row's value, and with an empty sort key
                ' every row shows "".
                Select Case sScheduleSort
                    Case "ReportID", "ReportName"
                        sValue = xmlServer.ReportFile
                    Case "LastRun"
                        sValue = xmlServer.LastRun
                    Case "NextRun"
                        sValue = xmlServer.NextRun
                    Case "ReportFrequency"
                        sValue = xmlServer.ReportFrequency
                    Case "ReportDest"
                        ' The destination code selects both a label and the field shown: D gives
                        ' the disk location, E the email recipient, P the printer, and M a fixed
                        ' "Multirun".
                        Select Case xmlServer.ReportDest
                            Case "D" : sValue = "Disk: " & xmlServer.ReportLocation
                            Case "E" : sValue = "Email: " & xmlServer.EmailReportTo
                            Case "P" : sValue = "Printer: " & xmlServer.ReportPrinter
                            Case "M" : sValue = "Multirun"
                        End Select
                    Case "ReportGroup"
                        ' The group is shown as its full path rather than its raw ReportGroup
                        ' value.
                        sValue = xmlServer.FindGroupPath(xmlServer.ReportGroup)
                End Select
                LoadGridRow(sRowName, sValue, "", "")
            Next
        End If

        DisplayGrid("Schedule Listing - Sorted by " & sScheduleSort)
    End Sub

    ''' <summary>
    ''' Lists each trigger with its type. TriggerType is read straight after GetTrigger(i), so it
    ''' refers to trigger i.
    ''' </summary>
    Private Sub DisplayAllTriggers()
        Dim iCount As Integer
        Dim i As Integer
        Dim sTrigger As String

        'Populate system triggers
        iCount = xmlServer.TriggerCount("")

        ClearGridTable()
        For i = 0 To iCount - 1
            sTrigger = xmlServer.GetTrigger(i)
            LoadGridRow("Trigger " & i & ": " & sTrigger, xmlServer.TriggerType, "", "")
        Next

        DisplayGrid("Triggers")

    End Sub

    ''' <summary>
    ''' Builds the server status page from the version and domain settings loaded at its start.
    ''' </summary>
    Private Sub DisplayServer()
        Dim dtServer As DateTime
        xmlServer.GetVersionSettings()
        xmlServer.GetDomainSettings()

        ClearGridTable()
        LoadGridRow("Server Name", xmlServer.ServerName, "", "")
        LoadGridRow("cViewSERVER12", xmlServer.AppVersion, "", "")
        LoadGridRow("cViewREMOTE12", AppVersion, "", "")

        ' Only the first four characters of each version are compared. For example, "12.1.0"
        ' against "12.2.0" compares "12.1" with "12.2" and adds the mismatch row. Both version
        ' strings must be at least four characters long.
        If xmlServer.AppVersion.Substring(0, 4) <> AppVersion.Substring(0, 4) Then
            LoadGridRow("Warning", "Version Mismatch", "", "")
        End If

        LoadGridRow("Windows Version", System.Environment.OSVersion.Version.ToString(), "", "")
        LoadGridRow("Data Folder", xmlServer.xmlDir, "", "")
        LoadGridRow("Unprocessed cViewREMOTE requests", xmlServer.ServerMsgCount().ToString, "", "")

        dtServer = xmlServer.SystemStart
        ' A start time before the year 2000, such as the default DateTime in year 1, is shown as
        ' not active.
        If dtServer.Year < 2000 Then
            LoadGridRow("Server Started", "Not currently active", "", "")
        Else
            LoadGridRow("Server Started", StaticElletra.DateTimeFormat(dtServer), "", "")
        End If
        dtServer = xmlServer.SystemStop
        ' The stop time is listed only when its year is after 2000.
        If dtServer.Year > 2000 Then LoadGridRow("Server Stopped", StaticElletra.DateTimeFormat(dtServer), "", "")

        LoadGridRow("Number of items in schedule", xmlServer.ReportCount().ToString, "", "")
        LoadGridRow("Number of active items", xmlServer.ReportCountActive().ToString, "", "")
        LoadGridRow("Number of email domains", xmlServer.CountEmailDomains().ToString, "", "")
        LoadGridRow("Statistics set to ", xmlServer.StatRefreshFrequency, "", "")
        ' The statistics rows are skipped entirely when the refresh frequency is "Never". The same
        ' rule applies to the backup rows below.
        If xmlServer.StatRefreshFrequency <> "Never" Then
            If xmlServer.StatRefreshDate <> "" Then LoadGridRow("Statistics Reset on ", xmlServer.StatRefreshDate, "", "")
            LoadGridRow("Number of schedule items processed ", xmlServer.StatReportCount.ToString, "", "")
            LoadGridRow("Average Processing Time ", StaticElletra.DisplayTimeInterval(xmlServer.StatProcessAverage()), "", "")
            LoadGridRow("Reset planned for ", StaticElletra.DateTimeFormat(xmlServer.StatRefreshNext), "", "")
        End If
        LoadGridRow("Schedule Backup set to ", xmlServer.BackupFrequency, "", "")
        If xmlServer.BackupFrequency <> "Never" Then
            If xmlServer.BackupPrevious <> "" Then LoadGridRow("Previous Backup performed on ", xmlServer.BackupPrevious, "", "")
            If xmlServer.BackupPreviousFile <> "" Then LoadGridRow("Schedule saved to file ", xmlServer.BackupPreviousFile, "", "")
            LoadGridRow("Next Backup planned for ", StaticElletra.DateTimeFormat(xmlServer.BackupDate), "", "")
        End If

        DisplayGrid(xmlServer.ServerName)

    End Sub

    ''' <summary>
    ''' Creates new license and reseller objects on each call and stores them in the form's fields.
    ''' A license file is read from the server's data folder and a reseller file from AppDir.
    ''' </summary>
    Private Sub DisplayServerLicense()
        xmlServer.GetVersionSettings()

        ClearGridTable()
        LoadGridRow("Server Name", xmlServer.ServerName, "", "")
        LoadGridRow("cViewSERVER", xmlServer.AppVersion, "", "")
        LoadGridRow("Server Folder", xmlServer.xmlDir, "", "")

        If xmlServer.xmlDir <> "" Then
            xServerLicense = New cViewCLASS.clsLicense
            xServerLicense.LoadFile(xmlServer.xmlDir & "\license.xml", "LicenseDoc")
            xmlReseller = New cViewCLASS.clsReseller
            xmlReseller.LoadFile(AppDir & "\Reseller.xml", "ResellerDoc")
            Dim sStatus As String
            ' The status decides which extra rows follow. A "Valid" license dated before 1 January
            ' 2006 also gets a maintenance warning row.
            sStatus = xServerLicense.GetStatus("cViewSERVER12", "S1")

            LoadGridRow("License File(s)", xServerLicense.LicenseFileList, "", "")
            LoadGridRow("License Type", sStatus, "", "")
            Select Case sStatus
                Case "Valid"
                    LoadGridRow("License Name", xServerLicense.DisplayName, "", "")
                    LoadGridRow("License Date", StaticElletra.DateFormat(xServerLicense.LicenseDate), "", "")
                    If xServerLicense.LicenseDate < DateSerial(2006, 1, 1) Then
                        LoadGridRow("WARNING", "You require a current maintenance license to use this version of cViewSERVER12", "", "Text")
                    End If
                Case "Expired"
                    LoadGridRow("License Name", "Expired", "", "")
                Case "Invalid"
                    LoadGridRow("License Name", "Invalid", "", "")
                Case "Trial", "Temporary"
                    LoadGridRow("Expiry Date", StaticElletra.DateFormat(xServerLicense.ExpiredDate), "", "")
            End Select
        End If
        ' These rows are outside the xmlDir check, so with an empty xmlDir they use whatever
        ' xmlReseller an earlier call created.
        LoadGridRow("ResellerName", xmlReseller.ResellerName, "CV\ResellerName", "")
        LoadGridRow("ResellerSite", xmlReseller.ResellerSite, "CV\ResellerSite", "")
        xmlServer.GetUserCount()
        LoadGridRow("Remote Licenses Available", xmlServer.RemoteUserAvailable.ToString, "", "")
        LoadGridRow("Remote Licenses Used", xmlServer.RemoteUserUsed.ToString, "", "")

        DisplayGrid("cViewSERVER12 License")

    End Sub

    ''' <summary>
    ''' Uses the xRemoteLicense already loaded by the form rather than reloading it, and checks it
    ''' against the "S1;R1" codes.
    ''' </summary>
    Private Sub DisplayRemoteLicense()
        xmlServer.GetVersionSettings()

        ClearGridTable()
        LoadGridRow("Remote Workstation", xmlServer.RemotePC, "", "")
        LoadGridRow("cViewREMOTE", AppVersion, "", "")
        LoadGridRow("Local Folder", DataDir, "", "")
        Dim sStatus As String = xRemoteLicense.GetStatus("cViewSERVER12", "S1;R1")

        LoadGridRow("License File(s)", xRemoteLicense.LicenseFileList, "", "")
        LoadGridRow("License Type", sStatus, "", "")
        ' Any status other than Trial or Temporary, including Expired and Invalid, shows the
        ' license name and date.
        If sStatus = "Trial" Or sStatus = "Temporary" Then
            LoadGridRow("Expiry Date", StaticElletra.DateFormat(xRemoteLicense.ExpiredDate), "", "")
        Else
            LoadGridRow("License Name", xRemoteLicense.DisplayName, "", "")
            LoadGridRow("License Date", StaticElletra.DateFormat(xRemoteLicense.LicenseDate), "", "")
            If xRemoteLicense.LicenseDate < DateSerial(2006, 1, 1) Then
                LoadGridRow("WARNING", "You require a current maintenance license to use this version of cViewSERVER12", "", "Text")
            End If
        End If

        DisplayGrid("cViewREMOTE License")

    End Sub

    ''' <summary>
    ''' The next backup date is shown only when a frequency is set. Previous and manual backup rows
    ''' appear only once such a backup has been recorded.
    ''' </summary>
    Private Sub DisplayBackup()
        xmlServer.GetVersionSettings()

        ClearGridTable()

        LoadGridRow("Backup Frequency", xmlServer.BackupFrequency, "CV\BackupFrequency", "List:Never,Daily,Weekly,Monthly")
        If xmlServer.BackupFrequency <> "Never" Then
            LoadGridRow("Next Backup Date", StaticElletra.DateTimeFormat(xmlServer.BackupDate), "CV\BackupDate", "DateTime")
        End If

        If xmlServer.BackupPrevious <> "" Then
            LoadGridRow("Previous Backup", xmlServer.BackupPrevious, "", "")
            LoadGridRow("to file", xmlServer.BackupPreviousFile, "", "")
        End If

        LoadGridRow("Remove Entrys after (Days)", xmlServer.BackupPurge.ToString, "CV\BackupPurge", "List:30,60,90")

        If xmlServer.BackupLastPurge <> "" Then
            LoadGridRow("Previous Purge Date", xmlServer.BackupLastPurge, "", "")
        End If

        If xmlServer.BackupManualDate <> "" Then
            LoadGridRow("Previous Manual Backup", xmlServer.BackupManualDate, "", "")
            LoadGridRow("to file", xmlServer.BackupManualFile, "", "")
        End If

        DisplayGrid("Schedule Backup")

    End Sub

    Private Sub DisplayBusinessCal()
        Dim sError As String = ""
        Dim dEnd As DateTime, dStart As DateTime

        xmlServer.GetVersionSettings()

        ClearGridTable()

        ' CDate throws if either stored hour cannot be parsed as a time.
        dStart = CDate(xmlServer.BusinessHourStart)
        dEnd = CDate(xmlServer.BusinessHourEnd)
        ' An end earlier than the start is replaced with "23:59" and saved at once. For example,
        ' start 17:00 with end 08:00 becomes 17:00 to 23:59, and an error row appears below the
        ' two times.
        If dEnd < dStart Then
            xmlServer.BusinessHourEnd = "23:59"
            xmlServer.SaveVersionSettings(False)
            sError = "End of the business day cannot be before the start"
        End If
        LoadGridRow("Business Week", xmlServer.BusinessWeek, "CV\Business-Week", "List:Monday-Friday,Monday-Saturday")
        LoadGridRow("Business Month", xmlServer.BusinessMonth, "CV\Business-Month", "List:First Day,Last Day")
        LoadGridRow("Business Day Start", xmlServer.BusinessHourStart, "CV\BusinessHour-Start", "Time")
        LoadGridRow("Business Day End", xmlServer.BusinessHourEnd, "CV\BusinessHour-End", "Time")
        If sError <> "" Then
            LoadGridRow("ERROR (Value Above Reset)", sError, "", "Text")
        End If
        LoadGridRow("Holidays", xmlServer.HolidayList, "Holiday-List", "")

        DisplayGrid("Business Calendar")

    End Sub

End Class
