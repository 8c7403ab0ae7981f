' Builds the property grid of the main form, in which each row holds a property name, its value, a
' hidden tag, an edit format and the value as first loaded. Each Display routine follows the same
' order: ClearGridTable saves the column widths and starts an empty table, LoadGridRow adds rows,
' and DisplayGrid binds the table to dgSchedule and restores the saved widths. When the current
' cell changes, EditGrid reads the row's format and places one overlay editor (combo, date picker,
' text box or spinner) over a cell in the Value column. The loaders it calls fill cmbRemote before
' the combo is shown.
Imports Elletra.StaticElletra
Imports cViewCLASS

Partial Public Class frmcViewMain

#Region " cView Explorer functions "

    
    ''' <summary>
    ''' Shows one line of the multi-run list as editable rows, keyed
    ''' "MultiRun:&lt;report&gt;.&lt;line&gt;". A line is either a comment starting with "//", or
    ''' six comma-separated fields; any other line gets a blank template built from the server's
    ''' multi-run defaults. The tree node's text and iCurrentMultiLine are updated so later edits
    ''' know which line is shown.
    ''' </summary>
    Private Sub DisplayMultiLine(ByVal LineID As Integer)
        Dim sKey As String = "MultiRun:" & RMain.xmlServer.ReportID & "." & LineID.ToString

        ClearGridTable()

        Dim sLineType As String
        ' The length must exceed 2, so a bare "//" is not treated as a comment and falls through
        ' to the field parsing below.
        If sCurrentMultiArray(LineID) Is Nothing Then
            sLineType = ""
        ElseIf sCurrentMultiArray(LineID).Length > 2 Then
            sLineType = sCurrentMultiArray(LineID).Substring(0, 2)
        Else
            sLineType = ""
        End If
        If sLineType = "//" Then
            LoadGridRow("Comment", sCurrentMultiArray(LineID).Substring(2), sKey, "")
            DisplayGrid("MultiRun (Row=" & LineID.ToString & ")")
            iCurrentMultiLine = LineID
            Exit Sub
        End If

        ' Split ignores quotes, so a value holding a comma yields more than six fields, and the
        ' line is then shown as the default template.
        Dim sVals() As String = Split(sCurrentMultiArray(LineID), ",")
        If UBound(sVals) <> 5 Then       'format: parameter,value,output,arguments,filename,email subject
            ' With "*ALL*" every parameter gets its own row, built by LoadMultiParm from the
            ' report's parameter-name string; otherwise one blank row is shown for the configured
            ' parameter.
            If RMain.xmlServer.MultiRunParameter = "*ALL*" Then
                LoadMultiParm("*ALL*", RMain.xmlServer.ParamNames(RMain.xmlServer.ReportID), sKey)
            Else
                LoadGridRow(RMain.xmlServer.MultiRunParameter, "", sKey, "")
            End If
            LoadGridRow("Output to", RMain.xmlServer.MultiRunDest, sKey, "List:EMail,Disk,Printer")
            Select Case RMain.xmlServer.MultiRunDest
                Case "Printer"
                    LoadGridRow("Printer", "", sKey, "PrinterList")
                Case "Disk"
                    LoadGridRow("Format", RMain.xmlServer.MultiRunFormat, sKey, "FormatList")
                    LoadGridRow("FileName", "", sKey, "Disk")
                Case "EMail"
                    LoadGridRow("Format", RMain.xmlServer.MultiRunFormat, sKey, "FormatList")
                    LoadGridRow("Email to", "", sKey)
                    LoadGridRow("Subject", "", sKey)
            End Select
            ' "?" in the tree marks a line that has not yet been filled in.
            tvSchedule.SelectedNode.Text = "?"
            DisplayGrid("MultiRun (Row=" & LineID.ToString & ")")
            iCurrentMultiLine = LineID
            Exit Sub
        End If

        Dim n As Integer
        ' Example: the line Region,North,D,PDF,out.pdf, has UBound 5, so it shows "Output to" =
        ' "D", "Format" = "PDF" and "FileName" = "out.pdf".
        For n = 0 To 5: sVals(n) = Elletra.StaticElletra.StripQuotes(sVals(n)): Next
        ' If the stored parameter name is not the current multi-run parameter, the name is
        ' replaced and its value is blanked, because the old value belongs to another parameter.
        If sVals(0) <> RMain.xmlServer.MultiRunParameter Then : sVals(0) = RMain.xmlServer.MultiRunParameter : sVals(1) = "" : End If
        LoadMultiParm(sVals(0), sVals(1), sKey)
        If sVals(2) = "" Then : sVals(2) = RMain.xmlServer.MultiRunDest : End If
        LoadGridRow("Output to", sVals(2), sKey, "List:EMail,Disk,Printer")
        ' Both the full names and the single letters P, D and E are accepted, but the "Output to"
        ' row keeps whichever form the line had.
        Select Case sVals(2)
            Case "Printer", "P"
                LoadGridRow("Printer", sVals(4), sKey, "PrinterList")
            Case "Disk", "D"
                LoadGridRow("Format", sVals(3), sKey, "FormatList")
                LoadGridRow("FileName", sVals(4), sKey, "Disk")
            Case "EMail", "E"
                LoadGridRow("Format", sVals(3), sKey, "FormatList")
                LoadGridRow("Email to", sVals(4), sKey)
                LoadGridRow("Subject", sVals(5), sKey)
        End Select
        tvSchedule.SelectedNode.Text = Elletra.StaticElletra.GetMultiRunName(Elletra.StaticElletra.StripQuotes(sVals(1)))    '* be careful here, may need a special build name for MultiRuns
        DisplayGrid("MultiRun (Row=" & LineID.ToString & ")")
        iCurrentMultiLine = LineID

    End Sub
    ''' <summary>
    ''' Adds one row for a single parameter, or, for "*ALL*", splits sVal into "{name}value" pairs
    ''' with one row per pair. A string with no "}" adds no rows.
    ''' </summary>
    Private Sub LoadMultiParm(ByVal sParm As String, ByVal sVal As String, ByVal sKey As String)
        Dim j As Integer

        If sParm <> "*ALL*" Then : LoadGridRow(sParm, sVal, sKey) : Exit Sub : End If

        Dim n As Integer
        Dim ss As String = sVal
        n = ss.IndexOf("}")
        While n >= 0
            ' The search for the next "{" starts at index 2, which skips the leading brace of the
            ' current pair. Trace for "{A}1{B}2": n=2, j=4, row "{A}"="1"; ss becomes "{B}2", no
            ' later "{", so the last row is "{B}"="2".
            j = ss.IndexOf("{", 2)
            If j < 0 Then
                LoadGridRow(ss.Substring(0, n + 1), ss.Substring(n + 1), sKey)
                n = -1
            Else
                LoadGridRow(ss.Substring(0, n + 1), ss.Substring(n + 1, j - n - 1), sKey)
                ss = ss.Substring(j)
                n = ss.IndexOf("}")
            End If
        End While

    End Sub

    ''' <summary>
    ''' Lists each non-empty line of a text file as a row with no property name and no format, so
    ''' EditGrid opens no editor for them. A missing file still shows an empty grid, captioned with
    ''' the path.
    ''' </summary>
    Private Sub DisplayListFile(ByVal sFile As String)
        ClearGridTable()

        If System.IO.File.Exists(sFile) = True Then
            Dim sline As String
            Dim rreader As System.IO.StreamReader
            rreader = System.IO.File.OpenText(sFile)
            Do
                sline = rreader.ReadLine
                ' ReadLine returns Nothing at end of file; the exit here stops the loop before the
                ' empty-string test is reached.
                If sline Is Nothing Then Exit Do
                If sline <> "" Then LoadGridRow("", sline)
            Loop Until sline Is Nothing
            rreader.Close()
        End If

        DisplayGrid(sFile)

    End Sub

    ''' <summary>
    ''' Lists the members of a collection report as rows without a format, then adds one "New
    ''' Member" row whose ScheduleList format makes EditGrid offer the report list.
    ''' </summary>
    Private Sub DisplayMembers(ByVal sRptID As String)
        Dim n As Integer, sID As String

        ' GetReportID is called before ReportName is read for the caption.
        RMain.xmlServer.GetReportID(sRptID)
        CurrentReportID = sRptID
        ClearGridTable()

        For n = 0 To RMain.xmlServer.CollectionCount(sRptID) - 1
            LoadGridRow("Member " & (n + 1).ToString, RMain.xmlServer.MemberName(sRptID, n))
        Next
        LoadGridRow("New Member", "", "Rpt\NewMember", "ScheduleList")

        DisplayGrid("Members of Collection: " & RMain.xmlServer.ReportName)

    End Sub

    ''' <summary>
    ''' Shows the ten collection fields %c0 to %c9, each tagged with its index. These rows have no
    ''' format, so EditGrid opens no overlay editor for them.
    ''' </summary>
    Private Sub DisplayCollectionFields(ByVal sRptID As String)
        Dim n As Integer, sID As String

        RMain.xmlServer.GetReportID(sRptID)
        CurrentReportID = sRptID
        ClearGridTable()

        For n = 0 To 9
            LoadGridRow("%c" & n.ToString, RMain.xmlServer.CollectionName(n), "Rpt\CollectionField-" & n.ToString)
        Next

        DisplayGrid("Collection Fields: " & RMain.xmlServer.ReportName)

    End Sub

    ''' <summary>
    ''' Shows an empty grid captioned with the project id.
    ''' </summary>
    Private Sub DisplayGroup(ByVal sGrpID As String)
        ClearGridTable()
        DisplayGrid("Members of Project " & sGrpID)
    End Sub

    ''' <summary>
    ''' With an empty name, shows only the count of local processes; otherwise shows five rows for
    ''' each process with that name. Any exception ends the method silently, and DisplayGrid is then
    ''' not reached for that call.
    ''' </summary>
    Private Sub DisplayProcess(ByVal sProcName As String)
        ClearGridTable()

        Try
            Dim thisProc As System.Diagnostics.Process
            If sProcName = "" Then
                Dim AllProcs() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses()
                LoadGridRow("Total Processes", AllProcs.Length.ToString)
                DisplayGrid("Local Process Information ")
            Else
                Dim AllProcs() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName(sProcName)
                For Each thisProc In AllProcs
                    LoadGridRow("Process ID", thisProc.Id.ToString)
                    LoadGridRow("Name", thisProc.ProcessName)
                    LoadGridRow("Priority", thisProc.BasePriority.ToString)
                    LoadGridRow("StartTime", FormatDateTime(thisProc.StartTime))
                    LoadGridRow("Total Processor Time", thisProc.TotalProcessorTime.ToString)
                Next thisProc
                DisplayGrid("Process Information: " & sProcName)
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' One row per server time zone, tagged with its index and given the "Time" format, so EditGrid
    ''' edits each value with an HH:mm picker. A count of zero or less gives an empty grid.
    ''' </summary>
    Private Sub DisplayTimeZones()
        Dim n As Integer, m As Integer
        m = RMain.xmlServer.TimeZoneCount
        ClearGridTable()
        If m > 0 Then
            For n = 0 To m - 1
                LoadGridRow(RMain.xmlServer.GetTimeZoneCode(n), RMain.xmlServer.GetTimeZoneValue(n), "CV\Timezone_" & n.ToString, "Time")
            Next
        End If
        DisplayGrid("Time Zones")
    End Sub

    ''' <summary>
    ''' Shows the encryption mode of each configuration file. Only the cView.xml and Connect.xml
    ''' rows carry a list format, so these are the only rows EditGrid makes selectable.
    ''' </summary>
    Private Sub DisplayEncryption()
        ' A new reseller object is created, loaded and parsed on each call, so the row always
        ' reflects the file as it is now.
        xmlReseller = New clsReseller
        xmlReseller.LoadFile(AppDir & "\Reseller.xml", "ResellerDoc")
        xmlReseller.ParseXML()

        RMain.xmlServer.GetVersionSettings()
        ClearGridTable()
        LoadGridRow("cView.xml", RMain.xmlServer.Encryption, "CV\Encryption", "List:Original,CTL-2008")
        LoadGridRow("Connect.xml", RMain.xmlServer.ConnectEncryption, "CV\ConnectEncryption", "List:Original,CTL-2008")
        LoadGridRow("License.xml (Server)", xServerLicense.Encryption)
        ' The remote license row appears only when the remote license file differs from the
        ' server's, so the same file is not listed twice.
        If xServerLicense.LicenseFile <> RMain.xRemoteLicense.LicenseFile Then LoadGridRow("License.xml (Remote)", RMain.xRemoteLicense.Encryption)
        LoadGridRow("Reseller.xml", xmlReseller.Encryption)
        DisplayGrid("Encryption")

    End Sub

    ''' <summary>
    ''' Must run before any LoadGridRow, because it replaces dtGrid. It also resets sCurrentListFile
    ''' and iCurrentMultiLine, so callers that set these must do so after calling it.
    ''' </summary>
    Private Sub ClearGridTable()
        ' The widths are saved before the table is replaced. If the grid has no table style, or
        ' fewer than two column styles, the indexing throws and the save is skipped.
        Try
            Elletra.StaticElletra.SetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Col0", dgSchedule.TableStyles(0).GridColumnStyles(0).Width.ToString)
            Elletra.StaticElletra.SetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Col1", dgSchedule.TableStyles(0).GridColumnStyles(1).Width.ToString)
        Catch ex As Exception
        End Try

        dtGrid = New DataTable
        dtGrid.Columns.Add("Property", Type.GetType("System.String"))
        dtGrid.Columns.Add("Value", Type.GetType("System.String"))
        dtGrid.Columns.Add("Tag", Type.GetType("System.String"))     'hidden column holding info about the row content type
        dtGrid.Columns.Add("Format", Type.GetType("System.String"))  'string listing acceptable values or value type
        dtGrid.Columns.Add("Original", Type.GetType("System.String"))  'string holding Value column before editing

        ' Hides every overlay editor so none stays over a row of the new table.
        If cmbRemote.Visible = True Then cmbRemote.Visible = False
        If dtRemote.Visible = True Then dtRemote.Visible = False
        If txtRemote.Visible = True Then txtRemote.Visible = False
        If udRemote.Visible = True Then udRemote.Visible = False

        sCurrentListFile = ""
        iCurrentMultiLine = -1
    End Sub

    ''' <summary>
    ''' Nothing for the value or the tag becomes "", but the format is stored as given. An empty
    ''' format leaves the row with no overlay editor in EditGrid.
    ''' </summary>
    Private Sub LoadGridRow(ByVal sProp As String, ByVal sVal As String, Optional ByVal sTag As String = "", Optional ByVal sFormat As String = "")
        Dim row As DataRow

        If sVal Is Nothing Then sVal = ""
        If sTag Is Nothing Then sTag = ""

        row = dtGrid.NewRow()
        row("Property") = sProp
        row("Value") = sVal
        row("Tag") = sTag
        row("Format") = sFormat
        ' Original starts equal to Value, so comparing the two later shows whether the user
        ' changed the row.
        row("Original") = sVal
        dtGrid.Rows.Add(row)

    End Sub

    ''' <summary>
    ''' A new DataView wraps the current dtGrid on each call. With AllowNew and AllowDelete off, the
    ''' user can change values but cannot add or remove rows.
    ''' </summary>
    Private Sub DisplayGrid(ByVal sCaption As String)

        dvGrid = New DataView(dtGrid)
        dvGrid.AllowNew = False
        dvGrid.AllowDelete = False
        dgSchedule.CaptionText = sCaption
        dgSchedule.SetDataBinding(dvGrid, "")
        dgSchedule.Refresh()

        ' Run after binding, so the widths that ClearGridTable saved are put back on the bound
        ' columns.
        SetColWidths()

    End Sub

    ''' <summary>
    ''' A stored width of zero or less, which includes no stored value, leaves that column's current
    ''' width unchanged.
    ''' </summary>
    Private Sub SetColWidths()
        Dim n As Integer

        n = GetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Col0")
        If n > 0 Then dgSchedule.TableStyles(0).GridColumnStyles(0).Width = n
        n = GetUserReg("Software\Elletra Technologies\cViewREMOTE12\MainForm", "Col1")
        If n > 0 Then dgSchedule.TableStyles(0).GridColumnStyles(1).Width = n
    End Sub

    Private Sub dgSchedule_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgSchedule.CurrentCellChanged
        EditGrid()
    End Sub

    ''' <summary>
    ''' Turns the current cell's row format into an editor. A format is either a type name or
    ''' "Type:a,b,c". Example: "List:EMail,Disk,Printer" gives iPos 4, sFmt "List" and sLists
    ''' {EMail, Disk, Printer}. Only column 1 (Value) of a row with a format gets an editor; every
    ''' other cell just hides them all.
    ''' </summary>
    Private Sub EditGrid()
        Dim n As Integer, sVal As String, iPos As Integer
        Dim iFld As Integer, iRow As Integer
        Dim sFmt As String, m As Integer, sItem As String
        Dim sLists() As String = New String() {""}

        iRow = dgSchedule.CurrentCell.RowNumber
        sFmt = dgSchedule.Item(iRow, 3).ToString
        If cmbRemote.Visible = True Then cmbRemote.Visible = False
        If dtRemote.Visible = True Then dtRemote.Visible = False
        If txtRemote.Visible = True Then txtRemote.Visible = False
        If udRemote.Visible = True Then udRemote.Visible = False
        If sFmt = "" Or dgSchedule.CurrentCell.ColumnNumber <> 1 Then Exit Sub

        iPos = sFmt.IndexOf(":")
        ' The test iPos > 0 means a format that starts with ":" is not split.
        If iPos > 0 Then
            sLists = Split(sFmt.Substring(iPos + 1), ",")
            sFmt = sFmt.Substring(0, iPos)
        End If

        sVal = dgSchedule.Item(dgSchedule.CurrentCell.RowNumber, dgSchedule.CurrentCell.ColumnNumber).ToString

        Select Case sFmt
            Case "List"
                cmbRemote.Items.Clear()
                m = 0
                For Each sItem In sLists
                    cmbRemote.Items.Add(sItem)
                    ' n starts at 0, so a value not in the list selects the first item.
                    If sItem = sVal Then n = m
                    m = m + 1
                Next
                cmbRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                cmbRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                cmbRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                If cmbRemote.Items.Count > 0 Then cmbRemote.SelectedIndex = n
                cmbRemote.Visible = True

            Case "DateParameter"
                ' A real date opens the calendar. Anything else is treated as a dynamic date
                ' expression and goes to ShowDateList.
                If IsDate(sVal) = True Then
                    DisplayCalendar(True)
                Else
                    ShowDateList(sVal)
                End If

            Case "Date"
                If IsDate(sVal) = True Then
                    dtRemote.Value = CDate(sVal)
                Else
                    dtRemote.Value = Now()
                End If
                dtRemote.Format = DateTimePickerFormat.Custom
                dtRemote.CustomFormat = "dd-MMM-yyyy"
                dtRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                dtRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                dtRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                dtRemote.Visible = True

            Case "DateTime", "DateTimeParameter"
                ' A blank value starts at the current time. A value that is still not a date goes
                ' to ShowDateList, which only acts for the Parameter formats, so a plain DateTime
                ' cell with such a value gets no editor.
                If sVal = "" Then sVal = DateTimeFormat(Now())
                If IsDate(sVal) = True Then
                    dtRemote.Value = CDate(sVal)
                    dtRemote.Format = DateTimePickerFormat.Custom
                    dtRemote.CustomFormat = "dd-MMM-yyyy HH:mm"
                    dtRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                    dtRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                    dtRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                    dtRemote.Visible = True
                Else
                    ShowDateList(sVal)
                End If

            Case "Time", "TimeParameter"
                Dim iHr As Integer, iMin As Integer
                ' Expects "H:mm". Example: "07:30" gives today plus 7 hours and 30 minutes. Both
                ' sides must be numeric for CInt; a value without ":" starts at the current time.
                iPos = sVal.IndexOf(":")
                If iPos > -1 Then
                    iHr = CInt(sVal.Substring(0, iPos))
                    iMin = CInt(sVal.Substring(iPos + 1))
                    dtRemote.Value = Today.AddHours(iHr).AddMinutes(iMin)
                Else
                    dtRemote.Value = Now
                End If
                dtRemote.CustomFormat = "HH:mm"
                dtRemote.Format = DateTimePickerFormat.Custom
                dtRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                dtRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                dtRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                dtRemote.Visible = True

            Case "Text"
                txtRemote.Text = sVal
                txtRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                txtRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                txtRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                txtRemote.Visible = True

            Case "Drive"
                LoadDriveList(sVal)
                cmbRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                cmbRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                cmbRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                cmbRemote.Visible = True

            Case "Counter"
                cmbRemote.Items.Clear()
                ' The list part holds the upper bound. Example: "Counter:12" lists 1 to 12, and
                ' the value "5" selects index 4.
                If IsNumeric(sLists(0)) Then
                    m = sLists(0)
                    n = 0
                    For iFld = 1 To m
                        sItem = iFld.ToString
                        cmbRemote.Items.Add(sItem)
                        If sItem = sVal Then n = iFld - 1
                    Next
                    cmbRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                    cmbRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                    If cmbRemote.Items.Count > 0 Then cmbRemote.SelectedIndex = n
                    cmbRemote.Visible = True
                End If

            Case "ZeroCounter"
                cmbRemote.Items.Clear()
                ' A blank first entry shifts every index by one. Example: "ZeroCounter:3" lists
                ' blank, 0 to 3, and the value "0" selects index 1.
                cmbRemote.Items.Add("")
                If IsNumeric(sLists(0)) Then
                    m = sLists(0)
                    n = 0
                    For iFld = 0 To m
                        sItem = iFld.ToString
                        cmbRemote.Items.Add(sItem)
                        If sItem = sVal Then n = iFld + 1
                    Next
                    cmbRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                    cmbRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                    If cmbRemote.Items.Count > 0 Then cmbRemote.SelectedIndex = n
                    cmbRemote.Visible = True
                End If

            Case "CPI"
                cmbRemote.Items.Clear()
                ' The list is blank, then 8 to 16. Example: the value "10" gives n = 10 - 7 = 3;
                ' any other value selects the blank entry.
                cmbRemote.Items.Add("")
                n = 0
                For iFld = 8 To 16
                    sItem = iFld.ToString
                    cmbRemote.Items.Add(sItem)
                    If sItem = sVal Then n = iFld - 7
                Next
                cmbRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                cmbRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                If cmbRemote.Items.Count > 0 Then cmbRemote.SelectedIndex = n
                cmbRemote.Visible = True

            Case "Printer"
                LoadPrinterList(sVal)
                cmbRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                cmbRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                cmbRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                cmbRemote.Visible = True

            Case "ParmList"
                LoadParameterList(CurrentReportID, sVal, False)
                cmbRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                cmbRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                cmbRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                cmbRemote.Visible = True

            Case "MultiParmList"
                ' Differs from ParmList only in the True passed as the last argument.
                LoadParameterList(CurrentReportID, sVal, True)
                cmbRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                cmbRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                cmbRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                cmbRemote.Visible = True

            Case "GroupList"
                LoadGroupList(sVal)
                cmbRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                cmbRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                cmbRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                cmbRemote.Visible = True

            Case "CollectionList"
                ' Uses the same loader as GroupList.
                LoadGroupList(sVal)
                cmbRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                cmbRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                cmbRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                cmbRemote.Visible = True

            Case "FormatList"
                LoadFormatList(sVal)
                cmbRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                cmbRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                cmbRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                cmbRemote.Visible = True

            Case "NotifyList"
                LoadNotifyList(sVal)
                cmbRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                cmbRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                cmbRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                cmbRemote.Visible = True

            Case "ScheduleList"
                ' Lists reports for CurrentReportID, not for the cell's value.
                LoadReportList(CurrentReportID)
                cmbRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                cmbRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                cmbRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                cmbRemote.Visible = True

            Case "FileList"
                LoadFileList(sVal)
                cmbRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                cmbRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                cmbRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                cmbRemote.Visible = True

            Case "TimeZone"
                cmbRemote.Items.Clear()
                ' The blank first entry makes unmatched values select index 0. A match is stored
                ' at its list position plus one.
                cmbRemote.Items.Add("")
                Dim sList() As String
                m = 0
                n = 1
                sList = RMain.xmlServer.TimeZoneList
                For Each sItem In sList
                    cmbRemote.Items.Add(sItem)
                    If sItem = sVal Then m = n
                    n = n + 1
                Next
                cmbRemote.Top = dgSchedule.GetCurrentCellBounds.Top
                cmbRemote.Left = dgSchedule.GetCurrentCellBounds.Left
                cmbRemote.Width = dgSchedule.GetCurrentCellBounds.Width
                If cmbRemote.Items.Count > 0 Then cmbRemote.SelectedIndex = m
                cmbRemote.Visible = True

        End Select
    End Sub

    ''' <summary>
    ''' Splits a dynamic date such as "Base+3" into its base name, shown in cmbRemote through
    ''' LoadDynamicList, and its offset, shown in the udRemote spinner placed just to the right of
    ''' the combo. It returns at once unless the row format is DateParameter or DateTimeParameter.
    ''' </summary>
    Private Sub ShowDateList(ByVal sCurrent As String)
        Dim sFmt As String = dgSchedule.Item(dgSchedule.CurrentCell.RowNumber, 3).ToString
        If sFmt <> "DateParameter" And sFmt <> "DateTimeParameter" Then Exit Sub
        dtRemote.Visible = False

        LoadDynamicList(ExtractDynamicDate(sCurrent))
        udRemote.Top = dgSchedule.GetCurrentCellBounds.Top
        udRemote.Left = dgSchedule.GetCurrentCellBounds.Left + cmbRemote.Width
        udRemote.Maximum = RMain.xmlServer.DynamicAdjustmentRange
        ' The spinner range is symmetric: for a range of 30 it runs from -30 to 30.
        udRemote.Minimum = 0 - RMain.xmlServer.DynamicAdjustmentRange
        udRemote.Visible = True
        ' Set as a value, within the spinner's range: a value set only as text can stay 0, and the
        ' cell then loses its offset.
        udRemote.Value = Math.Min(udRemote.Maximum, Math.Max(udRemote.Minimum, ExtractDynamicAdj(sCurrent)))

    End Sub

    ''' <summary>
    ''' Returns the text before the first "+", or before the first "-" when there is no "+".
    ''' Example: "Base-2" gives "Base", and text with neither sign is returned whole.
    ''' </summary>
    Private Function ExtractDynamicDate(ByVal sCurrent As String) As String
        Dim n As Integer

        n = sCurrent.IndexOf("+")
        If n = -1 Then n = sCurrent.IndexOf("-")
        If n = -1 Then
            Return sCurrent
        Else
            Return sCurrent.Substring(0, n)
        End If

    End Function

    ''' <summary>
    ''' A real date has no offset. For "+" the digits after the sign are returned, so "Base+3" gives
    ''' 3; for "-" the sign is kept, so "Base-2" gives -2. The string is turned into an Integer on
    ''' return.
    ''' </summary>
    Private Function ExtractDynamicAdj(ByVal sCurrent As String) As Integer
        Dim n As Integer

        If IsDate(sCurrent) = True Then Return 0
        n = sCurrent.IndexOf("+")
        If n >= 0 Then
            Return sCurrent.Substring(n + 1)
        Else
            n = sCurrent.IndexOf("-")
            If n = -1 Then
                Return 0
            Else
                Return sCurrent.Substring(n)
            End If
        End If

    End Function

    ''' <summary>
    ''' Fills cmbRemote with the server's printers and selects the one whose name matches the
    ''' current printer, ignoring case. With no match the first printer is selected; with no
    ''' printers the combo is left empty.
    ''' </summary>
    Private Sub LoadPrinterList(ByVal sCurrentPrinter As String)
        Dim m As Integer, n As Integer, p As Integer, s As String

        m = RMain.xmlServer.CountPrinters
        cmbRemote.Items.Clear()
        If m <= 0 Then Exit Sub
        n = 0
        For p = 0 To m - 1
            s = RMain.xmlServer.ServerPrinter(p)
            cmbRemote.Items.Add(s)
            If s.ToLower = sCurrentPrinter.ToLower Then n = cmbRemote.Items.Count - 1
        Next
        If cmbRemote.Items.Count > 0 Then cmbRemote.SelectedIndex = n
    End Sub

#End Region

End Class
