Imports System.Xml

Public Class clsTableMap : Inherits clsCViewDoc

	Private xmlMapList As XmlNodeList
	Public ReportMapID As String
	''' <summary>
	''' Holds the OriginalTable text of the scanned entry, while Replace holds its NewTable text.
	''' </summary>
	Public Find As String
	Public Replace As String
	Public CurrentID As Integer
	''' <summary>
	''' Default type, restored by ClearMapNode and kept by ScanNode when an entry has no MapType
	''' element.
	''' </summary>
	Public MapType As String = "Partial"

    Sub GetList()

        xmlMapList = xmlDoc.GetElementsByTagName("TableMap")

    End Sub

	Function Count() As Integer
		If xmlMapList Is Nothing Then Return 0
		Return xmlMapList.Count
	End Function

	Sub ScanNode(ByVal cIndex As Integer)

		Dim xNode1, xNode2 As XmlNode

        GetList()
        xNode1 = xmlMapList.Item(cIndex)
        ClearMapNode()
        If xNode1 Is Nothing Then Return

        For Each xNode2 In xNode1.ChildNodes
            Select Case xNode2.Name
                Case "ReportMapID" : ReportMapID = xNode2.InnerText
                Case "OriginalTable" : Find = xNode2.InnerText
                Case "NewTable" : Replace = xNode2.InnerText
                Case "MapType" : MapType = xNode2.InnerText
            End Select
        Next
		CurrentID = cIndex

	End Sub

	Sub ClearMapNode()
        ReportMapID = ""
        Find = ""
        Replace = ""
        MapType = "Partial"
	End Sub

	''' <summary>
	''' MapType isn't a parameter; the entry takes the current MapType field, which may still hold
	''' the value from the last ScanNode.
	''' </summary>
	Sub Add(ByVal Rpt As String, ByVal Find As String, ByVal Replace As String)
		Dim xNode1, xNode2 As XmlNode

        xNode1 = xmlDoc.SelectSingleNode("TableMappingDoc")
        If xNode1 Is Nothing Then Return
        GetList()
        ' Count before appending equals the zero-based index the new entry will have; for example,
        ' 2 existing entries give CurrentID 2.
        CurrentID = Count()

        xNode2 = AddXMLElement(xmlDoc, xNode1, "TableMap", "")

        AddXMLElement(xmlDoc, xNode2, "ReportMapID", Rpt)
        AddXMLElement(xmlDoc, xNode2, "OriginalTable", Find)
        AddXMLElement(xmlDoc, xNode2, "NewTable", Replace)
        AddXMLElement(xmlDoc, xNode2, "MapType", MapType)
        SaveFile(xmlFile)

	End Sub

	''' <summary>
	''' Rewrites the entry at iNode from the public fields and saves the file; an out-of-range index
	''' changes nothing.
	''' </summary>
	Sub SaveMapNode(ByVal iNode As Integer)
		Dim xNode1 As XmlNode

        GetList()
        xNode1 = xmlMapList.Item(iNode)
        If xNode1 Is Nothing Then Return

        xNode1.RemoveAll()
        AddXMLElement(xmlDoc, xNode1, "ReportMapID", ReportMapID)
        AddXMLElement(xmlDoc, xNode1, "OriginalTable", Find)
        AddXMLElement(xmlDoc, xNode1, "NewTable", Replace)
        AddXMLElement(xmlDoc, xNode1, "MapType", MapType)
        SaveFile(xmlFile)

	End Sub

	Function CheckID(ByVal sID As String) As Boolean

		Dim sRpt As String

		' An empty ReportMapID applies the map to every report ID.
		If ReportMapID = "" Then Return True
		' IDs are comma-separated and compared exactly, so with "3,7" the ID "7" matches but " 7"
		' or "07" does not.
		For Each sRpt In Split(ReportMapID, ",")
			If sRpt = sID Then Return True
		Next
		Return False

	End Function

	Sub RemoveNode(ByVal iNode As Integer)

		Dim xNode, xNode2 As XmlNode

        xNode = xmlDoc.SelectSingleNode("TableMappingDoc")
        ' This index counts every child of the TableMappingDoc root, not only the TableMap
        ' elements that ScanNode indexes.
        If iNode >= 0 And iNode < xNode.ChildNodes.Count Then
            xNode2 = xNode.ChildNodes(iNode)
            xNode2 = xNode.RemoveChild(xNode2)
        End If
        GetList()
        ' When the last mapping is gone, the file is deleted rather than saved empty.
        If Count() = 0 Then
            RemoveFile(xmlFile)
        Else
            SaveFile(xmlFile)
        End If

	End Sub

	Sub RemoveFile(ByVal sFile As String)

		If IO.File.Exists(sFile) = True Then
            IO.File.Delete(sFile)
		End If

	End Sub

End Class
