' Keeps an XML document backed by a file and builds HTML snippets for status pages. LoadFile is
' the entry point: it reads the file, and when the file is missing, unparseable or lacks the base
' node, it rebuilds the file from XMLHeader through Clear. Before rebuilding a bad file, it copies
' the file and its stack trace into an hourly Diagnostics folder. The xmlDoc, xmlFile, xmlDir and
' BaseDoc fields are shared state that LoadFile and SaveFile set and the other members read, so
' LoadFile should run first. Failures are mostly logged through WriteEventError, while SaveFile
' raises clsCViewError.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports Elletra.StaticElletra
Imports System.IO
Imports System.Threading

''' <summary>
''' Holds one log entry; Clear sets both times to the current moment, blanks the texts and zeroes
''' the page count.
''' </summary>
Public Structure NewLog
    Dim LogStart As Date
    Dim LogFinish As Date
    Dim LogReportID As String
    Dim LogText As String
    Dim LogPages As Integer

    Sub Clear()
        LogStart = Now
        LogFinish = Now
        LogReportID = ""
        LogText = ""
        LogPages = 0

    End Sub
End Structure

Public Class clsCViewDoc
    Public xmlDoc As XmlDocument
    Public xmlFile As String
    Public xmlDir As String
    Public BaseDoc As String
    Public AppName As String
    Public AppVersion As String
    ''' <summary>
    ''' When True, ClearXML logs the call stack each time it discards the document.
    ''' </summary>
    Public StackTrace As Boolean
    ''' <summary>
    ''' Set True only by LoadFile when the file did not exist and was created; nothing in this class
    ''' sets it back.
    ''' </summary>
    Public EOF As Boolean

    Public Overridable Sub LoadFile(ByVal sFile As String, ByVal sBase As String)

        If File.Exists(sFile) Then
            xmlDoc = New XmlDocument
            Try
                xmlDoc.Load(sFile)
            Catch e As Exception
                WriteEventError(AppName, sFile & " is not a valid XML document")
                WriteEventError(AppName, "Clear of " & sFile & vbCrLf & e.StackTrace)
                ' The diagnostic copy must be taken before Clear overwrites the file on disk, in
                ' the folder of the file itself.
                xmlDir = Path.GetDirectoryName(sFile)
                SaveDiagnosticsFile(sFile)
                SaveDiagnosticsText(Path.ChangeExtension(sFile, "txt"), e.StackTrace)
            End Try

            Dim xmlBaseNode As XmlNode
            ' If Load failed above, xmlDoc is still the new empty document, so this finds nothing
            ' and the file is rebuilt below.
            xmlBaseNode = xmlDoc.SelectSingleNode(sBase)
            If xmlBaseNode Is Nothing Then
                WriteEventError(AppName, sFile & " did not have the XML node " & sBase & " so it has been cleared and rebuilt")
                WriteEventError(AppName, "Clear of " & sFile & vbCrLf & System.Environment.StackTrace)
                Me.Clear(sFile, sBase)
            End If
        Else
            ' A missing file is first written out with an empty base element and then loaded back,
            ' so xmlDoc matches what is on disk.
            Me.Clear(sFile, sBase)
            EOF = True
            xmlDoc = New XmlDocument
            xmlDoc.Load(sFile)
        End If

        ' These are set after any rebuild, so they name this file and base node on every path
        ' through LoadFile.
        BaseDoc = sBase
        xmlFile = sFile
        xmlDir = Path.GetDirectoryName(sFile)
    End Sub

    Public Sub SaveFile(ByVal sFile As String)
        If sFile = "" Then
            Throw New clsCViewError("No File Name")
        End If

        Try
            xmlDoc.Save(sFile)
        Catch eSave As System.Exception
            ' One retry after half a second covers a file held briefly elsewhere. If both attempts
            ' fail, the first error's text is reported and xmlFile and xmlDir keep their old
            ' values.
            Thread.Sleep(500)
            Try
                xmlDoc.Save(sFile)
            Catch e As Exception
                Throw New clsCViewError("Cannot save XML document: " & eSave.ToString)
            End Try
        End Try

        xmlFile = sFile
        xmlDir = Path.GetDirectoryName(sFile)

    End Sub

    Public Sub Clear(ByVal sFile As String, ByVal sBase As String)
        Me.ClearXML(sBase)
        ' Overwrites sFile with the bare header, so whatever the file held is lost.
        xmlDoc.Save(sFile)
    End Sub

    Public Sub ClearXML(ByVal sBase As String)
        xmlDoc = New XmlDocument
        ' Reads the AppName and AppVersion fields, so these should be set before any clear.
        xmlDoc.LoadXml(Me.XMLHeader(sBase, Me.AppName, Me.AppVersion))
        BaseDoc = sBase

        If StackTrace Then WriteEventError(AppName, "XMLDocument cleared at " & Environment.StackTrace)

    End Sub

    Public Function XMLHeader(ByVal RootDoc As String, ByVal sApp As String, ByVal sVersion As String) As String

        ' The comments carry the current year and creation time, so each call yields a different
        ' header. The root element is left empty for callers to fill.
        XMLHeader = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & _
            "<!-- XML File Created by " & sApp & " -->" & vbCrLf & _
            "<!--  Developed by Elletra Technologies Ltd -->" & vbCrLf & _
            "<!-- (c) " & Now.Year.ToString & " Elletra Technologies Ltd -->" & vbCrLf & _
            "<!-- " & sApp & " version " & sVersion & " -->" & vbCrLf & _
            "<!-- www.dorvivia.example for further details -->" & vbCrLf & _
            "<!-- Created " & DateTimeFormat(Now) & " -->" & vbCrLf & _
            "<" & RootDoc & ">" & vbCrLf & _
            "</" & RootDoc & ">" & vbCrLf


    End Function

    Friend Sub RefreshXMLHeader()
        Dim sAppname As String
        Dim sAppVersion As String
        Dim xmlOutput As XmlDocument

        ' Name and version come from the running assembly's file, not from the AppName and
        ' AppVersion fields.
        sAppname = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileName
        sAppname = Path.GetFileName(sAppname)
        sAppVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion

        Try
            Dim ChildNode As XmlNode
            ChildNode = xmlDoc.SelectSingleNode(BaseDoc)
            xmlOutput = New XmlDocument
            xmlOutput.LoadXml(XMLHeader(BaseDoc, sAppname, sAppVersion))
            Dim RootNode As XmlNode = xmlOutput.SelectSingleNode(BaseDoc)
            ' Only the children of the base node are carried over, so the old header comments are
            ' replaced. If the base node is missing, ChildNode is Nothing, this line throws and
            ' the file on disk is left unchanged.
            RootNode.InnerXml = ChildNode.InnerXml
            xmlOutput.Save(xmlFile)
            ' Reloading makes xmlDoc match the saved file; LoadFile is Overridable, so a derived
            ' version runs here.
            Me.LoadFile(xmlFile, BaseDoc)
        Catch ex2 As Exception
            WriteEventError("cViewSERVER", "Error while refresh of XML Header: " & ex2.Message)
        End Try
    End Sub

    Public Function AddXMLElement(ByRef xDoc As XmlDocument, ByRef ParentNode As XmlNode, _
            ByVal ElementName As String, Optional ByVal ElementText As String = "") As XmlElement
        Dim xmlHost As XmlElement

        ' The element is created by xDoc and appended as the last child. An empty ElementText
        ' leaves it without text, and the element is returned so callers can nest more under it.
        xmlHost = xDoc.CreateElement(ElementName)
        ParentNode.AppendChild(xmlHost)

        If ElementText <> "" Then
            xmlHost.InnerText = ElementText
        End If

        AddXMLElement = xmlHost


    End Function

    Public Sub SaveXMLElement(ByRef ParentNode As XmlNode, ByVal ElementName As String, ByVal ElementText As String)
        Dim xmlHost As XmlElement
        Dim xmlChild As XmlNode

        ' Only the first child with a matching name is updated, and later duplicates stay as they
        ' are. With no match, a new element made from xmlDoc is appended.
        For Each xmlChild In ParentNode.ChildNodes
            If xmlChild.Name = ElementName Then
                xmlChild.InnerText = ElementText
                Exit Sub
            End If
        Next

        xmlHost = xmlDoc.CreateElement(ElementName)
        ParentNode.AppendChild(xmlHost)
        xmlHost.InnerText = ElementText


    End Sub

    Function WebHeading(ByVal sHeading As String, ByVal bLink As Boolean) As String

        WebHeading = "<table width=""100%"" bgcolor=""#800080""> <tr><td width=""100%""><b><font face=""Arial"" size=""6"" color=""#FFFFFF"">" & _
                sHeading & "</font></b></td></tr>" & _
                "</table>"

        ' The link row splits the width into five 20% cells. The fourth cell has no text and no
        ' link, so it renders as a blank cell.
        If bLink Then
            WebHeading = WebHeading & "<table width=""100%"" bgcolor=""#800080"">" & _
                "<tr>" & WhiteCell("Status", "20%", "livestat.htm") & WhiteCell("Log", "20%", "logstat.htm") & WhiteCell("Diagnostics", "20%", "trace.htm") & WhiteCell("", "20%", "") & WhiteCell("Server", "20%", "server.htm") & "</tr></font></b>" & _
                "</table>"

        End If

    End Function

    Friend Function WhiteCell(ByVal sText As String, ByVal sWidth As String, Optional ByVal hRef As String = "") As String
        ' Cells without a link are left aligned, while linked cells are centred.
        If hRef = "" Then
            WhiteCell = "<td width=""" & sWidth & """> <p align=""left""><b><font face=""Arial"" size=""2"" color=""#FFFFFF"">" & _
            sText & "</font></b></td>"
        Else
            WhiteCell = "<td width=""" & sWidth & """><a href=""" & hRef & """> <p align=""center""><b><font face=""Arial"" size=""2"" color=""#FFFFFF"">" & _
            sText & "</font></b></a></td>"
        End If


    End Function

    Public Sub SaveDiagnosticsFile(ByVal sFile As String)

        Dim diagFile As String = ""
        Try
            ' Copies go under xmlDir in Diagnostics, in a folder named by date and hour, keeping
            ' the original file name. A second failure of the same file within the same hour
            ' replaces the earlier copy. Errors are logged and not thrown, so a failed copy does
            ' not stop LoadFile's rebuild.
            diagFile = xmlDir & "\Diagnostics\" & Now.ToString("yyyy-MM-dd HH") & "\" & Path.GetFileName(sFile)
            If Not Directory.Exists(xmlDir & "\Diagnostics") Then
                Directory.CreateDirectory(xmlDir & "\Diagnostics")
            End If
            If Not Directory.Exists(xmlDir & "\Diagnostics\" & Now.ToString("yyyy-MM-dd HH")) Then
                Directory.CreateDirectory(xmlDir & "\Diagnostics\" & Now.ToString("yyyy-MM-dd HH"))
            End If
            If File.Exists(diagFile) Then Kill(diagFile)
            FileCopy(sFile, diagFile)
        Catch ex As Exception
            WriteEventError(AppName, "Failed to save diagnostics file to " & diagFile)
        End Try

    End Sub

    Public Sub SaveDiagnosticsText(ByVal sFile As String, ByVal sText As String)

        Dim diagFile As String = ""
        Try
            ' Uses the same hourly folder as SaveDiagnosticsFile, so LoadFile's stack trace, saved
            ' under the XML name with a txt extension, sits beside the copied XML.
            diagFile = xmlDir & "\Diagnostics\" & Now.ToString("yyyy-MM-dd HH") & "\" & Path.GetFileName(sFile)
            If Not Directory.Exists(xmlDir & "\Diagnostics") Then
                Directory.CreateDirectory(xmlDir & "\Diagnostics")
            End If
            If Not Directory.Exists(xmlDir & "\Diagnostics\" & Now.ToString("yyyy-MM-dd HH")) Then
                Directory.CreateDirectory(xmlDir & "\Diagnostics\" & Now.ToString("yyyy-MM-dd HH"))
            End If
            If File.Exists(diagFile) Then Kill(diagFile)
            PutFileString(diagFile, sText)
        Catch ex As Exception
            WriteEventError("cViewXML", "Failed to save diagnostics file to " & diagFile)
        End Try

    End Sub

End Class

''' <summary>
''' Exception carrying only a message; SaveFile throws it when no file name is given or both save
''' attempts fail.
''' </summary>
Public Class clsCViewError
    Inherits Exception

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)

    End Sub

End Class
