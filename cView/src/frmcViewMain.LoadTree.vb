' Builds and restores the main window of the remote console, which works on one schedule server.
' On load, the form reads its saved layout from the user registry. If no server file is available,
' it shows a single "(Closed)" placeholder node. Otherwise it loads the server and checks the
' server's license. LoadTree rebuilds the whole tree view from the shared xmlServer object in a
' fixed order: the static nodes, then reports, then database connections, and last the saved
' selection. Each node's Tag string records what the node stands for. LoadRptTree and
' LoadConnectTree find their parent nodes by text, so those nodes must be added before these
' methods are called.
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports System.IO
Imports System.ServiceProcess
Imports Elletra.clsDynaPDF
Imports Elletra.StaticElletra

Partial Public Class frmcViewMain

    Private Sub frmcViewMain_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Exiting the application, rather than only closing this form, ends the message loop and
        ' takes any other open windows with it.
        Application.Exit()
    End Sub

    Private Sub frmcViewMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Dim sFile As String

        ' The saved server path is read on every activation, so the startup dialog reappears
        ' whenever the setting is still blank.
        sFile = GetUserReg("Software\Elletra Technologies\cViewREMOTE12\System", "Server")

        'Startup form when sFile blank, will load from reg
        If sFile = "" Then
            ShowStartup("")
        End If

        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Maximized
            ' Restoring from minimized goes straight to maximized and saves the geometry at once,
            ' so the next start does not reload a minimized size.
            SaveFormSettings()
        End If

    End Sub

    Private Sub frmcViewMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim nRemote As TreeNode
        Dim sServerFile As String
        Dim sTestMenu As String


        SaveAppKey("cViewREMOTE12", Application.ExecutablePath)
        DataDir = GetConfigFile(RMain.AppDir & "\cViewSERVER12.cfg", "DataFolder")
        ' When the config file gives no data folder, data is kept beside the executable.
        If DataDir = "" Then DataDir = RMain.AppDir
        LoadFormSettings()

        dtRemote.Visible = False
        txtRemote.Visible = False
        cmbRemote.Visible = False
        udRemote.Visible = False
        ' The in-cell editors start hidden and are parented to the grid so they can later be
        ' positioned over a cell being edited.
        dgSchedule.Controls.Add(cmbRemote)
        dgSchedule.Controls.Add(dtRemote)
        dgSchedule.Controls.Add(txtRemote)
        dgSchedule.Controls.Add(udRemote)

        ' Rows are made as tall as the combo box so the combo fits inside a row when it overlays a
        ' cell.
        dgSchedule.PreferredRowHeight = cmbRemote.Height

        ClearGridTable()

        sTestMenu = GetUserReg("Software\Elletra Technologies\cViewREMOTE12\System", "Test Menu")
        If sTestMenu = "Yes" Then mnuTest.Visible = True

        sServerFile = GetUserReg("Software\Elletra Technologies\cViewREMOTE12\System", "Server")
        ' A saved path whose file no longer exists is treated the same as no saved server.
        If Not File.Exists(sServerFile) Then sServerFile = ""
        If sServerFile = "" Then
            GC.WaitForPendingFinalizers()
            tvSchedule.Nodes.Clear()
            nRemote = New TreeNode("(Closed)")
            ' The "NoServer" tag is how the rest of the form recognises the placeholder root.
            nRemote.Tag = "NoServer"
            tvSchedule.Nodes.Add(nRemote)
            HideMenus(False)
        Else
            HideMenus(True)
            LoadServer(sServerFile)
            ' If LoadServer leaves xmlServer unset, the menus stay in the state set just above and
            ' no tree is built.
            If xmlServer Is Nothing Then Exit Sub
            xServerLicense = New cViewCLASS.clsLicense
            Try
                xServerLicense.LoadFile(xmlServer.ServerDir & "\License.xml", "LicenseDoc")
                xServerLicense.GetStatus("cViewSERVER12", "S1")
                ' Licenses dated before a fixed cutoff only produce a warning; loading still
                ' continues.
                If xServerLicense.LicenseDate < DateSerial(2009, 10, 1) Then
                    MsgBox("Warning: Your license file is out of date.  You need to purchase a maintenance license to use this version", MsgBoxStyle.OkOnly, "New Release")
                End If
            Catch ex As Exception
                ' Any failure while reading or checking the license drops the form back to the
                ' same closed placeholder used when there is no server.
                xmlServer.SaveWebTrace(ex.Message & "<br>" & ex.StackTrace)
                tvSchedule.Nodes.Clear()
                nRemote = New TreeNode("(Closed)")
                nRemote.Tag = "NoServer"
                tvSchedule.Nodes.Add(nRemote)
                HideMenus(False)
            End Try
        End If

    End Sub

#Region " Utility Functions "

    Private Sub WriteInstallFiles()
        ' "cd /d" switches drive and folder together, so the relative name of the service
        ' executable resolves in the application folder. The sc command then sets the description
        ' of the installed service.
        PutFileString(RMain.AppDir & "\InstallService.bat", "cd /d """ & RMain.AppDir & """" & vbCrLf & "InstallUtil.exe cViewSERVER12.exe" & vbCrLf & "sc description cViewSERVER12 " & ControlChars.Quote & "Schedule Crystal Reports and Database Utilities" & ControlChars.Quote)
        PutFileString(RMain.AppDir & "\RemoveService.bat", "cd /d """ & RMain.AppDir & """" & vbCrLf & "InstallUtil.exe cViewSERVER12.exe /u" & vbCrLf)
    End Sub

    Private Sub LoadFormSettings()

        Dim nTop As Integer
        Dim nLeft As Integer
        Dim nHeight As Integer
        Dim nWidth As Integer
        Dim nCol0 As Integer
        Dim nCol1 As Integer
        Dim nCol2 As Integer
        Dim sHide As String = "False"
        Dim nTreeWidth As Integer

        'load all the settings
        Try
            nTop = CInt(GetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Top"))
            nLeft = CInt(GetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Left"))
            nHeight = CInt(GetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Height"))
            nWidth = CInt(GetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Width"))

            nCol0 = CInt(GetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Col0"))
            nCol1 = CInt(GetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Col1"))

            nTreeWidth = CInt(GetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "TreeWidth"))

            sCurrentNode = GetUserReg("Software\Elletra Technologies\cViewREMOTE12\System", "CurrentNode")

            sHide = GetUserReg("Software\Chelsea Technologies\cViewREMOTE12\MainForm", "HideMembers")

        Catch ex As Exception

        End Try

        ' A zero is treated as "not saved". For example, if every read fails, the form opens at
        ' 150,150 with a size of 750 by 450 and a tree width of 184.
        If nTop = 0 Then nTop = 150
        If nLeft = 0 Then nLeft = 150
        If nHeight = 0 Then nHeight = 450
        If nWidth = 0 Then nWidth = 750

        If nCol0 = 0 Then nCol0 = 200
        If nCol1 = 0 Then nCol1 = 200
        If nCol2 = 0 Then nCol2 = 40

        If nTreeWidth = 0 Then nTreeWidth = 184

        Me.Left = nLeft
        Me.Top = nTop
        Me.Height = nHeight
        Me.Width = nWidth

        tvSchedule.Width = nTreeWidth

        Me.dgSchedule.TableStyles(0).GridColumnStyles(0).Width = nCol0
        Me.dgSchedule.TableStyles(0).GridColumnStyles(1).Width = nCol1

        If sHide = "True" Then mnuHideMembers.Checked = True

    End Sub

    ''' <summary>
    ''' Writes the same keys LoadFormSettings reads back, plus the path of the selected node so
    ''' RefreshCurrentNode can restore it on the next tree build.
    ''' </summary>
    Private Sub SaveFormSettings()

        SetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Top", Me.Top.ToString)
        SetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Left", Me.Left.ToString)
        SetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Height", Me.Height.ToString)
        SetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Width", Me.Width.ToString)

        SetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Col0", dgSchedule.TableStyles(0).GridColumnStyles(0).Width.ToString)
        SetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Col1", dgSchedule.TableStyles(0).GridColumnStyles(1).Width.ToString)

        SetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "TreeWidth", tvSchedule.Width.ToString)

        SetUserReg("Software\Elletra Technologies\cViewREMOTE12\System", "CurrentNode", sCurrentNode)

    End Sub

    Private Sub LoadTree()

        xmlServer.GetVersionSettings()
        xmlServer.GetDomainSettings()
        Me.Text = "cViewREMOTE12: " & xmlServer.xmlFile
        GC.WaitForPendingFinalizers()
        Try
            tvSchedule.Nodes.Clear()
        Catch ex As Exception
            xmlServer.SaveWebTrace(ex.Message & "<br>" & ex.StackTrace)
            xmlServer.AddLog("SERVER", Now(), Now(), "Error loading full tree: " & ex.Message, 0)
            Exit Sub
        End Try

        ' Clears any multirun or report selection, because the nodes that held it are being
        ' rebuilt.
        sCurrentMultiRunFile = ""
        CurrentReportID = ""
        iCurrentMultiLine = -1

        Dim nLoad As TreeNode
        Dim nLicense As TreeNode
        HideMenus(True)

        GC.WaitForPendingFinalizers()

        If xmlServer.ServerName = "" Then xmlServer.ServerName = "cViewSERVER12"

        ' The root node is kept in the nServer field; RefreshCurrentNode compares saved paths
        ' against its FullPath.
        nServer = New TreeNode(xmlServer.ServerName)
        tvSchedule.Nodes.Add(nServer)
        nServer.SelectedImageIndex = 0
        nServer.ImageIndex = 0
        nServer.Tag = "Server"
        nSchedule = AddNodeToTree(nServer, "Schedule", "Schedule", 6, 6)

        nData = AddNodeToTree(nServer, "Database", "Database", 1, 1)
        nLoad = AddNodeToTree(nServer, "List Management", "ListFiles", 11, 11)

        ' The mapping node exists only when the server has map entries. LoadTableMap adds under
        ' the nMap field, so it must run after nMap is set here.
        If xmlServer.xmlMap.Count > 0 Then
            nMap = AddNodeToTree(nServer, "Table Mapping", "Table Mapping", 15, 15)
            LoadTableMap()
        End If
        nTrigger = AddNodeToTree(nServer, "Triggers", "Triggers", 5, 5)
        LoadTriggerTree()

        nSystem = AddNodeToTree(nServer, "System", "System", 7, 7)

        nLoad = AddNodeToTree(nSystem, "Backup", "Backup", 1, 1)

        nLoad = AddNodeToTree(nSystem, "Business Calendar", "BusCal", 2, 2)

        Dim nDates As TreeNode
        Dim nDate As TreeNode

        nDates = AddNodeToTree(nSystem, "Dynamic Dates", "DynDates", 3, 3)
        nLoad = AddNodeToTree(nDates, "Settings", "DateAdj", 4, 4)

        nDate = AddNodeToTree(nDates, "Values", "DateVal", 8, 8)
        nLoad = AddNodeToTree(nDate, "This Year", "DateValTY", 8, 8)
        nLoad = AddNodeToTree(nDate, "Last Year", "DateValLY", 8, 8)

        ' String-valued dynamic dates appear only when the server defines a dynamic date string.
        If xmlServer.DynamicDateString <> "" Then

            nDate = AddNodeToTree(nDates, "String Values", "DateString", 8, 8)
            nLoad = AddNodeToTree(nDate, "This Year", "DateStringTY", 8, 8)
            nLoad = AddNodeToTree(nDate, "Last Year", "DateStringLY", 8, 8)

        End If

        nLoad = AddNodeToTree(nDates, "TimeZones", "TimeZones", 8, 8)
        nLoad = AddNodeToTree(nSystem, "Applications", "ServerApp", 24, 24)
        nLoad = AddNodeToTree(nLoad, "Special Formats", "AppFormats", 26, 26)
        LoadProcessTree(nSystem)
        nLoad = AddNodeToTree(nSystem, "Log Settings", "LogSettings", 5, 5)
        nLoad = AddNodeToTree(nSystem, "Printers", "Printers", 23, 23)
        nLoad = AddNodeToTree(nSystem, "SMTP Settings", "SMTP", 9, 9)
        nLoad = AddNodeToTree(nSystem, "Domain Shortcuts", "Domain", 21, 21)
        nLicense = AddNodeToTree(nSystem, "Licensing", "License", 10, 10)
        nLoad = AddNodeToTree(nLicense, "Encryption", "Encryption", 34, 34)
        nLoad = AddNodeToTree(nLicense, "cViewSERVER12 License", "ServerLicense", 35, 35)
        nLoad = AddNodeToTree(nLicense, "cViewREMOTE12 License", "RemoteLicense", 35, 35)

        ' These two calls locate "Schedule" and "Database" by node text, so they must come after
        ' those nodes exist. RefreshCurrentNode runs last so the saved path can reach report and
        ' connection nodes too.
        LoadRptTree()
        LoadConnectTree()
        RefreshCurrentNode()

    End Sub

    Private Sub RefreshCurrentNode()

        ' The saved path is matched only inside the server root. A path that starts some other way
        ' leaves the server node selected.
        If sCurrentNode = "" Then Exit Sub

        'look for current node
        If sCurrentNode.StartsWith(nServer.FullPath) Then
            nServer.Expand()
            If nServer.GetNodeCount(False) > 0 Then
                ExpandLoop(nServer, sCurrentNode)
            End If
        End If
        ' ExpandLoop selects nothing for the server node itself or a path outside it.
        If tvSchedule.SelectedNode Is Nothing Then tvSchedule.SelectedNode = nServer

    End Sub

    ''' <summary>
    ''' Lists running processes whose names begin with "cView" under a Processes node. Each instance
    ''' gets its own node, so two copies of one program give two nodes with the same tag.
    ''' </summary>
    Private Sub LoadProcessTree(ByVal tvSystem As TreeNode)

        Dim MyProcess As New Process
        Dim AllProcesses As Process()
        Dim PName As String
        Dim nProcesses As TreeNode
        Dim nProcess As TreeNode

        ' Any error during enumeration is swallowed so the rest of the tree still builds. The
        ' Processes node may then be present but empty.
        Try

            'Add processes
            nProcesses = AddNodeToTree(tvSystem, "Processes", "ProcessNode", 29, 29)
            AllProcesses = Process.GetProcesses()

            For Each MyProcess In AllProcesses
                PName = MyProcess.ProcessName
                If PName.StartsWith("cView") Then
                    nProcess = AddNodeToTree(nProcesses, PName, "Process:" & MyProcess.ProcessName, 31, 31)
                End If
            Next

        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Adds a root "Icons" node with one child per image-list index, each using that index as its
    ''' image. With 36 images, for example, the children run from "Icon: 0" to "Icon: 35".
    ''' </summary>
    Private Sub LoadIconTree()

        'use for testing w new icon
        Dim i As Integer
        Dim nNode As TreeNode
        Dim nIcons As TreeNode

        nIcons = tvSchedule.Nodes.Add("Icons")

        For i = 0 To tvSchedule.ImageList.Images.Count - 1
            nNode = AddNodeToTree(nIcons, "Icon: " & i.ToString, "IconList" & i.ToString, i, i)
        Next

    End Sub

    ''' <summary>
    ''' Walks down the tree along a saved FullPath. Each child whose path is a prefix of sPath is
    ''' expanded and selected. The walk goes into the first such child that has children and then
    ''' stops. For "cViewSERVER12\System\Backup", it selects System, recurses, and then selects
    ''' Backup. A matching leaf is selected, but the loop keeps going, so a later matching sibling
    ''' would take the selection.
    ''' </summary>
    Private Sub ExpandLoop(ByVal myNode As TreeNode, ByVal sPath As String)

        Dim nChild As TreeNode
        Dim sChild As String

        If myNode.Nodes.Count = 0 Then Exit Sub

        For Each nChild In myNode.Nodes
            Try
                sChild = nChild.FullPath
            Catch
                'happens when trying to exit
                Exit Sub
            End Try
            If sPath.StartsWith(sChild) Then
                nChild.Expand()
                tvSchedule.SelectedNode = nChild
                If nChild.GetNodeCount(False) > 0 Then
                    ExpandLoop(nChild, sPath)
                    Exit Sub
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Depth-first search that returns the first node whose text matches. Top-level nodes
    ''' themselves are never compared; only their descendants are.
    ''' </summary>
    Private Function SearchTree(ByRef MyTree As TreeView, ByVal NodeText As String) As TreeNode

        Dim MyNode As TreeNode
        Dim CatchNode As TreeNode

        For Each MyNode In MyTree.Nodes
            CatchNode = SearchNodes(MyNode, NodeText)
            If Not CatchNode Is Nothing Then
                Return CatchNode
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Pre-order recursion: a node is tested before its children, and earlier siblings' subtrees
    ''' are searched before later siblings.
    ''' </summary>
    Private Function SearchNodes(ByRef MyNode As TreeNode, ByVal NodeText As String) As TreeNode

        Dim SubNode As TreeNode
        Dim CatchNode As TreeNode

        For Each SubNode In MyNode.Nodes
            If SubNode.Text = NodeText Then
                Return SubNode
            Else
                CatchNode = SearchNodes(SubNode, NodeText)
                If Not CatchNode Is Nothing Then
                    Return CatchNode
                End If
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Same walk as SearchTree, comparing each node's Tag as text instead of its label. Top-level
    ''' nodes again are not tested.
    ''' </summary>
    Private Function SearchTreeByTag(ByRef MyTree As TreeView, ByVal NodeTag As String) As TreeNode

        Dim MyNode As TreeNode
        Dim CatchNode As TreeNode

        For Each MyNode In MyTree.Nodes
            CatchNode = SearchNodesByTag(MyNode, NodeTag)
            If Not CatchNode Is Nothing Then
                Return CatchNode
            End If
        Next
        Return Nothing

    End Function

    Private Function SearchNodesByTag(ByRef MyNode As TreeNode, ByVal NodeTag As String) As TreeNode

        Dim SubNode As TreeNode
        Dim CatchNode As TreeNode

        For Each SubNode In MyNode.Nodes
            If SubNode.Tag.ToString = NodeTag Then
                Return SubNode
            Else
                CatchNode = SearchNodesByTag(SubNode, NodeTag)
                If Not CatchNode Is Nothing Then
                    Return CatchNode
                End If
            End If
        Next
        Return Nothing

    End Function

#End Region

#Region " Load Tree "

    Private Sub LoadRptTree()

        Dim sSort As String
        Dim sGroupIDs() As String
        Dim nGroup As TreeNode
        Dim sList() As String
        Dim iTreePos As Integer
        Dim rTreePos As Integer
        Dim nReport As TreeNode
        Dim nDetail As TreeNode
        Dim sText As String
        Dim sLink As String
        Dim iImage As Integer
        Dim sParentGroupID As String
        Dim sGroupName As String
        Dim sGroupID As String
        Dim nSchedule As TreeNode

        ' The sort key chosen here decides both the report order and whether group nodes are built
        ' at all.
        sSort = GetUserReg("Software\Chelsea Technologies\cViewREMOTE12\MainForm", "ScheduleSort")
        TickSortKey(sSort)

        'moves collections to top
        sList = xmlServer.GetSortedList(sSort)

        ' A local variable shadows the nSchedule field; the Schedule node is found again by its
        ' text.
        nSchedule = SearchTree(tvSchedule, "Schedule")
        If nSchedule Is Nothing Then
            Exit Sub
        End If
        GC.WaitForPendingFinalizers()
        Try
            nSchedule.Nodes.Clear()
        Catch ex As Exception
            xmlServer.SaveWebTrace(ex.Message & "<br>" & ex.StackTrace)
            xmlServer.AddLog("SERVER", Now(), Now(), "Error loading report tree", 0)
            Exit Sub
        End Try

        ' Groups are added in GroupList order and a child looks up its parent by tag. A parent
        ' therefore needs to appear earlier in the list so its node already exists. Empty entries
        ' in the array are skipped.
        If sSort = "ReportGroup" Then
            'add groups
            sGroupIDs = xmlServer.GroupList
            For iTreePos = 0 To UBound(sGroupIDs)
                sGroupID = sGroupIDs(iTreePos)
                If Not sGroupID Is Nothing Then
                    sParentGroupID = xmlServer.FindGroupParent(sGroupID)
                    sGroupName = xmlServer.FindGroupName(sGroupID)
                    If sParentGroupID <> "" Then
                        nGroup = SearchTreeByTag(tvSchedule, "Group:" & sParentGroupID)
                    Else
                        nGroup = nSchedule
                    End If
                    nReport = AddNodeToTree(nGroup, sGroupName, "Group:" & sGroupID, 6, 6)
                End If
            Next
        End If

        If xmlServer.ReportCount > 0 Then

            'loop report tree
            For iTreePos = 0 To xmlServer.ReportCount - 1

                ' GetReportID makes this report the current record. All the xmlServer report
                ' properties read below refer to it.
                xmlServer.GetReportID(sList(iTreePos))

                ' With Hide Members checked, reports that belong to a collection are left out
                ' here. They still appear under their collection's Members node.
                If mnuHideMembers.Checked = True And xmlServer.BelongsToCollection(xmlServer.ReportID) Then
                    ' don't show collection members in the tree
                Else
                    sText = "[" & xmlServer.ReportID & "] " & xmlServer.ReportName
                    sLink = "Report:" & xmlServer.ReportID

                    'get type of report icon
                    If xmlServer.ReportFile = "COLLECTION" Then
                        iImage = 11
                    ElseIf xmlServer.ItemApplication = "MailMessage" Then
                        iImage = 9
                    ElseIf xmlServer.ItemApplication = "FileCommand" Then
                        iImage = 22
                    Else
                        Dim sType As String
                        sType = System.IO.Path.GetExtension(xmlServer.ReportFile).ToLower
                        If sType = ".rpt" Then
                            iImage = 12
                        ElseIf sType = ".exe" OrElse sType = ".bat" Then
                            iImage = 20
                        ElseIf sType = ".xml" Then
                            iImage = 21
                        Else
                            iImage = 12
                        End If
                    End If

                    'add report
                    sGroupID = xmlServer.ReportGroup
                    sGroupName = xmlServer.FindGroupName(sGroupID)
                    ' In group mode, a report is placed under the node whose text equals its
                    ' group's name. Reports with no group name go directly under Schedule.
                    If sSort = "ReportGroup" And sGroupName <> "" Then
                        nGroup = SearchTree(tvSchedule, sGroupName)
                        nReport = AddNodeToTree(nGroup, sText, sLink, iImage, iImage)
                    Else
                        nReport = AddNodeToTree(nSchedule, sText, sLink, iImage, iImage)
                    End If

                    ' Every report gets When and Notify nodes. Where, Parameters and Multirun
                    ' nodes are added only when the report qualifies for them.
                    If xmlServer.IsCrystal Then nDetail = AddNodeToTree(nReport, "Where", "Where:" & xmlServer.ReportID, 1, 1)

                    nDetail = AddNodeToTree(nReport, "When", "When:" & xmlServer.ReportID, 4, 4)

                    If xmlServer.ParamCount(xmlServer.ReportID) > 0 Then
                        nDetail = AddNodeToTree(nReport, "Parameters", "Parm:" & xmlServer.ReportID, 16, 16)
                    End If

                    If xmlServer.ReportDestName = "Multirun" Then
                        nDetail = AddNodeToTree(nReport, "Multirun", "Multirun:" & xmlServer.ReportID, 17, 17)
                    End If

                    nDetail = AddNodeToTree(nReport, "Notify", "Notify:" & xmlServer.ReportID, 9, 9)
                    If xmlServer.ReportFile = "COLLECTION" Then
                        'add node for fields
                        nGroup = AddNodeToTree(nReport, "Collection Fields", "CollectionFields:" & xmlServer.ReportID, 27, 27)
                        'add subnode to hold collection members
                        nGroup = AddNodeToTree(nReport, "Members", "Members:" & xmlServer.ReportID, 13, 13)
                        ' This is the last step of the iteration because LoadMemberTree calls
                        ' GetReportID for each member, which replaces the current record.
                        LoadMemberTree(nGroup, xmlServer.ReportID)
                    End If
                End If

            Next

        End If

        ' If the Schedule node is already selected, its report list is redrawn to match the
        ' rebuilt tree.
        If Not tvSchedule.SelectedNode Is Nothing Then
            If tvSchedule.SelectedNode.Text = "Schedule" Then DisplayAllReports()
        End If

    End Sub

    Private Sub LoadMemberTree(ByVal tNode As TreeNode, ByVal sRpt As String)

        Dim i As Integer
        Dim nMember As TreeNode
        Dim nDetail As TreeNode
        Dim sText As String
        Dim sLink As String
        Dim iImage As Integer

        Dim nMembers As TreeNode

        ' The Members node is found by its "Members:" tag, and its old children are cleared before
        ' it is refilled.
        nMembers = SearchTreeByTag(tvSchedule, "Members:" & sRpt)
        If nMembers Is Nothing Then
            Exit Sub
        End If
        nMembers.Nodes.Clear()

        ' Members are labelled by name only, without the bracketed ID. They get no When or Notify
        ' nodes, and the icon rules match the main list except that there are no mail or
        ' file-command icons.
        For i = 0 To xmlServer.CollectionCount(sRpt) - 1
            xmlServer.GetReportID(xmlServer.CollectionMember(sRpt, i))
            sText = xmlServer.ReportName
            sLink = "Report:" & xmlServer.ReportID
            If xmlServer.ReportFile = "COLLECTION" Then
                iImage = 11
            Else
                Dim sType As String
                sType = System.IO.Path.GetExtension(xmlServer.ReportFile).ToLower
                If sType = ".rpt" Then
                    iImage = 12
                ElseIf sType = ".exe" OrElse sType = ".bat" Then
                    iImage = 20
                ElseIf sType = ".xml" Then
                    iImage = 21
                Else
                    iImage = 12
                End If
            End If
            nMember = AddNodeToTree(nMembers, sText, sLink, iImage, iImage)

            If xmlServer.IsCrystal Then nDetail = AddNodeToTree(nMember, "Where", "Where:" & xmlServer.ReportID, 1, 1)

            If xmlServer.ParamCount(xmlServer.ReportID) > 0 Then
                nDetail = AddNodeToTree(nMember, "Parameters", "Parm:" & xmlServer.ReportID, 16, 16)
            End If

            If xmlServer.ReportDestName = "Multirun" Then
                nDetail = AddNodeToTree(nMember, "Multirun", "Multirun:" & xmlServer.ReportID, 17, 17)
            End If

        Next

    End Sub

    Private Sub LoadConnectTree()

        Dim i As Integer
        Dim nConnect As TreeNode
        Dim nDatabase As TreeNode
        Dim iCount As Integer
        Dim sText As String


        ' A load failure is logged and then ignored; the tree is built from whatever ConnectCount
        ' reports afterwards.
        Try
            xmlServer.LoadConnect()
        Catch ex As Exception
            xmlServer.SaveWebTrace("Invalid format format for connect.xml<br>" & ex.Message & "<br>" & ex.StackTrace)
            xmlServer.AddLog("REMOTE", Now(), Now(), "Invalid format for Connect.xml- file will be rebuilt", 0)
        End Try

        iCount = xmlServer.ConnectCount
        nDatabase = SearchTree(tvSchedule, "Database")
        nDatabase.Nodes.Clear()
        If iCount > 0 Then

            For i = 0 To iCount - 1

                ' ConnectSetNode makes entry i current for xmlConnect. The tag "DB:" plus the
                ' index ties each node back to that position, so the tags follow the connection
                ' order.
                xmlServer.ConnectSetNode(i)

                sText = xmlServer.xmlConnect.ConnectServer
                If xmlServer.xmlConnect.ConnectDB <> "" Then
                    ' A database name is appended in parentheses; for example, server SQL01 with
                    ' database Sales shows "SQL01  (Sales)".
                    sText = sText & "  (" & xmlServer.xmlConnect.ConnectDB & ")"
                End If
                nConnect = AddNodeToTree(nDatabase, sText, "DB:" & i.ToString, 1, 1)

            Next
        End If


    End Sub

    Private Sub LoadTableMap()

        Dim i As Integer
        Dim n As TreeNode
        Dim sText As String

        If xmlServer.xmlMap.Count = 0 Then Exit Sub

        For i = 0 To xmlServer.xmlMap.Count - 1

            ' ScanNode(i) loads entry i into the map's Find, Replace and ReportMapID properties.
            ' For example, "dbo.A" mapped to "dbo.B" for report R5 is shown as "R5 - dbo.A->dbo.B"
            ' with the tag "Map:" plus i.
            xmlServer.xmlMap.ScanNode(i)
            sText = xmlServer.xmlMap.Find & "->" & xmlServer.xmlMap.Replace
            If xmlServer.xmlMap.ReportMapID <> "" Then sText = xmlServer.xmlMap.ReportMapID & " - " & sText
            n = AddNodeToTree(nMap, sText, "Map:" & i.ToString, 25, 25)

        Next

    End Sub


#End Region


End Class
