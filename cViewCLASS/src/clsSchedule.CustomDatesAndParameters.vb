Imports System.IO
Imports System.Net.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports System.DirectoryServices
Imports System.Data.Odbc
Imports System.Xml
Imports Microsoft.VisualBasic
Imports System.Messaging
Imports Chelsea.StaticChelsea
Imports System.Web.Mail
Partial Public Class clsSchedule

    ''' <summary>
    ''' Returns the earliest date in the file that is not before Now. The sentinel DateSerial(1500,
    ''' 1, 1) is returned when no file name is given, the file is missing, no entry is still ahead
    ''' or reading fails; the first two cases are also logged.
    ''' </summary>
    Public Function NextCustomDate(ByVal sCustomFile As String) As Date
        Dim dtDates() As Date
        Dim i As Integer
        NextCustomDate = DateSerial(1500, 1, 1)
        Dim dtReturn As Date = DateSerial(1500, 1, 1)
        If sCustomFile = "" Then
            AddLog(CurrentlyProcessingID, Now, Now, "ERROR: no custom date file set so next run date is cleared", 0)
            Return dtReturn
        End If
        ' A bare file name with no backslash is looked up in the List folder under ServerDir.
        If InStr(sCustomFile, "\") = 0 Then sCustomFile = ServerDir & "\List\" & sCustomFile
        If File.Exists(sCustomFile) = False Then
            AddLog(CurrentlyProcessingID, Now, Now, "ERROR: cannot find custom date file at " & sCustomFile, 0)
            Return dtReturn
        End If
        Try
            Dim sr As StreamReader = New StreamReader(sCustomFile)
            Dim sTXT As String = sr.ReadToEnd
            sr.Close()
            ' Lines are split on CRLF. Blank lines reach CheckDateField, which turns them into the
            ' 1500 sentinel.
            Dim sDates() As String = Split(sTXT, vbNewLine)
            ReDim dtDates(UBound(sDates))
            For i = 0 To UBound(sDates)
                dtDates(i) = DateSerial(1500, 1, 1)
                ' Text that parses as a date and has no "day " (as in "friday 17:00" or "today
                ' 09:00") is used as it stands. Anything else is rewritten against the current
                ' time by CheckDateField, and text that still doesn't parse becomes the sentinel.
                If IsDate(sDates(i)) And sDates(i).IndexOf("day ") = -1 Then
                    dtDates(i) = CDate(sDates(i))
                Else
                    dtDates(i) = CheckDateField(sDates(i), Now)
                End If
            Next
            ' After the ascending sort, sentinel and past entries come first and are skipped by
            ' the >= Now test, so the first date that passes is the soonest future run.
            Array.Sort(dtDates)
            For i = 0 To UBound(dtDates)
                If dtDates(i) >= Now Then
                    Return dtDates(i)
                End If
            Next
        Catch exp As Exception
            SaveWebTrace(exp.Message & "<br>" & exp.StackTrace)
        End Try
        Return DateSerial(1500, 1, 1)
    End Function

    ''' <summary>
    ''' Replaces keywords in a lower-cased, trimmed date string with real dates relative to dtNow,
    ''' then parses the result. Each keyword is replaced once, at its first occurrence, and text
    ''' that still doesn't parse returns the 1500 sentinel.
    ''' </summary>
    Public Function CheckDateField(ByVal sDate As String, ByVal dtNow As Date) As Date
        Dim sDateLCase As String = sDate.ToLower.Trim
        If sDateLCase = "" Then Return DateSerial(1500, 1, 1)

        ' The offsets count days from the Saturday before dtNow's week, so Sunday is 1 through
        ' Friday 6, and Saturday is 0 so that it is always pushed one week ahead.
        sDateLCase = CalcDateField(sDateLCase, "sunday", 1, dtNow)
        sDateLCase = CalcDateField(sDateLCase, "monday", 2, dtNow)
        sDateLCase = CalcDateField(sDateLCase, "tuesday", 3, dtNow)
        sDateLCase = CalcDateField(sDateLCase, "wednesday", 4, dtNow)
        sDateLCase = CalcDateField(sDateLCase, "thursday", 5, dtNow)
        sDateLCase = CalcDateField(sDateLCase, "friday", 6, dtNow)
        sDateLCase = CalcDateField(sDateLCase, "saturday", 0, dtNow)

        ' "today" and "tomorrow" are dtNow plus 0 or 1 day. They run after the weekday names,
        ' which none of them contain.
        sDateLCase = CalcDateFromToday(sDateLCase, "today", 0, dtNow)
        sDateLCase = CalcDateFromToday(sDateLCase, "tomorrow", 1, dtNow)

        ' "workday" becomes the date GetNextBusDay gives for dtNow.
        sDateLCase = CalcDateFromToday(sDateLCase, "workday", 0, GetNextBusDay(dtNow))
        If IsDate(sDateLCase) Then
            Return CDate(sDateLCase)
        Else
            Return DateSerial(1500, 1, 1)
        End If
    End Function

    ''' <summary>
    ''' Swaps the first occurrence of sDay in sField for the date of that weekday's next occurrence,
    ''' keeping the text around it (for example a time). Worked case: dtNow is Wednesday 10:00, so
    ''' Weekday is 4 and dtLastSaturday is four days back. "monday" (offset 2) lands on this week's
    ''' Monday, which is earlier, so it moves to next Monday. "friday" (offset 6) is this Friday and
    ''' is kept. "saturday" (offset 0) is last Saturday, so it becomes the coming Saturday.
    ''' </summary>
    Private Function CalcDateField(ByVal sField As String, ByVal sDay As String, ByVal iOffset As Integer, ByVal dtNow As Date) As String
        Dim dtCalc, dtLastSaturday As Date
        Dim iPos As Integer
        CalcDateField = LCase(sField)
        ' Weekday counts Sunday as 1 and Saturday as 7, so subtracting it always lands on the
        ' Saturday just before dtNow's Sunday-started week, at the same time of day.
        dtLastSaturday = dtNow.AddDays(-Weekday(dtNow))
        iPos = InStr(CalcDateField, sDay)
        If iPos > 0 Then
            dtCalc = dtLastSaturday.AddDays(iOffset)
            ' dtCalc carries dtNow's time of day, so dtNow's own weekday equals dtNow rather than
            ' being less than it, and stays on the current day.
            If dtCalc < dtNow Then
                dtCalc = dtCalc.AddDays(7)
            End If
            CalcDateField = Left(CalcDateField, iPos - 1) & Chelsea.DateFormat(dtCalc) & Mid(CalcDateField, iPos + Len(sDay))
        End If
    End Function

    ''' <summary>
    ''' Works like CalcDateField, but the date is dtNow plus iOffset days, so "tomorrow" on a Friday
    ''' gives Saturday.
    ''' </summary>
    Private Function CalcDateFromToday(ByVal sField As String, ByVal sDay As String, ByVal iOffset As Integer, ByVal dtNow As Date) As String
        Dim dtCalc As Date
        Dim iPos As Integer
        CalcDateFromToday = LCase(sField)
        iPos = InStr(CalcDateFromToday, sDay)
        If iPos > 0 Then
            dtCalc = dtNow.AddDays(iOffset)
            If dtCalc < dtNow Then
                dtCalc = dtCalc.AddDays(7)
            End If
            CalcDateFromToday = Left(CalcDateFromToday, iPos - 1) & Chelsea.DateFormat(dtCalc) & Mid(CalcDateFromToday, iPos + Len(sDay))
        End If
    End Function

    ''' <summary>
    ''' Builds the business-month date from the date GetDynDate gives for "month.end.ty" and adds
    ''' dtSource's hour and minute on top. A numeric BusinessMonth such as "3" adds that many days,
    ''' and "0" keeps the month-end date itself.
    ''' </summary>
    Public Function GetNextBusMonth(ByVal dtSource As Date) As Date
        If IsNumeric(BusinessMonth) Then
            Return _
                GetDynDate(dtSource, "month.end.ty").AddDays(Val(BusinessMonth)).AddHours(Hour(dtSource)).AddMinutes(Minute(dtSource))
        End If
        ' "First Day" and any unrecognised text both give the day after month end, while "Last
        ' Day" gives the month-end date.
        Select Case BusinessMonth
            Case "First Day"
                Return GetDynDate(dtSource, "month.end.ty").AddDays(1).AddHours(Hour(dtSource)).AddMinutes(Minute(dtSource))
            Case "Last Day"
                Return GetDynDate(dtSource, "month.end.ty").AddHours(Hour(dtSource)).AddMinutes(Minute(dtSource))
            Case Else
                Return GetDynDate(dtSource, "month.end.ty").AddDays(1).AddHours(Hour(dtSource)).AddMinutes(Minute(dtSource))
        End Select
    End Function

    ''' <summary>
    ''' Describes the MonthLength code. Any value other than 0, 1 or 2 is reset to 0 as a side
    ''' effect, so after this call the field always holds a valid code.
    ''' </summary>
    Public Function MonthLengthDesc() As String
        Select Case MonthLength
            Case 0 : Return "Full Month"
            Case 1 : Return "4 Weeks"
            Case 2 : Return "4-4-5 Weeks"
            Case Else
                MonthLength = 0
                Return "Full Month"
        End Select
    End Function

	''' <summary>
	''' Appends one Parameter element whose children come in a fixed order, with ParameterName
	''' before ParameterValue; EditParmValue relies on that order.
	''' </summary>
	Private Sub NewParam(ByVal sRpt As String, ByVal sName As String, ByVal sType As String, ByVal sMulti As String, ByVal sVal As String, ByVal sRange As String)
		Dim xPar, xRoot As XmlNode
        ' Report_Parameters is created under the Schedule element on first use, so xmlDoc must
        ' already have a Schedule root element.
        xRoot = xmlDoc.SelectSingleNode("Schedule/Report_Parameters")
        If xRoot Is Nothing Then
            xRoot = xmlDoc.CreateElement("Report_Parameters")
            xRoot = xmlDoc.SelectSingleNode("Schedule").AppendChild(xRoot)
        End If
        xPar = AddXMLElement(xmlDoc, xRoot, "Parameter", "")
        AddXMLElement(xmlDoc, xPar, "ParameterReportID", sRpt)
        AddXMLElement(xmlDoc, xPar, "ParameterName", sName)
        AddXMLElement(xmlDoc, xPar, "ParameterValueType", sType)
        AddXMLElement(xmlDoc, xPar, "ParameterValue", sVal)
        AddXMLElement(xmlDoc, xPar, "ParameterMulti", sMulti)
        AddXMLElement(xmlDoc, xPar, "ParameterRange", sRange)
	End Sub

    ''' <summary>
    ''' Loads the ParmNo-th parameter of report sRptID, counting from 0 in document order, into the
    ''' Parameter* fields. If the report has fewer parameters, the fields stay cleared.
    ''' </summary>
    Public Sub FindParm(ByVal sRptID As String, ByVal ParmNo As Integer)
        ClearParmNode()
        Dim i, iCount As Integer
        i = 0
        Dim xNode As XmlNode
        Dim xList As XmlNodeList
        xList = xmlDoc.GetElementsByTagName("ParameterReportID")
        If xList Is Nothing Then Exit Sub
        For Each xNode In xList
            If xNode.InnerText = sRptID Then
                If i = ParmNo Then
                    ScanParmNode(xNode.ParentNode)
                    Exit Sub
                Else
                    i = i + 1
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads each of the report's parameters in turn and stops at the first whose name matches
    ''' exactly, case included. If none match, the fields hold the report's last parameter (or
    ''' nothing if it has none), so ParameterName differs from ParmName.
    ''' </summary>
    Public Sub FindParmName(ByVal sRptID As String, ByVal ParmName As String)
        ClearParmNode()
        Dim i As Integer
        Dim xNode As XmlNode
        Dim xList As XmlNodeList
        xList = xmlDoc.GetElementsByTagName("ParameterReportID")
        If xList Is Nothing Or xList.Count = 0 Then Exit Sub
        For Each xNode In xList
            If xNode.InnerText = sRptID Then
                ScanParmNode(xNode.ParentNode)
                If ParameterName = ParmName Then Exit Sub
            End If
        Next
    End Sub

	''' <summary>
	''' Updates the value of the report's parameter whose name matches, ignoring case, the name that
	''' GetParmName derives from ParmName. If no such parameter exists, a new one is appended using
	''' ParmName as given and NewVal.
	''' </summary>
	Public Sub EditParmValue(ByVal sRptID As String, ByVal ParmName As String, ByVal NewVal As String)
        Dim bFound As Boolean
        Dim sParm As String = GetParmName(ParmName).ToLower
        Dim sType As String = GetParmRange(ParmName)
        Dim xNode, xPar As XmlNode
        Dim xList As XmlNodeList = xmlDoc.GetElementsByTagName("ParameterReportID")
		If xList Is Nothing Then
			NewParam(sRptID, ParmName, "", "", NewVal, "")
		Else
			For Each xNode In xList
				If xNode.InnerText = sRptID Then
					xPar = xNode.ParentNode
					bFound = False
					' bFound is reset for each Parameter node, and a ParameterValue child only
					' counts once a matching ParameterName sibling has already been seen in child
					' order.
					For Each xChild as XmlNode In xPar
						If xChild.Name = "ParameterName" And xChild.InnerText.ToLower = sParm Then bFound = True
						If xChild.Name = "ParameterValue" And bFound = True Then
							' The range kind from GetParmRange decides how the value changes:
							' empty replaces the whole value, while "From" and "To" hand the old
							' value to SetStartRange or SetEndRange. Any other kind leaves the
							' value untouched but still ends the search.
							Select Case sType
								Case ""
									xChild.InnerText = NewVal
								Case "From"
									xChild.InnerText = SetStartRange(xChild.InnerText, NewVal)
								Case "To"
									xChild.InnerText = SetEndRange(xChild.InnerText, NewVal)
							End Select
							bFound = True
							Exit Sub
						End If
					Next
				End If
			Next
		End If
		' This point is reached only when no existing parameter of the report matched.
		NewParam(sRptID, ParmName, "","", NewVal, "")
	End Sub

    ''' <summary>
    ''' Clears first, so tags missing from the node leave empty fields rather than values from a
    ''' previous parameter.
    ''' </summary>
    Private Sub ScanParmNode(ByVal xRpt As XmlNode)
        ClearParmNode()
        For Each xChild As XmlNode In xRpt.ChildNodes
            ParseParmNode(xChild.Name, xChild.InnerText)
        Next
    End Sub

    Public Sub ParseParmNode(ByVal sKey As String, ByVal sText As String)
        Select Case sKey
            Case "ParameterReportID" : ParameterReportID = sText
            Case "ParameterName" : ParameterName = sText
            Case "ParameterValueType" : ParameterValueType = sText
            Case "ParameterValue" : ParameterValue = sText
            Case "ParameterMulti" : ParameterMulti = sText
            Case "ParameterRange" : ParameterRange = sText
        End Select
    End Sub

    Private Sub ClearParmNode()
        ParameterReportID = ""
        ParameterName = ""
        ParameterValueType = ""
        ParameterValue = ""
        ParameterMulti = ""
        ParameterRange = ""
    End Sub

    Public Function ParamCount(ByVal sRptID As String) As Integer
        Dim i, iCount As Integer
        Dim xList As XmlNodeList
        xList = xmlDoc.GetElementsByTagName("ParameterReportID")
        If xList Is Nothing Then Return 0
        iCount = 0
        For i = 0 To xList.Count - 1
            If xList(i).InnerText = sRptID Then iCount = iCount + 1
        Next i
        Return iCount
    End Function

    ''' <summary>
    ''' Concatenates the report's parameter names in document order with no separator, e.g.
    ''' parameters Region and Year give "{?Region}{?Year}".
    ''' </summary>
    Public Function ParamNames(ByVal sRptID As String) As String
        Dim i As Integer
        Dim xList As XmlNodeList
        xList = xmlDoc.GetElementsByTagName("ParameterReportID")
        If xList Is Nothing Then Return ""
        ParamNames = ""
        For i = 0 To xList.Count - 1
            If xList(i).InnerText = sRptID Then ParamNames = ParamNames & "{?" & SearchForTag(xList(i).ParentNode, "ParameterName") & "}"
        Next i
    End Function

    ''' <summary>
    ''' True when any parameter of the report has an empty value. The parameter whose "{?name}" form
    ''' equals MultiRunParameter (case-sensitive) is exempt, since its value can be blank.
    ''' </summary>
    Public Function MissingValues(ByVal sRptID As String) As Boolean
        Dim i As Integer
        Dim xList As XmlNodeList
        Dim sName, sVal As String
        xList = xmlDoc.GetElementsByTagName("ParameterReportID")
        If xList Is Nothing Then Return False
        For i = 0 To xList.Count - 1
            If xList(i).InnerText = sRptID Then
                sVal = SearchForTag(xList(i).ParentNode, "ParameterValue")
                sName = "{?" & SearchForTag(xList(i).ParentNode, "ParameterName") & "}"
                If sVal = "" And sName <> MultiRunParameter Then Return True
            End If
        Next i
        Return False
    End Function

    ''' <summary>
    ''' Walks Report_Parameters by index and removes every Parameter whose ParameterReportID equals
    ''' sRptID.
    ''' </summary>
    Public Sub RemoveParm(ByVal sRptID As String)
        Dim iCount As Integer
        Dim xNode, xNode2, xNode3 As XmlNode
        xNode = xmlDoc.SelectSingleNode("Schedule/Report_Parameters")
        If xNode Is Nothing OrElse xNode.ChildNodes.Count = 0 Then Exit Sub
        iCount = 0
        Do
            xNode2 = xNode.ChildNodes(iCount)
            For Each xNode3 In xNode2.ChildNodes
                If xNode3.Name = "ParameterReportID" Then
                    If xNode3.InnerText = sRptID Then
                        xNode.RemoveChild(xNode2)
                        ' After a removal the next sibling moves into the current index, so the
                        ' index steps back once to examine it on the next pass.
                        iCount = iCount - 1
                    End If
                End If
            Next
            iCount = iCount + 1
            If iCount >= xNode.ChildNodes.Count Then Exit Sub
        Loop
    End Sub

	''' <summary>
	''' Removes every parameter of the report with exactly this name. ScanParmNode runs on each
	''' Parameter node along the way, so the Parameter* fields end holding the last node scanned.
	''' </summary>
	Public Sub RemoveParmName(ByVal sRptID As String, ByVal sParm As String)
        Dim xList As XmlNodeList = xmlDoc.GetElementsByTagName("Parameter")
        If xList Is Nothing Then Exit Sub
        If xList.Count = 0 Then Exit Sub
		Dim i As Integer = 0
		Dim xNode As XmlNode
		Do
			xNode = xList(i)
            ScanParmNode(xNode)
            If ParameterReportID = sRptID And ParameterName = sParm Then
                xList(i).ParentNode.RemoveChild(xList(i))
                ' The list is fetched again after each removal and the index stepped back, so the
                ' node that moved into slot i is not skipped.
                xList = xmlDoc.GetElementsByTagName("Parameter")
                i = i - 1
            End If
            i = i + 1
            If i >= xList.Count Then Exit Sub
		Loop
	End Sub

    ''' <summary>
    ''' Drops the report's stored parameters whose name is not among the main-report parameter
    ''' fields of crDoc, meaning fields with an empty ReportName rather than a subreport's. Names
    ''' match case-sensitively.
    ''' </summary>
    Public Sub VerifyParm(ByVal sRptID As String, ByVal crRpt As ReportDocument)
        Dim bRemove As Boolean
        Dim i, j, iCount As Integer
        Dim xNode As XmlNode
        Dim xList As XmlNodeList
        xList = xmlDoc.GetElementsByTagName("Parameter")
        If xList Is Nothing Then Exit Sub
        If xList.Count = 0 Then Exit Sub
        i = 0
        Do
            xNode = xList(i)
            ScanParmNode(xNode)
            If ParameterReportID = sRptID Then
                bRemove = True
                iCount = crDoc.DataDefinition.ParameterFields.Count
                ' When crDoc has no parameter fields at all, nothing is removed.
                If iCount > 0 Then
                    For j = 0 To iCount - 1
                        If crDoc.DataDefinition.ParameterFields(j).ReportName = "" Then
                            If crDoc.DataDefinition.ParameterFields(j).Name = ParameterName Then
                                bRemove = False
                                Exit For
                            End If
                        End If
                    Next
                    If bRemove = True Then
                        xList(i).ParentNode.RemoveChild(xList(i))
                        xList = xmlDoc.GetElementsByTagName("Parameter")
                        i = i - 1
                    End If
                End If
            End If
            i = i + 1
            If i >= xList.Count Then Exit Sub
        Loop
    End Sub

    ''' <summary>
    ''' Builds "{?name}=value " for each of the report's parameters that has both a name and a
    ''' value, e.g. "{?Region}=North " with a trailing space. Parameters with an empty name or value
    ''' are left out.
    ''' </summary>
    Public Function ParamList(ByVal sRptID As String) As String
        ParamList = ""
        Dim xNode, xParNode, xParm As XmlNode
        Dim sParmName, sParmValue As String
        Dim xList As XmlNodeList
        xList = xmlDoc.GetElementsByTagName("ParameterReportID")
        If xList Is Nothing Then Return ""
        For Each xParNode In xList
            If xParNode.InnerText = sRptID Then
                sParmName = ""
                sParmValue = ""
                For Each xNode In xParNode.ParentNode
                    Select Case xNode.Name
                        Case "ParameterName" : sParmName = xNode.InnerText
                        Case "ParameterValue" : sParmValue = xNode.InnerText
                    End Select
                Next
                If sParmName <> "" And sParmValue <> "" Then ParamList = ParamList & "{?" & sParmName & "}=" & sParmValue & " "
            End If
        Next
    End Function

    Private Function CheckListString(ByVal sList As String, ByVal Separator As String) As String
        Dim iStart, iEnd As Integer
        Dim sAddr As String
        Dim sListFile, sContent As String
        Dim sr As StreamReader
        CheckListString = sList
        sCurrentLists = ""
        Do
            iStart = CheckListString.IndexOf("<")
            iEnd = CheckListString.IndexOf(">")
            ' The loop ends once no "<" is followed by a ">"; the first "<" and first ">" are
            ' taken, so a ">" before any "<" also ends it.
            If iStart = -1 Or iEnd = -1 Or iEnd < iStart Then Return CheckDomain(CheckListString)
            sListFile = CheckListString.Substring(iStart + 1, (iEnd - iStart - 1))
            ' The token is cut out before the file is read, so a missing file also leaves no token
            ' behind.
            CheckListString = CheckListString.Substring(0, iStart) & CheckListString.Substring(iEnd + 1)
            If InStr(sListFile, "\") = 0 Then sListFile = xmlDir & "\List\" & sListFile
            If File.Exists(sListFile) Then
                ' A list file met a second time adds nothing more: its entries are already in, and
                ' its token is gone, so a list that names itself, directly or through another
                ' list, does not loop.
                If InStr(sCurrentLists, sListFile) > 0 Then Continue Do
                sCurrentLists = sCurrentLists & "|" & sListFile
                sr = File.OpenText(sListFile)
                Using sr
                Do
                    sContent = sr.ReadLine
                    If sContent Is Nothing Then Exit Do
                    ' A line wrapped in double quotes loses the quotes before it is trimmed.
                    If sContent.Length > 1 And sContent.StartsWith(ControlChars.Quote) And sContent.EndsWith(ControlChars.Quote) Then sContent = sContent.Substring(1, sContent.Length - 2)
                    sContent = sContent.Trim
                    If sContent <> "" Then
                        ' An entry is skipped when its text already appears anywhere in the
                        ' accumulated string.
                        If InStr(CheckListString, sContent) = 0 Then
                            If CheckListString = "" Then
                                CheckListString = sContent.Trim
                            Else
                                CheckListString = CheckListString & Separator & sContent.Trim
                            End If
                        End If
                    End If
                Loop Until sContent Is Nothing
                End Using
            Else
                AddLog(CurrentlyProcessingID, Now, Now, "Cannot Find List File: " & sListFile, 0)
            End If
        Loop
    End Function

    Private Function CheckDomain(ByVal sAddr As String) As String
        Dim i As Integer
        CheckDomain = sAddr
        For i = 0 To 9
            If sDomain(i) <> "" Then CheckDomain = Replace(CheckDomain, "@" & i.ToString, "@" & sDomain(i))
        Next
    End Function

    ''' <summary>
    ''' Returns report choices as "[id] name", indexed to match the document's ReportID elements.
    ''' Slots for collections, for sThisRpt itself and for members of sThisRpt's collection stay
    ''' Nothing, as does the extra last slot.
    ''' </summary>
    Public Function GetReportList(ByVal sThisRpt As String) As String()
        Dim i, j, iCount As Integer
        Dim sReport() As String
        Dim sName As String
        Dim xList As XmlNodeList = xmlDoc.GetElementsByTagName("ReportID")
        Dim iCollection As Integer = CollectionCount(sThisRpt)
        ' With no reports, the result is a single empty string rather than an empty array.
        If xList Is Nothing Then
            ReDim sReport(0)
            sReport(0) = ""
            Return sReport
        End If
        If xList.Count = 0 Then
            ReDim sReport(0)
            sReport(0) = ""
            Return sReport
        End If
        ' ReDim with xList.Count creates Count + 1 slots, so every slot index i lines up with
        ' ReportID i.
        ReDim sReport(xList.Count)
        For i = 0 To xList.Count - 1
            sName = SearchForTag(xList(i).ParentNode, "ItemApplication")
            ' Entries whose ItemApplication is "Collection" are excluded, and so is the report
            ' being edited.
            If sName <> "Collection" And sThisRpt <> xList(i).InnerText Then
                sName = SearchForTag(xList(i).ParentNode, "ReportName")
                If iCollection > 0 Then
                    For j = 0 To iCollection - 1
                        If xList(i).InnerText = CollectionMember(sThisRpt, j) Then sName = ""
                    Next
                End If
                If sName <> "" Then sReport(i) = "[" & xList(i).InnerText & "] " & sName
            End If
        Next
        Return sReport
    End Function

End Class
