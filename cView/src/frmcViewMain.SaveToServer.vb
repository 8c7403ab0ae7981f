' Writes edits from the property grid (dtGrid) back to where they belong. SaveDatatoServer is the
' entry point. When a list file or multi-run line is open, it hands off to that save. Otherwise it
' checks confirmation pairs and runs product activation if the grid holds an activation code.
' Failing that, it groups changed rows by the prefix in their Tag and brackets each group with
' Get/Save messages from BuildPrefix and BuildSuffix inside one xmlServer message, which is saved
' at the end. ActivateProduct and BuildMaintLicense check an activation code and write license
' files, and OpenConnect picks the data folder and opens a schedule file.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Data
Imports System.Net
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.ComponentModel
Imports System.ServiceProcess

Imports cView.RMain
Imports Elletra.StaticElletra

Partial Public Class frmcViewMain

    ''' <summary>
    ''' Rows are handled in grid order, so rows sharing a Tag prefix must be adjacent to share one
    ''' Get/Save bracket; a prefix that reappears later opens a second bracket.
    ''' </summary>
    Private Sub SaveDatatoServer()
        Dim PrefX, PrefS As String
        Dim pc, rc, cc As Integer
        Dim SavePref As String = ""
        Dim BuildServer As Boolean
        Dim FieldName, PrefT, ActName As String
        Dim myActRow, myRow, myCRow As DataRow
        Dim Prefix2 As String

        PrefS = ""
        PrefX = ""
        pc = 0
        ActName = ""

        ' With no xmlServer loaded, only rows prefixed "Config" are written, to the local config
        ' file, and no server message is started.
        BuildServer = True
        ' A list file or an open multi-run line takes the whole grid, so the normal property save
        ' is skipped.
        If sCurrentListFile <> "" Then
            SaveListFile()
            Exit Sub
        End If
        If iCurrentMultiLine >= 0 Then
            SaveMultiRunLine()
            Exit Sub
        End If

        If dtGrid Is Nothing Then Exit Sub
        If dtGrid.Rows.Count < 1 Then Exit Sub

        If IsNothing(xmlServer) Then BuildServer = False

        ' A row tagged "Confirm:X" must hold the same value as the row tagged X. Any mismatch
        ' aborts the save before any row is written. For "Confirm:Pwd", InStr gives 8 and
        ' Substring(8) yields "Pwd".
        For Each myCRow In dtGrid.Rows
            PrefS = myCRow("Tag").ToString
            If PrefS.StartsWith("Confirm:") Then
                cc = InStr(PrefS, ":")
                If cc > 0 Then
                    Prefix2 = PrefS.Substring(cc)
                    For Each myRow In dtGrid.Rows
                        If myRow("Tag").ToString = Prefix2 Then
                            If myRow("Value").ToString <> myCRow("Value").ToString Then
                                MsgBox("You need to confirm the value in " & myRow("Property").ToString, MsgBoxStyle.Exclamation, "Confirm " & myRow("Property").ToString)
                                Exit Sub
                            End If
                        End If
                    Next
                End If
            End If
        Next

        ' ActName is taken from the last "ActivateName" row seen before the "ActivateCode" row, so
        ' the name row must come first. Finding a code runs activation instead of a normal save.
        For Each myActRow In dtGrid.Rows
            PrefS = myActRow("Tag").ToString
            If PrefS = "ActivateName" Then
                ActName = myActRow("Value").ToString
            End If
            If PrefS = "ActivateCode" Then
                ActivateProduct(ActName, myActRow("Value").ToString)
                Exit Sub
            End If
        Next


        If BuildServer Then xmlServer.ServerMsgNew()
        For Each myRow In dtGrid.Rows
            Try
                ' Unchanged rows and rows with no Tag are skipped; a changed row has Original
                ' updated first so it is not sent again on the next save.
                If myRow("Value").ToString = myRow("Original").ToString Or myRow("Tag").ToString = "" Then
                Else

                    myRow("Original") = myRow("Value")
                    PrefS = myRow("Tag").ToString
                    ' Tags have the form "Prefix\Field". For "Rpt\Title", pc is 4, PrefT becomes
                    ' "Rpt" and FieldName becomes "Title". A tag with no backslash has an empty
                    ' prefix and falls to the version-settings branch below.
                    pc = InStr(PrefS, "\")
                    If pc = 0 Then
                        PrefT = ""
                        FieldName = PrefS
                    Else
                        PrefT = PrefS.Substring(0, pc - 1)
                        FieldName = Mid(PrefS, pc + 1)
                    End If
                    ' On each change of prefix, the previous group is closed with its Save message
                    ' before the new group's Get message is added. SavePref only changes when a
                    ' server is loaded, so BuildSuffix is never reached without one.
                    If PrefT <> SavePref And BuildServer Then
                        If SavePref <> "" Then BuildSuffix(SavePref)
                        SavePref = PrefT
                        BuildPrefix(PrefT)
                    End If
                    ' Fields starting "{?" are report parameters; their value is rebuilt from
                    ' every matching schedule row rather than taken from this row alone.
                    If FieldName.Substring(0, 2) = "{?" And BuildServer Then
                        BuildParm(FieldName)
                        xmlServer.EditParmValue(CurrentReportID, FieldName, GetParmList(FieldName))
                    Else
                        PrefX = myRow("Value").ToString
                        If FieldName.Contains("TriggerAction") Then
                            ' TriggerAction field names carry a colon in the grid but are sent
                            ' with a dot.
                            FieldName = FieldName.Replace(":", ".")
                        End If
                        If BuildServer Then
                            ' The Format column decides how the shown value is converted before
                            ' sending: disk paths become UNC names, and collection or group names
                            ' become their server IDs.
                            Select Case myRow("Format").ToString
                                Case "Disk"
                                    PrefX = GetUNCName(PrefX)
                                Case "CollectionList"
                                    PrefX = xmlServer.FindCollectionId(PrefX)
                                Case "GroupList"
                                    PrefX = xmlServer.FindGroupPathID(PrefX)
                            End Select
                        Else
                            Select Case PrefT
                                Case "Config"
                                    PutFileString(AppDir & "\cViewSERVER12.cfg", FieldName & "=" & PrefX)
                            End Select
                        End If

                        If BuildServer Then
                            xmlServer.ServerMsgBuild(FieldName, PrefX)
                            ' Besides adding the field to the message, each prefix also applies
                            ' the value to the matching in-memory node and saves that node at
                            ' once.
                            Select Case PrefT
                                Case "Rpt"
                                    xmlServer.CurrentRemoteID = xmlServer.ReportID
                                    xmlServer.ParseRptNode(FieldName, PrefX)
                                    xmlServer.SaveReport(xmlServer.ReportID, False)
                                Case "DB"
                                    xmlServer.ParseRptNode(FieldName, PrefX)
                                    xmlServer.SaveConnectNode(xmlServer.ConnectID)
                                Case "Trigger", "TriggerAction"
                                    xmlServer.ParseRemoteNode(FieldName, PrefX)
                                    xmlServer.SaveTrigger(xmlServer.CurrentTriggerID, FieldName, PrefX)
                                Case "Map"
                                    xmlServer.ParseRemoteNode(FieldName, PrefX)
                                    xmlServer.xmlMap.SaveMapNode(xmlServer.xmlMap.CurrentID)
                                Case Else
                                    xmlServer.ParseVersionSettings(FieldName, PrefX)
                                    xmlServer.SaveVersionSettings(False)
                            End Select
                        End If
                    End If
                    rc += 1
                End If
            Catch ex As Exception
                If BuildServer Then xmlServer.SaveWebTrace(ex.Message & "<br>" & ex.StackTrace)
                MsgBox(ex.Message)
            End Try
        Next
        ' Closes the last open prefix group.
        If SavePref <> "" Then BuildSuffix(SavePref)
        If BuildServer Then
            ' rc counts changed rows, so a pass with no changes clears the message without saving
            ' it.
            If rc > 0 Then xmlServer.ServerMsgSave()
            xmlServer.ServerMsgClear()
        End If
    End Sub

    ''' <summary>
    ''' Adds the message that selects the object a group of fields belongs to. "Parm" and unknown
    ''' prefixes add nothing here.
    ''' </summary>
    Private Sub BuildPrefix(ByVal sPref As String)
        Select Case sPref
            Case "CV"
                xmlServer.ServerMsgBuild("GetCV", "")
            Case "Rpt"
                xmlServer.ServerMsgBuild("GetRpt", CurrentReportID)
            Case "Parm"
            Case "Map"
                xmlServer.ServerMsgBuild("GetMap", xmlServer.xmlMap.CurrentID.ToString)
            Case "Trigger", "TriggerAction"
                xmlServer.ServerMsgBuild("GetTrigger", xmlServer.TriggerName)
            Case "DB"
                xmlServer.ServerMsgBuild("GetDB", xmlServer.xmlConnect.ConnectIndex.ToString)
        End Select
    End Sub

    ''' <summary>
    ''' Adds the message that stores the object selected by BuildPrefix. "Parm" still gets a
    ''' SaveParm here even though it had no opening message.
    ''' </summary>
    Private Sub BuildSuffix(ByVal sSuff As String)
        Select Case sSuff
            Case "CV"
                xmlServer.ServerMsgBuild("SaveCV", "")
            Case "Rpt"
                xmlServer.ServerMsgBuild("SaveRpt", CurrentReportID)
            Case "Trigger", "TriggerAction"
                xmlServer.ServerMsgBuild("SaveTrigger", xmlServer.TriggerName)
            Case "Parm"
                xmlServer.ServerMsgBuild("SaveParm", CurrentReportID)
            Case "Map"
                xmlServer.ServerMsgBuild("SaveMap", xmlServer.xmlMap.CurrentID.ToString)
            Case "DB"
                xmlServer.ServerMsgBuild("SaveDB", xmlServer.xmlConnect.ConnectIndex.ToString)
        End Select
    End Sub

    ''' <summary>
    ''' Sends the report ID, parameter name and combined value list for one parameter field.
    ''' </summary>
    Private Sub BuildParm(ByVal sParm As String)
        xmlServer.ServerMsgBuild("GetParmRptID", CurrentReportID)
        xmlServer.ServerMsgBuild("GetParm", sParm)
        xmlServer.ServerMsgBuild("ParmValue", GetParmList(sParm))
    End Sub

    ''' <summary>
    ''' With no range on the parameter, it joins the values of every schedule row whose parameter
    ''' name matches, then sorts them and removes duplicates. With a range, it returns the value of
    ''' the one row whose column 0 equals sParm exactly, or an empty string if none does.
    ''' </summary>
    Private Function GetParmList(ByVal sParm As String) As String
        Dim ir As Integer
        Dim sRowParm, sParmRange As String
        Dim sList As String = ""
        Dim sArray() As String
        Dim sParmName As String

        sParmName = GetParmName(sParm)
        sParmRange = GetParmRange(sParm)
        If sParmRange = "" Then
            For ir = 0 To dtGrid.Rows.Count - 1
                sRowParm = GetParmName(dgSchedule.Item(ir, 0).ToString)
                If sRowParm = sParmName Then
                    ' sList starts with a separator, so the split array always has a leading empty
                    ' element that the trim below removes.
                    sList &= "|" & dgSchedule.Item(ir, 1).ToString
                End If
            Next
        Else
            For ir = 0 To dtGrid.Rows.Count - 1
                sRowParm = dgSchedule.Item(ir, 0).ToString
                If sRowParm = sParm Then
                    Return dgSchedule.Item(ir, 1).ToString
                End If
            Next
        End If

        sArray = Split(sList, "|")
        Array.Sort(sArray)
        ' After sorting, duplicates sit next to each other. All but the last copy are blanked, and
        ' the second sort moves the blanks to the front, where their separators are all trimmed.
        For ir = 0 To sArray.Length - 2
            If sArray(ir) = sArray(ir + 1) Then
                sArray(ir) = ""
            End If
        Next
        Array.Sort(sArray)

        If sArray(0) = "" Then
            Return Join(sArray, "|").TrimStart("|"c)
        Else
            Return Join(sArray, "|")
        End If
    End Function

    ''' <summary>
    ''' Replaces the open list file with one line per non-empty grid value, in grid order.
    ''' </summary>
    Private Sub SaveListFile()
        Dim myRow As DataRow
        Dim lsw As StreamWriter

        lsw = File.CreateText(sCurrentListFile)
        For Each myRow In dtGrid.Rows
            If myRow("Value").ToString <> "" Then
                lsw.WriteLine(myRow("Value"))
            End If
        Next
        lsw.Close()
    End Sub

    ''' <summary>
    ''' Builds one multi-run line from six quoted fields: parameter name, parameter value(s), output
    ''' target, format, destination (printer, address or file name) and subject.
    ''' </summary>
    Private Sub SaveMultiRunLine()
        Dim sArray(5) As String
        Dim myRow As DataRow
        Dim iCounter As Integer
        Dim sField As String
        Dim sFieldVal As String

        If iCurrentMultiLine = -1 Then Exit Sub
        For iCounter = 0 To 5
            sArray(iCounter) = ""
        Next
        sArray(0) = xmlServer.MultiRunParameter

        For Each myRow In dtGrid.Rows
            sField = myRow("Property").ToString
            sFieldVal = myRow("Value").ToString
            If sField.StartsWith("{?") Then
                ' With a single named parameter, the last parameter row's value wins. For "*ALL*",
                ' the name and value of every parameter row are appended together.
                If xmlServer.MultiRunParameter <> "*ALL*" Then
                    sArray(1) = sFieldVal
                Else
                    sArray(1) &= sField & sFieldVal
                End If
            Else
                Select Case sField
                    ' A Comment row turns the line into a "//" comment line and saves at once,
                    ' discarding any other fields gathered.
                    Case "Comment"
                        sCurrentMultiArray(iCurrentMultiLine) = "//" & sFieldVal
                        SaveMultiRunFile()
                        Exit Sub
                    Case "Output to"
                        sArray(2) = sFieldVal
                    Case "Format"
                        sArray(3) = sFieldVal
                    Case "Printer", "Email to", "FileName"
                        sArray(4) = sFieldVal
                    Case "Subject"
                        sArray(5) = sFieldVal
                End Select
            End If
        Next

        ' A line with no parameter value is blanked, and SaveMultiRunFile leaves blank lines out
        ' of the file.
        If sArray(1) = "" Then
            sCurrentMultiArray(iCurrentMultiLine) = ""
        Else
            ' Joining with "," inside outer quotes gives, for example, "P","V","","","","".
            sCurrentMultiArray(iCurrentMultiLine) = """" & Join(sArray, """,""") & """"
        End If

        SaveMultiRunFile()

    End Sub

    ''' <summary>
    ''' Rewrites the whole multi-run file from sCurrentMultiArray, skipping empty entries; with no
    ''' file name set, nothing is written. Failures go to the web trace and the event log instead of
    ''' the user.
    ''' </summary>
    Private Sub SaveMultiRunFile()
        Dim lsw As StreamWriter
        Dim Index As Integer

        If xmlServer.MultiRunFile = "" Then Exit Sub

        Try
            lsw = File.CreateText(xmlServer.MultiRunFile)

            For Index = 0 To UBound(sCurrentMultiArray)
                If sCurrentMultiArray(Index) <> "" Then
                    lsw.WriteLine(sCurrentMultiArray(Index))
                End If
            Next

            lsw.Close()
        Catch ex As Exception
            xmlServer.SaveWebTrace("Cannot Save Multirun file: " & ex.Message & "<br>" & ex.StackTrace)
            WriteEventError("cViewREMOTE", "Cannot save Multirun file : " & xmlServer.MultiRunFile)
        End Try

    End Sub

    ''' <summary>
    ''' Checks run in order and the first failure shows an error and stops: name present and at
    ''' least 3 characters long, code at least 10 characters, CalcCheckDigits returning 0 over the
    ''' whole code, then a month and year field, an expiry window, a user count and a type prefix.
    ''' </summary>
    Private Sub ActivateProduct(ByVal sName As String, ByVal sCode As String)
        Dim ExpDate As Date
        Dim EndDate As Date
        Dim iUpper As Integer
        Dim iLower As Integer
        Dim iDay As Integer
        Dim slic As cViewCLASS.clsLicense
        Dim sStatus As String
        Dim sPrinCode As String
        Dim sComp As String


        If sName = "" Then
            MsgBox("You must enter a name for the license file", MsgBoxStyle.Exclamation, "Activate Product")
            Exit Sub
        End If

        If sName.Length < 3 Then
            MsgBox("License name too short", MsgBoxStyle.Exclamation, "Activate Product")
            Exit Sub
        End If

        If sCode.Length < 10 Then
            MsgBox("Invalid Activation Code", MsgBoxStyle.Exclamation, "Activate Product (Error=01)")
            Exit Sub
        End If
        If CalcCheckDigits(sCode, sCode.Length) <> 0 Then
            MsgBox("Invalid Activation Code", MsgBoxStyle.Exclamation, "Activate Product (Error=02)")
            Exit Sub
        End If
        ' Characters 14-15 (1-based) are read as a month that must be 1 to 12; characters 16-17
        ' form the year passed to DateSerial. Non-numeric text becomes 0 and fails the range
        ' check.
        If IsNumeric(Mid(sCode, 14, 2)) Then
            iUpper = CInt(Mid(sCode, 14, 2))
        Else
            iUpper = 0
        End If
        If IsNumeric(Mid(sCode, 16, 2)) Then
            iLower = CInt(Mid(sCode, 16, 2))
        Else
            iLower = 0
        End If
        If iLower < 5 Or iUpper < 1 Or iUpper > 12 Then
            MsgBox("Invalid Activation code", MsgBoxStyle.Exclamation, "Registration Error=03")
            Exit Sub
        End If

        ExpDate = DateSerial(iLower, iUpper, 1)

        ' A code stays usable until three months after the first day of its encoded month.
        EndDate = ExpDate.AddMonths(3)
        If Now > EndDate Then
            MsgBox("Expired Activation code", MsgBoxStyle.Exclamation, "Registration Error=04")
            Exit Sub
        End If


        sComp = ""
        ' The three characters at 0-based index 17 are a user count. Values of 900 or more mean a
        ' site license. A count of 1 adds no suffix to the name, and 25 gives " (25 Users)".
        If IsNumeric(sCode.Substring(17, 3)) Then
            iDay = CInt(sCode.Substring(17, 3))
            If iDay < 900 Then
                sStatus = iDay.ToString & " user license"
                If iDay > 1 Then
                    sComp = " (" & iDay.ToString & " Users)"
                End If
            Else
                sStatus = "Site license"
                sComp = " (Site License)"
            End If
        Else
            MsgBox("Invalid Activation code", MsgBoxStyle.Exclamation, "Activate Product Error=05")
            Exit Sub
        End If

        ' The first two characters pick the license type: "PM" writes a maintenance license and
        ' returns, "R1" and "S1" continue here, and anything else is rejected.
        sPrinCode = sCode.Substring(0, 2)
        Select Case sPrinCode
            Case "PM"
                BuildMaintLicense(sName, sComp, sCode)
                Exit Sub

            Case "R1", "S1", "PM"
            Case Else
                MsgBox("Invalid Activation code", MsgBoxStyle.Exclamation, "Activate Product Error=06")
                Exit Sub
        End Select

        ' Characters at 0-based index 11-12 equal to "WM" date the license one year ahead;
        ' otherwise it is dated today.
        If sCode.Substring(11, 2) = "WM" Then
            ExpDate = Today
            EndDate = ExpDate.AddYears(1)
        Else
            EndDate = Today
        End If

        ' Both the data folder copy and, if it differs, the server folder copy are checked, and
        ' the user must agree to overwrite each before anything is written.
        Dim sfile As String = DataDir & "\license.xml"
        If File.Exists(sfile) Then
            If MsgBox("Warning: License File already exists.  Overwrite?", MsgBoxStyle.YesNo, "Create License") <> MsgBoxResult.Yes Then
                Exit Sub
            End If
        End If

        If xmlServer.ServerDir <> DataDir Then
            If File.Exists(xmlServer.ServerDir & "\license.xml") Then
                If MsgBox("Warning: Server License File already exists.  Overwrite?", MsgBoxStyle.YesNo, "Create Server License") <> MsgBoxResult.Yes Then
                    Exit Sub
                End If
            End If
        End If

        slic = New cViewCLASS.clsLicense
        CType(slic, cViewCLASS.clsCViewDoc).Clear(sfile, "LicenseDoc")

        slic.LicenseFormat = "XML"
        slic.Encryption = "2008 CTL"
        slic.LicenseName = sName & sComp
        slic.DisplayName = sName & sComp
        ' Only the first 10 characters go into LicenseCode, while the full code is kept as
        ' Registration.
        slic.LicenseCode = sCode.Substring(0, 10)
        slic.LicenseDate = EndDate
        slic.Registration = sCode
        slic.MachineName = Dns.GetHostName
        slic.Instructions = "Place this license file in your application folder to unlock the demo"
        slic.SaveXML(DataDir & "\license.xml")

        If DataDir <> xmlServer.ServerDir Then
            slic.SaveXML(xmlServer.ServerDir & "\license.xml")
        End If

        MsgBox("License file generated for " & sName, MsgBoxStyle.OkOnly, "Activate product")

        ' The new license is reloaded from the data folder so the form's license state reflects it
        ' without a restart.
        xRemoteLicense = New cViewCLASS.clsLicense()
        xRemoteLicense.LoadFile(DataDir & "\license.xml", "LicenseDoc")
        sStatus = xRemoteLicense.GetStatus("cViewSERVER12", "S1;R1")

    End Sub

    ''' <summary>
    ''' Writes a maintenance license named "license." plus the current year minus 2000, padded to
    ''' three digits; a difference of 7 gives "license.007". Overwrite prompts and the server copy
    ''' follow the same pattern as ActivateProduct.
    ''' </summary>
    Private Sub BuildMaintLicense(ByVal sName As String, ByVal sUser As String, ByVal sCode As String)
        Dim maintYear As Integer
        Dim sfile As String

        maintYear = Today.Year - 2000
        sfile = DataDir & "\license." & maintYear.ToString("000")
        If File.Exists(sfile) Then
            If MsgBox("Warning: Maintenance License File already exists.  Overwrite?", MsgBoxStyle.YesNo, "Create Maintenance License") <> MsgBoxResult.Yes Then
                Exit Sub
            End If
        End If

        If xmlServer.ServerDir <> DataDir Then
            If File.Exists(xmlServer.ServerDir & "\license." & (Today.Year - 2000).ToString("000")) Then
                If MsgBox("Warning: Server Maintenance License File already exists.  Overwrite?", MsgBoxStyle.YesNo, "Create Server Maintenance License") <> MsgBoxResult.Yes Then
                    Exit Sub
                End If
            End If
        End If

        Dim slic As cViewCLASS.clsLicense

        slic = New cViewCLASS.clsLicense
        CType(slic, cViewCLASS.clsCViewDoc).Clear(DataDir & "\license.xml", "LicenseDoc")

        slic.LicenseFormat = "XML"
        slic.Encryption = "2008 CTL"
        slic.LicenseName = sName & sUser
        slic.DisplayName = sName & sUser
        slic.LicenseDate = Today
        slic.Registration = sCode
        slic.MachineName = Dns.GetHostName
        slic.Instructions = "Place this license file in your application folder to unlock the demo"
        slic.SaveXML(sfile)

        If DataDir <> xmlServer.ServerDir Then
            slic.SaveXML(xmlServer.ServerDir & "\license." & (Today.Year - 2000).ToString("000"))
        End If

        MsgBox("Maintenance license file created", MsgBoxStyle.OkOnly, "Activate product")
        xRemoteLicense = New cViewCLASS.clsLicense()
        xRemoteLicense.LoadFile(DataDir & "\license.xml", "LicenseDoc")
    End Sub



    ''' <summary>
    ''' Only records the path of the changed file in RefreshView; no reload happens inside the
    ''' handler.
    ''' </summary>
    Private Sub ScheduleWatch_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles ScheduleWatch.Changed
        RefreshView = e.FullPath
    End Sub

    Public Sub OpenConnect()
        ' The data folder comes from the per-user registry "Server" value when set. Failing that,
        ' on IsVista systems it uses the public data folder, or "c:\Data" if that is empty, and
        ' otherwise the application folder.
        Dim slocal As String = GetUserReg("Software\Elletra Technologies\cViewREMOTE12\System", "Server")
        If IsVista() And slocal = "" Then
            Dim sPublic As String = PublicDataFolder()
            If sPublic = "" Then sPublic = "c:\Data"
            DataDir = sPublic & "\Elletra Technologies\cViewSERVER12"
        Else
            If slocal = "" Then
                DataDir = AppDir
            Else
                DataDir = Path.GetDirectoryName(slocal)
            End If
        End If

        ' The dialog only offers files named cView.xml, starting in the chosen data folder.
        dlgOpen.Filter = "cViewServer|cView.xml"
        dlgOpen.FileName = "cView.xml"
        dlgOpen.InitialDirectory = DataDir
        If dlgOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
            slocal = dlgOpen.FileName
            ' LoadServer stores the chosen file once it is accepted as a schedule.
            LoadServer(slocal)
        End If

    End Sub

End Class
