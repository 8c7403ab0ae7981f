Imports System.Xml

Public Class clsServer : Inherits clsCViewDoc

	''' <summary>
	''' Filled by FindExe and GetServerFeatures; ScanAppNode reads from it, so one of those must run
	''' before ScanAppNode is called directly.
	''' </summary>
	Private xmlApplist As XmlNodeList
	Public ProgramName As String
	Public ProgramFile As String
	Public AppIndex As Integer

    Sub Add(ByVal ProgName As String, ByVal ProgFile As String)
        Dim xNode1, xNode2 As XmlNode

        xNode1 = xmlDoc.SelectSingleNode("ServerDoc")
        ' When the document has no ServerDoc root, ClearXML creates one so the first entry can go
        ' into an empty document.
        If xNode1 Is Nothing Then
            ClearXML("ServerDoc")
            xNode1 = xmlDoc.SelectSingleNode("ServerDoc")
        End If

        xNode2 = AddXMLElement(xmlDoc, xNode1, "ApplicationEntry", "")
        AddXMLElement(xmlDoc, xNode2, "ApplicationName", ProgName)
        AddXMLElement(xmlDoc, xNode2, "ApplicationEXE", ProgFile)
        SaveFile(xmlFile)
    End Sub

    ''' <summary>
    ''' Case-insensitive match on the application name; returns the executable of the first match,
    ''' or "" when none matches.
    ''' </summary>
    Public Function FindExe(ByVal sApp As String) As String
        Dim i As Integer

        xmlApplist = xmlDoc.GetElementsByTagName("ApplicationEntry")

        For i = 0 To xmlApplist.Count - 1
            ScanAppNode(i)
            If ProgramName.ToLower = sApp.ToLower Then
                Return ProgramFile
            End If
        Next
        Return ""
    End Function

    Sub ScanAppNode(ByVal cIndex As Integer)

		Dim xNode1, xNode2 As XmlNode

        xNode1 = xmlApplist.Item(cIndex)

        ClearAppNode()
        ' An out-of-range index leaves both fields "", since ClearAppNode has already run.
        If xNode1 Is Nothing Then Return
        For Each xNode2 In xNode1.ChildNodes
            Select Case xNode2.Name
                Case "ApplicationName" : ProgramName = xNode2.InnerText
                Case "ApplicationEXE" : ProgramFile = xNode2.InnerText
            End Select
        Next
        AppIndex = cIndex

	End Sub

	Sub ClearAppNode()
        ProgramName = ""
        ProgramFile = ""
    End Sub

    Public Function GetServerFeatures() As String
        Dim sFeature As String = ""
        Dim i As Integer

        xmlApplist = xmlDoc.GetElementsByTagName("ApplicationEntry")
        For i = 0 To xmlApplist.Count - 1
            ScanAppNode(i)
            ' Each entry adds "|name=exe", so two entries give "|A=a.exe|B=b.exe" with a leading
            ' separator, and no entries give "".
            sFeature &= "|" & ProgramName & "=" & ProgramFile
        Next
        Return sFeature
    End Function

End Class
