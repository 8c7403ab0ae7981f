Imports Xunit
Imports System.IO
Imports cViewCLASS
Imports Elletra.StaticElletra

' Server jobs S3 (Crystal report item when due) and S6 (housekeeping on the tick), through the
' clsSchedule calls that OnStart and DoTimer make, on a temporary data folder.
Public Class ServerReportTests
    Implements IDisposable

    Private ReadOnly D As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly S As New clsSchedule

    ' The schedule as OnStart joins it; one report of the Crystal stand-in's format, whose two
    ' connections have their passwords in Connect.xml.
    Public Sub New()
        For Each sSub As String In {"Web", "Output", "html", "Remote", "Mail", "List", "Backup", "Log"}
            Directory.CreateDirectory(Path.Combine(D, sSub))
        Next
        ' The report file is XML: a main Orders table and a subreport Lines table on SQLTEST,
        ' three parameters including a date range and a multi-valued number, and bodies that echo
        ' parameter values.
        File.WriteAllText(D & "/sales.rpt", "<Report Name=""Sales"" LinesPerPage=""4"">" &
            "<Table Name=""Orders"" Server=""SQLTEST"" Database=""Sales"" User=""rep""/><Parameter Name=""Region""/>" &
            "<Parameter Name=""Period"" Type=""DateParameter"" Kind=""RangeValue""/><Parameter Name=""Codes"" Type=""NumberParameter"" Multi=""true""/>" &
            "<Subreport Name=""Lines""><Table Name=""Lines"" Server=""SQLTEST"" Database=""Ref"" User=""ref""/><Parameter Name=""Region""/><Body>Lines of {?Region}</Body></Subreport>" &
            "<Body>Sales of {?Region} in {?Period} for {?Codes}</Body></Report>")
        S.xmlFile = D & "\cView.xml"
        S.Initialise()
        S.GetVersionSettings()
        S.LoadConnect()
        ' Each Add keeps a password for one server, database and user; the table mapping test
        ' later adds accounts for SQLPROD the same way.
        S.xmlConnect.Add("", "SQLTEST", "Sales", "rep", "pw1")
        S.xmlConnect.Add("", "SQLTEST", "Ref", "ref", "pw2")
        S.xmlDir = D : S.ServerDir = D : S.WebFolder = D & "\Web"
        ' No TableMap.xml exists yet, so no tables move until a test writes one and loads the map
        ' again.
        S.LoadMap(D)
        S.RefreshPrinterList()
        S.FindNextRun()
        S.SaveVersionSettings(True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(D, True)
    End Sub

    ' A report item as the console makes it: fixed, range (fixed start, dynamic end) and multi
    ' parameter values.
    Private Function NewItem(ByVal sDest As String, ByVal sFormat As String) As String
        ' NewReport reads the parameters from sales.rpt and leaves the new item current in S.
        S.NewReport(D & "\sales.rpt")
        Dim sID As String = S.ReportID
        ' The location has no extension: pdf, xls, html and rpt exports add one, while the text
        ' formats write plain sales, per the theory rows.
        S.ReportDest = sDest : S.ReportFormat = sFormat : S.ReportLocation = D & "\Output\sales"
        S.SaveReport(sID, True)
        ' Keys are console labels: a plain name for one value, From and To after a range's name,
        ' and | between multiple values.
        S.EditParmValue(sID, "{?Region}", "North")
        S.EditParmValue(sID, "{?Period} From", "2030-01-01")
        ' A dynamic end worked out at run time, the last day of the current month, which the test
        ' recomputes below.
        S.EditParmValue(sID, "{?Period} To", "month.end.ty")
        S.EditParmValue(sID, "{?Codes}", "10|20")
        Return sID
    End Function

    ''' <summary>
    ''' {0} is the month end; range values print with a 00:00:00 time, and the multiple values join
    ''' as 10, 20.
    ''' </summary>
    <Theory>
    <InlineData("Acrobat File", "sales.pdf", "Sales of North in 2030-01-01 00:00:00 to {0} for 10, 20")>
    <InlineData("Excel Worksheet", "sales.xls", "Sales of North in 2030-01-01 00:00:00 to {0} for 10, 20")>
    <InlineData("HTML Document", "sales.html", "Sales of North in 2030-01-01 00:00:00 to {0} for 10, 20")>
    <InlineData("Crystal Report", "sales.rpt", "<Range Start=""2030-01-01 00:00:00"" End=""{0}"" />")>
    <InlineData("Tab Separated Text", "sales", vbTab & "Sales of North in 2030-01-01 00:00:00 to {0} for 10, 20" & vbCrLf)>
    <InlineData("Csv File", "sales", ",""Sales of North in 2030-01-01 00:00:00 to {0} for 10, 20""")>
    <InlineData("Text File", "sales", "Sales of North in 2030-01-01 00:00:00 to {0} for 10, 20" & vbCrLf)>
    <InlineData("Paginated Text", "sales", "Sales of North in 2030-01-01 00:00:00 to {0} for 10, 20" & vbCrLf)>
    Public Sub DueReportIsExportedLoggedAndRescheduled(ByVal sFormat As String, ByVal sFile As String, ByVal sText As String)
        Dim sID As String = NewItem("D", sFormat)
        ' Two days late with a daily frequency: one run is made, not two, and NextRun moves to
        ' within a day from now.
        S.ReportSchedule = "Y" : S.ReportFrequency = "Day(s)" : S.NextRun = DateTimeFormat(Now.AddDays(-2))
        S.SaveReport(sID, True)
        S.WriteEventFiles = True

        S.ProcessSchedule()

        ' First of this month, a month on, a day back: in a 30-day month the 1st goes to the next
        ' month's 1st and back to the 30th.
        Dim sMonthEnd As String = DateTimeFormat(DateSerial(Today.Year, Today.Month, 1).AddMonths(1).AddDays(-1))
        Assert.Contains(String.Format(sText, sMonthEnd), File.ReadAllText(D & "/Output/" & sFile))
        S.GetReportID(sID)
        Assert.StartsWith("Successful result send to: ", S.LastRunMsg)
        Assert.InRange(CDate(S.NextRun), Now, Now.AddDays(1))
        Assert.Equal(1, S.ReportProcessCount)
        Assert.Equal(1, S.StatReportCount)
        Assert.True(File.Exists(D & "/Log/Item-" & sID & ".log"))
        Dim xLog As New Xml.XmlDocument
        xLog.Load(D & "/cViewLOG.xml")
        Assert.Equal("3", xLog.SelectSingleNode("//cViewLog[LogReportID='" & sID & "']/LogPages").InnerText)
    End Sub

    <Theory>
    <InlineData("{?Codes}", "10|abc", "ERROR: (Parameters) ")>
    <InlineData("{?Region}", "", "ERROR: All parameters must have a value")>
    Public Sub BadParameterValuesStopTheReport(ByVal sParm As String, ByVal sValue As String, ByVal sError As String)
        Dim sID As String = NewItem("D", "Acrobat File")
        ' abc is not a number for Codes, and an empty Region leaves a parameter without a value;
        ' either stops the export before a file is written.
        S.EditParmValue(sID, sParm, sValue)
        S.ProcessScheduleItem(sID)
        S.GetReportID(sID)
        Assert.StartsWith(sError, S.LastRunMsg)
        Assert.False(File.Exists(D & "/Output/sales.pdf"))
    End Sub

    <Fact>
    Public Sub RefreshDropsParametersTheReportNoLongerHas()
        Dim sID As String = NewItem("D", "Acrobat File")
        ' A stored value under a name the report file does not have; refreshing removes it.
        S.EditParmValue(sID, "Gone", "x")
        S.RefreshReport(sID)
        ' ParamNames joins the names in the file's order, with no separator.
        Assert.Equal("{?Region}{?Period}{?Codes}", S.ParamNames(sID))
    End Sub

    <Fact>
    Public Sub RefreshKeepsStoredValuesAndLeavesANewParameterEmpty()
        Dim sID As String = NewItem("D", "Acrobat File")
        ' Adds a Year parameter before the main body, so the refresh sees one more parameter than
        ' there are stored values.
        File.WriteAllText(D & "/sales.rpt", File.ReadAllText(D & "/sales.rpt").Replace("<Body>Sales", "<Parameter Name=""Year""/><Body>Sales"))
        S.RefreshReport(sID)
        ' FindParmName takes the bare name, without the braces EditParmValue uses.
        S.FindParmName(sID, "Region")
        Assert.Equal("North", S.ParameterValue)
        S.FindParmName(sID, "Year")
        Assert.Equal("", S.ParameterValue)
    End Sub

    <Fact>
    Public Sub TableMapMovesMainReportAndSubreportConnections()
        Dim sID As String = NewItem("D", "Text File")
        ' A map row for this item: TEST to PROD turns the server SQLTEST into SQLPROD for the main
        ' report and the subreport alike.
        File.WriteAllText(D & "/TableMap.xml", "<TableMappingDoc><TableMap><ReportMapID>" & sID & "</ReportMapID><OriginalTable>TEST</OriginalTable><NewTable>PROD</NewTable></TableMap></TableMappingDoc>")
        S.LoadMap(D)
        S.xmlConnect.Add("", "SQLPROD", "Sales", "rep", "pw3")
        ' Accounts on SQLPROD for both databases; the user for Ref differs from the one the report
        ' file names.
        S.xmlConnect.Add("", "SQLPROD", "Ref", "refprod", "pw4")
        S.ProcessScheduleItem(sID)
        Dim sOut As String = File.ReadAllText(D & "/Output/sales")
        Assert.Contains("Table Orders: Server=SQLPROD Database=Sales User=rep", sOut)
        ' The subreport logs on with the account kept for the server it is moved to.
        Assert.Contains("Table Lines: Server=SQLPROD Database=Ref User=refprod", sOut)
    End Sub

    <Fact>
    Public Sub TableMapOfAnotherReportLeavesTheSubreportLoggedOn()
        Dim sID As String = NewItem("D", "Text File")
        ' The map row names another ID, so both tables keep SQLTEST and their own users.
        File.WriteAllText(D & "/TableMap.xml", "<TableMappingDoc><TableMap><ReportMapID>other</ReportMapID><OriginalTable>TEST</OriginalTable><NewTable>PROD</NewTable></TableMap></TableMappingDoc>")
        S.LoadMap(D)
        S.ProcessScheduleItem(sID)
        Assert.Contains("Table Lines: Server=SQLTEST Database=Ref User=ref", File.ReadAllText(D & "/Output/sales"))
    End Sub

    ' A name that ends in the collection tag marker is written without it.
    <Fact>
    Public Sub OutputNameEndingInTheTagMarker()
        Dim sID As String = NewItem("D", "Text File")
        ' %c with no tag number ends the name.
        S.ReportLocation = D & "\Output\sales%c"
        S.SaveReport(sID, True)
        S.ProcessScheduleItem(sID)
        Assert.True(File.Exists(D & "/Output/sales"))
    End Sub

    <Fact>
    Public Sub PrintingToAMissingPrinterIsAnError()
        ' Destination P prints; this printer name is absent from the list RefreshPrinterList
        ' built.
        Dim sID As String = NewItem("P", "Crystal Report")
        S.ReportPrinter = "NoSuchPrinter"
        S.SaveReport(sID, True)
        S.ProcessScheduleItem(sID)
        S.GetReportID(sID)
        Assert.Equal("ERROR - cannot find printer=NoSuchPrinter", S.LastRunMsg)
    End Sub

    <Fact>
    Public Sub MultiRunLinesSetTheirParameterAndExport()
        Dim sID As String = NewItem("M", "Crystal Report")
        ' Lines starting // are skipped; a run line gives parameter, value, destination, format
        ' and output path, and the malformed line is not counted, so one line is reported.
        File.WriteAllText(D & "/List/sales.mr", "// one run" & vbCrLf & "{?Region},South,D,Text File," & D & "\Output\south.txt," & vbCrLf & "bad line" & vbCrLf)
        S.MultiRunFile = D & "\List\sales.mr" : S.MultiRunParameter = "{?Region}"
        S.SaveReport(sID, True)
        S.ProcessScheduleItem(sID)
        S.GetReportID(sID)
        Assert.Equal("Multirun completed. 1 lines processed in multirun file", S.LastRunMsg)
        Assert.Contains("Sales of South", File.ReadAllText(D & "/Output/south.txt"))
    End Sub

    <Fact>
    Public Sub HtmlReportIsMailedInTheBody()
        Using smtp As New LoopbackSmtp
            S.SMTPServer = "127.0.0.1" : S.SMTPPort = smtp.Port : S.SMTPFrom = "cview@server.test"
            Dim sID As String = NewItem("E", "HTML Document")
            ' Destination E mails the report; In Body puts the HTML output into the message
            ' itself, sent to the loopback listener.
            S.EmailReportTo = "boss@client.test" : S.EMailAttach = "In Body"
            S.SaveReport(sID, True)
            S.ProcessScheduleItem(sID)
            S.GetReportID(sID)
            Assert.Equal("Report emailed to boss@client.test", S.LastRunMsg)
            Assert.Contains("<pre>Report: Sales", smtp.Messages.Single())
        End Using
    End Sub

    <Fact>
    Public Sub HousekeepingWhenDueMailsPurgesBacksUpAndResets()
        Using smtp As New LoopbackSmtp
            S.SMTPServer = "127.0.0.1" : S.SMTPPort = smtp.Port : S.SMTPFrom = "cview@server.test"
            ' A non-zero count, so ResetStats has something to reset.
            S.LogEmailTo = "admin@client.test" : S.StatReportCount = 5
            S.SaveVersionSettings(True)
            Dim sOld As String = D & "/Backup/cView20000101.xml"
            File.WriteAllText(sOld, "<Schedule/>")
            ' Forty days old, so PurgeBackup is expected to delete it.
            File.SetLastWriteTime(sOld, Now.AddDays(-40))

            ' DoTimer's housekeeping, every date of it passed
            S.SaveWebStatus(False, True)
            ' SendLog mails the log and returns the next send date, which is stored back on S.
            S.LogNextEmailDate = S.SendLog()
            ' Set to yesterday, so PurgeLog is due now and LogReviewDate moves ahead.
            S.SetLogDeleteDate(Now.AddDays(-1))
            S.PurgeLog()
            S.SendStats()
            S.ResetStats()
            S.PurgeBackup()
            Dim sFile As String = D & "\Backup\cView" & Now.ToString("yyyyMMdd") & ".xml"
            S.SaveBackup(sFile)
            ' A frequency the console offers beyond Never, Daily and Weekly still moves the date on.
            S.BackupFrequency = "Monthly"
            S.SaveVersionSettings(True)
            ' Run on a task with a 10-second wait: if Monthly never moved the date on, Wait
            ' returns False and the test fails instead of hanging.
            Assert.True(Threading.Tasks.Task.Run(AddressOf S.SetNextBackup).Wait(10000))

            Assert.Equal({"cViewSERVER log report", "cViewSERVER Statistics report"}, smtp.Subjects)
            Assert.True(S.LogNextEmailDate > Now And S.LogReviewDate > Now And S.BackupDate > Now)
            Assert.Equal(0, S.StatReportCount)
            ' The next statistics refresh is the first of next month.
            Assert.Equal(DateSerial(Today.Year, Today.Month, 1).AddMonths(1), S.StatRefreshNext)
            Assert.True(File.Exists(sFile))
            Assert.False(File.Exists(sOld))
            Assert.True(File.Exists(D & "/Web/livestat.htm"))
        End Using
    End Sub

    ' ---- Rules the schedule rests on; Friday 2040-03-16 is followed by a holiday on Monday ----

    <Theory>
    <InlineData("Hour(s)", 2, "2040-03-16 08:30", "2040-03-16 10:30")>
    <InlineData("Minute(s)", 45, "2040-03-16 08:30", "2040-03-16 09:15")>
    <InlineData("Day(s)", 3, "2040-03-16 08:30", "2040-03-19 08:30")>
    <InlineData("Week(s)", 2, "2040-03-16 08:30", "2040-03-30 08:30")>
    <InlineData("Month(s)", 1, "2040-01-31 08:30", "2040-02-29 08:30")>
    <InlineData("Last day of month", 1, "2040-03-16 08:30", "2040-03-31 08:30")>
    <InlineData("Last day of month", 1, "2040-03-31 08:30", "2040-04-30 08:30")>
    <InlineData("Business Day", 1, "2040-03-16 08:30", "2040-03-20 08:30")>
    <InlineData("Business Hour", 1, "2040-03-16 16:30", "2040-03-20 09:30")>
    <InlineData("Business Minute", 20, "2040-03-16 16:50", "2040-03-20 09:10")>
    <InlineData("Business Month", 1, "2040-03-16 08:30", "2040-04-01 08:30")>
    <InlineData("Fortnightly", 1, "2040-03-16 08:30", "0001-01-01 00:00")>
    Public Sub NextRunByFrequency(ByVal sFreq As String, ByVal iTimes As Integer, ByVal sFrom As String, ByVal sNext As String)
        ' One holiday, the Monday after the Friday most rows start from; HolidayList is a file
        ' name under List.
        File.WriteAllText(D & "/List/holidays.txt", "2040-03-19" & vbCrLf)
        S.HolidayList = "holidays.txt"
        S.ReportFrequency = sFreq : S.FreqTimes = iTimes
        ' Business times run 09:00 to 17:00 in these rows: Friday 16:30 plus one hour uses the
        ' last 30 minutes, skips the weekend and the holiday Monday, and ends Tuesday 09:30; a
        ' month on from January 31st is February 29th, that month's last day; an unknown name such
        ' as Fortnightly gives the zero date.
        Assert.Equal(sNext, S.CalcReportRunTime(sFrom).ToString("yyyy-MM-dd HH:mm"))
    End Sub

    <Fact>
    Public Sub BusinessWeekAndHolidays()
        File.WriteAllText(D & "/List/holidays.txt", "2040-03-19" & vbCrLf)
        S.HolidayList = "holidays.txt"
        ' Saturday and the holiday Monday are not business days; from Friday 10:00 the next one is
        ' Tuesday, with the time dropped.
        Assert.False(S.IsBusDay(#3/17/2040#))
        Assert.False(S.IsBusDay(#3/19/2040#))
        Assert.Equal(#3/20/2040#, S.GetNextBusDay(#3/16/2040 10:00:00 AM#))
        S.BusinessWeek = "Monday-Saturday"
        ' With a Monday-Saturday week, Friday's next business day is Saturday, and Saturday's
        ' skips Sunday and the holiday to reach Tuesday.
        Assert.Equal(#3/17/2040#, S.GetNextBusDay(#3/16/2040#))
        Assert.Equal(#3/20/2040#, S.GetNextBusDay(#3/17/2040#))
    End Sub

    <Fact>
    Public Sub MissedRunsAreSkippedAndNoFurtherRunEndsTheSchedule()
        S.NewReport(D & "\sales.rpt")
        S.ReportFrequency = "Day(s)" : S.FreqTimes = 1 : S.NextRun = DateTimeFormat(Now.AddDays(-10))
        ' Ten days behind: the next run steps past the missed days to within a day from now.
        S.SetNextReportRunTime()
        Assert.InRange(CDate(S.NextRun), Now, Now.AddDays(1))
        File.WriteAllText(D & "/List/dates.txt", "2001-01-01 06:00" & vbCrLf & "2040-03-20 07:30" & vbCrLf & "2040-03-18 07:30" & vbCrLf)
        ' The earliest date still ahead wins regardless of file order: the past date is skipped
        ' and the later-listed earlier date comes first.
        Assert.Equal(#3/18/2040 7:30:00 AM#, S.NextCustomDate("dates.txt"))
        ' The file is free again for the user to edit.
        File.AppendAllText(D & "/List/dates.txt", "2040-03-17 07:30" & vbCrLf)
        S.ReportSchedule = "Y" : S.ReportFrequency = "Custom Calendar" : S.CustomCalendarFile = "missing.txt"
        S.NextRun = DateTimeFormat(Now.AddDays(-1))
        ' With the calendar file missing there is no further run, so NextRun empties and the item
        ' is no longer scheduled.
        S.SetNextReportRunTime()
        Assert.Equal("", S.NextRun)
        Assert.Equal("N", S.ReportSchedule)
    End Sub

    <Theory>
    <InlineData("today", "2040-03-14")>
    <InlineData("today-1", "2040-03-13")>
    <InlineData("today+2", "2040-03-16")>
    <InlineData("week.start.ty", "2040-03-12")>
    <InlineData("week.end.ty", "2040-03-18")>
    <InlineData("month.start.ty", "2040-03-01")>
    <InlineData("month.end.ty", "2040-03-31")>
    <InlineData("lastmth.start.ty", "2040-02-01")>
    <InlineData("lastmth.end.ty", "2040-02-29")>
    <InlineData("nextmth.end.ty", "2040-04-30")>
    <InlineData("month.start.ly", "2039-03-01")>
    <InlineData("PreviousRun+2", "2040-03-03")>
    <InlineData("2040-05-06", "2040-05-06")>
    <InlineData("North", "1500-01-01")>
    Public Sub DynamicDates(ByVal sParm As String, ByVal sDate As String)
        S.WeekStart = 2
        ' The arguments are the run time, the text and the previous run: today counts from
        ' Wednesday, week dates use the Monday start set by WeekStart 2, PreviousRun+2 counts from
        ' the third argument, a plain date comes back as given, and text that is not a date gives
        ' year 1500.
        Assert.Equal(sDate, S.GetDynParameter(#3/14/2040 10:00:00 AM#, sParm, #3/1/2040#).ToString("yyyy-MM-dd"))
    End Sub

    ' Weeks start on Monday; the 4-4-5 year starts on 2040-01-01 and the one before on 2039-01-02,
    ' each with a first period of 28 days. 2039-03-20 is a Sunday.
    <Theory>
    <InlineData("2040-03-20", "week.start.ly", "2039-03-14")>
    <InlineData("2040-03-20", "week.end.ly", "2039-03-20")>
    <InlineData("2040-01-10", "lastmth.start.ty", "2039-11-27")>
    <InlineData("2040-01-10", "lastmth.start.ly", "2038-11-27")>
    <InlineData("2040-01-10", "nextmth.end.ty", "2040-02-25")>
    <InlineData("2040-01-10", "nextmth.end.ly", "2039-02-26")>
    Public Sub LastYearAndFiscalPeriodDates(ByVal sToday As String, ByVal sParm As String, ByVal sDate As String)
        ' MonthLength 2 selects the 4-4-5 periods; YearStart, PeriodOne and PeriodOneLY fix this
        ' year's start and the end of each year's first period.
        S.WeekStart = 2 : S.MonthLength = 2
        S.YearStart = #1/1/2040# : S.PeriodOne = #1/28/2040# : S.PeriodOneLY = #1/29/2039#
        ' The year before 2040 has 52 weeks ending 2039-12-31, so its last 5-week period starts 34
        ' days earlier, on 2039-11-27; period two of 2040 runs four weeks past the 28th of
        ' January, to the 25th of February; for week.start.ly a year back from the Tuesday is a
        ' Sunday, so the week taken ends on that Sunday.
        Assert.Equal(sDate, S.GetDynDate(CDate(sToday), sParm).ToString("yyyy-MM-dd"))
    End Sub

End Class
