' Builds the settings pages of the main form's grid, one method per page. Every method follows the
' same steps: ClearGridTable empties the grid, LoadGridRow adds rows, and DisplayGrid shows them
' under a title. Each row is passed a label, a current value taken from RMain.xmlServer, a
' prefixed key such as "CV\..." and an editor hint such as "List:...", "Date" or "Text". Warning
' rows pass an empty key. Most pages first call a loader on xmlServer, such as GetVersionSettings,
' so that the properties they read are current.
Imports System.IO
Imports System.Security
Imports Microsoft.Win32
Imports Elletra.StaticElletra

Partial Public Class frmcViewMain

    ''' <summary>
    ''' Shows the calendar settings that dynamic dates depend on. The settings are checked before
    ''' the grid is built, so a corrected Period One is the value shown, and any warnings appear
    ''' below the rows they concern.
    ''' </summary>
    Private Sub DisplayDynamicDateAdj()
        Dim sLYError As String = ""
        Dim sYearStartError As String = ""

        RMain.xmlServer.GetVersionSettings()

        ' Adds 365 days to the year start and compares the result with the current time. For
        ' example, a year start 400 days back plus 365 days falls 35 days ago, so the warning is
        ' set.
        If RMain.xmlServer.YearStart.AddDays(365) < Now Then
            sYearStartError = "Start of Year is over 365 days ago"
        End If

        ' When Period One does not end after the year start, it is moved to one month after the
        ' year start and saved straight away. The page then shows the corrected date, with an
        ' error row further down explaining the reset.
        If RMain.xmlServer.YearStart >= RMain.xmlServer.PeriodOne Then
            RMain.xmlServer.PeriodOne = RMain.xmlServer.YearStart.AddMonths(1)
            sLYError = "Period One must end after the start of the year"
            RMain.xmlServer.SaveVersionSettings(False)
        End If

        Call ClearGridTable()

        Call LoadGridRow("Today Adjustment", RMain.xmlServer.TodayAdjust.ToString, "CV\Today-Adjust", "")
        ' The stored week start is turned into a day name, and the list offers the seven day names
        ' from Sunday to Saturday.
        Call LoadGridRow("Week Start", WeekdayName(RMain.xmlServer.WeekStart), "CV\Week-Start", "List:Sunday,Monday,Tuesday,Wednesday,Thursday,Friday,Saturday")
        Call LoadGridRow("Month End", RMain.xmlServer.MonthLengthDesc, "CV\Month-Length", "List:Full Month,4 Weeks,4-4-5 Weeks")
        Call LoadGridRow("Start This Year", DateFormat(RMain.xmlServer.YearStart), "CV\Year-Start", "Date")

        If sYearStartError <> "" Then
            Call LoadGridRow("WARNING", sYearStartError, "", "")
        End If

        ' Only the calendar years are compared here, so a year start later in the current year
        ' does not raise this warning.
        If RMain.xmlServer.YearStart.Year > Today.Year Then
            Call LoadGridRow("WARNING", "Should not in the future", "", "")
        End If


        ' The period rows appear only for the "4 Weeks" and "4-4-5 Weeks" month lengths offered in
        ' the list above.
        If RMain.xmlServer.MonthLengthDesc <> "Full Month" Then
            Call LoadGridRow("Period 1 End", DateFormat(RMain.xmlServer.PeriodOne), "CV\Period-One", "Date")
            Call LoadGridRow("Period 1 Last Year", DateFormat(RMain.xmlServer.PeriodOneLY), "CV\Period-OneLY", "Date")
            Call LoadGridRow("Period 1 Next Year", DateFormat(RMain.xmlServer.PeriodOneNY), "CV\Period-OneNY", "Date")
            'The following tests for potential bugs - sometimes these were not standard month end dates before this code was developed
            If RMain.xmlServer.PeriodOne.DayOfWeek <> RMain.xmlServer.PeriodOneLY.DayOfWeek Or _
               RMain.xmlServer.PeriodOne.DayOfWeek <> RMain.xmlServer.PeriodOneNY.DayOfWeek Or _
               RMain.xmlServer.PeriodOneLY.DayOfWeek <> RMain.xmlServer.PeriodOneNY.DayOfWeek Then
                ' The warning is raised when any pair of the three Period One dates falls on
                ' different weekdays.
                Call LoadGridRow("Warning", "Period One ends on different days of week (above)", "", "")
            End If
        End If

        If sLYError <> "" Then
            ' This row comes after the period rows, so the message refers to the corrected Period
            ' One value shown above it.
            Call LoadGridRow("ERROR (Value Above Reset)", sLYError, "", "Text")
        End If

        Call LoadGridRow("String Format", RMain.xmlServer.DynamicDateString, "CV\DynamicDateString", "")
        Call LoadGridRow("Adjustment Range", RMain.xmlServer.DynamicAdjustmentRange.ToString, "CV\DynamicAdjustmentRange", "")

        Call DisplayGrid("Dynamic Date Adjustments")

    End Sub


    ''' <summary>
    ''' Lists this year's dynamic dates, worked out relative to today shifted by TodayAdjust. An
    ''' empty sFormat uses the "dd-MMM-yyyy" default and the "Dynamic Date Values" title. Any other
    ''' value is used as the Date.ToString format and gives the "String Date Values" title, so the
    ''' same page previews how a custom string format renders.
    ''' </summary>
    Private Sub DisplayDynamicDateValuesTY(ByVal sFormat As String)
        'Obtain the values using the refactored GetDynDate
        Dim dDateUsed As Date
        Dim sDateFormat As String
        Dim sGridTitle As String

        If sFormat = "" Then
            sDateFormat = "dd-MMM-yyyy"
            sGridTitle = "Dynamic Date Values (This Year)"
        Else
            sDateFormat = sFormat
            sGridTitle = "String Date Values (This Year)"
        End If

        ' TodayAdjust is read before GetVersionSettings runs below, so it takes the value already
        ' loaded. For example, an adjustment of -1 makes every row relative to yesterday.
        dDateUsed = Today.AddDays(RMain.xmlServer.TodayAdjust)
        'Refresh dynamic date values after change of day
        Call RMain.xmlServer.GetVersionSettings()


        Call ClearGridTable()
        ' Each row's label matches the key that is passed to GetDynDate, and the returned Date is
        ' formatted with sDateFormat.
        Call LoadGridRow("Today", RMain.xmlServer.GetDynDate(dDateUsed, "Today").ToString(sDateFormat), "", "")
        Call LoadGridRow("Week.Start.TY", RMain.xmlServer.GetDynDate(dDateUsed, "Week.Start.TY").ToString(sDateFormat), "", "")
        Call LoadGridRow("Week.End.TY", RMain.xmlServer.GetDynDate(dDateUsed, "Week.end.TY").ToString(sDateFormat), "", "")
        Call LoadGridRow("Month.Start.TY", RMain.xmlServer.GetDynDate(dDateUsed, "Month.Start.TY").ToString(sDateFormat), "", "")
        Call LoadGridRow("Month.End.TY", RMain.xmlServer.GetDynDate(dDateUsed, "Month.End.TY").ToString(sDateFormat), "", "")
        Call LoadGridRow("LastMth.Start.TY", RMain.xmlServer.GetDynDate(dDateUsed, "LastMth.Start.TY").ToString(sDateFormat), "", "")
        Call LoadGridRow("LastMth.End.TY", RMain.xmlServer.GetDynDate(dDateUsed, "LastMth.End.TY").ToString(sDateFormat), "", "")
        Call LoadGridRow("NextMth.Start.TY", RMain.xmlServer.GetDynDate(dDateUsed, "NextMth.Start.TY").ToString(sDateFormat), "", "")
        Call LoadGridRow("NextMth.End.TY", RMain.xmlServer.GetDynDate(dDateUsed, "NextMth.End.TY").ToString(sDateFormat), "", "")
        Call LoadGridRow("Year.Start.TY", RMain.xmlServer.GetDynDate(dDateUsed, "Year.Start.TY").ToString(sDateFormat), "", "")
        Call LoadGridRow("Period1.End.TY", RMain.xmlServer.GetDynDate(dDateUsed, "Period1.End.TY").ToString(sDateFormat), "", "")
        Call LoadGridRow("Period1.End.NY", RMain.xmlServer.GetDynDate(dDateUsed, "Period1.End.NY").ToString(sDateFormat), "", "")
        Call LoadGridRow("Year.End.TY", RMain.xmlServer.GetDynDate(dDateUsed, "Year.End.TY").ToString(sDateFormat), "", "")

        Call DisplayGrid(sGridTitle)

    End Sub

    ''' <summary>
    ''' Does the same as the this-year page, but uses the ".LY" keys, so every row is last year's
    ''' counterpart worked out from the same adjusted today.
    ''' </summary>
    Private Sub DisplayDynamicDateValuesLY(ByVal sFormat As String)
        'Obtain the values using the refactored GetDynDate
        Dim dDateUsed As Date
        Dim sDateFormat As String
        Dim sGridTitle As String

        If sFormat = "" Then
            sDateFormat = "dd-MMM-yyyy"
            sGridTitle = "Dynamic Date Values (Last Year)"
        Else
            sDateFormat = sFormat
            sGridTitle = "String Date Values (Last Year)"
        End If

        ' The adjusted day is the same as on the this-year page, so the two pages can be compared
        ' row by row.
        dDateUsed = Today.AddDays(RMain.xmlServer.TodayAdjust)
        'Refresh dynamic date values after change of day
        Call RMain.xmlServer.GetVersionSettings()


        Call ClearGridTable()
        ' Each label again matches the key that is passed to GetDynDate.
        Call LoadGridRow("Today.LY", RMain.xmlServer.GetDynDate(dDateUsed, "Today.LY").ToString(sDateFormat), "", "")
        Call LoadGridRow("Week.Start.LY", RMain.xmlServer.GetDynDate(dDateUsed, "Week.Start.LY").ToString(sDateFormat), "", "")
        Call LoadGridRow("Week.End.LY", RMain.xmlServer.GetDynDate(dDateUsed, "Week.end.LY").ToString(sDateFormat), "", "")
        Call LoadGridRow("Month.Start.LY", RMain.xmlServer.GetDynDate(dDateUsed, "Month.Start.LY").ToString(sDateFormat), "", "")
        Call LoadGridRow("Month.End.LY", RMain.xmlServer.GetDynDate(dDateUsed, "Month.End.LY").ToString(sDateFormat), "", "")
        Call LoadGridRow("LastMth.Start.LY", RMain.xmlServer.GetDynDate(dDateUsed, "LastMth.Start.LY").ToString(sDateFormat), "", "")
        Call LoadGridRow("LastMth.End.LY", RMain.xmlServer.GetDynDate(dDateUsed, "LastMth.End.LY").ToString(sDateFormat), "", "")
        Call LoadGridRow("NextMth.Start.LY", RMain.xmlServer.GetDynDate(dDateUsed, "NextMth.Start.LY").ToString(sDateFormat), "", "")
        Call LoadGridRow("NextMth.End.LY", RMain.xmlServer.GetDynDate(dDateUsed, "NextMth.End.LY").ToString(sDateFormat), "", "")
        Call LoadGridRow("Year.Start.LY", RMain.xmlServer.GetDynDate(dDateUsed, "Year.Start.LY").ToString(sDateFormat), "", "")
        Call LoadGridRow("Period1.End.LY", RMain.xmlServer.GetDynDate(dDateUsed, "Period1.End.LY").ToString(sDateFormat), "", "")
        Call LoadGridRow("Year.Start.LY", RMain.xmlServer.GetDynDate(dDateUsed, "Year.Start.LY").ToString(sDateFormat), "", "")
        Call LoadGridRow("Year.End.LY", RMain.xmlServer.GetDynDate(dDateUsed, "Year.End.LY").ToString(sDateFormat), "", "")

        Call DisplayGrid(sGridTitle)

    End Sub

    ''' <summary>
    ''' Shows the mail delivery settings. The choice of processing method depends on which features
    ''' the server reports.
    ''' </summary>
    Private Sub DisplaySMTP()

        Dim sMethods As String
        RMain.xmlServer.GetVersionSettings()

        sMethods = "List:cViewSERVER,Suspended"
        ' cViewMAIL is offered as a processing method only when GetFeatureEXE returns a non-empty
        ' value for it. Otherwise only cViewSERVER and Suspended are listed.
        If RMain.xmlServer.GetFeatureEXE("cViewMAIL") <> "" Then sMethods &= ",cViewMAIL"

        Call ClearGridTable()
        Call LoadGridRow("SMTP Processing", RMain.xmlServer.SMTPMethod, "CV\SMTPMethod", sMethods)
        Call LoadGridRow("SMTP Server", RMain.xmlServer.SMTPServer, "CV\SMTP-Server", "")
        Call LoadGridRow("SMTP User", RMain.xmlServer.SMTPUser, "CV\SMTPUser", "")
        Call LoadGridRow("SMTP Password", RMain.xmlServer.SMTPPassword, "CV\SMTPPasswordText", "")
        Call LoadGridRow("SMTP From Address", RMain.xmlServer.SMTPFrom, "CV\SMTP-From", "")
        Call LoadGridRow("Std Message", RMain.xmlServer.SMTPStdMessage, "CV\SMTP-StdMessage", "")
        Call LoadGridRow("Test Message To", RMain.xmlServer.TestMessageTo, "CV\TestMessageTo", "")
        Call LoadGridRow("Test Message", RMain.xmlServer.TestMessage, "CV\TestMessage", "Text")
        ' This row shows a count from CountEmailDomains and has no key. The domain names
        ' themselves are listed by the Destination Domains menu handler.
        Call LoadGridRow("Destination Domains", RMain.xmlServer.CountEmailDomains.ToString, "", "")

        Call DisplayGrid("SMTP Settings")

    End Sub

    ''' <summary>
    ''' Shows exactly ten domain shortcut slots, numbered 0 to 9, whatever is stored in them.
    ''' </summary>
    Private Sub DisplayDomain()
        Dim iRow As Integer
        Dim sDomainPath As String

        ' Domain(iRow) is read from these settings, so they must be loaded before the loop runs.
        Call RMain.xmlServer.GetDomainSettings()

        Call ClearGridTable()

        For iRow = 0 To 9
            ' The slot number ties the "@n" label to the "CV\Domain_n" key. For example, slot 3
            ' shows as "@3" with the key "CV\Domain_3".
            sDomainPath = "CV\Domain_" & iRow.ToString
            Call LoadGridRow("@" & iRow.ToString, RMain.xmlServer.Domain(iRow), sDomainPath, "")
        Next

        Call DisplayGrid("Domain Shortcuts")

    End Sub

    ''' <summary>
    ''' Lists each destination domain returned by GetEmailDomains, one "Email to" row per domain.
    ''' </summary>
    Private Sub mnuViewDestinationDomains_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewDestinationDomains.Click
        Dim arrDomains() As String = RMain.xmlServer.GetEmailDomains
        Dim sDomain As String

        Call ClearGridTable()

        For Each sDomain In arrDomains
            ' Empty entries in the returned array are skipped, so they add no blank rows.
            If sDomain <> "" Then
                Call LoadGridRow("Email to", sDomain, "", "")
            End If
        Next

        Call DisplayGrid("Email Destination Domains")

    End Sub

    ''' <summary>
    ''' Shows the server's application support as name/value rows, parsed from the single string
    ''' that LoadServerFeatures returns.
    ''' </summary>
    Private Sub DisplayServerFeatures()
        Dim arrResults() As String
        Dim arrPieces() As String
        Dim sResult As String

        Call ClearGridTable()
        ' The string is split into "name=value" entries separated by "|". Empty entries, such as
        ' one after a trailing "|", are skipped below.
        arrResults = Split(RMain.xmlServer.LoadServerFeatures, "|")

        For Each sResult In arrResults
            If sResult <> "" Then
                arrPieces = Split(sResult, "=")
                ' Only entries with exactly one "=" are shown. For example, "A=B=C" splits into
                ' three pieces and is left out, and an entry with no "=" is also left out.
                If arrPieces.Length = 2 Then
                    Call LoadGridRow(arrPieces(0), arrPieces(1), "", "")
                End If
            End If
        Next

        Call DisplayGrid("Server Application Support")

    End Sub

    ''' <summary>
    ''' Shows the text export settings. No settings loader is called first, so the page shows
    ''' whatever values xmlServer already holds.
    ''' </summary>
    Private Sub DisplayAppFormat()

        Call ClearGridTable()

        Call LoadGridRow("Text Export CPI", RMain.xmlServer.TextFormatCPI, "CV\Text-FormatCPI", "")
        Call LoadGridRow("Text Export Page Length", RMain.xmlServer.TextFormatPage, "CV\Text-FormatPage", "ZeroCounter:200")

        Call DisplayGrid("Application Specific Formats")

    End Sub

    ''' <summary>
    ''' Lists the printers that CountPrinters reports, addressing each one by an index from 0 to the
    ''' count minus 1.
    ''' </summary>
    Private Sub DisplayPrinters()

        Dim iCount As Integer
        Dim iPrinter As Integer

        iCount = RMain.xmlServer.CountPrinters

        Call ClearGridTable()
        ' A count of zero or less gives one warning row instead of printer rows.
        If iCount <= 0 Then
            LoadGridRow("Warning", "No Printers available to the cViewSERVER windows service", "", "Text")
        Else
            For iPrinter = 0 To (iCount - 1)
                Call LoadGridRow("Printer", RMain.xmlServer.ServerPrinter(iPrinter), "", "")
            Next
        End If

        Call DisplayGrid("Printers")

    End Sub


    ''' <summary>
    ''' Shows the log filtering and log email settings, after loading the current version settings.
    ''' </summary>
    Private Sub DisplayLogSettings()

        RMain.xmlServer.GetVersionSettings()

        Call ClearGridTable()
        LoadGridRow("Include Schedule Events", RMain.xmlServer.LogShowSchedule, "CV\LogShowSchedule", "List:Yes,No")
        LoadGridRow("Include cViewMAIL Events", RMain.xmlServer.LogShowMail, "CV\LogShowMail", "List:Yes,No")
        LoadGridRow("Include cViewREMOTE Events", RMain.xmlServer.LogShowRemote, "CV\LogShowRemote", "List:Yes,No")
        LoadGridRow("Include Server Events", RMain.xmlServer.LogShowServer, "CV\LogShowServer", "List:Yes,No")
        LoadGridRow("Email log report to", RMain.xmlServer.LogEmailTo, "CV\LogEmailTo", "")
        ' The next email date is formatted with DateTimeFormat, and its editor hint is "DateTime",
        ' unlike the date-only rows on the calendar page.
        LoadGridRow("Next date for email report", DateTimeFormat(RMain.xmlServer.LogNextEmailDate), "CV\LogNextEmailDate", "DateTime")
        LoadGridRow("Frequency", RMain.xmlServer.LogEmailFrequency, "CV\LogEmailFrequency", "List:Today,Yesterday,Last 7 Days,Last Month")

        Call DisplayGrid("Log Settings")

    End Sub


    ''' <summary>
    ''' Lists the full path of every file in the List folder under xmlDir. Each row has a blank
    ''' label and no key.
    ''' </summary>
    Private Sub ShowListFiles()

        Dim oFiles() As System.IO.FileInfo
        Dim oFile As System.IO.FileInfo

        ' When the folder does not exist, an empty grid is still shown with the same title, so the
        ' page is replaced rather than left showing older rows.
        If System.IO.Directory.Exists(RMain.xmlServer.xmlDir & "\List") = False Then
            Call ClearGridTable()
            Call DisplayGrid("List Files")
            Exit Sub
        End If

        Dim diXML As New System.IO.DirectoryInfo(RMain.xmlServer.xmlDir & "\List")
        oFiles = diXML.GetFiles("*.*")

        Call ClearGridTable()
        For Each oFile In oFiles
            Call LoadGridRow("", oFile.FullName, "", "")
        Next

        Call DisplayGrid("List Files")

    End Sub


    ''' <summary>
    ''' Shows one database connection, selected by its index. sConnect must hold a whole number,
    ''' because CType raises an InvalidCastException on text that cannot be converted.
    ''' </summary>
    Private Sub DisplayConnect(ByVal sConnect As String)

        Dim iConnect As Integer = CType(sConnect, Integer)

        ' ConnectSetNode is called first so that the xmlConnect properties read below belong to
        ' the selected connection.
        Call RMain.xmlServer.ConnectSetNode(iConnect)

        Call ClearGridTable()
        Call LoadGridRow("Server", RMain.xmlServer.xmlConnect.ConnectServer, "DB\ConnectServer", "")
        ' The Database row is added only when a database name is set. The title below still
        ' includes the name, so an empty name shows as "()".
        If RMain.xmlServer.xmlConnect.ConnectDB <> "" Then
            Call LoadGridRow("Database", RMain.xmlServer.xmlConnect.ConnectDB, "DB\ConnectDB", "")
        End If
        Call LoadGridRow("User", RMain.xmlServer.xmlConnect.ConnectUser, "DB\ConnectUser", "")
        Call LoadGridRow("Password", RMain.xmlServer.xmlConnect.ConnectPassword, "DB\RemotePassword", "")
        ' The Confirm row starts with the same password, and its key is "Confirm:" followed by the
        ' Password row's key, which pairs the two rows.
        Call LoadGridRow("Confirm", RMain.xmlServer.xmlConnect.ConnectPassword, "Confirm:DB\RemotePassword", "")

        Call DisplayGrid("Database Connection: " & RMain.xmlServer.xmlConnect.ConnectServer & " (" & RMain.xmlServer.xmlConnect.ConnectDB & ")")

    End Sub

    ''' <summary>
    ''' Shows one table mapping, selected by its index. CType raises an InvalidCastException when
    ''' sMapID cannot be converted to an Integer.
    ''' </summary>
    Private Sub DisplayMap(ByVal sMapID As String)
        Dim iNode As Integer = CType(sMapID, Integer)

        ' ScanNode loads the selected node into xmlMap before any of its properties are read.
        RMain.xmlServer.xmlMap.ScanNode(iNode)

        Call ClearGridTable()

        Call LoadGridRow("Report ID", RMain.xmlServer.xmlMap.ReportMapID, "Map\ReportMapID", "")
        Call LoadGridRow("Search for", RMain.xmlServer.xmlMap.Find, "Map\OriginalTable", "")
        Call LoadGridRow("Replace with", RMain.xmlServer.xmlMap.Replace, "Map\NewTable", "")
        Call LoadGridRow("Map Type", RMain.xmlServer.xmlMap.MapType, "Map\MapType", "List:Partial,Full")

        Call DisplayGrid("Table Mapping: " & sMapID)

    End Sub

    ''' <summary>
    ''' Shows a trigger found by its name, followed by one block of rows for each action step, and
    ''' ends with a row for adding the next step.
    ''' </summary>
    Private Sub DisplayTrigger(ByVal sTrigger As String)
        Dim iAction As Integer
        Dim iActionCount As Integer

        ' This lookup fills the Trigger properties that every row below reads.
        RMain.xmlServer.GetTriggerbyName(sTrigger)

        Call ClearGridTable()
        Call LoadGridRow("Trigger", RMain.xmlServer.TriggerName, "Trigger\RenameTrigger", "")
        Call LoadGridRow("Trigger Type", RMain.xmlServer.TriggerType, "Trigger\TriggerType", "List:,Create File")
        Call LoadGridRow("Trigger Description", RMain.xmlServer.TriggerDesc, "Trigger\TriggerDesc", "Text")
        ' The File Path row is shown only for the "Create File" trigger type. An empty trigger
        ' type adds no row here.
        Select Case RMain.xmlServer.TriggerType
            Case "Create File"
                Call LoadGridRow("File Path", RMain.xmlServer.TriggerFilePath, "Trigger\TriggerFilePath", "Disk")
        End Select
        Call LoadGridRow("Latency", RMain.xmlServer.TriggerDelay.ToString, "Trigger\TriggerDelay", "")
        Call LoadGridRow("Status", RMain.xmlServer.TriggerEnabled, "Trigger\TriggerEnabled", "List:Enabled,Disabled")

        iActionCount = RMain.xmlServer.TriggerActionCount
        ' Action steps are indexed from 0, but their labels count from 1. For example, index 0 is
        ' shown as "Action Step 1" with the key suffix "0".
        For iAction = 0 To iActionCount - 1
            Call LoadGridRow("Action Step " & (iAction + 1).ToString, RMain.xmlServer.TriggerActionName(iAction), "Trigger\TriggerActionName:" & iAction.ToString, "")
            Call LoadGridRow("Action Type", RMain.xmlServer.TriggerActionType(iAction), "Trigger\TriggerActionType:" & iAction.ToString, "List:Run Schedule Item,Send Email,ServerLog,WindowsLog")

            ' Which extra rows appear depends on the action type. Run Schedule Item adds a
            ' Schedule ID row, Send Email adds recipient and message rows, and the two log types
            ' add a message row.
            Select Case RMain.xmlServer.TriggerActionType(iAction)
                Case "Run Schedule Item"
                    Call LoadGridRow("Schedule ID", RMain.xmlServer.TriggerActionValue(iAction), "TriggerAction\TriggerActionValue:" & iAction.ToString, "")

                Case "Send Email"
                    Call LoadGridRow("Email to", RMain.xmlServer.TriggerActionValue(iAction), "TriggerAction\TriggerActionValue." & iAction.ToString, "NotifyList")
                    Call LoadGridRow("Message", RMain.xmlServer.TriggerActionMessage(iAction), "TriggerAction\TriggerActionMessage." & iAction.ToString, "Text")

                Case "ServerLog", "WindowsLog"
                    Call LoadGridRow("Message", RMain.xmlServer.TriggerActionMessage(iAction), "TriggerAction\TriggerActionMessage:" & iAction.ToString, "Text")
            End Select
        Next
        ' The new-step row uses the next free index, iActionCount. For example, a trigger with two
        ' actions shows "New Action Step 3" with the key suffix "2". A trigger with no actions
        ' shows only "New Action Step 1".
        Call LoadGridRow("New Action Step " & (iActionCount + 1).ToString, "", "TriggerAction\NewTriggerAction:" & iActionCount.ToString, "List:Run Schedule Item,Send Email,ServerLog,WindowsLog")
        Call DisplayGrid("Trigger: " & sTrigger)

    End Sub
End Class
