' Stand-in for the Crystal Reports engine (CrystalDecisions.CrystalReports.Engine), which is not
' available on this machine. Only the types and members that cViewCLASS/src calls. It reads a
' report file of its own, a small plain XML file:
'
'   <Report Name="Sales" LinesPerPage="60">
'     <Table Name="Orders" Server="DBSRV" Database="Sales" User="report" Type="SQL Server"/>
'     <Parameter Name="Region" Type="StringParameter" Kind="DiscreteValue"
'                Multi="false" Null="false" Optional="false"/>
'     <Subreport Name="Detail">
'       <Table Name="Lines" Server="DBSRV" Database="Sales" User="report"/>
'       <Parameter Name="Region" Type="StringParameter"/>
'       <Body>Lines for {?Region}</Body>
'     </Subreport>
'     <Body>Sales for {?Region}
'       one line of the report per line of text</Body>
'   </Report>
'
' Type is StringParameter, NumberParameter, DateParameter, DateTimeParameter or TimeParameter; Kind is
' DiscreteValue or RangeValue; every attribute but Name may be left out (defaults as shown, Name of the
' Report defaults to the file's name). Tables with the same Server, Database and User share one
' connection. A subreport parameter with no value of its own takes the main report's value of that
' name. A CrystalReport export writes the report back with SavedData="true" and each parameter's
' values as <Value>x</Value>, <Value Null="true"/> or <Range Start="a" End="b"/>; Load reads them.
'
' Rendering: "Report: name", one line per table with its logon, then the body with each {?Name}
' replaced by the parameter's values, then each subreport the same way; LinesPerPage lines a page.
' Exports: Text as those lines with a form feed between pages, RichText as an RTF document of them,
' Excel, ExcelRecord and CharacterSeparatedValues as "Page,Line,Text" rows (TabSeperatedText with
' tabs), HTML32/HTML40 as HTML pages, CrystalReport as the report file with its values.
' It throws when a parameter that is not optional has no value, or (unless the data is saved) when a
' table with a user has no password.

Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Drawing
Imports System.Drawing.Printing
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    ''' <summary>
    ''' Load parses the XML root, and ReadReport builds the report tree recursively: each Subreport
    ''' element becomes a child ReportDocument whose mMain points back to the main report. Tables
    ''' that share a server, database and user get one ConnectionInfo object, so a logon set on it
    ''' reaches all of those tables. Subreport parameters are collected into the main report's
    ''' parameter list, and a subreport falls back to the main report's values when it has none of
    ''' its own. Render flattens the whole tree into pages. Export, ExportToDisk, PrintToPrinter and
    ''' FormatEngine.GetLastPageNumber all start from those pages, so each one re-checks logons and
    ''' parameter values and throws on the same gaps.
    ''' </summary>
    Public Class ReportDocument
        Public ExportOptions As New ExportOptions
        Public PrintOptions As New PrintOptions
        Public Database As New Database
        Public DataDefinition As New DataDefinition
        Public ReportDefinition As New ReportDefinition

        Private mFile As String = ""
        Private mXml As XmlDocument
        Private mName As String = ""
        Private mBody As String = ""
        Private mLinesPerPage As Integer = 60
        Private mSaved As Boolean
        Private mMain As ReportDocument
        Private mParams As New List(Of ParameterFieldDefinition)
        Private mSubs As New List(Of ReportDocument)

        Public Sub Load(ByVal fileName As String)
            Dim xml As New XmlDocument
            Using s As Stream = File.OpenRead(fileName)
                xml.Load(s)
            End Using
            If xml.DocumentElement.Name <> "Report" Then Throw New InvalidDataException("Not a report file: " & fileName)
            mFile = fileName
            mXml = xml
            ReadReport(xml.DocumentElement, Nothing)
        End Sub

        Private Sub ReadReport(ByVal el As XmlElement, ByVal main As ReportDocument)
            Dim conns As New Dictionary(Of String, ConnectionInfo)
            Dim key As String
            mMain = main
            mName = ReportXml.Attr(el, "Name", Path.GetFileNameWithoutExtension(mFile))
            mSaved = ReportXml.Flag(el, "SavedData")
            mLinesPerPage = Math.Max(1, CInt(ReportXml.Attr(el, "LinesPerPage", "60")))
            Database = New Database : DataDefinition = New DataDefinition : ReportDefinition = New ReportDefinition
            mParams = New List(Of ParameterFieldDefinition) : mSubs = New List(Of ReportDocument)
            For Each child As XmlNode In el.ChildNodes
                Select Case child.Name
                    Case "Table"
                        key = ReportXml.Attr(child, "Server") & vbTab & ReportXml.Attr(child, "Database") & vbTab & ReportXml.Attr(child, "User")
                        If Not conns.ContainsKey(key) Then
                            conns(key) = New ConnectionInfo
                            conns(key).SetConnection(ReportXml.Attr(child, "Server"), ReportXml.Attr(child, "Database"), ReportXml.Attr(child, "User"), "")
                            conns(key).Type = ReportXml.Attr(child, "Type")
                        End If
                        Database.Tables.Add(New Table(CType(child, XmlElement), conns(key)))
                    Case "Parameter"
                        mParams.Add(New ParameterFieldDefinition(CType(child, XmlElement), If(main Is Nothing, "", mName)))
                    Case "Subreport"
                        Dim sr As New ReportDocument
                        sr.mFile = mFile
                        sr.ReadReport(CType(child, XmlElement), Me)
                        mSubs.Add(sr)
                        ReportDefinition.ReportObjects.Add(New SubreportObject(sr.mName))
                    Case "Body"
                        mBody = child.InnerText
                End Select
            Next
            ' The main report's list holds the subreports' parameters too, with their ReportName.
            DataDefinition.ParameterFields.AddRange(mParams)
            For Each sr As ReportDocument In mSubs
                DataDefinition.ParameterFields.AddRange(sr.mParams)
            Next
        End Sub

        ''' <summary>Releases the loaded report.</summary>
        Public Sub Close()
            mXml = Nothing
            mSubs.Clear()
        End Sub

        Public ReadOnly Property HasSavedData As Boolean
            Get
                If mMain IsNot Nothing Then Return mMain.HasSavedData
                Return mSaved
            End Get
        End Property

        ''' <summary>Drops the saved data, and with it the values saved for the parameters.</summary>
        Public Sub Refresh()
            mSaved = False
            For Each p As ParameterFieldDefinition In DataDefinition.ParameterFields
                p.CurrentValues.Clear()
            Next
        End Sub

        ''' <summary>
        ''' This stub returns the same list of ParameterFieldDefinition objects as
        ''' DataDefinition.ParameterFields. In the library, ReportDocument.ParameterFields is a
        ''' separate ParameterFields collection of ParameterField objects from
        ''' CrystalDecisions.Shared.
        ''' </summary>
        Public ReadOnly Property ParameterFields As List(Of ParameterFieldDefinition)
            Get
                Return DataDefinition.ParameterFields
            End Get
        End Property

        ''' <summary>The distinct connections of the report's tables, live: a change applies to their tables.</summary>
        Public ReadOnly Property DataSourceConnections As List(Of ConnectionInfo)
            Get
                Dim list As New List(Of ConnectionInfo)
                For Each t As Table In Database.Tables
                    If Not list.Contains(t.Connection) Then list.Add(t.Connection)
                Next
                Return list
            End Get
        End Property

        Public Function OpenSubreport(ByVal name As String) As ReportDocument
            For Each sr As ReportDocument In mSubs
                If sr.mName = name Then Return sr
            Next
            Throw New ArgumentException("No subreport named " & name)
        End Function

        Public ReadOnly Property FormatEngine As FormatEngine
            Get
                Return New FormatEngine(Me)
            End Get
        End Property

        ''' <summary>Exports in ExportOptions' format to its DiskFileDestinationOptions' file (HTML: FormatOptions).</summary>
        Public Sub Export()
            Dim sFile As String = ""
            If TypeOf ExportOptions.DestinationOptions Is DiskFileDestinationOptions Then sFile = CType(ExportOptions.DestinationOptions, DiskFileDestinationOptions).DiskFileName
            WriteExport(ExportOptions.ExportFormatType, sFile, TryCast(ExportOptions.FormatOptions, HTMLFormatOptions))
        End Sub

        Public Sub ExportToDisk(ByVal format As ExportFormatType, ByVal fileName As String)
            WriteExport(format, fileName, Nothing)
        End Sub

        Public Sub PrintToPrinter(ByVal nCopies As Integer, ByVal collated As Boolean, ByVal startPage As Integer, ByVal endPage As Integer)
            Dim pages As List(Of List(Of String)) = Render()
            Dim bFound As Boolean = False
            For Each sPrinter As String In PrinterSettings.InstalledPrinters
                If sPrinter = PrintOptions.PrinterName Then bFound = True
            Next
            ' An empty PrinterName throws here unless an installed printer has an empty name. The
            ' library instead prints to the default printer when PrinterName is empty.
            If Not bFound Then Throw New InvalidOperationException("Printer not installed: " & PrintOptions.PrinterName)
            Dim i As Integer = Math.Max(startPage, 1) - 1
            ' A page range of 0 to 0 prints nothing in this stub: startPage 0 gives i = 0, endPage
            ' 0 gives last = -1, and the method exits. In the library, PrintToPrinter(n, collated,
            ' 0, 0) prints every page.
            Dim last As Integer = Math.Min(endPage, pages.Count) - 1
            If i > last Then Exit Sub
            Using doc As New PrintDocument, font As New Font(FontFamily.GenericMonospace, 9)
                doc.DocumentName = mName
                doc.PrinterSettings.PrinterName = PrintOptions.PrinterName
                doc.PrinterSettings.Copies = CShort(nCopies)
                doc.PrinterSettings.Collate = collated
                If PrintOptions.PaperOrientation <> PaperOrientation.DefaultPaperOrientation Then
                    doc.DefaultPageSettings.Landscape = (PrintOptions.PaperOrientation = PaperOrientation.Landscape)
                End If
                AddHandler doc.PrintPage, Sub(sender As Object, e As PrintPageEventArgs)
                                              e.Graphics.DrawString(String.Join(vbCrLf, pages(i)), font, Brushes.Black, e.MarginBounds.Left, e.MarginBounds.Top)
                                              i += 1
                                              e.HasMorePages = (i <= last)
                                          End Sub
                doc.Print()
            End Using
        End Sub

        Private Sub WriteExport(ByVal format As ExportFormatType, ByVal fileName As String, ByVal html As HTMLFormatOptions)
            Dim pages As List(Of List(Of String)) = Render()
            Dim sb As New StringBuilder
            Select Case format
                Case ExportFormatType.CrystalReport
                    SaveCopy(fileName)
                Case ExportFormatType.Excel, ExportFormatType.ExcelRecord, ExportFormatType.CharacterSeparatedValues, ExportFormatType.TabSeperatedText
                    ' Quoted comma-separated rows, or tab-separated rows with no tab inside a field.
                    Dim sSep As String = If(format = ExportFormatType.TabSeperatedText, vbTab, ",")
                    sb.Append("Page" & sSep & "Line" & sSep & "Text" & vbCrLf)
                    For i As Integer = 0 To pages.Count - 1
                        For j As Integer = 0 To pages(i).Count - 1
                            Dim sText As String = If(sSep = vbTab, pages(i)(j).Replace(vbTab, " "), """" & pages(i)(j).Replace("""", """""") & """")
                            sb.Append((i + 1) & sSep & (j + 1) & sSep & sText & vbCrLf)
                        Next
                    Next
                    File.WriteAllText(fileName, sb.ToString)
                Case ExportFormatType.RichText
                    sb.Append("{\rtf1\ansi" & vbCrLf)
                    For i As Integer = 0 To pages.Count - 1
                        If i > 0 Then sb.Append("\page" & vbCrLf)
                        For Each sLine As String In pages(i)
                            sb.Append(sLine.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}") & "\par" & vbCrLf)
                        Next
                    Next
                    File.WriteAllText(fileName, sb.Append("}").ToString)
                Case ExportFormatType.HTML32, ExportFormatType.HTML40
                    WriteHtml(pages, format, fileName, html)
                Case Else
                    For i As Integer = 0 To pages.Count - 1
                        If i > 0 Then sb.Append(vbFormFeed)
                        sb.Append(String.Join(vbCrLf, pages(i)) & vbCrLf)
                    Next
                    File.WriteAllText(fileName, sb.ToString)
            End Select
        End Sub

        ''' <summary>Pages go to HTMLBaseFolderName\(report file name)\ (else the file's folder) as HTMLFileName, name_2.ext, ...</summary>
        Private Sub WriteHtml(ByVal pages As List(Of List(Of String)), ByVal format As ExportFormatType, ByVal fileName As String, ByVal o As HTMLFormatOptions)
            If o Is Nothing Then o = New HTMLFormatOptions
            Dim folder As String = Path.GetDirectoryName(fileName)
            If o.HTMLBaseFolderName <> "" Then folder = Path.Combine(o.HTMLBaseFolderName, Path.GetFileNameWithoutExtension(mFile))
            Dim sName As String = If(o.HTMLFileName <> "", o.HTMLFileName, Path.GetFileName(fileName))
            Dim nFiles As Integer = If(o.HTMLEnableSeparatedPages, pages.Count, 1)
            Dim PageName As Func(Of Integer, String) = Function(k) If(k = 0, sName, Path.GetFileNameWithoutExtension(sName) & "_" & (k + 1) & Path.GetExtension(sName))
            If folder <> "" Then Directory.CreateDirectory(folder)
            For i As Integer = 0 To nFiles - 1
                Dim sb As New StringBuilder
                If format = ExportFormatType.HTML32 Then
                    sb.Append("<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 3.2 Final//EN"">" & vbCrLf)
                Else
                    sb.Append("<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0//EN"">" & vbCrLf)
                End If
                sb.Append("<html><head><title>" & Net.WebUtility.HtmlEncode(mName) & "</title></head><body>" & vbCrLf)
                For k As Integer = 0 To pages.Count - 1
                    If nFiles = 1 Or k = i Then
                        If nFiles = 1 And k > 0 Then sb.Append("<hr>" & vbCrLf)
                        sb.Append("<pre>" & Net.WebUtility.HtmlEncode(String.Join(vbCrLf, pages(k))) & "</pre>" & vbCrLf)
                    End If
                Next
                If o.HTMLHasPageNavigator And nFiles > 1 Then
                    For Each nav As KeyValuePair(Of String, Integer) In New Dictionary(Of String, Integer) From {{"First", 0}, {"Previous", i - 1}, {"Next", i + 1}, {"Last", nFiles - 1}}
                        If nav.Value >= 0 And nav.Value < nFiles And nav.Value <> i Then sb.Append("<a href=""" & PageName(nav.Value) & """>" & nav.Key & "</a> ")
                    Next
                    sb.Append(vbCrLf)
                End If
                sb.Append("</body></html>" & vbCrLf)
                File.WriteAllText(Path.Combine(folder, PageName(i)), sb.ToString)
            Next
            o.LastPageNumber = pages.Count
        End Sub

        ''' <summary>Writes the report file back with the current logon (no password) and parameter values.</summary>
        Private Sub SaveCopy(ByVal fileName As String)
            For Each p As ParameterFieldDefinition In DataDefinition.ParameterFields
                p.SaveValues()
            Next
            For Each doc As ReportDocument In New List(Of ReportDocument)(mSubs) From {Me}
                For Each t As Table In doc.Database.Tables
                    t.Element.SetAttribute("Server", t.Connection.ServerName)
                    t.Element.SetAttribute("Database", t.Connection.DatabaseName)
                    t.Element.SetAttribute("User", t.Connection.UserID)
                Next
            Next
            Dim copy As XmlDocument = CType(mXml.Clone(), XmlDocument)
            copy.DocumentElement.SetAttribute("SavedData", "true")
            Using w As New StreamWriter(fileName)
                copy.Save(w)
            End Using
        End Sub

        Friend Function Render() As List(Of List(Of String))
            Dim lines As New List(Of String)
            Dim pages As New List(Of List(Of String))
            RenderLines(lines)
            For i As Integer = 0 To lines.Count - 1 Step mLinesPerPage
                pages.Add(lines.GetRange(i, Math.Min(mLinesPerPage, lines.Count - i)))
            Next
            Return pages
        End Function

        Private Sub RenderLines(ByVal lines As List(Of String))
            Dim sText As String = mBody.Replace(vbCrLf, vbLf).Trim()
            For Each p As ParameterFieldDefinition In mParams
                sText = sText.Replace("{?" & p.Name & "}", ParameterFieldDefinition.ValueText(ValuesOf(p)))
            Next
            lines.Add(If(mMain Is Nothing, "Report: ", "Subreport: ") & mName)
            For Each t As Table In Database.Tables
                Dim c As ConnectionInfo = t.Connection
                If Not HasSavedData And c.UserID <> "" And c.Password = "" Then
                    Throw New InvalidOperationException("Logon failed for table " & t.Name & ": no password for user " & c.UserID & " on " & c.ServerName & "/" & c.DatabaseName)
                End If
                lines.Add("Table " & t.Name & ": Server=" & c.ServerName & " Database=" & c.DatabaseName & " User=" & c.UserID)
            Next
            lines.Add("")
            For Each sLine As String In sText.Split(CChar(vbLf))
                lines.Add(sLine.Trim())
            Next
            For Each sr As ReportDocument In mSubs
                lines.Add("")
                sr.RenderLines(lines)
            Next
        End Sub

        Private Function ValuesOf(ByVal p As ParameterFieldDefinition) As ParameterValues
            Dim values As ParameterValues = p.CurrentValues
            If values.Count = 0 And mMain IsNot Nothing Then
                For Each m As ParameterFieldDefinition In mMain.mParams
                    If m.Name = p.Name Then values = m.CurrentValues
                Next
            End If
            If values.Count = 0 And Not p.IsOptionalPrompt Then
                Throw New InvalidOperationException("Missing parameter values: " & p.Name & If(p.ReportName = "", "", " in " & p.ReportName))
            End If
            Return values
        End Function
    End Class

    Public Class Database
        ''' <summary>
        ''' This is a plain List, so tables can only be indexed by position. The library's Tables
        ''' collection can also be indexed by table name.
        ''' </summary>
        Public Tables As New List(Of Table)
    End Class

    Public Class DataDefinition
        ''' <summary>
        ''' This is a plain List, so parameters can only be indexed by position. The library's
        ''' ParameterFieldDefinitions collection can also be indexed by parameter name.
        ''' </summary>
        Public ParameterFields As New List(Of ParameterFieldDefinition)
    End Class

    Public Class ReportDefinition
        Public ReportObjects As New List(Of ReportObject)
    End Class

    Public Class Table
        Public ReadOnly Name As String
        Friend Connection As ConnectionInfo
        Friend ReadOnly Element As XmlElement

        Friend Sub New(ByVal el As XmlElement, ByVal conn As ConnectionInfo)
            Element = el
            Name = ReportXml.Attr(el, "Name")
            Connection = conn
        End Sub

        ''' <summary>A copy of the table's logon; ApplyLogOnInfo sets it for this table alone.</summary>
        Public ReadOnly Property LogOnInfo As TableLogOnInfo
            Get
                Dim info As New TableLogOnInfo
                info.ConnectionInfo = Connection.Copy()
                Return info
            End Get
        End Property

        Public Sub ApplyLogOnInfo(ByVal info As TableLogOnInfo)
            Connection = info.ConnectionInfo.Copy()
        End Sub
    End Class

    Public Class ParameterFieldDefinition
        Public ReadOnly Name As String
        ''' <summary>"" for the main report, else the subreport's name.</summary>
        Public ReadOnly ReportName As String
        Public ReadOnly ParameterType As ParameterType
        Public ReadOnly ParameterValueKind As ParameterValueKind
        Public ReadOnly DiscreteOrRangeKind As DiscreteOrRangeKind
        Public ReadOnly EnableAllowMultipleValue As Boolean
        Public ReadOnly EnableNullValue As Boolean
        Public ReadOnly IsOptionalPrompt As Boolean
        Private ReadOnly mElement As XmlElement
        Private mValues As New ParameterValues

        Friend Sub New(ByVal el As XmlElement, ByVal sReport As String)
            mElement = el
            Name = ReportXml.Attr(el, "Name")
            ReportName = sReport
            ParameterType = CType([Enum].Parse(GetType(ParameterType), ReportXml.Attr(el, "Source", "ReportParameter")), ParameterType)
            ParameterValueKind = CType([Enum].Parse(GetType(ParameterValueKind), ReportXml.Attr(el, "Type", "StringParameter")), ParameterValueKind)
            DiscreteOrRangeKind = CType([Enum].Parse(GetType(DiscreteOrRangeKind), ReportXml.Attr(el, "Kind", "DiscreteValue")), DiscreteOrRangeKind)
            EnableAllowMultipleValue = ReportXml.Flag(el, "Multi")
            EnableNullValue = ReportXml.Flag(el, "Null")
            IsOptionalPrompt = ReportXml.Flag(el, "Optional")
            For Each child As XmlNode In el.ChildNodes
                If child.Name = "Value" Then
                    Dim v As New ParameterDiscreteValue
                    If Not ReportXml.Flag(child, "Null") Then v.Value = child.InnerText
                    mValues.Add(v)
                ElseIf child.Name = "Range" Then
                    Dim r As New ParameterRangeValue
                    r.StartValue = ReportXml.Attr(child, "Start")
                    r.EndValue = ReportXml.Attr(child, "End")
                    mValues.Add(r)
                End If
            Next
        End Sub

        Public ReadOnly Property ParameterFieldName As String
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property CurrentValues As ParameterValues
            Get
                Return mValues
            End Get
        End Property

        ''' <summary>Keeps the values; throws for a value the field does not take.</summary>
        Public Sub ApplyCurrentValues(ByVal values As ParameterValues)
            If values.Count > 1 And Not EnableAllowMultipleValue Then Throw New ArgumentException("The parameter " & Name & " takes one value")
            For Each v As ParameterValue In values
                If TypeOf v Is ParameterRangeValue Then
                    If DiscreteOrRangeKind <> DiscreteOrRangeKind.RangeValue Then Throw New ArgumentException("The parameter " & Name & " takes no range")
                    CheckValue(CType(v, ParameterRangeValue).StartValue, True)
                    CheckValue(CType(v, ParameterRangeValue).EndValue, True)
                Else
                    CheckValue(CType(v, ParameterDiscreteValue).Value, False)
                End If
            Next
            mValues = New ParameterValues
            mValues.AddRange(values)
        End Sub

        Private Sub CheckValue(ByVal value As Object, ByVal bRangeEnd As Boolean)
            Dim bOk As Boolean = True
            If value Is Nothing Then
                If EnableNullValue Then Exit Sub
                Throw New ArgumentException("The parameter " & Name & " takes no null value")
            End If
            If bRangeEnd And CStr(value) = "" Then Exit Sub ' an open end of a range
            Select Case ParameterValueKind
                Case ParameterValueKind.NumberParameter : bOk = IsNumeric(value)
                Case ParameterValueKind.DateParameter, ParameterValueKind.DateTimeParameter, ParameterValueKind.TimeParameter : bOk = IsDate(value)
            End Select
            If Not bOk Then Throw New ArgumentException("'" & CStr(value) & "' is not a valid " & ParameterValueKind.ToString & " for the parameter " & Name)
        End Sub

        Friend Shared Function ValueText(ByVal values As ParameterValues) As String
            Dim parts As New List(Of String)
            For Each v As ParameterValue In values
                If TypeOf v Is ParameterRangeValue Then
                    parts.Add(CStr(CType(v, ParameterRangeValue).StartValue) & " to " & CStr(CType(v, ParameterRangeValue).EndValue))
                ElseIf CType(v, ParameterDiscreteValue).Value Is Nothing Then
                    parts.Add("(null)")
                Else
                    parts.Add(CStr(CType(v, ParameterDiscreteValue).Value))
                End If
            Next
            Return String.Join(", ", parts)
        End Function

        Friend Sub SaveValues()
            Dim old As New List(Of XmlNode)
            For Each child As XmlNode In mElement.ChildNodes
                If child.Name = "Value" Or child.Name = "Range" Then old.Add(child)
            Next
            For Each child As XmlNode In old
                mElement.RemoveChild(child)
            Next
            For Each v As ParameterValue In mValues
                Dim x As XmlElement
                If TypeOf v Is ParameterRangeValue Then
                    x = mElement.OwnerDocument.CreateElement("Range")
                    x.SetAttribute("Start", CStr(CType(v, ParameterRangeValue).StartValue))
                    x.SetAttribute("End", CStr(CType(v, ParameterRangeValue).EndValue))
                Else
                    x = mElement.OwnerDocument.CreateElement("Value")
                    If CType(v, ParameterDiscreteValue).Value Is Nothing Then x.SetAttribute("Null", "true") Else x.InnerText = CStr(CType(v, ParameterDiscreteValue).Value)
                End If
                mElement.AppendChild(x)
            Next
        End Sub
    End Class

    Public Class ReportObject
        Public ReadOnly Kind As ReportObjectKind

        Friend Sub New(ByVal k As ReportObjectKind)
            Kind = k
        End Sub
    End Class

    Public Class SubreportObject
        Inherits ReportObject
        Public ReadOnly Name As String

        Friend Sub New(ByVal sName As String)
            MyBase.New(ReportObjectKind.SubreportObject)
            Name = sName
        End Sub

        Public ReadOnly Property SubreportName As String
            Get
                Return Name
            End Get
        End Property
    End Class

    Public Class PrintOptions
        Public PaperOrientation As PaperOrientation = PaperOrientation.DefaultPaperOrientation
        Public PrinterName As String = ""
    End Class

    Public Class FormatEngine
        Private ReadOnly mDoc As ReportDocument

        Friend Sub New(ByVal doc As ReportDocument)
            mDoc = doc
        End Sub

        ''' <summary>The page count of the report rendered with its current values and logon.</summary>
        Public Function GetLastPageNumber(ByVal context As ReportPageRequestContext) As Integer
            Return mDoc.Render().Count
        End Function
    End Class

    Friend Module ReportXml
        Function Attr(ByVal el As XmlNode, ByVal sName As String, Optional ByVal sDefault As String = "") As String
            Dim a As XmlAttribute = el.Attributes(sName)
            If a Is Nothing Then Return sDefault
            Return a.Value
        End Function

        Function Flag(ByVal el As XmlNode, ByVal sName As String) As Boolean
            Return Attr(el, sName, "false").ToLower = "true"
        End Function
    End Module

End Namespace
