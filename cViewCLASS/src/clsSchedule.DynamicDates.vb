' Turns schedule date tokens such as "today-3", "month.end.ly" or "previousrun+1" into concrete
' dates, finds the next run time inside business hours, and emails a statistics page.
' GetDynParameter handles "previousrun" and passes every other token to GetDynDate. GetDynDate
' splits off a signed day offset and selects the token. For fiscal-period tokens it walks 28- or
' 35-day periods from PeriodOne or PeriodOneLY. Nearly every token result is shifted by the hour
' and minute that GetDynamicHour and GetDynamicMin read from ReportDynamicTimeZone. GetNextBusMin
' and GetNextBusHr step a time forward by FreqTimes and then rely on IsBusDay and GetNextBusDay,
' which reload the Holidays array from the HolidayList file on every call.
Imports System.IO
Imports Chelsea

Partial Public Class clsSchedule

    ' used by cViewSERVER to send stats

    'function to send usage stats file at regular intervals
    Public Function SendStats() As Date
        Dim Msg As clsCViewMAIL

        ' With no recipients nothing is sent and the default Date value is returned instead of
        ' LogNextEmailDate.
        If LogEmailTo = "" Then Return Nothing

        SaveWebStatus(False, False)

        Msg = New clsCViewMAIL
        Msg.ClearMsg()
        Msg.Server = SMTPServer
        Msg.iPort = SMTPPort
        If SMTPUser <> "" Then
            Msg.User = SMTPUser
            Msg.Password = SMTPPassword
        End If
        Msg.MsgFrom = SMTPFrom
        ' Several recipients can be given in LogEmailTo, separated by semicolons.
        Msg.MsgTo = CheckListString(LogEmailTo, ";")
        Msg.MsgSubject = "cViewSERVER Statistics report"
        Msg.MsgFormat = "HTML"
        ' The body is the whole livestat.htm page under xmlDir\Web, sent as HTML after
        ' SaveWebStatus has been called.
        Msg.MsgBody = GetFileString(xmlDir & "\Web\livestat.htm")
        Msg.SendMsg()
        If ServerDebug > 0 Then
            WriteEventLog("cViewSERVER", "Status File emailed to " & LogEmailTo)
        End If
        Msg = Nothing

        AddLog("SERVER", Now(), Now(), "Statistics file sent to " & LogEmailTo, 0)

        ' LogNextEmailDate is returned as stored; nothing in this method changes it.
        Return LogNextEmailDate

    End Function

    Public Function GetDynParameter(ByVal dtToday As Date, ByVal sParm As String, ByVal dtPrevious As Date) As Date
        'dtPrevious is the date of the last schedule run. ie. the last time the report was run
        ' this date will be used in place of "PreviousRun" parameter
        ' the value can be negative or positive. the value represent the number of days
        ' from previous run date.

        Dim iPos, PreviousOffset As Integer
        Dim sPrev, sNext As String

        ' The minus branch keeps the sign, so "previousrun-2" gives "-2" and an offset of -2. The
        ' plus branch below skips the sign, so "+3" gives 3. If both signs appear, the plus branch
        ' runs last and wins.
        iPos = InStr(sParm, "-")
        PreviousOffset = 0
        sPrev = sParm
        If iPos > 0 Then
            sNext = Mid(sParm, iPos)
            ' Offset text that isn't numeric leaves the offset at 0, but the token is still cut at
            ' the sign.
            If IsNumeric(sNext) Then
                PreviousOffset = CInt(sNext)
            End If
            sPrev = Left(sParm, iPos - 1)
        End If
        iPos = InStr(sParm, "+")
        If iPos > 0 Then
            sNext = Mid(sParm, iPos + 1)
            If IsNumeric(sNext) Then
                PreviousOffset = CInt(sNext)
            End If
            sPrev = Left(sParm, iPos - 1)
        End If

        ' The "previousrun" match ignores case. Its result keeps the time of day of dtPrevious and
        ' gets no time-zone shift. For example, with sParm "PreviousRun-2" the result is
        ' dtPrevious two days earlier.
        If sPrev.ToLower = "previousrun" Then
            Return dtPrevious.AddDays(PreviousOffset)
        End If

        ' Every other token is passed whole, offset text included, because GetDynDate parses the
        ' offset again.
        Return GetDynDate(dtToday, sParm)
    End Function

    Public Function GetDynDate(ByVal dtToday As Date, ByVal sParm As String) As Date
        'business week is defined by weekstart variable

        Dim iPos As Integer
        Dim dtMthNext As Date
        Dim dtMthThis As Date
        Dim dtMthLast As Date
        Dim dtWkStart As Date
        Dim i, iDOW As Integer
        Dim Offset As Integer
        Dim ParmOpr As String
        Dim sParmCheck As String

        'check for dynamictime parameter
        iPos = sParm.IndexOf("|")
        If iPos >= 0 Then
            ' Anything after the first "|" is dropped before the token is read.
            sParm = sParm.Substring(0, iPos)
        End If

        ' When IsChelseaDate accepts the string, it is returned through CDate with no offset and
        ' no time-zone shift.
        If IsChelseaDate(sParm) Then Return CDate(sParm)

        iDOW = Weekday(dtToday, vbSunday)
        dtWkStart = dtToday.AddDays(WeekStart - iDOW) 'find out the week start to compare with input parameter
        If dtWkStart > dtToday Then dtWkStart = dtWkStart.AddDays(-7)
        ' Both dates are cut to midnight so the time-zone hours and minutes added later count from
        ' the start of the day.
        dtWkStart = dtWkStart.Date
        dtToday = dtToday.Date

        Offset = 0
        iPos = InStr(sParm, "-")
        sParmCheck = sParm
        If iPos > 0 Then
            ParmOpr = Mid(sParm, iPos)
            If IsNumeric(ParmOpr) Then
                Offset = CInt(ParmOpr)
            End If
            sParmCheck = Left(sParm, iPos - 1)
        End If
        iPos = InStr(sParm, "+")
        If iPos > 0 Then
            ParmOpr = Mid(sParm, iPos + 1)
            If IsNumeric(ParmOpr) Then
                Offset = CInt(ParmOpr)
            End If
            sParmCheck = Left(sParm, iPos - 1)
        End If

        ' Tokens match without regard to case, after the offset suffix has been removed.
        Select Case LCase(sParmCheck)
            Case "today"
                Return dtToday.AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
            Case "today.ly"
                dtMthNext = dtToday.AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin())
                ' The year is taken off after the offset and shift are applied. AddYears turns 29
                ' February into 28 February.
                Return dtMthNext.AddYears(-1)
            Case "week.start.ty"
                return dtWkStart.AddDays(offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
            Case "week.start.ly"
                ' Last year's week start is worked out afresh from the same calendar date a year
                ' back, not by moving this year's dtWkStart.
                dtMthNext = dtToday.AddYears(-1)
                iDOW = Weekday(dtMthNext, vbSunday)
                ' A week start after that weekday steps back seven days, as for this year.
                If WeekStart > iDOW Then iDOW += 7
                dtMthNext = dtMthNext.AddDays(offset + WeekStart-iDOW).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                Return dtMthNext
            Case "week.end.ty"
                ' The week end is the sixth day after the week start, so a week that starts on
                ' Monday ends on Sunday.
                Return dtWkStart.AddDays(Offset + 6).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
            Case "week.end.ly"
                dtMthNext = dtToday.AddYears(-1)
                iDOW = Weekday(dtMthNext, vbSunday)
                If WeekStart > iDOW Then iDOW += 7
                dtMthNext = dtMthNext.AddDays(Offset + 6 + WeekStart - iDOW).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                Return dtMthNext
            Case "month.start.ty"
                ' MonthLength 0 means calendar months; a positive value means fiscal periods. A
                ' negative value matches neither branch here, so no Return runs and the function
                ' yields the default Date.
                If MonthLength = 0 Then
                    Return DateSerial(dtToday.Year, dtToday.Month, 1).AddDays(offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                ElseIf MonthLength > 0 Then
                    ' i counts position in a three-period cycle. With MonthLength 2, the period
                    ' that begins when i passes 3 is 35 days long and the rest are 28, giving a
                    ' 4-4-5 pattern. Any other positive MonthLength makes every period 28 days.
                    i = 2
                    If dtToday <= PeriodOne Then
                        ' Dates up to PeriodOne fall in the first period, which runs from
                        ' YearStart to PeriodOne.
                        Return YearStart.AddDays(offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                    End If
                    dtMthNext = PeriodOne.AddDays(1)
                    dtMthThis = dtMthNext
                    ' On exit dtMthThis is the start of the period holding dtToday and dtMthNext
                    ' is the start of the next one. The first period never reaches this loop
                    ' because of the early return above.
                    Do While dtMthNext <= dtToday
                        i = i + 1
                        dtMthThis = dtMthNext
                        If i > 3 And MonthLength = 2 Then
                            i = 1
                            dtMthNext = dtMthNext.AddDays(35)
                        Else
                            dtMthNext = dtMthNext.AddDays(28)
                        End If
                    Loop
                    Return dtMthThis.AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                End If
            Case "month.start.ly"
                If MonthLength = 0 Then
                    ' Last year's value is this year's result moved back one calendar year, not a
                    ' walk over last year's periods.
                    dtMthNext = DateSerial(dtToday.Year, dtToday.Month, 1).AddDays(offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                    Return dtMthNext.AddYears(-1)
                ElseIf MonthLength > 0 Then
                    i = 2
                    If dtToday <= PeriodOne Then
                        dtMthNext = YearStart.AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                        Return dtMthNext.AddYears(-1)
                    End If
                    dtMthNext = PeriodOne.AddDays(1)
                    dtMthThis = dtMthNext
                    Do While dtMthNext <= dtToday
                        i = i + 1
                        dtMthThis = dtMthNext
                        If i > 3 And MonthLength = 2 Then
                            i = 1
                            dtMthNext = dtMthNext.AddDays(35)
                        Else
                            dtMthNext = dtMthNext.AddDays(28)
                        End If
                    Loop
                    dtMthNext = dtMthThis.AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                    Return dtMthNext.AddYears(-1)
                End If
            Case "month.end.ty"
                If MonthLength = 0 Then
                    dtMthNext = DateSerial(dtToday.Year, dtToday.Month, 1)
                    dtMthNext = dtMthNext.AddMonths(1)
                    ' The day before the first of next month is the last of this month. For
                    ' example, an offset of +3 gives Offset - 1 = 2, two days into next month.
                    Return dtMthNext.AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                ElseIf MonthLength > 0 Then
                    i = 2
                    If dtToday <= PeriodOne Then
                        Return PeriodOne.AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                    End If
                    dtMthNext = PeriodOne.AddDays(1)
                    dtMthThis = dtMthNext
                    Do While dtMthNext <= dtToday
                        i = i + 1
                        dtMthThis = dtMthNext
                        If i > 3 And MonthLength = 2 Then
                            i = 1
                            dtMthNext = dtMthNext.AddDays(35)
                        Else
                            dtMthNext = dtMthNext.AddDays(28)
                        End If
                    Loop
                    ' dtMthNext is the start of the next period, so one day less is the last day
                    ' of the period holding dtToday.
                    Return dtMthNext.AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                End If
            Case "month.end.ly"
                If MonthLength = 0 Then
                    dtMthNext = DateSerial(dtToday.Year, dtToday.Month, 1)
                    dtMthNext = dtMthNext.AddMonths(1)
                    dtMthNext = dtMthNext.AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                    Return dtMthNext.AddYears(-1)
                ElseIf MonthLength > 0 Then
                    i = 2
                    ' The first-period test compares today with this year's PeriodOne, while the
                    ' answer and the walk below use PeriodOneLY and the date a year back.
                    If dtToday <= PeriodOne Then
                        Return PeriodOneLY.AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                    End If
                    dtMthNext = PeriodOneLY.AddDays(1)
                    dtMthThis = dtMthNext
                    Do While dtMthNext <= dtToday.AddYears(-1)
                        i = i + 1
                        dtMthThis = dtMthNext
                        If i > 3 And MonthLength = 2 Then
                            i = 1
                            dtMthNext = dtMthNext.AddDays(35)
                        Else
                            dtMthNext = dtMthNext.AddDays(28)
                        End If
                    Loop
                    Return dtMthNext.AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                End If
            Case "lastmth.start.ty"
                If MonthLength = 0 Then
                    ' AddMonths keeps a valid day, for example the 31st becomes the last day of a
                    ' shorter month, and only its year and month are used.
                    dtMthNext = dtToday.AddMonths(-1)
                    Return DateSerial(dtMthNext.Year, dtMthNext.Month, 1).AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                Else
                    i = 2
                    If dtToday <= PeriodOne Then 'we are in the "first" period
                        If MonthLength = 1 Then 'start of first period and +309 = LM start
                            ' 309 = 1 + 11 × 28: the day after PeriodOneLY plus eleven 28-day
                            ' periods, which is the start of the thirteenth period of last year.
                            ' 302 = 1 + 7 × 28 + 3 × 35, the start of the twelfth 4-4-5 period.
                            Return PeriodOneLY.AddDays(Offset + 309).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                        Else
                            Return PeriodOneLY.AddDays(Offset + 302).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                        End If
                    End If
                    dtMthNext = PeriodOne.AddDays(1)
                    dtMthThis = YearStart
                    dtMthLast = YearStart
                    ' dtMthLast trails dtMthThis by one period. Both start at YearStart, so in the
                    ' second period the result is YearStart.
                    Do While dtMthNext <= dtToday
                        ' Example with today in the third period: the first pass gives dtMthLast
                        ' YearStart and dtMthThis the second period's start. The second pass gives
                        ' dtMthLast the second period's start, which is returned.
                        i = i + 1
                        dtMthLast = dtMthThis
                        dtMthThis = dtMthNext
                        If i > 3 And MonthLength = 2 Then
                            i = 1
                            dtMthNext = dtMthNext.AddDays(35)
                        Else
                            dtMthNext = dtMthNext.AddDays(28)
                        End If
                    Loop
                    Return dtMthLast.AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                End If
            Case "lastmth.start.ly"
                If MonthLength = 0 Then
                    dtMthNext = dtToday.AddMonths(-1).AddYears(-1)
                    Return DateSerial(dtMthNext.Year, dtMthNext.Month, 1).AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                Else
                    i = 2
                    ' The first-period test here uses last year's values on both sides, and the
                    ' answer is built from PeriodOneLY moved a further year back.
                    If dtToday.AddYears(-1) <= PeriodOneLY Then 'we are in the "first" period
                        If MonthLength = 1 Then 'start of first period and +309 = LM start
                            Return PeriodOneLY.AddYears(-1).AddDays(Offset + 309).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                        Else
                            Return PeriodOneLY.AddYears(-1).AddDays(Offset + 302).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                        End If
                    End If
                    dtMthNext = PeriodOneLY.AddDays(1)
                    dtMthThis = YearStart.AddYears(-1)
                    dtMthLast = YearStart.AddYears(-1)
                    Do While dtMthNext <= dtToday.AddYears(-1)
                        i = i + 1
                        dtMthLast = dtMthThis
                        dtMthThis = dtMthNext
                        If i > 3 And MonthLength = 2 Then
                            i = 1
                            dtMthNext = dtMthNext.AddDays(35)
                        Else
                            dtMthNext = dtMthNext.AddDays(28)
                        End If
                    Loop
                    Return dtMthLast.AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                End If
            Case "lastmth.end.ty"
                If MonthLength = 0 Then
                    dtMthNext = DateSerial(dtToday.Year, dtToday.Month, 1)
                    ' The first of this month minus one day is the last day of last month.
                    Return dtMthNext.AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                ElseIf MonthLength > 0 Then
                    i = 2
                    If dtToday <= PeriodOne Then
                        ' In the first period, last month ends the day before YearStart.
                        Return YearStart.AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                    End If
                    dtMthNext = PeriodOne.AddDays(1)
                    dtMthThis = dtMthNext
                    Do While dtMthNext <= dtToday
                        i = i + 1
                        dtMthThis = dtMthNext
                        If i > 3 And MonthLength = 2 Then
                            i = 1
                            dtMthNext = dtMthNext.AddDays(35)
                        Else
                            dtMthNext = dtMthNext.AddDays(28)
                        End If
                    Loop
                    ' The day before the current period's start is the last day of the previous
                    ' period.
                    Return dtMthThis.AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                End If
            Case "lastmth.end.ly"
                If MonthLength = 0 Then
                    ' Last year's previous month end is the day before the first of this month a
                    ' year ago.
                    dtMthNext = DateSerial(dtToday.Year - 1, dtToday.Month, 1)
                    Return dtMthNext.AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                ElseIf MonthLength > 0 Then
                    i = 2
                    If dtToday.AddYears(-1) <= PeriodOneLY Then
                        Return YearStart.AddYears(-1).AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                    End If
                    dtMthNext = PeriodOneLY.AddDays(1)
                    dtMthThis = dtMthNext
                    Do While dtMthNext <= dtToday.AddYears(-1)
                        i = i + 1
                        dtMthThis = dtMthNext
                        If i > 3 And MonthLength = 2 Then
                            i = 1
                            dtMthNext = dtMthNext.AddDays(35)
                        Else
                            dtMthNext = dtMthNext.AddDays(28)
                        End If
                    Loop
                    Return dtMthThis.AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                End If
            Case "nextmth.start.ty"
                If MonthLength = 0 Then
                    dtMthNext = dtToday.AddMonths(1)
                    Return DateSerial(dtMthNext.Year, dtMthNext.Month, 1).AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                Else
                    i = 2
                    ' No first-period case is needed. If today is on or before PeriodOne,
                    ' dtMthNext starts after today, the loop never runs, and the second period's
                    ' start is returned.
                    dtMthNext = PeriodOne.AddDays(1)
                    Do While dtMthNext <= dtToday
                        i = i + 1
                        ' Only dtMthNext advances. It stops at the first period start after today,
                        ' which is the next period's start.
                        If i > 3 And MonthLength = 2 Then
                            i = 1
                            dtMthNext = dtMthNext.AddDays(35)
                        Else
                            dtMthNext = dtMthNext.AddDays(28)
                        End If
                    Loop
                    Return dtMthNext.AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                End If
            Case "nextmth.start.ly"
                If MonthLength = 0 Then
                    dtMthNext = dtToday.AddMonths(1)
                    Return DateSerial(dtMthNext.Year - 1, dtMthNext.Month, 1).AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                Else
                    i = 2
                    dtMthNext = PeriodOneLY.AddDays(1)
                    Do While dtMthNext <= dtToday.AddYears(-1)
                        i = i + 1
                        If i > 3 And MonthLength = 2 Then
                            i = 1
                            dtMthNext = dtMthNext.AddDays(35)
                        Else
                            dtMthNext = dtMthNext.AddDays(28)
                        End If
                    Loop
                    Return dtMthNext.AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                End If
            Case "nextmth.end.ty"
                If MonthLength = 0 Then
                    dtMthNext = DateSerial(dtToday.Year, dtToday.Month, 1)
                    ' Two months on from the first of this month, minus one day, is the last day
                    ' of next month.
                    dtMthNext = dtMthNext.AddMonths(2)
                    Return dtMthNext.AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                ElseIf MonthLength > 0 Then
                    i = 2
                    ' In the first period, next month is the second, which ends 28 days later.
                    If dtToday <= PeriodOne Then
                        Return PeriodOne.AddDays(Offset + 28).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                    End If
                    dtMthNext = PeriodOne.AddDays(1)
                    dtMthThis = dtMthNext
                    ' This loop tests dtMthThis, which lags dtMthNext by one step, so it runs
                    ' once more than the month loops. Example: with dtToday in the second period
                    ' it exits with dtMthThis at the third period's start and dtMthNext at the
                    ' fourth's, and the result is the third period's last day.
                    Do While dtMthThis <= dtToday
                        i = i + 1
                        dtMthThis = dtMthNext
                        If i > 3 And MonthLength = 2 Then
                            i = 1
                            dtMthNext = dtMthNext.AddDays(35)
                        Else
                            dtMthNext = dtMthNext.AddDays(28)
                        End If
                    Loop
                    Return dtMthNext.AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                End If
            Case "nextmth.end.ly"
                If MonthLength = 0 Then
                    dtMthNext = DateSerial(dtToday.Year - 1, dtToday.Month, 1)
                    dtMthNext = dtMthNext.AddMonths(2)
                    Return dtMthNext.AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                ElseIf MonthLength > 0 Then
                    i = 2
                    If dtToday.AddYears(-1) <= PeriodOneLY Then
                        ' Up to last year's PeriodOne, the date returned is 28 days after
                        ' PeriodOneLY, the end of last year's second period.
                        Return PeriodOneLY.AddDays(Offset + 28).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                    End If
                    dtMthNext = PeriodOneLY.AddDays(1)
                    dtMthThis = dtMthNext
                    Do While dtMthThis <= dtToday.AddYears(-1)
                        i = i + 1
                        dtMthThis = dtMthNext
                        If i > 3 And MonthLength = 2 Then
                            i = 1
                            dtMthNext = dtMthNext.AddDays(35)
                        Else
                            dtMthNext = dtMthNext.AddDays(28)
                        End If
                    Loop
                    Return dtMthNext.AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                End If
            Case "period1.end.ty"
                ' The three period-one tokens return the stored PeriodOne values for this, last
                ' and next year, plus offset and shift.
                Return PeriodOne.AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
            Case "period1.end.ly"
                Return PeriodOneLY.AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
            Case "period1.end.ny"
                Return PeriodOneNY.AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
            Case "year.end.ty"
                dtMthNext = YearStart.AddYears(1)
                ' The year ends the day before YearStart a year later, for example YearStart+1
                ' year-1 day with offset 0.
                Return dtMthNext.AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
            Case "year.end.ly"
                ' The day before this year's YearStart is taken as last year's final day.
                Return YearStart.AddDays(Offset - 1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
            Case "year.start.ty"
                dtMthNext = YearStart
                Return dtMthNext.AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
            Case "year.start.ly"
                ' Here the shift is added before the offset, which gives the same result as the
                ' other cases.
                dtMthNext = YearStart.AddYears(-1).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
                Return dtMthNext.AddDays(Offset)
            Case Else
                'probably date valued offset!
                Return DateSerial(1500, 1, 1).AddDays(Offset).AddHours(GetDynamicHour).AddMinutes(GetDynamicMin)
        End Select
    End Function

    Private Function GetDynamicHour() As Integer
        ' With no time zone set, no hours are added.
        If ReportDynamicTimeZone = "" Then Return 0
        Dim s As String
        Dim sHours As String
        Dim iPos As Integer

        ' The zone value is expected in a form like "-05:30". The text before the colon gives the
        ' signed hours, so "-05" gives -5 and "+05" gives 5. A value with no colon, or non-numeric
        ' hours, gives 0.
        s = GetTimeZoneValueByCode(ReportDynamicTimeZone)
        iPos = s.IndexOf(":")

        If iPos < 0 Then
            Return 0
        End If

        sHours = s.Substring(0, iPos)
        If IsNumeric(sHours) Then
            Return CInt(sHours)
        Else
            Return 0
        End If
    End Function

    Private Function GetDynamicMin() As Integer
        If ReportDynamicTimeZone = "" Then Return 0
        Dim s As String
        Dim sMinutes As String
        Dim iPos As Integer

        ' The zone value is looked up again on each call, once for each result built in
        ' GetDynDate.
        s = GetTimeZoneValueByCode(ReportDynamicTimeZone)
        iPos = s.IndexOf(":")

        If iPos < 0 Then
            Return 0
        End If

        ' Everything after the first colon is treated as the minutes.
        sMinutes = s.Substring(iPos + 1)

        ' Minutes take the sign of the hours, so "-05:30" is 5 hours 30 minutes back.
        If IsNumeric(sMinutes) Then
            Return If(s.Trim.StartsWith("-"), -CInt(sMinutes), CInt(sMinutes))
        Else
            Return 0
        End If
    End Function

    Public Function GetNextBusMin(ByVal dtThis As Date) As Date
        Dim BusStart As Date
        Dim BusEnd As Date
        Dim dtwork As Date
        Dim day As Date

        dtwork = dtThis

        ' CDate throws if BusinessHourStart or BusinessHourEnd cannot be read as a time.
        BusStart = CDate(BusinessHourStart)
        BusEnd = CDate(BusinessHourEnd)
        ' A zero or negative interval is replaced in the FreqTimes field itself, so the 30-minute
        ' default stays for later calls.
        If FreqTimes <= 0 Then FreqTimes = 30

        ' The time always moves at least one step, then keeps stepping until it is later than the
        ' current time.
        dtwork = dtwork.AddMinutes(FreqTimes)

        Do While dtwork <= Now()
            dtwork = dtwork.AddMinutes(FreqTimes)
        Loop

        If Not IsBusDay(dtwork) Then
            'if today is not busday, move to next busday
            dtwork = GetNextBusDay(dtwork).AddHours(dtwork.Hour).AddMinutes(dtwork.Minute)
        End If

        day = DateSerial(dtwork.Year, dtwork.Month, dtwork.Day)

        ' Only the end of business hours is checked, so a time before BusinessHourStart on a
        ' business day is returned as it is.
        If dtwork >= day.AddHours(BusEnd.Hour).AddMinutes(BusEnd.Minute) Then
            day = GetNextBusDay(dtwork)
            day = day.AddHours(BusStart.Hour).AddMinutes(BusStart.Minute)
            ' Stepping continues from the same grid, not from the opening time. Example: with 30
            ' minutes, an 08:00 start and 17:00 end, a time of 17:10 steps to 08:10 on the next
            ' business day.
            Do While dtwork <= day
                dtwork = dtwork.AddMinutes(FreqTimes)
            Loop
        End If

        Return dtwork
    End Function

    Public Function GetNextBusHr(ByVal dtThis As Date) As Date
        Dim BusStart As Date
        Dim BusEnd As Date
        Dim dtwork As Date
        Dim day As Date

        dtwork = dtThis

        BusStart = CDate(BusinessHourStart)
        BusEnd = CDate(BusinessHourEnd)
        ' The one-hour default is written back into FreqTimes, the same field that GetNextBusMin
        ' defaults to 30.
        If FreqTimes <= 0 Then FreqTimes = 1

        dtwork = dtwork.AddHours(FreqTimes)

        ' Unlike GetNextBusMin, a time exactly equal to Now stops the loop here.
        Do While dtwork < Now()
            dtwork = dtwork.AddHours(FreqTimes)
        Loop

        If Not IsBusDay(dtwork) Then
            'if today is not busday, move to next busday
            dtwork = GetNextBusDay(dtwork).AddHours(dtwork.Hour).AddMinutes(dtwork.Minute)
        End If

        day = DateSerial(dtwork.Year, dtwork.Month, dtwork.Day)

        If dtwork >= day.AddHours(BusEnd.Hour).AddMinutes(BusEnd.Minute) Then
            day = GetNextBusDay(dtwork)
            day = day.AddHours(BusStart.Hour).AddMinutes(BusStart.Minute)
            ' Whole-hour steps from the late time keep its minutes. For example, 17:20 with 1 hour
            ' and an 08:00 start becomes 08:20.
            Do While dtwork <= day
                dtwork = dtwork.AddHours(FreqTimes)
            Loop
        End If

        Return dtwork
    End Function

    Public Function GetNextBusDay(ByVal dtSource As Date) As Date
        'get the next business day
        'apply business parameters in place
        Dim dtNew As Date
        Dim iDOW As Integer
        Dim BusDay As Boolean
        Dim wrk As String

        dtNew = dtSource
        ' The search starts on the day after dtSource, so dtSource itself is never returned.
        dtNew = dtNew.AddDays(1)
        'check against the business parameters
        BusDay = True
        LoadHolidays()
        ' BusDay acts as the keep-searching flag. The loop runs again only when a holiday pushed
        ' the date on, so the weekend check is repeated for the new date. Example: from a Thursday
        ' with Friday a holiday, Friday moves to Saturday, then to Monday.
        Do While BusDay
            'get day of the week (number)
            iDOW = Weekday(dtNew, vbSunday)
            'BusDay = True means the date is business day
            'the job of the following routine is to adjust the date to the next business day
            wrk = BusinessWeek  'cache.business.week
            ' The business-week names must match exactly, including case. An empty value counts as
            ' Monday to Friday, and any other value makes every day a business day.
            Select Case wrk
                Case "Monday-Friday", ""
                    'MON-FRI
                    If iDOW = vbSunday Then
                        'if day of the week is sunday add 1 day
                        'that will make it a monday
                        dtNew = dtNew.AddDays(1)
                        BusDay = True
                    End If
                    ' iDOW is not refreshed after the Sunday step, so a Sunday is moved only once,
                    ' to Monday.
                    If iDOW = vbSaturday Then
                        'if it saturday add 2 days to make it a monday
                        dtNew = dtNew.AddDays(2)
                        BusDay = True
                    End If
                Case "Monday-Saturday"
                    If iDOW = vbSunday Then
                        dtNew = dtNew.AddDays(1)
                        BusDay = True
                    End If
                Case Else
                    'all days business days
                    BusDay = False
            End Select
            If IsHoliday(dtNew) Then
                dtNew = dtNew.AddDays(1)
                BusDay = True
            Else
                BusDay = False
            End If
        Loop

        ' The time of day is removed from the result.
        GetNextBusDay = DateSerial(dtNew.Year, dtNew.Month, dtNew.Day)

    End Function

    Public Function IsBusDay(ByVal dtSource As Date) As Boolean
        Dim iDOW As Integer
        Dim wrk As String

        LoadHolidays()
        ' A holiday makes the day non-business whatever the weekly pattern says.
        If IsHoliday(dtSource) Then
            Return False
        End If

        iDOW = Weekday(dtSource, vbSunday)
        wrk = BusinessWeek  'cache.business.week
        Select Case wrk
            Case "Monday-Friday", ""
                'MON-FRI
                If iDOW = vbSunday Or iDOW = vbSaturday Then
                    Return False
                Else
                    Return True
                End If
            Case "Monday-Saturday"
                If iDOW = vbSunday Then
                    Return False
                Else
                    Return True
                End If
            Case Else
                'all days business days
                Return True
        End Select
    End Function

    Public Function IsHoliday(ByVal dtSource As Date) As Boolean
        Dim wrk As String
        Dim i As Integer

        ' Entries are compared as text, so each line of the holiday file must match the DateFormat
        ' output exactly, with no extra spaces.
        wrk = DateFormat(dtSource)

        ' A never-loaded list means no holidays.
        If Holidays Is Nothing Then Return False
        For i = 0 To UBound(Holidays)
            If wrk = Holidays(i) Then Return True
        Next

        Return False

    End Function

    Private Sub NoHolidays()
        ' The list is left with one entry, a day in 1500, so Holidays is never Nothing and
        ' ordinary dates never match.
        ReDim Holidays(0)
        Holidays(0) = DateFormat(DateSerial(1500, 1, 4))
    End Sub

    Public Sub LoadHolidays()
        Dim sRead As StreamReader
        Dim S As String

        'cache.holiday.list
        If HolidayList = "" Then
            NoHolidays()
            Exit Sub
        End If
        ' A bare file name is put under ServerDir\List. The joined path is stored back into
        ' HolidayList, so later calls see a backslash and do not add the folder again.
        If InStr(HolidayList, "\") = 0 Then
            'no path specified
            HolidayList = ServerDir & "\List\" & HolidayList
        End If
        If Not File.Exists(HolidayList) Then
            NoHolidays()
            Exit Sub
        End If
        Try
            sRead = New StreamReader(HolidayList)
            S = sRead.ReadToEnd()
            sRead.Close()
        Catch ex As Exception
            S = ""
            NoHolidays()
        End Try
        ' Lines are split on CR LF only. A file with bare line feeds becomes a single entry, and a
        ' trailing line break adds an empty last entry.
        Holidays = Split(S, vbCrLf)
    End Sub


End Class
