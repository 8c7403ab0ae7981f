' Turns a loaded Crystal Reports document into its outputs: a disk export in a chosen format, an
' email carrying that export, a print run, or a multi-run in which each line of a control file
' repeats one of these. ProcessCrystal is the entry point. It loads the report into the shared
' crDoc, applies login and parameters, then routes by destination code to DoExport, DoMail,
' DoPrinter or ProcessMultiRun, and closes the document at the end. Each step reports through the
' shared ServerProcess string, and later steps check whether it starts with "ERROR" before going
' on. CurrentPageCount and CollectionReportList are also shared and are filled by the export and
' print steps.
Imports System.Xml
Imports System.IO
Imports System.Drawing.Printing

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Imports Elletra.StaticElletra
Imports cViewCLASS.clsCViewMAIL

Partial Public Class clsSchedule

    ''' <summary>
    ''' Exports crDoc to sLocation, picking the export type from a format name compared
    ''' case-insensitively. Export failures are caught and written into ServerProcess rather than
    ''' thrown, so callers must inspect that string afterwards. The page count is read from the
    ''' format engine whether or not the export worked, and becomes 0 if that query throws.
    ''' </summary>
    Private Sub DoExport(ByVal sFormat As String, ByVal sLocation As String)
        Dim xOptions As ExportOptions = New ExportOptions()
        Dim DDO As New CrystalDecisions.Shared.DiskFileDestinationOptions

        ' An empty location stops before any export and leaves CurrentPageCount as it was.
        If sLocation = "" Then
            ServerProcess = "ERROR processing report:  No Output file specified"
            Exit Sub
        End If
        ' Set for every format, but only the native-report and HTML branches depend on it, because
        ' they call Export() with destination options instead of ExportToDisk.
        crDoc.ExportOptions.ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
        Try
            Select Case sFormat.ToLower
                Case "crystal report"
                    DDO.DiskFileName = sLocation
                    crDoc.ExportOptions.DestinationOptions = DDO
                    crDoc.ExportOptions.ExportFormatType = CrystalDecisions.Shared.ExportFormatType.CrystalReport
                    crDoc.Export()

                Case "excel worksheet"
                    crDoc.ExportToDisk(ExportFormatType.Excel, sLocation)

                Case "excel data", "excel record"
                    crDoc.ExportToDisk(ExportFormatType.ExcelRecord, sLocation)

                Case "rich text"
                    crDoc.ExportToDisk(ExportFormatType.RichText, sLocation)

                Case "tab separated text"
                    crDoc.ExportToDisk(ExportFormatType.TabSeperatedText, sLocation)

                Case "csv file"
                    crDoc.ExportToDisk(ExportFormatType.CharacterSeparatedValues, sLocation)

                ' HTML gets only the bare file name here, and DoHTMLExport supplies the folder
                ' through its base folder setting and then performs the export. "html document"
                ' uses HTML32 and "dhtml document" uses HTML40.
                Case "html document"
                    DDO.DiskFileName = System.IO.Path.GetFileName(sLocation)
                    crDoc.ExportOptions.DestinationOptions = DDO
                    crDoc.ExportOptions.ExportFormatType = CrystalDecisions.Shared.ExportFormatType.HTML32

                    DoHTMLExport(sLocation)
                Case "dhtml document"
                    DDO.DiskFileName = System.IO.Path.GetFileName(sLocation)
                    crDoc.ExportOptions.DestinationOptions = DDO
                    crDoc.ExportOptions.ExportFormatType = CrystalDecisions.Shared.ExportFormatType.HTML40
                    DoHTMLExport(sLocation)

                Case "ms word doc"
                    crDoc.ExportToDisk(ExportFormatType.WordForWindows, sLocation)

                Case "acrobat file"
                    crDoc.ExportToDisk(ExportFormatType.PortableDocFormat, sLocation)

                Case "text file"
                    crDoc.ExportToDisk(ExportFormatType.Text, sLocation)


                ' Uses the same Text export type as "text file", so both names give the same
                ' output format.
                Case "paginated text"
                    crDoc.ExportToDisk(ExportFormatType.Text, sLocation)

                ' An unknown format name is not reported as an error. It is logged when debugging
                ' is on, and the report is saved in native Crystal format at the given location.
                Case Else
                    If ServerDebug > 0 Then WriteEventError("cViewSERVER", "Invalid Format Selected - " & sFormat)
                    crDoc.ExportToDisk(ExportFormatType.CrystalReport, sLocation)
            End Select
        Catch Ex As Exception
            If ServerDebug > 0 Then WriteEventError("cViewSERVER", "Error with export to " & sLocation & "  error =" & Ex.Message)
            ServerProcess = "ERROR processing report: " & Ex.Message
        End Try
        ' This runs after the export attempt, so it also replaces the page count that DoHTMLExport
        ' took from the HTML options.
        Try
            CurrentPageCount = crDoc.FormatEngine.GetLastPageNumber(New CrystalDecisions.Shared.ReportPageRequestContext())
        Catch Ex As Exception
            CurrentPageCount = 0
        End Try
    End Sub

    ''' <summary>
    ''' Writes an HTML export with xmlDir\html as its base folder. Before writing, it passes two
    ''' paths to CreateEmptyFolder with HTMLDeleteMask and logs any positive count returned. For
    ''' example, with ReportFile "C:\r\Sales.rpt" and sLoc "D:\out\s.html", the first path is
    ''' xmlDir\html\Sales\s.html. It expects DoExport to have set crDoc's destination and format
    ''' type already.
    ''' </summary>
    Private Sub DoHTMLExport(ByVal sLoc As String)
        Dim HTMLS As CrystalDecisions.Shared.HTMLFormatOptions
        Dim DelCount As Integer
        Dim CleanOut As String

        HTMLS = New CrystalDecisions.Shared.HTMLFormatOptions

        CleanOut = xmlDir & "\html\" & Path.GetFileNameWithoutExtension(ReportFile) & "\" & Path.GetFileName(sLoc)
        DelCount = CreateEmptyFolder(CleanOut, HTMLDeleteMask)
        If DelCount > 0 Then AddLog(CurrentlyProcessingID, Now, Now, DelCount.ToString & " files deleted from " & CleanOut, 0)
        DelCount = CreateEmptyFolder(sLoc, HTMLDeleteMask)
        If DelCount > 0 Then AddLog(CurrentlyProcessingID, Now, Now, DelCount.ToString & " files deleted from " & sLoc, 0)

        HTMLS.HTMLFileName = Path.GetFileName(sLoc)
        HTMLS.HTMLBaseFolderName = xmlDir & "\html"
        If ServerDebug > 0 Then WriteEventLog("cViewSERVER", "ReportID=" & CurrentlyProcessingID & " HTML FileName=" & HTMLS.HTMLFileName & " BaseFolder=" & HTMLS.HTMLBaseFolderName)
        ' Any HTMLPages value other than exactly "One Page" produces separate pages, and the page
        ' navigator links them.
        If HTMLPages = "One Page" Then
            HTMLS.HTMLEnableSeparatedPages = False
        Else
            HTMLS.HTMLEnableSeparatedPages = True
        End If
        HTMLS.HTMLHasPageNavigator = True
        crDoc.ExportOptions.FormatOptions = HTMLS
        crDoc.Export()
        ' Read from the options after Export. DoExport queries the format engine again once this
        ' method returns.
        CurrentPageCount = HTMLS.LastPageNumber
        FixHTMLImages(xmlDir & "\html\" & Path.GetFileNameWithoutExtension(ReportFile), sLoc)
    End Sub

    ''' <summary>
    ''' Builds a message on clsCViewMAIL and either sends it at once or writes it to a queue file,
    ''' depending on SMTPMethod. Each failed precondition writes its reason into ServerProcess and
    ''' returns without throwing. The only silent return is when there is neither an output file nor
    ''' an extra attachment.
    ''' </summary>
    Private Sub DoMail(ByVal sFmt As String, ByVal sFileLocation As String, ByVal sTo As String, _
     ByVal sCC As String, ByVal sBCC As String, ByVal sSubject As String)
        Dim msgMail As New clsCViewMAIL
        Dim sFrom As String
        Dim sAtch As String

        ' *** Check if Email is required
        If sFileLocation = "" And MailAttach = "" Then Exit Sub
        ' A suspended mail method is reported without the "ERROR" prefix, so callers' error checks
        ' do not treat it as an error.
        If SMTPMethod = "Suspended" Then
            ServerProcess = "SMTP Supsended. Cannot send to " & sTo
            Exit Sub
        End If
        ' *** Check that there is a Mail to address
        If sTo = "" Then
            ServerProcess = "ERROR : No address to send email to"
            Exit Sub
        End If
        ' *** Check for email server
        If SMTPServer = "" Then
            ServerProcess = "ERROR: No SMTP Server specified"
            Exit Sub
        End If
        ' *** Find the from email address
        If EmailReportFrom <> "" Then
            sFrom = EmailReportFrom
        Else
            sFrom = SMTPFrom
        End If
        ' *** Check that the from address exists
        If sFrom = "" Then
            ServerProcess = "ERROR: No From address specified"
            Exit Sub
        End If
        ' The per-report sender takes precedence over the server-wide SMTPFrom, and the only
        ' format check is for an "@".
        If sFrom.IndexOf("@") = -1 Then
            ServerProcess = "ERROR: Invalid From address specified"
            Exit Sub
        End If

        Try
            msgMail.ClearMsg()
            msgMail.Server = SMTPServer
            msgMail.iPort = SMTPPort
            msgMail.MsgFrom = sFrom
            ' *** check for SMTP user and password
            If SMTPUser <> "" Then
                msgMail.User = SMTPUser
                msgMail.Password = SMTPPassword
            End If
            ' Recipient lists are semicolon-separated and go through CheckListString before use.
            ' Empty CC and BCC are passed the same way.
            msgMail.MsgTo = CheckListString(sTo, ";")
            msgMail.MsgCC = CheckListString(sCC, ";")
            msgMail.MsgBCC = CheckListString(sBCC, ";")
            If sSubject <> "" Then
                msgMail.MsgSubject = sSubject
            Else
                msgMail.MsgSubject = ReportName
            End If
            msgMail.MsgBody = CheckText(EmailReportMessage)

            ' HTML exports write a .html file plus supporting files, so the whole folder is
            ' attached rather than a single file.
            If sFmt.ToLower = "html document" Or sFmt.ToLower = "dhtml document" Then
                ' The export path's extension is forced to .html so that it names the main page.
                ' With "In Body", that page is also sent as the HTML body, on top of the folder
                ' attachment.
                sFileLocation = Path.ChangeExtension(sFileLocation, "html")
                msgMail.FolderAttach = Path.GetDirectoryName(sFileLocation)
                If EMailAttach = "In Body" Then
                    msgMail.HTMLBodyFile = sFileLocation
                    msgMail.MsgFormat = "HTML"
                End If
            Else
                ' Only a plain "text file" export can be placed in the body. For any other format,
                ' "In Body" is ignored and the file is attached instead.
                If EMailAttach = "In Body" And sFmt.ToLower = "text file" Then
                    msgMail.MsgBody = GetFileString(sFileLocation)  ' Add the file direct to the body
                Else
                    ' The attachment list is pipe-separated, with the export first and then
                    ' MailAttach after CheckFile. A "*" anywhere in the list hands the whole list
                    ' to FileWildCardNames.
                    sAtch = sFileLocation & "|" & CheckFile(MailAttach)
                    If sAtch.IndexOf("*") >= 0 Then sAtch = FileWildCardNames(sAtch)
                    msgMail.MsgAttach = sAtch
                End If
            End If

            ' "cViewSERVER" sends straight to the SMTP server. "cViewMAIL" writes the message to a
            ' numbered XML file in the outbox from MailFileName.
            If SMTPMethod = "cViewSERVER" Then
                msgMail.SendMsg()
            ElseIf SMTPMethod = "cViewMAIL" Then
                If SMTPUser <> "" Then
                    msgMail.User = SMTPUser
                    msgMail.Password = SMTPPassword
                End If
                msgMail.SaveMsg(MailFileName())
            End If
            ServerProcess = "Report emailed to " & sTo
        Catch ex As Exception
            ServerProcess = "ERROR sending mail to " & sTo & " : " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first free name from Mail10000.xml to Mail99999.xml in an Outbox folder beside
    ''' the cViewMAIL executable. For example, if Mail10000.xml and Mail10001.xml exist, it returns
    ''' Mail10002.xml. When every name is taken, the error is logged and the last name tried,
    ''' Mail99999.xml, is returned.
    ''' </summary>
    Private Function MailFileName() As String
        Dim iCount As Integer
        Dim OutFile As String = ""
        Dim sMailExe As String
        Dim OutboxFolder As String

        sMailExe = GetFeatureEXE("cViewMAIL")
        If sMailExe = "" Then
            AddLog("cViewMAIL", Now, Now, "ERROR: Cannot find cViewMAIL application", 0)
        End If
        OutboxFolder = Path.GetDirectoryName(sMailExe) & "\Outbox"
        iCount = 10000
        Do
            OutFile = OutboxFolder & "\Mail" & iCount & ".xml"
            If Not File.Exists(OutFile) Then
                Return OutFile
            End If
            iCount += 1
        Loop While iCount <= 99999
        AddLog("cViewMAIL", Now, Now, "ERROR: Mail processing folder is full", 0)
        Return OutFile
    End Function


    ''' <summary>
    ''' Prints crDoc to each printer in a semicolon-separated list and logs each step to printer.log
    ''' under xmlDir. sLog carries the log text built so far, and each WriteLogMessage call
    ''' reassigns it with the returned value.
    ''' </summary>
    Private Sub DoPrinter(ByVal sPrinter As String)
        Dim sLogFile As String = xmlDir & "\Log\printer.log"
        Dim sLog As String
        Dim sSelect As String
        Dim sPrinters() As String

        sLog = DateTimeFormat(Now) & " cViewSERVER Printer Processing Log"

        If sPrinter = "" Then
            sLog = WriteLogMessage(sLogFile, sLog, "ERROR : No Printer selected", WriteEventFiles)
            ServerProcess = "ERROR : No Printer selected"
            Exit Sub
        Else
            Try
                sLog = WriteLogMessage(sLogFile, sLog, "Setting Orientation to " & PrinterOrientation, WriteEventFiles)
                ' Orientation is set once and applies to every printer in the list. Unrecognised
                ' values fall back to the default orientation.
                Select Case PrinterOrientation
                    Case "", "Default" : crDoc.PrintOptions.PaperOrientation = PaperOrientation.DefaultPaperOrientation
                    Case "Portrait" : crDoc.PrintOptions.PaperOrientation = PaperOrientation.Portrait
                    Case "Landscape" : crDoc.PrintOptions.PaperOrientation = PaperOrientation.Landscape
                    Case Else : crDoc.PrintOptions.PaperOrientation = PaperOrientation.DefaultPaperOrientation
                End Select
                sPrinters = Split(CheckListString(sPrinter, ";"), ";")
                ' Printers are used in list order. The first printer that is not found ends the
                ' method, so printers earlier in the list have already printed and later ones are
                ' skipped.
                For Each sSelect In sPrinters
                    If PrinterExists(sSelect) = True Then
                        sLog = WriteLogMessage(sLogFile, sLog, "Setting Printer to " & sSelect, WriteEventFiles)
                        crDoc.PrintOptions.PrinterName = sSelect
                        sLog = WriteLogMessage(sLogFile, sLog, "Printing to Printer", WriteEventFiles)
                        ' Prints one copy, collated, from page 1 to page 99999, which covers every
                        ' page of any report up to that length.
                        crDoc.PrintToPrinter(1, True, 1, 99999)
                    Else
                        ServerProcess = "ERROR - cannot find printer=" & sSelect
                        sLog = WriteLogMessage(sLogFile, sLog, "ERROR - cannot find printer=" & sSelect, WriteEventFiles)
                        Exit Sub
                    End If
                Next
            Catch Ex As Exception
                ServerProcess = "ERROR printing to " & sPrinter & " : " & Ex.Message
                sLog = WriteLogMessage(sLogFile, sLog, "Error: " & Ex.Message, WriteEventFiles)
            End Try
        End If
        ' Reached after a successful run or a caught print exception, but not after a missing
        ' printer, which returns earlier.
        Try
            CurrentPageCount = crDoc.FormatEngine.GetLastPageNumber(New CrystalDecisions.Shared.ReportPageRequestContext())
            sLog = WriteLogMessage(sLogFile, sLog, "Page count is " & CurrentPageCount.ToString, WriteEventFiles)
        Catch Ex As Exception
            sLog = WriteLogMessage(sLogFile, sLog, "Error Calculating Page count. " & Ex.Message, WriteEventFiles)
            CurrentPageCount = 0
        End Try
        sLog = WriteLogMessage(sLogFile, sLog, "Printer processing completed", WriteEventFiles)
    End Sub


    '
    '  This routine reads in the different parameters and formats and sends or mails outputs as 
    '  per the multi-run file
    '
    Private Sub ProcessMultiRun(ByVal iStartItem As Integer)
        ' Each control line holds six comma-separated fields: a parameter name or *ALL*, the
        ' parameter value, a destination code, a format, a disk path or address or printer, and a
        ' mail subject.
        Dim iCount As Integer
        Dim sActLine As String
        Dim sFile() As String
        Dim iPos As Integer
        Dim iBrace As Integer
        Dim sLoc As String
        Dim sStr As String
        Dim asItem() As String
        Dim iLine As Integer
        Dim i As Integer
        Dim dtLineStart As Date

        If Not File.Exists(MultiRunFile) Then
            AddLog(ReportID, Now, Now, "ERROR: Cannot Find Multirun Control file=" & MultiRunFile, 0)
            Exit Sub
        End If
        AddLog(ReportID, Now, Now, "Multirun started", 0)
        ' Unlike ProcessCrystal, saved data is refreshed here regardless of RetainData.
        If crDoc.HasSavedData Then crDoc.Refresh()
        sFile = GetFileArray(MultiRunFile)

        iCount = 0
        ' iStartItem is a zero-based index into the file's lines. iPos is the one-based line
        ' number used in log text and output folder names.
        For iLine = iStartItem To UBound(sFile)
            dtLineStart = Now
            iPos = iLine + 1
            ' Only lines longer than two characters can count as comments. A bare "//" therefore
            ' fails the field-count check below and is logged as invalid.
            If sFile(iLine).Length > 2 Then
                sActLine = sFile(iLine).Substring(0, 2)
            Else
                sActLine = ""
            End If
            If sFile(iLine) <> "" And sActLine <> "//" Then
                ' Splitting happens before quotes are stripped, so a comma inside a quoted value
                ' still splits the line and makes it invalid.
                asItem = Split(sFile(iLine), ",")
                ' Invalid lines are skipped and do not add to iCount.
                If UBound(asItem) <> 5 Then
                    AddLog(ReportID, Now, Now, "ERROR; Line " & iPos.ToString & " invalid in Multirun File", 0)
                    Continue For
                End If
                For i = 0 To 5
                    asItem(i) = StripQuotes(asItem(i))
                Next
                ' *ALL* packs several {name}value pairs into the value field. For "{A}1{B}2", the
                ' first "}" is at 2 and the next "{" is at 4, so {A} gets "1" and the string
                ' becomes "{B}2". No "{" is found from index 2 after that, so {B} gets "2" and the
                ' loop ends. The "{" search starts at index 2 to skip the current pair's own
                ' opening brace.
                If asItem(0) = "*ALL*" Then
                    sActLine = ""
                    sStr = asItem(1)
                    i = sStr.IndexOf("}")
                    Do Until i < 0
                        iBrace = sStr.IndexOf("{", 2)
                        If iBrace < 0 Then
                            EditParmValue(ReportID, sStr.Substring(0, i + 1), sStr.Substring(i + 1))
                            i = -1
                        Else
                            EditParmValue(ReportID, sStr.Substring(0, i + 1), sStr.Substring(i + 1, iBrace - i - 1))
                            sStr = sStr.Substring(iBrace)
                            i = sStr.IndexOf("}")
                        End If
                    Loop
                Else
                    EditParmValue(ReportID, asItem(0), asItem(1))
                End If
                ' Applies this line's edited values to the report before its output is produced.
                ProcessParameters(ReportID)
                ' Reset so that a line whose output step returns early logs zero pages rather than
                ' the previous line's count.
                CurrentPageCount = 0
                ' Destination codes are matched case-sensitively. An unrecognised code produces no
                ' output and no log entry, but the line still counts as processed.
                Select Case asItem(2)
                    Case "D", "Disk File", "Disk"
                        ' ***
                        ' *** Disk File Destination
                        ' ***
                        sLoc = CheckFile(asItem(4))
                        DoExport(asItem(3), sLoc)
                        ' Disk outputs are appended to the pipe-separated CollectionReportList.
                        If CollectionReportList = "" Then
                            CollectionReportList = sLoc
                        Else
                            CollectionReportList = CollectionReportList & "|" & sLoc
                        End If
                        AddLog(ReportID, dtLineStart, Now, "Multirun has processed line=" & iPos.ToString & " Disk=" & sLoc, CurrentPageCount)
                    Case "E", "EMail"
                        ' ***
                        ' *** EMail File Destination
                        ' ***
                        If MultiRunAttach = "" Then
                            MultiRunAttach = System.IO.Path.GetFileNameWithoutExtension(ReportFile) & ".rpt"
                        End If
                        MultiRunAttach = CheckExt(MultiRunAttach, asItem(3))
                        ' Each email line exports into its own folder. For example, the fifth
                        ' control line uses xmlDir\Output\MultiRun\Run0005.
                        sLoc = xmlDir & "\Output\MultiRun\Run" & iPos.ToString("0000") & "\" & MultiRunAttach
                        CreateEmptyFolder(sLoc, HTMLDeleteMask)
                        sLoc = CheckFile(sLoc)
                        DoExport(asItem(3), sLoc)
                        ' Mail is skipped whenever ServerProcess starts with "ERROR".
                        If ServerProcess.StartsWith("ERROR") = False Then DoMail(asItem(3), sLoc, asItem(4), "", "", asItem(5))
                        AddLog(ReportID, dtLineStart, Now, "Multirun has processed line=" & iPos.ToString & " Email=" & sLoc, CurrentPageCount)
                    Case "P", "Printer"
                        ' ***
                        ' *** Printer Destination
                        ' ***
                        DoPrinter(asItem(4))
                        sLoc = asItem(4)
                        AddLog(ReportID, dtLineStart, Now, "Multirun has processed line=" & iPos.ToString & " Printer=" & sLoc, CurrentPageCount)
                End Select
                iCount += 1
            End If
        Next
        ' The final status reports how many lines were processed and replaces whatever status the
        ' last line left.
        ServerProcess = "Multirun completed. " & iCount.ToString & " lines processed in multirun file"
    End Sub

    ''' <summary>
    ''' A load failure is reported through ServerProcess and leaves crDoc as a new document that
    ''' holds no report.
    ''' </summary>
    Public Sub LoadCrystal(ByVal sFile As String)

        ' A new document is created on every load, replacing any previous one, which is closed.
        UnloadCrystal()
        crDoc = New ReportDocument
        Try
            crDoc.Load(sFile)
        Catch Ex As Exception
            ServerProcess = "ERROR: Cannot load report (" & sFile & ") " & Ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' When no document is loaded, this only sets the field to Nothing.
    ''' </summary>
    Public Sub UnloadCrystal()
        If crDoc IsNot Nothing Then crDoc.Close()
        crDoc = Nothing
    End Sub

    ''' <summary>
    ''' Runs one schedule entry end to end. The report must load before saved data is refreshed,
    ''' login comes before parameters are applied, and the output path goes through CheckExt and
    ''' CheckFile before any destination uses it. If ServerProcess is still empty at the end, it
    ''' becomes a success message naming the destination, and the document is then closed.
    ''' </summary>
    Public Sub ProcessCrystal()

        Dim sSource As String = ""
        Dim sDest As String = ""

        If Not File.Exists(ReportFile) Then
            ServerProcess = "ERROR: Cannot find file=" & ReportFile
            Exit Sub
        End If

        If MappedDrive <> "" Then
            Try
                ' The drive mapping command is started without waiting for it to finish. Only a
                ' failure to start it is reported, and that ERROR status ends processing right
                ' after the report loads.
                System.Diagnostics.Process.Start("Net", "Use " & MappedDrive)
            Catch ex As Exception
                ServerProcess = "ERROR while creating mapped drive: " & ex.Message
            End Try
        End If
        LoadCrystal(ReportFile)

        If ServerProcess.StartsWith("ERROR") Then Exit Sub
        ' Saved data is refreshed unless RetainData is exactly "Yes".
        If crDoc.HasSavedData And RetainData <> "Yes" Then
            crDoc.Refresh()
        End If
        LoginDatabase()
        ProcessParameters(ReportID)
        If ServerProcess.StartsWith("ERROR") Then
            Exit Sub
        End If
        ReportLocation = CheckExt(ReportLocation, ReportFormat)
        sSource = CheckFile(ReportLocation)

        Select Case ReportDest
            Case "D"
                ' *******************************************************************************************
                '     Exporting DISK File Only
                ' *******************************************************************************************
                DoExport(ReportFormat, sSource)
                sDest = sSource
                If CollectionReportList = "" Then
                    CollectionReportList = sSource
                Else
                    CollectionReportList = CollectionReportList & "|" & sSource
                End If
            Case "E"
                ' *******************************************************************************************
                '     Exporting EMAIL 
                ' *******************************************************************************************
                DoExport(ReportFormat, sSource)
                ' Mail goes out only after a successful export, and the destination recorded is
                ' the To list.
                If ServerProcess.StartsWith("ERROR") = False Then
                    DoMail(ReportFormat, sSource, EmailReportTo, EmailReportToCC, EmailReportToBCC, CheckText(EmailReportSubject))
                    sDest = EmailReportTo
                End If
            Case "P"
                ' *******************************************************************************************
                '     Exporting Direct to Printer
                ' *******************************************************************************************
                DoPrinter(ReportPrinter)
                ' A print that left no status gets its own message, so the generic success message
                ' below does not apply.
                If ServerProcess = "" Then ServerProcess = "Successful print to: " & ReportPrinter
                sDest = ReportPrinter
            Case "M"
                ' *******************************************************************************************
                '     MultiRun to Printer/Disk/Email
                ' *******************************************************************************************
                ProcessMultiRun(MultiRunStart)
                sDest = "(Multiple destinations)"
            ' An unknown destination code is reported without the "ERROR" prefix.
            Case Else
                ServerProcess = "Invalid Report Destination Selected (" & ReportDest & ")"
        End Select
        If ServerProcess = "" Then ServerProcess = "Successful result send to: " & sDest
        UnloadCrystal()
    End Sub

End Class
