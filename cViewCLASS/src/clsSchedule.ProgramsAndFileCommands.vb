' Runs the schedule items that are not reports. It hands a report to an external program through a
' generated key=value batch file, starts batch programs and XML files, and carries out the copy,
' move, rename, delete and directory-listing file commands. It also sends mail messages. Each
' routine reads the item settings held in shared clsSchedule fields and reports its outcome by
' setting ServerProcess, and some also log through AddLog. File names pass through CheckFile,
' which expands %c collection tags, then date and report-name placeholders, and finally turns ;
' and , into | so one value can carry several paths. External programs run synchronously, so the
' calling thread waits for each one to exit.
Option Strict Off
Option Explicit On

Imports System.Math
Imports Chelsea.StaticChelsea
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports cViewCLASS.clsCViewDoc


Partial Public Class clsSchedule
    ''' <summary>
    ''' Writes the report's settings into a batch file, starts the program registered for
    ''' ItemApplication with that file, and waits for it to finish before clearing the
    ''' currently-processing values.
    ''' </summary>
    Private Sub ProcesscViewBATCH()

        ' An empty result means no program is registered for ItemApplication, so the item is
        ' logged as an error and nothing is written or started.
        Dim ExeFile As String = GetFeatureEXE(ItemApplication)

        Dim hProcess As Process
        Dim sBatchFile As String = ""
        Dim hWriter As System.IO.StreamWriter
        Dim sMessageFile As String
        Dim sFileName As String

        If ExeFile = "" Then
            AddLog(CurrentlyProcessingID, Now(), Now(), "ERROR: Cannot find application for " & ItemApplication, 0)
            Exit Sub
        End If

        If IO.File.Exists(ExeFile) = False Then
            AddLog(CurrentlyProcessingID, Now(), Now(), "ERROR: Cannot find " & ExeFile, 0)
            Exit Sub
        End If

        Try
            'Create batch file
            sBatchFile = xmlDir & "\batch\" & ReportID & ".txt"
            ' The batch file is named after ReportID, so a later run of the same report truncates
            ' and rewrites the previous file.
            hWriter = New System.IO.StreamWriter(sBatchFile)
            ' Each line is a key=value pair for the started program, and optional keys are written
            ' only when their setting is non-empty or non-zero.
            hWriter.WriteLine("comment=cViewSERVER will process report " & ReportID & " using " & ItemApplication)
            hWriter.WriteLine("RemoteID=" & ReportID)
            hWriter.WriteLine("Report=" & ReportFile)
            hWriter.WriteLine("Format=" & ReportFormat)
            hWriter.WriteLine("MailServer=" & SMTPServer)
            hWriter.WriteLine("MailFrom=" & SMTPFrom)
            hWriter.WriteLine("RemoteFolder=" & xmlDir & "\Remote\")
            If NoRecords <> "" Then hWriter.WriteLine("NoRecords=" & NoRecords)
            If EmailNotifyTo <> "" Then hWriter.WriteLine("NotifyTo=" & EmailNotifyTo)
            If EmailErrorTo <> "" Then hWriter.WriteLine("ErrorTo=" & EmailErrorTo)
            hWriter.WriteLine("MonthLength=" & MonthLength.ToString)
            hWriter.WriteLine("YearStart=" & DateFormat(YearStart))
            If TodayAdjust <> 0 Then hWriter.WriteLine("TodayAdjust=" & TodayAdjust.ToString)
            ' A MonthLength of zero leaves PeriodOne, PeriodOneLY and PeriodOneNY out of the file.
            If MonthLength <> 0 Then
                hWriter.WriteLine("PeriodOne=" & DateFormat(PeriodOne))
                hWriter.WriteLine("PeriodOneLY=" & DateFormat(PeriodOneLY))
                hWriter.WriteLine("PeriodOneNY=" & DateFormat(PeriodOneNY))
            End If
            ' ParamList supplies the report's parameter lines as one string, which is written
            ' unchanged.
            If ParamCount(ReportID) > 0 Then hWriter.WriteLine(ParamList(ReportID))

            ' CheckExt writes back into the shared ReportLocation field. For a location of
            ' Out\%r_%y.doc with ReportFormat Acrobat File, CheckExt gives Out\%r_%y.pdf, and
            ' CheckFile then expands it to the report name followed by the yyyyMMdd date, as a
            ' .pdf.
            ReportLocation = CheckExt(ReportLocation, ReportFormat)
            sFileName = CheckFile(ReportLocation)

            'Diskfile format options
            If TextFormatCPI <> "" Then hWriter.WriteLine("TextFormatCPI=" & TextFormatCPI)
            If TextFormatPage <> "" Then hWriter.WriteLine("TextFormatPage=" & TextFormatPage)

            'Destination options
            Select Case ReportDest
                ' D writes to disk, E writes to disk and emails, P prints and M names a multirun
                ' file. Any other code writes no destination line.
                Case "D"
                    hWriter.WriteLine("Disk=" & sFileName)
                Case "E"
                    hWriter.WriteLine("Disk=" & sFileName)
                    hWriter.WriteLine("EMail=" & EmailReportTo)
                    If EmailReportSubject <> "" Then
                        hWriter.WriteLine("EMailSubject=" & EmailReportSubject)
                    Else
                        ' Without a configured subject, the report name becomes the subject.
                        hWriter.WriteLine("EMailSubject=" & ReportName)
                    End If
                    If EmailReportMessage <> "" Then
                        ' The message body goes into its own .msg file beside the batch file and
                        ' only its path is written, so line breaks in the message cannot split the
                        ' key=value lines.
                        sMessageFile = xmlDir & "\batch\" & ReportID & ".msg"
                        PutFileString(sMessageFile, EmailReportMessage)
                        hWriter.WriteLine("MessageBodyFile=" & sMessageFile)
                    End If
                Case "P"
                    hWriter.WriteLine("Printer=" & ReportPrinter)
                Case "M"
                    hWriter.WriteLine("Multirun=" & MultiRunFile)
                    If MultiRunSuccessTo <> "" Then hWriter.WriteLine("MultiRunSuccessTo=" & MultiRunSuccessTo)
                    If MultiRunErrorTo <> "" Then hWriter.WriteLine("MultiRunErrorTo=" & MultiRunErrorTo)
            End Select

            ' Closing the writer before the program starts flushes the whole content to disk.
            hWriter.Close()


        Catch ex As Exception
            WriteEventError("cViewSERVER", "Error writing file=" & sBatchFile & " Error=" & ex.Message)
            ' After a write failure the writer is closed, and the program is still started below
            ' with whatever had been written.
            If hWriter IsNot Nothing Then hWriter.Close()
        End Try

        Try
            ' The batch path is prefixed with @ and wrapped in quotes so spaces in xmlDir reach
            ' the program as one argument. The thread blocks until the program exits and then
            ' pauses for 100 ms.
            hProcess = Process.Start(ExeFile, """@" & sBatchFile & """")
            ServerProcess = ItemApplication & " processing started for schedule id " & CurrentlyProcessingID & ": " & CurrentlyProcessing
            hProcess.WaitForExit()
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            ServerProcess = "ERROR Processing Program: " & ex.Message
        End Try

        'Reset running values
        CurrentlyProcessingID = ""
        CurrentlyProcessing = ""


    End Sub
    Public Sub ProcesscViewMAIL()
        ' Hands the cViewMAIL Outbox folder to ProcessMailFolder.
        ProcessMailFolder(cViewMAILFolder())

    End Sub
    Public Function cViewMAILFolder() As String
        Dim ExeFile As String = GetFeatureEXE("cViewMAIL")
        ' The Outbox is a subfolder of the folder holding the program, so C:\cView\cViewMAIL.exe
        ' gives C:\cView\Outbox.
        Dim sFolder As String = IO.Path.GetDirectoryName(ExeFile)
        cViewMAILFolder = sFolder & "\Outbox"
    End Function
    ''' <summary>
    ''' Starts ReportFile itself as a program, waits for it to exit and records the result in
    ''' ServerProcess.
    ''' </summary>
    Public Sub ProcessBAT()

        Dim hProcess As Process
        If IO.File.Exists(ReportFile) = False Then
            ServerProcess = "ERROR: Cannot find file=" & ReportFile
            Exit Sub
        End If

        Try
            ' The file is started with no arguments. A failure to start is caught and its message
            ' becomes the status.
            hProcess = Process.Start(ReportFile)
            hProcess.WaitForExit()
            ServerProcess = "Success with program: " & ReportFile
        Catch ex As Exception
            ServerProcess = "ERROR Processing Program: " & ex.Message
        End Try

        'Reset running values
        CurrentlyProcessingID = ""
        CurrentlyProcessing = ""

        If ServerProcess = "" Then ServerProcess = "Program processed: " & ReportFile

    End Sub
    ''' <summary>
    ''' Sends the item to the routine matching DiskFileCommand. Each routine sets ServerProcess
    ''' itself.
    ''' </summary>
    Private Sub ProcessFileCommand()
        Try

            ' Command names must match exactly, including case.
            Select Case DiskFileCommand
                Case "Copy File"
                    ProcessCopyCommand()
                Case "Move File"
                    ProcessMoveCommand()
                Case "Rename File"
                    ProcessRenameCommand()
                Case "Delete File"
                    ProcessDeleteCommand()
                Case "List Directory"
                    SendDirectory()
                Case Else
                    ServerProcess = "ERROR: Do not recognise file command=" & DiskFileCommand
            End Select

        Catch ex As Exception
            ServerProcess = "ERROR: Processing File Command:  " & DiskFileCommand & "Error=" & ex.Message
        End Try


    End Sub
    ''' <summary>
    ''' Copies every file matching DiskFileFrom into the DiskFileTo folder, keeping each file name.
    ''' </summary>
    Private Sub ProcessCopyCommand()
        Dim sFrom, sTo As String
        sFrom = ""
        sTo = ""
        If DiskFileTo = "" Then
            ServerProcess = "ERROR: No destination folder specified"
            Exit Sub
        End If
        ' The trailing backslash is added to the DiskFileTo field itself, so later reads see the
        ' normalised folder.
        If DiskFileTo.EndsWith("\") = False Then DiskFileTo = DiskFileTo & "\"
        ' The result is the matching paths joined by |, or an empty string when nothing matches.
        Dim sFiles As String = FileWildCardNames(DiskFileFrom)
        If sFiles = "" Then
            ServerProcess = "ERROR: No File to Copy.  Name= " & DiskFileFrom
            Exit Sub
        End If
        Try

            Dim s As String
            ' An exception ends the loop. Files already copied stay copied, the rest are not
            ' tried, and the error names the pair in progress.
            For Each s In Split(sFiles, "|")
                sFrom = s
                ' The destination folder goes through CheckFile, so its placeholders are expanded for
                ' each file; the file name is kept as it is, commas included.
                sTo = CheckFile(DiskFileTo) & IO.Path.GetFileName(s)
                ' An existing target is replaced only when DiskFileReplaceExisting is exactly
                ' Replace, by deleting it first. Otherwise that file is skipped with a warning and
                ' the loop goes on.
                If IO.File.Exists(sTo) = True Then
                    If DiskFileReplaceExisting = "Replace" Then
                        IO.File.Delete(sTo)
                        IO.File.Copy(sFrom, sTo)
                    Else
                        'Do not replace
                        AddLog(ReportID, Now, Now, "Warning: Cannot copy to " & sTo & " as file already exists", 0)
                    End If
                Else
                    'Doesnt exists use the copy
                    IO.File.Copy(sFrom, sTo)
                End If
            Next

            ServerProcess = "Completed copy of " & DiskFileFrom & " to " & DiskFileTo

        Catch ex As Exception
            ServerProcess = "ERROR: Cannot Copy File= " & sFrom & " to " & sTo & " (Error=" & ex.Message & ")"
        End Try


    End Sub
    ''' <summary>
    ''' Works like ProcessCopyCommand but moves each file, so the sources are gone afterwards. Its
    ''' error text names DiskFileFrom rather than the file being moved.
    ''' </summary>
    Private Sub ProcessMoveCommand()
        Dim sFrom, sTo As String
        If DiskFileTo = "" Then
            ServerProcess = "ERROR: No destination folder specified"
            Exit Sub
        End If
        If DiskFileTo.EndsWith("\") = False Then DiskFileTo = DiskFileTo & "\"
        Dim sFiles As String = FileWildCardNames(DiskFileFrom)
        If sFiles = "" Then
            ServerProcess = "ERROR: No File to Move.  Name= " & DiskFileFrom
            Exit Sub
        End If
        Try

            Dim s As String
            For Each s In Split(sFiles, "|")
                sFrom = s
                ' CheckFile runs once per file and reads the clock each time, so a seconds
                ' placeholder such as %s can give different folders for files handled across a
                ' second boundary.
                sTo = CheckFile(DiskFileTo) & IO.Path.GetFileName(s)
                If IO.File.Exists(sTo) = True Then
                    If DiskFileReplaceExisting = "Replace" Then
                        IO.File.Delete(sTo)
                        IO.File.Move(sFrom, sTo)
                    Else
                        'Do not replace
                        AddLog(ReportID, Now, Now, "Warning: Cannot move to " & sTo & " as file already exists", 0)
                    End If
                Else
                    'Doesnt exists use the move
                    IO.File.Move(sFrom, sTo)
                End If
            Next
            ServerProcess = "Completed move of " & DiskFileFrom & " to " & DiskFileTo

        Catch ex As Exception
            ServerProcess = "ERROR: Cannot move File= " & DiskFileFrom & " (Error=" & ex.Message & ")"
        End Try


    End Sub
    ''' <summary>
    ''' Renames each file matching DiskFileFrom by replacing DiskFileEditFrom with DiskFileEditTo in
    ''' its path.
    ''' </summary>
    Private Sub ProcessRenameCommand()
        Dim sFrom, sTo As String
        sFrom = ""
        sTo = ""
        ' Both the text to find and its replacement are required. DiskFileTo plays no part in a
        ' rename.
        If DiskFileEditFrom = "" Or DiskFileEditTo = "" Then
            ServerProcess = "ERROR: Missing rename value"
            Exit Sub
        End If
        Dim sFiles As String = FileWildCardNames(DiskFileFrom)
        If sFiles = "" Then
            ServerProcess = "No File to rename.  Name= " & DiskFileFrom
            Exit Sub
        End If
        Try

            Dim s As String
            For Each s In Split(sFiles, "|")
                sFrom = s
                ' The replacement applies to the whole path, not only the file name. Matching text
                ' in a folder part therefore changes the target folder as well. Only the new text
                ' goes through CheckFile, so commas in the existing path are kept.
                sTo = s.Replace(DiskFileEditFrom, CheckFile(DiskFileEditTo))
                ' For example, C:\In\sales_old.csv with DiskFileEditFrom old and DiskFileEditTo
                ' new targets C:\In\sales_new.csv. String.Replace is case-sensitive, so OLD would
                ' not match.
                If IO.File.Exists(sTo) = True Then
                    If DiskFileReplaceExisting = "Replace" Then
                        IO.File.Delete(sTo)
                        IO.File.Move(sFrom, sTo)
                    Else
                        'Do not replace
                        AddLog(ReportID, Now, Now, "ERROR: Cannot rename to " & sTo & " as file already exists", 0)
                    End If
                Else
                    'Doesnt exists use the rename
                    IO.File.Move(sFrom, sTo)
                End If
            Next

            ServerProcess = "Completed rename of " & DiskFileFrom

        Catch ex As Exception
            ServerProcess = "ERROR: Cannot rename File= " & sFrom & " to " & sTo & " (Error=" & ex.Message & ")"
        End Try


    End Sub
    ''' <summary>
    ''' Deletes every file matching DiskFileFrom and logs each removal against ReportID.
    ''' </summary>
    Private Sub ProcessDeleteCommand()
        Dim sDel As String
        Dim sFiles As String = FileWildCardNames(DiskFileFrom)
        If sFiles = "" Then
            ServerProcess = "ERROR: No File to Delete.  Name= " & DiskFileFrom
            Exit Sub
        End If
        Try

            Dim s As String
            For Each s In Split(sFiles, "|")
                sDel = s
                ' An exception ends the loop, and files later in the list stay in place.
                IO.File.Delete(sDel)
                AddLog(ReportID, Now, Now, "Removed file=" & sDel, 0)
            Next
            ServerProcess = "Completed Delete of " & DiskFileFrom

        Catch ex As Exception
            ServerProcess = "ERROR: Cannot Delete File= " & DiskFileFrom & " (Error=" & ex.Message & ")"
        End Try


    End Sub
    ''' <summary>
    ''' Emails the files matching DiskFileFrom as a plain-text body, one path per line. Unlike
    ''' ProcessMailMessage it does not check for a suspended SMTPMethod, and an empty match still
    ''' sends a message with an empty body.
    ''' </summary>
    Private Sub SendDirectory()

        Dim hMAIL As New clsCViewMAIL
        Dim sFiles As String = FileWildCardNames(DiskFileFrom)

        Try

            hMAIL.ClearMsg()
            hMAIL.Server = SMTPServer
            hMAIL.iPort = SMTPPort
            ' Credentials are set only when a user name is configured.
            If SMTPUser <> "" Then
                hMAIL.User = SMTPUser
                hMAIL.Password = SMTPPassword
            End If
            If EmailReportFrom <> "" Then
                hMAIL.MsgFrom = EmailReportFrom
            Else
                hMAIL.MsgFrom = SMTPFrom
            End If
            ' Each recipient list goes through CheckListString with ; as its separator.
            hMAIL.MsgTo = CheckListString(EmailReportTo, ";")
            hMAIL.MsgCC = CheckListString(EmailReportToCC, ";")
            hMAIL.MsgBCC = CheckListString(EmailReportToBCC, ";")
            hMAIL.MsgSubject = EmailReportSubject
            hMAIL.MsgFormat = "Text"
            ' Turns the | separated list from FileWildCardNames into one path per line.
            hMAIL.MsgBody = sFiles.Replace("|", vbCrLf)
            hMAIL.SendMsg()

            AddLog(CurrentlyProcessingID, Now, Now, "Directory List sent to " & EmailReportTo, 0)

            ServerProcess = "Message sent to " & EmailReportTo

        Catch ex As Exception
            AddLog(CurrentlyProcessingID, Now, Now, "Failed to send message to " & EmailReportTo, 0)
            ServerProcess = "ERROR: Sending message to " & EmailReportTo
        End Try


    End Sub
    ''' <summary>
    ''' Sends the item's mail message with its attachments using the SMTP settings, then appends a
    ''' line to the item log file under xmlDir\Log.
    ''' </summary>
    Private Sub ProcessMailMessage()
        Dim hMAIL As New clsCViewMAIL
        Dim sLogName, sRetMsg As String
        ' WriteLogMessage takes this path and header text and returns the updated text.
        sLogName = xmlDir & "\Log\Item-" & ReportID & ".log"
        sRetMsg = DateTimeFormat(Now()) & " cViewSERVER Item Processing Log (Mail Message)"

        ' A suspended SMTP method logs the skipped send and returns without setting ServerProcess.
        If SMTPMethod = "Suspended" Then
            'Suspended
            AddLog(CurrentlyProcessingID, Now(), Now(), "SMTP Suspended. Cannot send message to " & EmailReportTo, 0)
            Exit Sub
        End If

        Try
            hMAIL.ClearMsg()
            hMAIL.Server = SMTPServer
            hMAIL.iPort = SMTPPort
            If SMTPUser <> "" Then
                hMAIL.User = SMTPUser
                hMAIL.Password = SMTPPassword
            End If
            If EmailReportFrom <> "" Then
                hMAIL.MsgFrom = EmailReportFrom
            Else
                hMAIL.MsgFrom = SMTPFrom
            End If
            hMAIL.MsgTo = CheckListString(EmailReportTo, ";")
            ' With an address file, its lines joined by ; replace the To list set on the line
            ' above.
            If EmailAddressType = "Address File" Then hMAIL.MsgTo = CheckListString(Join(GetFileArray(EmailAddressFile), ";"), ";")
            hMAIL.MsgCC = CheckListString(EmailReportToCC, ";")
            hMAIL.MsgBCC = CheckListString(EmailReportToBCC, ";")
            hMAIL.MsgSubject = EmailReportSubject
            ' An empty format defaults to Text, and the default is stored back into ReportFormat.
            If ReportFormat = "" Then ReportFormat = "Text"
            hMAIL.MsgFormat = ReportFormat
            ' Only Text takes its body from EmailReportMessage through CheckText. Every other
            ' format sends HTMLMessageFile.
            If ReportFormat = "Text" Then
                hMAIL.MsgBody = CheckText(EmailReportMessage)
            Else
                hMAIL.HTMLBodyFile = HTMLMessageFile
            End If
            ' CheckFile expands placeholders and turns ; and , into |, so MailAttach can name
            ' several files. A * in the result sends it through FileWildCardNames to list the
            ' matching files.
            Dim sOutAttach As String = CheckFile(MailAttach)
            If sOutAttach.IndexOf("*") >= 0 Then
                sOutAttach = FileWildCardNames(sOutAttach)
            End If
            hMAIL.MsgAttach = sOutAttach
            hMAIL.SendMsg()

            'Special cview log
            sRetMsg = WriteLogMessage(sLogName, sRetMsg, "Message sent", WriteEventFiles)

            ServerProcess = "Message sent to " & EmailReportTo

        Catch ex As Exception
            ' A failed send sets only the status and writes nothing to the item log.
            ServerProcess = "ERROR: Sending message to " & EmailReportTo
        End Try


    End Sub
    ''' <summary>
    ''' Opens ReportFile with the program registered for ItemApplication and waits for that program
    ''' to exit.
    ''' </summary>
    Public Sub ProcessXML()
        Dim hProcess As Process

        If IO.File.Exists(ReportFile) = False Then
            ServerProcess = "ERROR: Cannot find file=" & ReportFile
            Exit Sub
        End If
        Dim ExeFile As String = GetFeatureEXE(ItemApplication)
        If ExeFile = "" Then
            If ServerDebug > 0 Then WriteEventLog("cViewSERVER", "Cannot process file=" & ReportFile)
            ' The error names the file extension, since the missing program is the one for this
            ' kind of file.
            ServerProcess = "ERROR: Cannot process " & IO.Path.GetExtension(ReportFile) & " files (" & ReportFile & ")"
            Exit Sub
        End If

        Try
            ' The path is wrapped in quotes so spaces in it reach the program as one argument.
            hProcess = Process.Start(ExeFile, """" & ReportFile & """")
            hProcess.WaitForExit()
            ServerProcess = "Success with " & ItemApplication & ": " & ReportFile
        Catch ex As Exception
            ServerProcess = "ERROR Processing Program: " & ex.Message
        End Try

        If ServerProcess = "" Then ServerProcess = "Application processed: " & ReportFile

    End Sub
    ''' <summary>
    ''' Expands every %c tag in the text, using the character after the tag to choose the
    ''' replacement, and returns the expanded text.
    ''' </summary>
    Private Function CheckCollectionTag(ByVal source As String) As String
        Dim iField, iPos As Integer
        Dim sTagChar As String
        Dim sContent As String
        sContent = source
        ' ToLower lets %C match as well as %c.
        iPos = sContent.ToLower.IndexOf("%c")
        Do While iPos >= 0
            ' Mid is 1-based, so position iPos + 3 is the character straight after %c.
            ' Substring(iPos + 3) then drops all three tag characters.
            sTagChar = Mid(sContent, iPos + 3, 1)
            iField = 0
            If sTagChar = "#" Then
                ' %c# becomes the current collection index.
                sContent = sContent.Substring(0, iPos) & CurrentlyProcessingCollectionIndex.ToString & sContent.Substring(iPos + 3)
            ElseIf sTagChar = "*" Then
                ' %c* becomes CollectionReportList.
                sContent = sContent.Substring(0, iPos) & CollectionReportList & sContent.Substring(iPos + 3)
            ElseIf IsNumeric(sTagChar) = True Then
                ' A digit selects CollectionField of that number, so Rep_%c2.pdf, with
                ' CollectionField(2) giving North, becomes Rep_North.pdf. Only one digit is read,
                ' so %c12 becomes field 1 followed by 2.
                iField = CInt(sTagChar)
                sContent = sContent.Substring(0, iPos) & CollectionField(iField) & sContent.Substring(iPos + 3)
            Else
                'Skip out
                sContent = sContent.Substring(0, iPos) & CollectionField(0) & sContent.Substring(iPos + 2)
            End If
            ' Any other character after %c, or none at all, replaces only the two tag characters
            ' with CollectionField(0) and keeps that character. The search starts over from the
            ' beginning after every replacement.
            iPos = sContent.ToLower.IndexOf("%c")
        Loop

        CheckCollectionTag = sContent

    End Function
    ''' <summary>
    ''' Expands collection tags, then date, time and report-name placeholders, and turns ; and ,
    ''' into | so one setting can list several paths, as in C:\Out\a;b giving C:\Out\a|b.
    ''' </summary>
    Public Function CheckFile(ByVal sName As String) As String
        CheckFile = CheckCollectionTag(sName)

        ' Each placeholder reads the current time afresh when it is replaced.
        If CheckFile.IndexOf("%") > -1 Then
            CheckFile = CheckFile.Replace("%a", Now.ToString("MMMM"))
            CheckFile = CheckFile.Replace("%b", Now.ToString("MMM"))
            CheckFile = CheckFile.Replace("%d", DateFormat(Now))
            CheckFile = CheckFile.Replace("%e", Now.ToString("dd"))
            CheckFile = CheckFile.Replace("%f", Now.ToString("ddd"))
            CheckFile = CheckFile.Replace("%h", Now.ToString("HH"))
            CheckFile = CheckFile.Replace("%m", Now.ToString("MM"))
            CheckFile = CheckFile.Replace("%n", Now.ToString("yyyyMMddHHmmss"))
            CheckFile = CheckFile.Replace("%p", Now.ToString("yyyyMM"))
            ' %q is the previous month as yyyyMM, so in January it gives December of the prior
            ' year.
            CheckFile = CheckFile.Replace("%q", Now.AddMonths(-1).ToString("yyyyMM"))
            CheckFile = CheckFile.Replace("%r", ReportName)
            CheckFile = CheckFile.Replace("%s", Now.ToString("HHmmss"))
            CheckFile = CheckFile.Replace("%t", Now.ToString("HHmm"))
            CheckFile = CheckFile.Replace("%u", Now.ToString("dd_MMM_yyyy"))
            CheckFile = CheckFile.Replace("%y", Now.ToString("yyyyMMdd"))
            CheckFile = CheckFile.Replace("%z", Now.ToString("yyyy"))

            ' Upper-case tags give the same values as their lower-case forms.
            CheckFile = CheckFile.Replace("%A", Now.ToString("MMMM"))
            CheckFile = CheckFile.Replace("%B", Now.ToString("MMM"))
            CheckFile = CheckFile.Replace("%D", DateFormat(Now))
            CheckFile = CheckFile.Replace("%E", Now.ToString("dd"))
            CheckFile = CheckFile.Replace("%F", Now.ToString("ddd"))
            CheckFile = CheckFile.Replace("%H", Now.ToString("HH"))
            CheckFile = CheckFile.Replace("%N", Now.ToString("yyyyMMddHHmmss"))
            CheckFile = CheckFile.Replace("%M", Now.ToString("MM"))
            CheckFile = CheckFile.Replace("%P", Now.ToString("yyyyMM"))
            CheckFile = CheckFile.Replace("%Q", Now.AddMonths(-1).ToString("yyyyMM"))
            CheckFile = CheckFile.Replace("%R", ReportName)
            CheckFile = CheckFile.Replace("%S", Now.ToString("HHmmss"))
            CheckFile = CheckFile.Replace("%T", Now.ToString("HHmm"))
            CheckFile = CheckFile.Replace("%U", Now.ToString("dd_MMM_yyyy"))
            CheckFile = CheckFile.Replace("%Y", Now.ToString("yyyyMMdd"))
            CheckFile = CheckFile.Replace("%Z", Now.ToString("yyyy"))

        End If

        ' Convert ; and , to |
        CheckFile = CheckFile.Replace(";", "|")
        CheckFile = CheckFile.Replace(",", "|")
        ' The result is passed to CheckFolder before it is returned.
        CheckFolder(CheckFile)
    End Function
    ''' <summary>
    ''' Returns the file name with the extension that matches the report format.
    ''' </summary>
    Private Function CheckExt(ByVal sFile As String, ByVal sFormat As String) As String
        CheckExt = sFile
        ' Format names are compared case-insensitively, and an unknown format leaves the name
        ' unchanged.
        Select Case sFormat.ToLower

            Case "crystal report"
                Dim sExt As String = System.IO.Path.GetExtension(sFile).ToLower
                ' A Crystal report keeps .rpt or .rpp, and any other extension becomes .rpt.
                If sExt <> ".rpt" And sExt <> ".rpp" Then
                    CheckExt = System.IO.Path.ChangeExtension(sFile, "rpt")
                End If

            Case "excel worksheet", "excel data"
                ' ChangeExtension replaces an existing extension or appends one, so Report becomes
                ' Report.xls.
                CheckExt = System.IO.Path.ChangeExtension(sFile, "xls")

            Case "excel record"
                CheckExt = System.IO.Path.ChangeExtension(sFile, "xls")

            Case "rich text"
                CheckExt = System.IO.Path.ChangeExtension(sFile, "rtf")

            Case "html document", "dhtml document"
                CheckExt = System.IO.Path.ChangeExtension(sFile, "html")

            Case "ms word doc"
                CheckExt = System.IO.Path.ChangeExtension(sFile, "doc")

            Case "acrobat file"
                CheckExt = System.IO.Path.ChangeExtension(sFile, "pdf")

            Case "text file"
                Dim sExt As String = System.IO.Path.GetExtension(sFile).ToLower
                ' Text output changes only the listed extensions, so out.pdf becomes out.txt while
                ' out.csv stays as it is.
                If sExt = ".rpt" Or sExt = ".rpp" Or sExt = ".xls" Or sExt = ".rtf" Or sExt = ".htm" Or sExt = ".html" Or sExt = ".doc" Or sExt = ".pdf" Then
                    CheckExt = System.IO.Path.ChangeExtension(sFile, "txt")
                End If

            Case Else
                'Do not change
                CheckExt = sFile

        End Select

    End Function

End Class
