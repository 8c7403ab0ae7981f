' Builds the rows of the schedule property grid for the report selected in the tree, and fills a
' Multirun tree node from its multirun file. DisplayReport always clears the grid first, then
' loads the report into RMain.xmlServer with GetReportID. It then adds one LoadGridRow call per
' field for the chosen section and ends with DisplayGrid, so every property read in between refers
' to that loaded report. Each row carries a label, the current value, a key ("Rpt\…" for report
' fields, "Parm\…" for parameters, empty for rows with no key) and a type string such as "List:"
' followed by comma-separated choices. DisplayParm handles the "Parm" section. DisplayMultiRun and
' LoadMultiRun rebuild a node's children from the multirun file, keeping the lines in
' sCurrentMultiArray and the file path in sCurrentMultiRunFile.
Imports System.Xml, System.IO, System.Drawing.Color, System.Text
Imports Microsoft.Win32
Imports System.Math
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports Elletra.StaticElletra
Imports System.ServiceProcess

Partial Public Class frmcViewMain

	Private Sub DisplayReport(ByVal sID As String, ByVal sSection As String)

		ClearGridTable()

		' Must run before any xmlServer property is read below, because every property reflects
		' whichever report was last loaded here.
		RMain.xmlServer.GetReportID(sID)
		CurrentReportID = sID
		Select Case sSection
			Case "When"
                LoadGridRow("Schedule", RMain.xmlServer.ReportScheduleName, "Rpt\ReportScheduleName", "List:Yes (Scheduled),Not Scheduled,In Collection")

				LoadGridRow("Report Frequency", RMain.xmlServer.ReportFrequency, "Rpt\ReportFrequency", "List:Once,Minute(s),Hour(s),Day(s),Week(s),Month(s),Business Minute,Business Hour,Business Day,Business Month,Last day of month,Custom Calendar,Service Start,Service Stop")
				' Frequencies with no repeat count (Once, Last day of month, Business Month,
				' Service Start/Stop) add no extra row; the remaining ones add an "Every …"
				' counter row.
				Select Case RMain.xmlServer.ReportFrequency
					Case "Once"
						' do nothing
					Case "Last day of month"
						' do nothing
					Case "Business Month"
						' do nothing
					Case "Service Start"
						' do nothing
					Case "Service Stop"
						' do nothing
					Case "Minute(s)", "Business Minute"
						LoadGridRow("Every " & RMain.xmlServer.ReportFrequency, RMain.xmlServer.FreqTimes.ToString, "Rpt\FreqTimes", "Counter:12")
						' The warning appears for both Minute(s) and Business Minute, e.g.
						' FreqTimes = 5 adds it but 10 does not.
						If RMain.xmlServer.FreqTimes < 10 Then
							LoadGridRow("Warning", "We do not recommend more frequently than every 10 minutes", "", "Warning")
						End If
					Case "Custom Calendar"
						LoadGridRow("Custom Calendar File", RMain.xmlServer.CustomCalendarFile, "Rpt\Custom-Calendar-File", "FileList")
					Case Else
						LoadGridRow("Every " & RMain.xmlServer.ReportFrequency, RMain.xmlServer.FreqTimes.ToString, "Rpt\FreqTimes", "Counter:12")
				End Select
				' Service-driven frequencies show a fixed "Set by Service" text with an empty key
				' instead of the Rpt\NextRun date row.
				If RMain.xmlServer.ReportFrequency = "Service Start" Or RMain.xmlServer.ReportFrequency = "Service Stop" Then
					LoadGridRow("Next Run", "Set by Service", "", "")
				Else
					LoadGridRow("Next Run", RMain.xmlServer.NextRun, "Rpt\NextRun", "DateTime")
				End If
				LoadGridRow("Previous Run", RMain.xmlServer.LastRun, "", "")
				LoadGridRow("Previous Run Message", RMain.xmlServer.LastRunMsg, "", "Text")

			Case "Where"
				' get the report Destination
				LoadGridRow("Output", RMain.xmlServer.ReportDestName, "Rpt\ReportDestName", "List:EMail,Disk,Printer,Multirun")

				Select Case RMain.xmlServer.ReportDestName
					Case "Disk"
						LoadGridRow("File Format", RMain.xmlServer.ReportFormat, "Rpt\ReportFormat", "FormatList")
						LoadGridRow("Output File", RMain.xmlServer.ReportLocation, "Rpt\ReportLocation", "Disk")
						' IndexOf is case-sensitive and matches anywhere in the name, so both
						' "HTML" and "DHTML" formats add the delete-mask rows.
						If RMain.xmlServer.ReportFormat.IndexOf("HTML") > -1 Then
							LoadGridRow("Warning!!", "HTML/DHTML file format will delete the following files in the output folder " & Path.GetDirectoryName(RMain.xmlServer.ReportLocation), "", "Text")
							LoadGridRow("Delete HTML File Mask", RMain.xmlServer.HTMLDeleteMask, "Rpt\HTMLDeleteMask", "")
						End If
					Case "EMail"
						LoadGridRow("File Format", RMain.xmlServer.ReportFormat, "Rpt\ReportFormat", "FormatList")
						LoadGridRow("Output File", RMain.xmlServer.ReportLocation, "Rpt\ReportLocation", "Disk")
						LoadGridRow("Also Attach File", RMain.xmlServer.MailAttach, "Rpt\MailAttach", "Disk")
						If RMain.xmlServer.ReportFormat.IndexOf("HTML") > -1 Then
							LoadGridRow("Warning", "HTML Format will delete the following files from the output folder", "", "Warning")
							LoadGridRow("Delete HTML File Mask", RMain.xmlServer.HTMLDeleteMask, "Rpt\HTMLDeleteMask", "")
						End If
						LoadGridRow("Email to", RMain.xmlServer.EmailReportTo, "Rpt\ReportEmail", "")

						LoadGridRow("Email CC", RMain.xmlServer.EmailReportToCC, "Rpt\Report-ToCC", "")
						LoadGridRow("Email BCC", RMain.xmlServer.EmailReportToBCC, "Rpt\Report-ToBCC", "")
						LoadGridRow("Email From", RMain.xmlServer.EmailReportFrom, "Rpt\Report-From", "")
						LoadGridRow("Email Subject", RMain.xmlServer.EmailReportSubject, "Rpt\Report-Subject", "")

						LoadGridRow("Email Message", RMain.xmlServer.EmailReportMessage, "Rpt\Report-Message", "Text")
						' The In Body/Attachment choice is offered only for HTML-family formats or
						' exactly "Text File".
						If RMain.xmlServer.ReportFormat.IndexOf("HTML") > -1 Or RMain.xmlServer.ReportFormat = "Text File" Then
							LoadGridRow("EMail Attachment", RMain.xmlServer.EMailAttach, "Rpt\EMailAttach", "List:In Body,Attachment")
						End If

						' The no-records action is offered only when ItemApplication contains
						' "cViewBATCH".
						If RMain.xmlServer.ItemApplication.IndexOf("cViewBATCH") >= 0 Then
							LoadGridRow("Action if No Records", RMain.xmlServer.NoRecords, "Rpt\NoRecords", "List:Send Empty Report,No report is sent,Notify Recipient,Notify Administrator")
						End If

					Case "Printer"
						LoadGridRow("Printer", RMain.xmlServer.ReportPrinter, "Rpt\ReportPrinter", "Printer:")
						LoadGridRow("Page Orientation", RMain.xmlServer.PrinterOrientation, "Rpt\PrinterOrientation", "List:Default,Portrait,Landscape")
						LoadGridRow("Printer Copies", RMain.xmlServer.PrinterCopies.ToString, "Rpt\PrinterCopies", "Counter:10")

					Case "Multirun"
						' VB And evaluates both flags. Only when both are true is the file shown
						' read-only, with a message row and no parameter, destination or format
						' rows.
						If RMain.xmlServer.IsRemoteUser And RMain.xmlServer.IsLocalMulti Then
							LoadGridRow("Multirun File", RMain.xmlServer.MultiRunFile, "Rpt\ReportPrompt", "Disk")
							LoadGridRow("Multirun Access", "Cannot Edit Multirun file from here", "", "")
						Else
							LoadGridRow("Multirun File", RMain.xmlServer.MultiRunFile, "Rpt\ReportPrompt", "Disk")
							LoadGridRow("Multirun Parameter", RMain.xmlServer.MultiRunParameter, "Rpt\MultiRunParameter", "MultiParmList")
							LoadGridRow("Default Destination", RMain.xmlServer.MultiRunDest, "Rpt\MultiRunDest", "List:EMail,Disk,Printer")
							LoadGridRow("Default Format", RMain.xmlServer.MultiRunFormat, "Rpt\MultiRunFormat", "FormatList")
							LoadGridRow("Also Attach File", RMain.xmlServer.MailAttach, "Rpt\MailAttach", "Disk")
							' Message and attachment-name rows depend on the multirun default
							' destination, not on ReportDestName.
							If RMain.xmlServer.MultiRunDest = "EMail" Then
								LoadGridRow("Email Message", RMain.xmlServer.EmailReportMessage, "Rpt\Report-Message", "Text")
								LoadGridRow("Attachment Name", RMain.xmlServer.MultiRunAttach, "Rpt\MultiRunAttach", "")
							End If
							LoadGridRow("Include TableMap", RMain.xmlServer.MultiRunTableMap, "Rpt\MultiRunTableMap", "List:Yes,No")
							If RMain.xmlServer.ItemApplication.IndexOf("cViewBATCH") >= 0 Then
								LoadGridRow("Action if No Records", RMain.xmlServer.NoRecords, "Rpt\NoRecords", "List:Send Empty Report,No Report is sent,Notify Recipient,Notify Administrator")
							End If
						End If
				End Select

				' Runs after the destination Select, so any destination whose stored format
				' contains "HTML" gets this row, unless EMailAttach is exactly "In Body".
				If RMain.xmlServer.ReportFormat.IndexOf("HTML") > -1 And RMain.xmlServer.EMailAttach <> "In Body" Then
					LoadGridRow("HTML Pages", RMain.xmlServer.HTMLPages, "Rpt\HTMLPages", "List:One Page,Separate Pages")
				End If

			Case "Parm"
				' Parameter rows are built by DisplayParm, which reads the report already loaded
				' above.
				DisplayParm(sID)

			Case "Notify"
				LoadGridRow("Notify this email on success", RMain.xmlServer.EmailNotifyTo, "Rpt\Notify-To", "NotifyList")
				LoadGridRow("Success Message", RMain.xmlServer.EmailNotifyMsg, "Rpt\Notify-Msg", "Text")
				LoadGridRow("Notify this email on failure", RMain.xmlServer.EmailErrorTo, "Rpt\Error-To", "NotifyList")
				LoadGridRow("Failure Message", RMain.xmlServer.EmailErrorMsg, "Rpt\Error-Msg", "Text")

				'notifying in multi-email multi
				LoadGridRow("Notify each multirun on success", RMain.xmlServer.MultiRunSuccessTo, "Rpt\MultiRunSuccessTo", "NotifyList")
				LoadGridRow("MultiRun Success Message", RMain.xmlServer.MultiRunSuccessMsg, "Rpt\MultiRunSuccessMsg", "Text")
				LoadGridRow("Notify each multirun on failure", RMain.xmlServer.MultiRunErrorTo, "Rpt\MultiRunErrorTo", "NotifyList")
				LoadGridRow("MultiRun Failure Message", RMain.xmlServer.MultiRunErrorMsg, "Rpt\MultiRunErrorMsg", "Text")

            ' Same rows as the Multirun branch of "Where", but without "Also Attach File" and the
            ' no-records action.
            Case "Multirun"
                If RMain.xmlServer.IsRemoteUser And RMain.xmlServer.IsLocalMulti Then
                    LoadGridRow("Multirun File", RMain.xmlServer.MultiRunFile, "Rpt\ReportPrompt", "Disk")
                    LoadGridRow("Multirun Access", "Cannot Edit Multirun file from here", "", "")
                Else
                    LoadGridRow("Multirun File", RMain.xmlServer.MultiRunFile, "Rpt\ReportPrompt", "Disk")
                    LoadGridRow("Multirun Parameter", RMain.xmlServer.MultiRunParameter, "Rpt\MultiRunParameter", "MultiParmList")
                    LoadGridRow("Default Destination", RMain.xmlServer.MultiRunDest, "Rpt\MultiRunDest", "List:EMail,Disk,Printer")
                    LoadGridRow("Default Format", RMain.xmlServer.MultiRunFormat, "Rpt\MultiRunFormat", "FormatList")
                    If RMain.xmlServer.MultiRunDest = "EMail" Then
                        LoadGridRow("Email Message", RMain.xmlServer.EmailReportMessage, "Rpt\Report-Message", "Text")
                        LoadGridRow("Attachment Name", RMain.xmlServer.MultiRunAttach, "Rpt\MultiRunAttach", "")
                    End If
                    LoadGridRow("Include TableMap", RMain.xmlServer.MultiRunTableMap, "Rpt\MultiRunTableMap", "List:Yes,No")
                End If

			Case Else
				' Any unrecognised section, including none, shows the general report properties.
				LoadGridRow("Schedule ID", RMain.xmlServer.ReportID, "", "")
				LoadGridRow("Report Name", RMain.xmlServer.ReportName, "Rpt\ReportName", "")
				' Branch order matters: IsCrystal is tested first, then ItemApplication
				' "FileCommand", then the ReportFile markers "MailMessage" and "COLLECTION". The
				' first match decides which rows appear.
				If RMain.xmlServer.IsCrystal Then
					LoadGridRow("Report File", RMain.xmlServer.ReportFile, "Rpt\ReportFile", "Disk")
					' The option list comes from AppList rather than a fixed "List:" string.
					LoadGridRow("Application", RMain.xmlServer.ItemApplication, "Rpt\ItemApplication", RMain.xmlServer.AppList("cViewBATCH"))
                ElseIf RMain.xmlServer.ItemApplication = "FileCommand" Then
                    ' The leading comma puts an empty first choice in the list, which matches the
                    ' "" case below.
                    LoadGridRow("Action", RMain.xmlServer.DiskFileCommand, "Rpt\DiskFileCommand", "List:,Copy File,Move File,Delete File,Rename File,List Directory")
                    Select Case RMain.xmlServer.DiskFileCommand
                        Case ""
                            LoadGridRow("Incomplete", "Please Select an Action for the disk command", "", "")
                        Case "Delete File"
                            LoadGridRow("Folder or File to Delete", RMain.xmlServer.DiskFileFrom, "Rpt\DiskFileFrom", "Disk")
                        Case "Copy File"
                            LoadGridRow("Copy Files from", RMain.xmlServer.DiskFileFrom, "Rpt\DiskFileFrom", "Disk")
                            LoadGridRow("Copy to folder", RMain.xmlServer.DiskFileTo, "Rpt\DiskFileTo", "Disk")
                            LoadGridRow("If Destination already exists?", RMain.xmlServer.DiskFileReplaceExisting, "Rpt\DiskFileReplaceExisting", "List:Skip,Replace")
                        Case "Move File"
                            LoadGridRow("Move these files from", RMain.xmlServer.DiskFileFrom, "Rpt\DiskFileFrom", "Disk")
                            LoadGridRow("Move to folder", RMain.xmlServer.DiskFileTo, "Rpt\DiskFileTo", "Disk")
                            LoadGridRow("If Destination already exists?", RMain.xmlServer.DiskFileReplaceExisting, "Rpt\DiskFileReplaceExisting", "List:Skip,Replace")
                        Case "Rename File"
                            LoadGridRow("Select these files", RMain.xmlServer.DiskFileFrom, "Rpt\DiskFileFrom", "Disk")
                            LoadGridRow("Find this text in filename", RMain.xmlServer.DiskFileEditFrom, "Rpt\DiskFileEditFrom", "")
                            LoadGridRow("Replace text with", RMain.xmlServer.DiskFileEditTo, "Rpt\DiskFileEditTo", "")
                            LoadGridRow("If Destination already exists?", RMain.xmlServer.DiskFileReplaceExisting, "Rpt\DiskFileReplaceExisting", "List:Skip,Replace")
                        Case "List Directory"
                            LoadGridRow("Folder or Files to List", RMain.xmlServer.DiskFileFrom, "Rpt\DiskFileFrom", "Disk")
                            ' The listing is sent by email, so the address rows reuse the report
                            ' email keys.
                            LoadGridRow("Send them to", RMain.xmlServer.EmailReportTo, "Rpt\ReportEmail", "")
                            LoadGridRow("Email CC", RMain.xmlServer.EmailReportToCC, "Rpt\Report-ToCC", "")
                            LoadGridRow("Email BCC", RMain.xmlServer.EmailReportToBCC, "Rpt\Report-ToBCC", "")
                            LoadGridRow("Email From", RMain.xmlServer.EmailReportFrom, "Rpt\Report-From", "")
                            LoadGridRow("Email Subject", RMain.xmlServer.EmailReportSubject, "Rpt\Report-Subject", "")
                        Case ""
                            LoadGridRow("Incomplete", "Please Select an Action for the disk command", "", "")
                    End Select
                ElseIf RMain.xmlServer.ReportFile = "MailMessage" Then
					LoadGridRow("Address Type", RMain.xmlServer.EmailAddressType, "Rpt\EmailAddressType", "List:Standard Address,Address File")
					' Any value other than "Standard Address", including empty, shows the
					' address-file row.
					If RMain.xmlServer.EmailAddressType = "Standard Address" Then
						LoadGridRow("Email to", RMain.xmlServer.EmailReportTo, "Rpt\ReportEmail", "")
					Else
						LoadGridRow("Email File", RMain.xmlServer.EmailAddressFile, "Rpt\EmailAddressFile", "Disk")
					End If
					LoadGridRow("Attach Files", RMain.xmlServer.MailAttach, "Rpt\MailAttach", "Disk")
					LoadGridRow("Email CC", RMain.xmlServer.EmailReportToCC, "Rpt\Report-ToCC", "")
					LoadGridRow("Email BCC", RMain.xmlServer.EmailReportToBCC, "Rpt\Report-ToBCC", "")
					LoadGridRow("Email From", RMain.xmlServer.EmailReportFrom, "Rpt\Report-From", "")
					LoadGridRow("Email Subject", RMain.xmlServer.EmailReportSubject, "Rpt\Report-Subject", "")
                    LoadGridRow("Message Format", RMain.xmlServer.ReportFormat, "Rpt\ReportFormat", "List:,Text,HTML")
                    ' Only exactly "HTML" selects the message-file row; empty or "Text" shows the
                    ' message text row.
                    If RMain.xmlServer.ReportFormat = "HTML" Then
                        LoadGridRow("HTML File", RMain.xmlServer.HTMLMessageFile, "Rpt\HTMLMessageFile", "Disk")
                    Else
                        LoadGridRow("Email Message", RMain.xmlServer.EmailReportMessage, "Rpt\Report-Message", "Text")
                    End If
				ElseIf RMain.xmlServer.ReportFile = "COLLECTION" Then
					' Collections pass an empty key for Application, unlike the other branches.
					LoadGridRow("Application", RMain.xmlServer.ItemApplication, "", "")
					LoadGridRow("On Completion", RMain.xmlServer.CollectionOnCompletion, "Rpt\CollectionOnCompletion", "List:,Send Email")
					If RMain.xmlServer.CollectionOnCompletion = "Send Email" Then
						LoadGridRow("Email to", RMain.xmlServer.EmailReportTo, "Rpt\ReportEmail", "")
						LoadGridRow("Attach Files", RMain.xmlServer.MailAttach, "Rpt\MailAttach", "Disk")
						LoadGridRow("Email CC", RMain.xmlServer.EmailReportToCC, "Rpt\Report-ToCC", "")
						LoadGridRow("Email BCC", RMain.xmlServer.EmailReportToBCC, "Rpt\Report-ToBCC", "")
						LoadGridRow("Email From", RMain.xmlServer.EmailReportFrom, "Rpt\Report-From", "")
						LoadGridRow("Email Subject", RMain.xmlServer.EmailReportSubject, "Rpt\Report-Subject", "")
						LoadGridRow("Email Message", RMain.xmlServer.EmailReportMessage, "Rpt\Report-Message", "Text")
					End If
				Else
					' The choice list holds only the current application.
					LoadGridRow("Application", RMain.xmlServer.ItemApplication, "Rpt\ItemApplication", "List:" & RMain.xmlServer.ItemApplication)
					LoadGridRow("Application File", RMain.xmlServer.ReportFile, "Rpt\ReportFile", "Disk")
				End If
				LoadGridRow("Description", RMain.xmlServer.ReportDesc, "Rpt\ReportDescription", "Text")
				' The volume and path rows appear only when MappedDrive is non-empty, though they
				' display MappedDriveVol and MappedDrivePath.
				If RMain.xmlServer.MappedDrive <> "" Then
					LoadGridRow("Mapped Drive", RMain.xmlServer.MappedDriveVol, "Rpt\MappedDriveVol", "Drive")
					LoadGridRow("Mapped Path", RMain.xmlServer.MappedDrivePath, "Rpt\MappedDrivePath", "")
				End If
				' Shows the path built by FindGroupPath from the stored ReportGroup while keeping
				' the Rpt\ReportGroup key.
				LoadGridRow("Assign to Project", RMain.xmlServer.FindGroupPath(RMain.xmlServer.ReportGroup), "Rpt\ReportGroup", "GroupList")
                ' Multirun destinations get no Retain Saved Data row.
                If RMain.xmlServer.ReportDestName <> "Multirun" Then
                    LoadGridRow("Retain Saved Data", RMain.xmlServer.RetainData, "Rpt\RetainData", "List:,No,Yes")
                End If
                LoadGridRow("Previous Run", RMain.xmlServer.LastRun, "", "")
				LoadGridRow("Previous Run Message", RMain.xmlServer.LastRunMsg, "", "Text")
				' Stored timings are formatted by DisplayTimeInterval before display.
				LoadGridRow("Previous Processing Time", DisplayTimeInterval(RMain.xmlServer.ReportLastTime), "", "")
				LoadGridRow("Average Processing", DisplayTimeInterval(RMain.xmlServer.ReportProcessAverage), "", "")
				LoadGridRow("Process Count", RMain.xmlServer.ReportProcessCount.ToString, "", "")
		End Select

		' Grid title, e.g. report "Sales" with ID 42 in section "When" gives "Sales (Schedule
		' ID=42) When".
		DisplayGrid(RMain.xmlServer.ReportName & " (Schedule ID=" & RMain.xmlServer.ReportID & ") " & sSection)

	End Sub

	''' <summary>
	''' Adds a grid row per parameter value. Pipe-separated values become separate rows and values
	''' containing "~" become From/To pairs.
	''' </summary>
	Private Sub DisplayParm(ByVal sRptID As String)
		Dim Icnt As Integer, J As Integer, K As Integer
		Dim sParam As String
		Dim saParam() As String

		Icnt = RMain.xmlServer.ParamCount(sRptID)
		' With zero parameters nothing is added, not even the blank-value or time-zone rows.
		If Icnt > 0 Then
			For J = 0 To Icnt - 1
				' Selects parameter J so the Parameter* properties read below describe it.
				RMain.xmlServer.FindParm(sRptID, J)
				Dim sParmType As String
				sParmType = RMain.xmlServer.ParameterValueType

				Dim sParmName As String
				' Wrapped as {?Name} so it can be compared directly with MultiRunParameter.
				sParmName = "{?" & RMain.xmlServer.ParameterName & "}"

				' For a multirun destination ("M"), the parameter named as the multirun parameter
				' is left out of the grid, and "*ALL*" leaves out every parameter.
				If Not (RMain.xmlServer.ReportDest = "M" And (RMain.xmlServer.MultiRunParameter = sParmName Or RMain.xmlServer.MultiRunParameter = "*ALL*")) Then
					If Not RMain.xmlServer.ParameterValue = "" Then
						' For example "1~10|20" splits into "1~10" and "20".
						saParam = Split(RMain.xmlServer.ParameterValue, "|")
						For Each sParam In saParam
							K = sParam.IndexOf("~")
							' K > 0 needs "~" after the first character, so "1~10" gives From/To
							' rows while "~10" falls to the single-value row unchanged. Empty
							' pieces, e.g. from a trailing "|", add nothing.
							If K > 0 And sParam <> "" Then
								' Several ranges for one parameter produce rows that share the
								' same From and To keys.
								LoadGridRow(sParmName & " From", GetStartRange(sParam), "Parm\" & sParmName & " From", sParmType)
								LoadGridRow(sParmName & " To", GetEndRange(sParam), "Parm\" & sParmName & " To", sParmType)
							ElseIf sParam <> "" Then
								LoadGridRow(sParmName, sParam, "Parm\" & sParmName, sParmType)
							End If
						Next
					ElseIf RMain.xmlServer.ParameterRange = "RangeValue" Then
						LoadGridRow(sParmName & " From", "", "Parm\" & sParmName & " From", sParmType)
						LoadGridRow(sParmName & " To", "", "Parm\" & sParmName & " To", sParmType)
					Else
						LoadGridRow(sParmName, RMain.xmlServer.ParameterValue, "Parm\" & sParmName, sParmType)
					End If
				End If
			Next J
            ' Shows the boolean as the Yes/No list value.
            If RMain.xmlServer.EnableBlankParamVal = True Then
                LoadGridRow("Permit Blank Values", "Yes", "Rpt\EnableBlankParamVal", "List:Yes,No")
            Else
                LoadGridRow("Permit Blank Values", "No", "Rpt\EnableBlankParamVal", "List:Yes,No")
            End If
            ' The time-zone row appears only when TimeZoneCount is positive.
            If RMain.xmlServer.TimeZoneCount > 0 Then
                LoadGridRow("Dynamic Time Zone", RMain.xmlServer.ReportDynamicTimeZone, "Rpt\ReportDynamicTimeZone", "TimeZone")
            End If
		End If
    End Sub

	Private Sub DisplayMultiRun(ByVal sID As String)
		Dim Node As System.Windows.Forms.TreeNode = tvSchedule.SelectedNode
		Dim sValue As String
		sValue = Node.Tag.ToString
		' Returns before clearing the grid when the selected node's tag is not a Multirun node, so
		' the grid keeps its previous rows.
		If Not sValue.StartsWith("Multirun") Then Return

		ClearGridTable()

		' LoadMultiRun reads MultiRunFile and ReportID from xmlServer, so the report must be
		' loaded first.
		RMain.xmlServer.GetReportID(sID)
		CurrentReportID = sID

		LoadMultiRun(Node)
	End Sub

    Private Sub LoadMultiRun(ByVal Node As System.Windows.Forms.TreeNode)
        Dim Icnt As Integer, sReportTitle As String
        Dim sNewNode As System.Windows.Forms.TreeNode
        Dim sLine As String
        Dim sNames() As String

        ' wipe out the old data
        Node.Nodes.Clear()

        ' A missing multirun file is created empty so it can be read. If creation throws, the
        ' error is written to the web trace and the node is left with no children, not even "New".
        If IO.File.Exists(RMain.xmlServer.MultiRunFile) = False Then
            Try
                PutFileString(RMain.xmlServer.MultiRunFile, "")
            Catch ex As Exception
                RMain.xmlServer.SaveWebTrace("Error in LoadMultirun<br>" & ex.Message & "<br>" & ex.StackTrace)
                Exit Sub
            End Try
        End If

        ' Child tags hold indexes into this array, so it must stay in step with the tree until
        ' reloaded.
        sCurrentMultiArray = GetFileArray(RMain.xmlServer.MultiRunFile)

        'now load multirun information from the array
        For Icnt = 0 To UBound(sCurrentMultiArray)
            'tell the user if this line is indeed commented out
            If sCurrentMultiArray(Icnt).Length > 2 Then
                sLine = sCurrentMultiArray(Icnt).Substring(0, 2)
            Else
                sLine = ""
            End If
            If sLine = "//" Then
                ' Commented lines show the text after "//" with image 7. The tag
                ' "MultiLine:<ReportID>.<index>" points back to the line's array position.
                sNewNode = AddNodeToTree(Node, sCurrentMultiArray(Icnt).Substring(2), "MultiLine:" & RMain.xmlServer.ReportID & "." & Icnt.ToString, 7, 7)
            Else
                sNames = Split(sCurrentMultiArray(Icnt), ",")
                ' Active lines need exactly six comma-separated fields (UBound 5). Any other line
                ' is skipped but still uses up its index, and a comma inside quotes still splits a
                ' field.
                If UBound(sNames) = 5 Then
                    ' The second field, with quotes stripped, is passed to GetMultiRunName to get
                    ' the node text.
                    sReportTitle = GetMultiRunName(StripQuotes(sNames(1)))
                    sNewNode = AddNodeToTree(Node, sReportTitle, "MultiLine:" & RMain.xmlServer.ReportID & "." & Icnt.ToString, 19, 19)
                End If
            End If
        Next

        ' saves the multirunfile for our current file
        sCurrentMultiRunFile = RMain.xmlServer.MultiRunFile

        ' The "New" entry is always added last, with a tag that holds only the report ID.
        sNewNode = AddNodeToTree(Node, "New", "NewMultiLine:" & RMain.xmlServer.ReportID, 18, 18)

        If Node.IsExpanded = False Then Node.Expand()
    End Sub

End Class
