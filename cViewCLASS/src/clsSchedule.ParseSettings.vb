' Applies named settings, one key and value at a time, to the schedule's fields.
' ParseVersionSettings trims the key, matches it to a field and converts or checks the text,
' logging through AddLog when a value is rejected or adjusted. It then passes every non-blank key
' on to ParseDomain and ParseTimeZone, so Domain_n and Timezone_n keys are handled whichever
' branch ran. GetDomainSettings reads the DefaultDomains children of the Schedule node in xmlDoc
' and sends each one through ParseDomain. Several checks read fields set by earlier keys, so
' Encryption should come before SMTPPassword, and Month-Length before Year-Start. Year-Start
' should also come before the Period-One keys, and Period-One before Period-OneLY and
' Period-OneNY.
Option Strict Off
Option Explicit On

Imports System
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Media
Imports Chelsea.StaticChelsea

Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Class clsSchedule


    ''' <summary>
    ''' The key is trimmed but the value is not. A key with no matching case changes nothing here
    ''' and still reaches the domain and time zone parsers.
    ''' </summary>
    Public Sub ParseVersionSettings(ByVal sKey As String, ByVal sText As String)
        Dim strKey As String
        Dim intWeekStart As Integer
        Dim intCPI As Integer
        Dim intPage As Integer

        strKey = Trim(sKey)
        ' A blank or all-space key also skips the domain and time zone parsing below.
        If strKey = "" Then Exit Sub

        Select Case strKey

            Case "Application" : AppName = sText
            Case "Encryption" : Encryption = sText
            Case "ApplicationVersion" : AppVersion = sText
            Case "ScheduleState" : ScheduleState = sText

            ' Text that is not a date does not keep the previous value; it resets the field to 1
            ' January 1800.
            Case "ScheduleStart"
                If IsDate(sText) Then
                    SystemStart = CDate(sText)
                Else
                    SystemStart = DateSerial(1800, 1, 1)
                End If
            Case "ScheduleStop"
                If IsDate(sText) Then
                    SystemStop = CDate(sText)
                Else
                    SystemStop = DateSerial(1800, 1, 1)
                End If

            Case "ServerName" : ServerName = sText
            Case "RegisterDate" : RegisterDate = sText
            Case "WindowsVersion" : WindowsVersion = sText
            Case "SMTP-Server" : SMTPServer = sText
            ' This converts without a numeric check, unlike SMTP-Wait, so non-numeric text raises
            ' a conversion error out of this method.
            Case "SMTPPort" : SMTPPort = CInt(sText)
            Case "SMTP-Welcome" : SMTPWelcome = sText
            Case "SMTP-From" : SMTPFrom = sText

            Case "SMTP-Wait"
                If IsNumeric(sText) Then SMTPWait = CInt(sText)

            Case "SMTP-StdMessage" : SMTPStdMessage = sText
            Case "SMTPMethod"
                If sText <> "" Then SMTPMethod = sText

            Case "SMTPUser" : SMTPUser = sText
            ' Decrypt uses whatever Encryption holds at this moment. SMTPPasswordText sets the
            ' same field as plain text, so whichever of the two keys is parsed later wins.
            Case "SMTPPassword" : SMTPPassword = Decrypt(sText, Encryption)
            Case "SMTPPasswordText" : SMTPPassword = sText
            Case "Today-Adjust"
                If IsNumeric(sText) Then TodayAdjust = CInt(sText)
            ' Numbers from 1 to 7 are accepted; a number outside that range, such as 9, leaves
            ' WeekStart unchanged.
            Case "Week-Start"
                If IsNumeric(sText) Then
                    intWeekStart = CInt(sText)
                    If intWeekStart >= 1 And intWeekStart <= 7 Then WeekStart = intWeekStart
                Else                                                    'Support for earlier versions that saved this field as text
                    WeekStart = DayNumber(sText)
                End If

            ' Numeric text is stored with no range check. The three names map to 0, 1 and 2, and
            ' any other name is logged and falls back to 0, full month.
            Case "Month-Length"
                If IsNumeric(sText) Then
                    MonthLength = CInt(sText)
                Else
                    Select Case sText
                        Case "Full Month" : MonthLength = 0
                        Case "4 Weeks" : MonthLength = 1
                        Case "4-4-5 Weeks" : MonthLength = 2
                        Case Else
                            AddLog("SERVER", Now, Now, "ERROR: Cannot set Month Length to " & sText, 0)
                            MonthLength = 0
                    End Select
                End If

            Case "Year-Start"
                If IsDate(sText) Then
                    YearStart = CDate(sText)
                    ' The start is moved forward by one year only once. A start 800 days ago
                    ' becomes about 435 days ago and is still more than a year back.
                    If YearStart.AddDays(365) < Now() Then                 'Year-Start must be within the last year
                        YearStart = YearStart.AddYears(1)
                        AddLog("SERVER", Now, Now, "Start of Year is over 365 days ago.  Has been brought forward to " & DateFormat(YearStart), 0)
                    End If
                    ' For full months, period one ends the day before the same day one month
                    ' later; a start on the 1st gives the last day of that month. The period keys
                    ' below ignore their text while MonthLength is 0, so these computed values
                    ' stand.
                    If MonthLength = 0 Then                                'reset year start dates for Full Month
                        PeriodOne = YearStart.AddMonths(1).AddDays(-1)
                        PeriodOneLY = PeriodOne.AddYears(-1)
                        PeriodOneNY = PeriodOne.AddYears(1)
                    End If
                End If

            ' The check below runs even when the text is ignored or is not a date. If PeriodOne is
            ' not after YearStart, it becomes exactly one month after YearStart, without the
            ' one-day step back used above.
            Case "Period-One"
                If IsDate(sText) And Not MonthLength = 0 Then
                    PeriodOne = CDate(sText)
                End If
                If YearStart >= PeriodOne Then                           'Period-One must be within the current year 
                    PeriodOne = YearStart.AddMonths(1)
                    AddLog("SERVER", Now, Now, "Period One must end after the start of the year. Reset to " & DateFormat(PeriodOne), 0)
                End If

            Case "Period-OneLY"
                If IsDate(sText) And Not MonthLength = 0 Then
                    PeriodOneLY = CDate(sText)
                End If
                ' The replacement is built from the current PeriodOne, so Period-One must already
                ' be parsed. A PeriodOneLY more than 365 days before YearStart becomes PeriodOne
                ' minus one year.
                If PeriodOneLY.AddDays(365) < YearStart Then              'Last Year start must be within the last year
                    PeriodOneLY = PeriodOne.AddYears(-1)
                    AddLog("SERVER", Now, Now, "Start of Period One Last Year is too long ago.  Has been brought forward to " & DateFormat(PeriodOneLY), 0)
                End If

            Case "Period-OneNY"
                If IsDate(sText) And Not MonthLength = 0 Then
                    PeriodOneNY = CDate(sText)
                End If
                ' Any next-year value earlier than PeriodOne is replaced by PeriodOne plus one
                ' year.
                If PeriodOneNY < PeriodOne Then                           'Next Year start must be within the next year
                    PeriodOneNY = PeriodOne.AddYears(1)
                    AddLog("SERVER", Now, Now, "Start of Period One Next Year is in the current year.  Has been brought forward to " & DateFormat(PeriodOneNY), 0)
                End If

            Case "Excel-Format"
                ExcelFormat = sText

            Case "Crystal-Format"
                CrystalFormat = sText

            ' An empty value clears the setting. For numeric text, the original string is stored
            ' rather than the converted number. Non-numeric text is logged and the previous value
            ' kept.
            Case "Text-FormatCPI"
                If sText = "" Then
                    TextFormatCPI = ""
                ElseIf IsNumeric(sText) Then
                    intCPI = CInt(sText)
                    TextFormatCPI = sText
                Else
                    AddLog("SERVER", Now, Now, "ERROR: Attempt to set Text-FormatCPI to non numeric value=" & sText, 0)
                End If

            Case "Text-FormatPage"
                If sText = "" Then
                    TextFormatPage = ""
                ElseIf IsNumeric(sText) Then
                    intPage = CInt(sText)
                    ' The range is inclusive, so 0 and 200 are both accepted.
                    If intPage >= 0 And intPage <= 200 Then
                        TextFormatPage = sText
                    Else
                        AddLog("SERVER", Now, Now, "ERROR: Invalid value for Text-FormatPage=" & sText, 0)
                    End If
                Else
                    AddLog("SERVER", Now, Now, "ERROR: Attempt to set Text-FormatPage to non numeric value=" & sText, 0)
                End If

            Case "Business-Week"
                BusinessWeek = sText

            Case "Business-Month"
                BusinessMonth = sText

            Case "BusinessHour-Start"
                ' A colon must appear after the first character: "9:00" is accepted, while ":30"
                ' or "0900" leaves the previous value in place.
                If sText.IndexOf(":") >= 1 Then BusinessHourStart = sText

            Case "BusinessHour-End"
                If sText.IndexOf(":") >= 1 Then BusinessHourEnd = sText

            Case "BusinessHour-Schedule"
                If IsNumeric(sText) Then BusinessHourSchedule = CInt(sText)

            Case "DynamicDateString"
                DynamicDateString = sText

            Case "DynamicAdjustmentRange"
                DynamicAdjustmentRange = CInt(sText)

            Case "Holiday-List"
                HolidayList = sText

            Case "LastReportID"
                LastReportID = sText

            Case "LastReport"
                LastReport = sText

            Case "LastReportDate"
                If IsDate(sText) Then LastReportDate = CDate(sText)

            Case "LastReportMsg"
                LastReportMsg = sText

            Case "BackupDate"
                If IsDate(sText) Then BackupDate = CDate(sText)
            Case "BackupFrequency" : BackupFrequency = sText
            Case "BackupPrevious" : BackupPrevious = sText
            Case "BackupPreviousFile" : BackupPreviousFile = sText
            Case "BackupPurge"
                If IsNumeric(sText) Then BackupPurge = CInt(sText)
            Case "BackupLastPurge" : BackupLastPurge = sText

            Case "BackupManualDate" : BackupManualDate = sText
            Case "BackupManualFile" : BackupManualFile = sText

            Case "StatRefreshDate" : StatRefreshDate = sText
            Case "StatRefreshFrequency" : StatRefreshFrequency = sText
            Case "StatRefreshNext"
                If IsDate(sText) Then StatRefreshNext = CDate(sText)
            Case "StatReportCount"
                If IsNumeric(sText) Then StatReportCount = CInt(sText)
            Case "StatReportTime"
                If IsNumeric(sText) Then StatReportTime = CLng(sText)

            Case "LogShowSchedule" : LogShowSchedule = sText
            Case "LogShowMail" : LogShowMail = sText
            Case "LogShowRemote" : LogShowRemote = sText
            Case "LogShowServer" : LogShowServer = sText

            Case "LogEmailTo" : LogEmailTo = sText
            Case "LogNextEmailDate"
                If IsDate(sText) Then LogNextEmailDate = CDate(sText)
            Case "LogLastEmailDate"
                If IsDate(sText) Then LogLastEmailDate = CDate(sText)
            Case "LogEmailFrequency" : LogEmailFrequency = sText
            Case "TestMessage" : TestMessage = sText
            Case "TestMessageTo" : TestMessageTo = sText
            ' Only the exact text "Yes" sets True; any other value, including empty, sets False.
            Case "WriteEventFiles" : If sText = "Yes" Then WriteEventFiles = True Else WriteEventFiles = False


        End Select
        ' Both calls run for every non-blank key, including keys matched above. They act only on
        ' the Domain_n and Timezone_n forms.
        ParseDomain(strKey, sText)
        ParseTimeZone(strKey, sText)

    End Sub

    Public Sub GetDomainSettings()                              'add the default domains if present in the schedule data
        Dim xmlChild As Xml.XmlNode
        Dim xmlField As Xml.XmlNode
        Dim xmlSchedule As Xml.XmlNode

        ' Only a top-level Schedule element is searched. If none exists, the defaults are not
        ' applied.
        xmlSchedule = xmlDoc.SelectSingleNode("Schedule")
        If xmlSchedule Is Nothing Then Exit Sub
        For Each xmlChild In xmlSchedule.ChildNodes
            If xmlChild.Name = "DefaultDomains" Then
                ' An empty DefaultDomains element ends the whole method, so any later
                ' DefaultDomains sibling is not read. Each child's element name is used as the
                ' key, so a Domain_3 element sets sDomain(3) to its inner text.
                If xmlChild.HasChildNodes = False Then Exit Sub
                For Each xmlField In xmlChild.ChildNodes
                    ParseDomain(xmlField.Name, xmlField.InnerText)
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Only the exact names Domain_0 to Domain_9 map to slots, and any other name is ignored.
    ''' sDomain needs at least ten elements for Domain_9 to be stored.
    ''' </summary>
    Private Sub ParseDomain(sCode As String, sText As String)
        Select Case sCode
            Case "Domain_0" : sDomain(0) = sText
            Case "Domain_1" : sDomain(1) = sText
            Case "Domain_2" : sDomain(2) = sText
            Case "Domain_3" : sDomain(3) = sText
            Case "Domain_4" : sDomain(4) = sText
            Case "Domain_5" : sDomain(5) = sText
            Case "Domain_6" : sDomain(6) = sText
            Case "Domain_7" : sDomain(7) = sText
            Case "Domain_8" : sDomain(8) = sText
            Case "Domain_9" : sDomain(9) = sText
        End Select
    End Sub

    Private Sub ParseTimeZone(sCode As String, sText As String)
        Dim intPos As Integer
        Dim sIndex As String

        ' The key is split at its first underscore, so "Timezone_2" yields type "Timezone" and
        ' index "2". Keys without an underscore, which includes most keys from
        ' ParseVersionSettings, stop here.
        intPos = sCode.IndexOf("_")                                'separate type and index
        If intPos < 0 Then Exit Sub
        Select Case sCode.Substring(0, intPos)
            Case "Timezone"
                sIndex = sCode.Substring(intPos + 1)
                ' GetTimeZones runs for every Timezone_ key before the index is checked. An index
                ' that is not numeric, as in "Timezone_x", still triggers that call but sets no
                ' value.
                GetTimeZones()
                If IsNumeric(sIndex) Then SetTimeZoneValue(CInt(sIndex), sText)
        End Select

    End Sub

End Class
