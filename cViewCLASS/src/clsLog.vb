' Keeps an XML log of scheduled runs: each run becomes a log entry element holding a report ID, a
' start, an optional finish, text and a page count, under a root that also holds a LogHeader of
' retention settings. Add appends an entry, saves the whole document and rebuilds an HTML status
' page. GetLogList, Count and ScanLogNode let callers walk the entries, with ScanLogNode copying
' one entry into the public Log fields through ReadTag. ProcessHeader and SaveLogHeader move the
' retention settings between the header and the fields. Three purge routines drop entries older
' than RetainLog days and set DeleteLogDate, the time the next purge is due.
Option Strict Off
Option Explicit On
Imports Elletra
Public Class clsLog
	Inherits clsCViewDoc
	
	''' <summary>
	''' Entry list filled by GetLogList; Count reports zero, and ScanLogNode has nothing to index,
	''' until GetLogList has run.
	''' </summary>
	Dim xmlLogList As System.Xml.XmlNodeList
	
	''' <summary>
	''' Fields of the current entry, filled through ReadTag by ScanLogNode or PurgeLogNew and reset
	''' by ClearLogNode.
	''' </summary>
	Public LogStart As Date
	Public LogFinish As Date
	Public LogReportID As String
	Public LogText As String
	Public LogPages As Integer
	
	''' <summary>
	''' Retention settings mirrored to and from LogHeader: entries older than RetainLog days are
	''' purged, DeleteLogDate is when the next purge is due, and WebLogSetting picks the range
	''' SaveLogStatus shows. The default DeleteLogDate lies a day in the past, so a purge is already
	''' due when no header has been read.
	''' </summary>
	Public RetainLog As Integer = 30
	Public DeleteLogDate As Date = Now.AddDays(-1)
	Public CheckRetainLog As String = "W"
	Public WebLogSetting As String = "Today"
	
	'for high speed report look up
	Public ReportList As String 'list of available reports
	
	''' <summary>
	''' Number of entries dropped by the last run of PurgeLog or PurgeLog_Old; PurgeLogNew leaves it
	''' unchanged.
	''' </summary>
	Public PurgeCount As Long
	
	
	
	''' <summary>
	''' Collects every log entry element in the document by tag name, in document order.
	''' </summary>
	Public Sub GetLogList()
		'switch to a log entry
		xmlLogList = xmlDoc.GetElementsByTagName("cViewLog")
	End Sub
	
	Public Function Count() As Integer
		If xmlLogList Is Nothing Then
			Count = 0
		Else
			Count = xmlLogList.Count
		End If
	End Function
	
	Public Sub ProcessHeader()
		'loads cViewLog header from XML document
		Dim LogHeaderNode As System.Xml.XmlNode
		Dim objNode As System.Xml.XmlNode
		
		' Header values overwrite the matching public fields; with no header element the current
		' values stay.
		LogHeaderNode = xmlDoc.SelectSingleNode("cViewLogDoc/LogHeader")
		If LogHeaderNode Is Nothing Then Exit Sub
		For Each objNode In LogHeaderNode.ChildNodes
			Call ReadTag(objNode.Name, objNode.InnerText)
		Next objNode
		
	End Sub
	
	Public Sub ScanLogNode(ByVal LogIndex As Integer)
		'scans file for specific log entry
		Dim LogNode As System.Xml.XmlNode
		Dim objNode As System.Xml.XmlNode
		
		' LogIndex is zero-based into the list from GetLogList. Fields are cleared first so a tag
		' this entry lacks, such as LogFinish, does not keep the previous entry's value.
		LogNode = xmlLogList(LogIndex)
		Call ClearLogNode()
		For Each objNode In LogNode.ChildNodes
			Call ReadTag(objNode.Name, objNode.InnerText)
		Next objNode
	End Sub
	
	Public Sub Add(ByVal LogReportID As String, ByVal dtStart As Date, ByVal dtFinish As Date, ByVal sEntry As String, ByVal iPage As Long, ByVal bWriteEvent As Boolean)
		Dim xmlParentNode As System.Xml.XmlNode
		Dim xmlNode As System.Xml.XmlNode
		
		'add these details to collection
		'write to log file
		
		xmlParentNode = xmlDoc.SelectSingleNode(BaseDoc)
		' The entry goes under the root named by BaseDoc, and the whole document is then written
		' to xmlFile, so each Add costs a full save.
		xmlNode = AddXMLElement(xmlDoc, xmlParentNode, "cViewLog")
		
		Call AddXMLElement(xmlDoc, xmlNode, "LogReportID", LogReportID)
		Call AddXMLElement(xmlDoc, xmlNode, "LogDate", Elletra.DateTimeFormat(dtStart))
		' A finish in year 2000 or earlier, including the default Date, counts as no finish and
		' the element is left out; every reader in this class uses the same test.
		If dtFinish.Year > 2000 Then
			Call AddXMLElement(xmlDoc, xmlNode, "LogFinish", Elletra.DateTimeFormat(dtFinish))
		End If
		Call AddXMLElement(xmlDoc, xmlNode, "LogText", sEntry)
		' With Option Strict Off the Long converts to Boolean, so the page count is written only
		' when it is nonzero.
		If iPage Then Call AddXMLElement(xmlDoc, xmlNode, "LogPages", iPage.ToString)
		
		' After saving, the status page in the Web subfolder is rebuilt with the current
		' WebLogSetting; SaveLogStatus writes nothing if that folder does not exist.
		SaveFile(xmlFile)
		'update weblog
		SaveLogStatus(xmlDir & "\Web\logstat.htm", WebLogSetting, True)
		
	End Sub
	
	Public Sub SaveLogHeader()
		Dim xmlParent As System.Xml.XmlNode
		Dim xmlNode As System.Xml.XmlNode
		
		'log header
		xmlParent = xmlDoc.SelectSingleNode("cViewLogDoc")
		' An existing header is emptied with RemoveAll and refilled, so it ends up holding just
		' these four settings. The document is not saved here; callers follow with SaveFile.
		xmlNode = xmlDoc.SelectSingleNode("cViewLogDoc/LogHeader")
		If xmlNode Is Nothing Then
			xmlNode = AddXMLElement(xmlDoc, xmlParent, "LogHeader")
		Else
			xmlNode.RemoveAll()
		End If
		Call AddXMLElement(xmlDoc, xmlNode, "RetainLog", RetainLog.ToString)
		Call AddXMLElement(xmlDoc, xmlNode, "DeleteLogDate", Elletra.DateTimeFormat(DeleteLogDate))
		Call AddXMLElement(xmlDoc, xmlNode, "CheckRetainLog", CheckRetainLog)
		Call AddXMLElement(xmlDoc, xmlNode, "WebLogSetting", WebLogSetting)
		
	End Sub
	
	Public Sub ClearLogNode()
		' CDate(Nothing) gives the default Date (year 1), which the Year > 2000 tests treat as
		' unset; LogPages becomes 0.
		LogStart = CDate(Nothing)
		LogFinish = CDate(Nothing)
		LogReportID = ""
		LogText = ""
		LogPages = Nothing
	End Sub
	Public Function PurgeLog_Old() As Date
		'purges old log messages
		'returns date next purge is due
		Dim aok As Boolean = True
		Dim dtEarly As Date
		Dim dt As Date
		Dim dtScan As Date = Now
		Dim xmlLogNodes As System.Xml.XmlNodeList
		Dim xmlNode As System.Xml.XmlNode
		Dim xmlParent As System.Xml.XmlNode
		PurgeCount = 0
		
		' Header settings are loaded first so RetainLog and DeleteLogDate come from the file
		' rather than the field defaults.
		ProcessHeader()
		xmlParent = xmlDoc.SelectSingleNode(BaseDoc)
		If xmlParent Is Nothing Then
			DeleteLogDate = Now.AddDays(7)
			PurgeLog_Old = DeleteLogDate
			Exit Function
		End If
		
		'check if need to purge log file
		If Now < DeleteLogDate Then
			PurgeLog_Old = DeleteLogDate
			Exit Function
		End If
		
		dtEarly = Now.AddDays(-RetainLog)
		' Each entry is found through its LogDate element, and the element's parent, the whole
		' entry, is what gets removed.
		xmlLogNodes = xmlDoc.GetElementsByTagName("LogDate")
		Dim iPurged As Integer = 0
		Dim iScan As Integer = 0
		If xmlLogNodes.Count = 0 Then aok = False
		Do While aok
			'kill the node if too old - otherwise move on to the next
			xmlNode = xmlLogNodes(iScan)
			dt = CDate(xmlNode.InnerText)
			If dt < dtEarly Then
				iPurged = iPurged + 1
				' After a removal the list is fetched again and iScan stays put, because the next
				' entry has moved into the same index: with dates old, old, new the loop removes
				' at index 0 twice, then steps past the new one and stops.
				xmlParent.RemoveChild(xmlNode.ParentNode)
				xmlLogNodes = xmlDoc.GetElementsByTagName("LogDate")
				PurgeCount = PurgeCount + 1
			Else
				iScan = iScan + 1
			End If
			If iScan > xmlLogNodes.Count - 1 Then aok = False
		Loop 
		
		' The purge records itself as an entry with report ID LOG; that Add also saves the file
		' and rebuilds the status page.
		Call Add("LOG", dtScan, Now, iPurged.ToString & " old entries removed from log file", 0, False)
		
		' A "W" setting makes the next purge due in 7 days, any other value in 30.
		If CheckRetainLog = "W" Then
			DeleteLogDate = Now.AddDays(7)
		Else
			DeleteLogDate = Now.AddDays(30)
		End If
		
		'save log header
		Call SaveLogHeader()
		Call SaveFile(xmlFile)
		PurgeLog_Old = DeleteLogDate
		
	End Function
	
	Public Function PurgeLog() As Date
		'purges old log messages
		'returns date next purge is due
		Dim aok As Boolean = True
		Dim dtEarly As Date
		Dim dt As Date
		Dim dtScan As Date = Now
		Dim xmlLogNodes As System.Xml.XmlNodeList
		Dim xmlNode As System.Xml.XmlNode
		Dim xmlParent As System.Xml.XmlNode
		Dim xmlNode1 As System.Xml.XmlNode
		Dim xmlParent1 As System.Xml.XmlNode
		Dim xmldoc1 As New Xml.XmlDocument
		PurgeCount = 0
		
		ProcessHeader()
		
		'create new cView Log file
		xmldoc1.LoadXml(XMLHeader("cViewLogDoc", AppName, AppVersion))
		xmlParent1 = xmldoc1.SelectSingleNode(BaseDoc)
		' A fresh document is built with the same root and the header as just read; kept entries
		' are copied into it and it then takes the place of xmlDoc.
		xmlNode1 = AddXMLElement(xmldoc1, xmlParent1, "LogHeader")
		Call AddXMLElement(xmldoc1, xmlNode1, "RetainLog", RetainLog.ToString)
		Call AddXMLElement(xmldoc1, xmlNode1, "DeleteLogDate", Elletra.DateTimeFormat(DeleteLogDate))
		Call AddXMLElement(xmldoc1, xmlNode1, "CheckRetainLog", CheckRetainLog)
		Call AddXMLElement(xmldoc1, xmlNode1, "WebLogSetting", WebLogSetting)
		' This copy is written to Newlog.xml in xmlDir at this point, holding only the header,
		' before any entry has been copied.
		xmldoc1.Save(xmlDir & "\Newlog.xml")
		
		'find nodes to purge
		xmlParent = xmlDoc.SelectSingleNode(BaseDoc)
		' Both early exits return before xmlDoc is replaced, so the loaded document stays as it
		' was.
		If xmlParent Is Nothing Then
			DeleteLogDate = Now.AddDays(7)
			PurgeLog = DeleteLogDate
			Exit Function
		End If
		
		'check if need to purge log file
		If Now < DeleteLogDate Then
			PurgeLog = DeleteLogDate
			Exit Function
		End If
		
		dtEarly = Now.AddDays(-RetainLog)
		xmlLogNodes = xmlDoc.GetElementsByTagName("LogDate")
		Debug.WriteLine(xmlLogNodes.Count.ToString & " entries to process")
		Dim iPurged As Integer = 0
		Dim iScan As Integer = 0
		If xmlLogNodes.Count = 0 Then aok = False
		Do While aok
			'skip nodes that have outlived their retention date
			xmlNode = xmlLogNodes(iScan)
			dt = CDate(xmlNode.InnerText)
			If dt < dtEarly Then
				'omit this from new log file
				iPurged += 1
				PurgeCount += 1
			Else
				'add this node to the new log file
				xmlNode1 = xmldoc1.ImportNode(xmlNode.ParentNode, True)
				xmlParent1.AppendChild(xmlNode1)
			End If
			' Nothing is removed from the source list here, so unlike PurgeLog_Old the index
			' advances on every pass.
			iScan += 1
			If iScan > xmlLogNodes.Count - 1 Then aok = False
		Loop 
		'the new log file, with the entries kept, replaces the old one from here on
		xmlDoc = xmldoc1
		
		' Add now writes into the new document and saves it to xmlFile.
		Call Add("LOG", dtScan, Now, iPurged.ToString & " old entries removed from log file", 0, False)
		
		If CheckRetainLog = "W" Then
			DeleteLogDate = Now.AddDays(7)
		Else
			DeleteLogDate = Now.AddDays(30)
		End If
		
		'save log header
		Call SaveLogHeader()
		' SaveLogHeader has just refilled the header built at the start, so the saved file carries
		' the new DeleteLogDate.
		Call SaveFile(xmlFile)
		PurgeLog = DeleteLogDate
	End Function
	
	Public Function PurgeLogNew(ByVal sLogFile As String) As Date
		'backup original log file
		'strips out out of date log entries
		'returns date of next purge
		'delete backup log file if it exists
		Dim bBackupReplaced As Boolean = False
		Dim sElement As String = ""
		Dim dtStart As Date = Now
		Dim dtEarly As Date
		Dim iPurged As Integer = 0
		Dim iKept As Integer = 0
		Dim bWriteHeader As Boolean = True
		dtEarly = Now.AddDays(-7)
		
		' One backup per day, named from the log file name plus today's date as yyyyMMdd. A second
		' purge on the same day replaces it, and bBackupReplaced records that in the new log.
		Dim sBackupFile As String = xmlDir & "\Backup\" & System.IO.Path.GetFileNameWithoutExtension(sLogFile) & Now.ToString("yyyyMMdd") & ".xml"
		
		If System.IO.File.Exists(sBackupFile) Then
			bBackupReplaced = True
			System.IO.File.Delete(sBackupFile)
		End If
		
		' The log is read as a forward-only stream and surviving entries are written to a .new
		' file beside it, without loading the whole log as a document.
		Dim logReader As New System.Xml.XmlTextReader(sLogFile)
		Dim sLogFileNew As String = System.IO.Path.GetDirectoryName(sLogFile) & "\" & System.IO.Path.GetFileNameWithoutExtension(sLogFile) & ".new"
		
		Dim logWriter As New System.Xml.XmlTextWriter(sLogFileNew, System.Text.Encoding.UTF8)
		logWriter.Formatting = Xml.Formatting.Indented
		logWriter.WriteStartDocument(True)
		logWriter.WriteComment("XML File Created by cViewSERVER")
		logWriter.WriteComment("Developed by Elletra Technologies Ltd")
		logWriter.WriteComment("(c) " & Now.Year.ToString & " Elletra Technologies Ltd")
		logWriter.WriteComment("cViewSERVER  version " & AppVersion)
		logWriter.WriteComment("www.elletratech.example for further details")
		logWriter.WriteComment("Created " & Elletra.DateTimeFormat(Now))
		logWriter.WriteStartElement("cViewLogDoc")
		
		' Settings are reset to defaults before reading, so a header value missing from the file
		' takes the default rather than whatever an earlier call left.
		RetainLog = 30
		DeleteLogDate = Now.AddDays(7)
		CheckRetainLog = "W"
		dtEarly = Now.AddDays(-RetainLog)
		WebLogSetting = "Today"
		
		Dim sNodeType As String
		Dim sName As String
		Dim sPrefix As String
		Dim sValue As String
		
		Do While logReader.Read
			sNodeType = logReader.NodeType.ToString
			sName = logReader.Name
			sPrefix = logReader.Prefix
			sValue = logReader.Value
			
			' Each Text node goes to ReadTag under the name of the latest start element; an empty
			' element produces no Text node, so its field keeps the cleared value.
			Select Case sNodeType
				Case "XmlDeclaration"
				Case "Comment"
				Case "Whitespace"
				Case "Element"
					sElement = sName
				Case "Text"
					ReadTag(sElement, sValue)
				Case "EndElement"
					Select Case sName
						Case "LogHeader"
							' At the end of the header the next purge date and the cutoff are
							' recomputed from the values just read: with RetainLog 30, an entry
							' started 31 days ago is dropped and one started 29 days ago is kept.
							If CheckRetainLog = "W" Then
								DeleteLogDate = Now.AddDays(7)
							Else
								DeleteLogDate = Now.AddDays(30)
							End If
							dtEarly = Now.AddDays(-RetainLog)
							
							If bWriteHeader Then
								logWriter.WriteStartElement("LogHeader")
								logWriter.WriteElementString("RetainLog", RetainLog.ToString)
								logWriter.WriteElementString("DeleteLogDate", Elletra.DateTimeFormat(DeleteLogDate))
								logWriter.WriteElementString("CheckRetainLog", CheckRetainLog)
								logWriter.WriteElementString("WebLogSetting", WebLogSetting)
								logWriter.WriteEndElement()
								bWriteHeader = False
							End If
						Case "cViewLog"
							' With no header before the first entry, the header is written here
							' instead; bWriteHeader keeps the output to one header.
							If bWriteHeader Then
								logWriter.WriteStartElement("LogHeader")
								logWriter.WriteElementString("RetainLog", RetainLog.ToString)
								logWriter.WriteElementString("DeleteLogDate", Elletra.DateTimeFormat(DeleteLogDate))
								logWriter.WriteElementString("CheckRetainLog", CheckRetainLog)
								logWriter.WriteElementString("WebLogSetting", WebLogSetting)
								logWriter.WriteEndElement()
								bWriteHeader = False
							End If
							' Kept entries are rebuilt from the parsed fields rather than copied,
							' so only the five known child elements carry over.
							If LogStart >= dtEarly Then
								logWriter.WriteStartElement("cViewLog")
								logWriter.WriteElementString("LogReportID", LogReportID)
								logWriter.WriteElementString("LogDate", Elletra.DateTimeFormat(LogStart))
								If LogFinish.Year > 2000 Then
									logWriter.WriteElementString("LogFinish", Elletra.DateTimeFormat(LogFinish))
								End If
								logWriter.WriteElementString("LogText", LogText)
								If LogPages Then logWriter.WriteElementString("LogPages", LogPages.ToString)
								logWriter.WriteEndElement()
								iKept += 1
							Else
								'skip this because log entry is too old
								iPurged += 1
							End If
							'find the beginning of the next entry
							Call ClearLogNode()
					End Select
			End Select
		Loop 
		
		' When a same-day backup was overwritten, a note entry records that before the purge
		' summary.
		If bBackupReplaced Then
			logWriter.WriteStartElement("cViewLog")
			logWriter.WriteElementString("LogReportID", "LOG")
			logWriter.WriteElementString("LogDate", Elletra.DateTimeFormat(dtStart))
			logWriter.WriteElementString("LogFinish", Elletra.DateTimeFormat(dtStart))
			logWriter.WriteElementString("LogText", sBackupFile & " already exists when trying to save a copy of the cViewlog.xml file.  It was deleted and replaced")
			logWriter.WriteEndElement()
		End If
		
		logWriter.WriteStartElement("cViewLog")
		logWriter.WriteElementString("LogReportID", "LOG")
		logWriter.WriteElementString("LogDate", Elletra.DateTimeFormat(dtStart))
		logWriter.WriteElementString("LogFinish", Elletra.DateTimeFormat(Now))
		logWriter.WriteElementString("LogText", "History entries older than " & Elletra.DateTimeFormat(dtEarly) & " removed from Log File (" & iPurged.ToString & " log items removed. " & iKept.ToString & " log items remain).  Log will next be reviewed at " & Elletra.DateTimeFormat(DeleteLogDate))
		logWriter.WriteEndElement()
		logWriter.WriteEndDocument()
		logWriter.Close()
		logReader.Close()
		' Both streams are closed first so the files can be moved: the original becomes the dated
		' backup and the .new file takes its name. A failed move goes to the event log, and the
		' next purge date is returned either way.
		Try
			'copy files on the disk after closing stream
			System.IO.File.Move(sLogFile, sBackupFile)
			System.IO.File.Move(sLogFileNew, sLogFile)
		Catch ex As Exception
			WriteEventError("cViewSERVER", "Error copying files during Log File Purge. " & ex.Message)
		End Try
		
		PurgeLogNew = DeleteLogDate
	End Function
	
	''' <summary>
	''' Maps a tag name to its field for both header and entry parsing; any other name, such as the
	''' root or entry element, is ignored. LogDate and LogFinish use CDate, which throws on text
	''' that is not a date, a blank LogPages is skipped, and DeleteLogDate is set only when IsDate
	''' accepts the text.
	''' </summary>
	Private Sub ReadTag(ByVal sTag As String, ByVal sValue As String)
		
		Select Case sTag
			Case "LogReportID"
				LogReportID = sValue
			Case "LogDate"
				LogStart = CDate(sValue)
			Case "LogFinish"
				LogFinish = CDate(sValue)
			Case "LogText"
				LogText = sValue
			Case "LogPages"
				If sValue <> "" Then LogPages = CInt(sValue)
			Case "RetainLog"
				RetainLog = CInt(sValue)
			Case "DeleteLogDate"
				If IsDate(sValue) Then DeleteLogDate = CDate(sValue)
			Case "CheckRetainLog"
				CheckRetainLog = sValue
			Case "WebLogSetting"
				WebLogSetting = sValue
		End Select
		
	End Sub
	
	''' <summary>
	''' After Clear with the file and root name, an empty LogHeader is appended and the file saved,
	''' so a later ProcessHeader finds no settings and the field defaults stay.
	''' </summary>
	Public Sub Initialise()
		Clear(xmlFile, "cViewLogDoc")
		
		Dim eBase As System.Xml.XmlNode
		Dim xeBase As System.Xml.XmlElement
		
		eBase = xmlDoc.SelectSingleNode("cViewLogDoc")
		xeBase = xmlDoc.CreateElement("LogHeader")
		eBase.AppendChild(xeBase)
		
		Call SaveFile(xmlFile)
		
	End Sub
	
	Public Sub SaveLogStatus(ByVal sFileName As String, ByVal sFreq As String, ByVal Links As Boolean)
		
		Dim dtEarly As Date
		Dim dtStart As Date
		Dim iScan As Integer
		Dim wFile As System.IO.StreamWriter
		Dim sHost As String = System.Net.Dns.GetHostName
		
		' ProcessHeader runs after the folder check so the header fields are current before the
		' page is built.
		If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(sFileName)) Then Exit Sub
		Call ProcessHeader()
		
		'find earliest date
		Select Case sFreq
			Case "Today"
				' Before 9 a.m. (hours 0 to 8) the "Today" range also takes in yesterday.
				If Now.Hour <= 8 Then
					dtEarly = Now.Date.AddDays(-1)
				Else
					dtEarly = Now.Date
				End If
			Case "Yesterday"
				dtEarly = Now.Date.AddDays(-1)
			Case "This Week"
				' The week starts on Monday: on a Wednesday this goes back 2 days, on a Sunday 6.
				dtEarly = Now.Date.AddDays(-((Now.DayOfWeek + 6) Mod 7))
			Case "Last 7 Days"
				dtEarly = Now.Date.AddDays(-7)
			Case "This Month"
				dtEarly = DateSerial(Now.Year, Now.Month, 1)
			Case "Last Month"
				' The range has only a lower bound, so "Last Month" also lists this month's
				' entries; dtStart just locates the first of the current month.
				dtStart = DateSerial(Now.Year, Now.Month, 1)
				dtEarly = dtStart.AddMonths(-1)
			Case Else
				' An unrecognised setting behaves like "Today" from midnight, with no
				' early-morning extension.
				dtEarly = Now.Date
				
		End Select
		
		' The StreamWriter replaces any existing page.
		wFile = New System.IO.StreamWriter(sFileName)
		
		'write html header
		wFile.WriteLine("<html>")
		wFile.WriteLine(WebHeading(sHost & ": cViewSERVER Log", Links))
		wFile.WriteLine("<p><font size=""2"" face=""Arial"">Printed on " & Elletra.DateTimeFormat(Now) & "</font><p>")
		wFile.WriteLine("<p><font size=""2"" face=""Arial"">Show all events after " & Elletra.DateTimeFormat(dtEarly) & "</font><p>")
		
		wFile.WriteLine("<table width=""100%"" bgcolor=""#000000""><tr>" & WhiteCell("Start", "15%") & WhiteCell("Finish", "15%") & WhiteCell("Schedule", "35%") & WhiteCell("Message", "35%") & "</tr></font></b></table>")
		
		Call GetLogList()
		wFile.WriteLine("<table width=""100%"">")
		
		For iScan = 0 To Count() - 1
			Call ScanLogNode(iScan)
			' The start must be strictly after the cutoff, so an entry stamped exactly at the
			' cutoff is left out.
			If LogStart > dtEarly Then
				wFile.WriteLine("<tr>")
				wFile.WriteLine("<td width=""15%"" valign=""top""><font size=""1"" face=""Arial"">" & Elletra.DateTimeFormat(LogStart) & "</font></td>")
				If LogFinish.Year > 2000 Then
					wFile.WriteLine("<td width=""15%"" valign=""top""><font size=""1"" face=""Arial"">" & Elletra.DateTimeFormat(LogFinish) & "</font></td>")
				Else
					wFile.WriteLine("<td width=""15%""></td>")
				End If
				' The Schedule column shows the name found in ReportList, or the raw ID when none
				' matches.
				wFile.WriteLine("<td width=""35%"" valign=""top""><font size=""1"" face=""Arial"">" & ReportName(LogReportID) & "</font></td>")
				wFile.WriteLine("<td width=""35%"" valign=""top""><font size=""1"" face=""Arial"">" & LogText & "</font></td>")
				wFile.WriteLine("</tr>")
			End If
		Next iScan
		wFile.WriteLine("</table></p>")
		wFile.WriteLine("<hr><font size=""1"" face=""Arial"">cViewSERVER (c) " & Today.Year.ToString & " Elletra Technologies Ltd</font></p>")
		
		wFile.WriteLine("</html>")
		
		wFile.Close()
		
	End Sub
	
	Private Function ReportName(ByVal sID As String) As String
		'looks up report name
		Dim iStart As Integer
		Dim iEnd As Integer
		
		' InStr is 1-based and points at the carriage return, while Substring is 0-based, so
		' iStart + 1 is the opening bracket and iStart + 2 the first character of the ID. For a
		' line "(R1) Sales" the result therefore begins at "R1", keeping the ID and closing
		' bracket in front of the name; with no line after it, the rest of the list is returned. A
		' missing ReportList gives 0 here and the ID is returned.
		iStart = InStr(ReportList, ControlChars.NewLine & "(" & sID & ") ")
		Try
			If iStart = 0 Then
				ReportName = sID
				Exit Function
			End If
			iEnd = InStr(ReportList.Substring(iStart + 1), ControlChars.NewLine)
			If iEnd = 0 Then
				ReportName = ReportList.Substring(iStart + 2)
			Else
				ReportName = ReportList.Substring(iStart + 2, iEnd - 1)
			End If
		Catch ex As Exception
			ReportName = sID
		End Try
		
	End Function
	
	Public Function LineOfText() As String
		Dim sFinish As String
		If LogFinish.Year > 2000 Then
			sFinish = Elletra.DateTimeFormat(LogFinish)
		Else
			sFinish = ""
		End If
		
		' Comma-separated: report ID, start, finish (blank when unset), text and pages, which
		' prints 0 when absent.
		LineOfText = LogReportID & "," & DateTimeFormat(LogStart) & "," & sFinish & "," & LogText & "," & LogPages.ToString
	End Function
	
End Class
