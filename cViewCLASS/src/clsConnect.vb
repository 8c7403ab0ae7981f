Imports System.Xml
Imports Elletra.StaticElletra

Public Class clsConnect : Inherits clsCViewDoc

	''' <summary>
	''' Cached list of every Connect element in the loaded document; GetConnectList refreshes it,
	''' and the index taken by ScanConnectNode, SaveConnectNode and RemoveNode counts positions in
	''' this list.
	''' </summary>
	Private xmlConnectlist As XmlNodeList
	Public ConnectDLL As String
	Public ConnectServer As String
	Public ConnectDB As String
	Public ConnectUser As String
	Public ConnectPassword As String
	''' <summary>
	''' Index of the entry last loaded by ScanConnectNode; it is left unchanged when the requested
	''' index is out of range.
	''' </summary>
	Public ConnectIndex As Integer
	''' <summary>
	''' Key passed to Encrypt and Decrypt for the password element; it must hold the same value when
	''' a password is written and when it is read back.
	''' </summary>
	Public Encryption As String

    Sub GetConnectList()
        xmlConnectlist = xmlDoc.GetElementsByTagName("Connect")
    End Sub

    Function Count() As Integer
        If xmlConnectlist Is Nothing Then Return 0
        Return xmlConnectlist.Count
    End Function

    Sub ScanConnectNode(ByVal cIndex As Integer)

		Dim xNode1, xNode2 As XmlNode

        ' Refreshing the list first lets entries appended by Add since the last scan be reached by
        ' index.
        GetConnectList()
		xNode1 = xmlConnectlist.Item(cIndex)

        ' Fields are blanked before the range check, so an out-of-range index leaves them all
        ' empty, and an entry missing a child element yields "" for that field rather than the
        ' previous entry's value.
        ClearConnectNode()
        If xNode1 Is Nothing Then Return
        For Each xNode2 In xNode1.ChildNodes
            Select Case xNode2.Name
                Case "ConnectDLL" : ConnectDLL = xNode2.InnerText
                Case "ConnectServer" : ConnectServer = xNode2.InnerText
                Case "ConnectDB" : ConnectDB = xNode2.InnerText
                Case "ConnectUser" : ConnectUser = xNode2.InnerText
                Case "ConnectPassword" : ConnectPassword = Decrypt(xNode2.InnerText, Encryption)
            End Select
        Next
        ConnectIndex = cIndex

	End Sub

	Sub Add(ByVal DLL As String, ByVal Server As String, ByVal DB As String, ByVal User As String, ByVal Password As String)

		Dim xNode1, xNode2 As XmlNode

        ' Entries are added only under an existing ConnectionDoc root; without one the call does
        ' nothing and nothing is saved.
        xNode1 = xmlDoc.SelectSingleNode("ConnectionDoc")
        If xNode1 Is Nothing Then Return

		xNode2 = AddXMLElement(xmlDoc, xNode1, "Connect", "")
		AddXMLElement(xmlDoc, xNode2, "ConnectDLL", DLL)
		AddXMLElement(xmlDoc, xNode2, "ConnectServer", Server)
		AddXMLElement(xmlDoc, xNode2, "ConnectDB", DB)
		AddXMLElement(xmlDoc, xNode2, "ConnectUser", User)
        AddXMLElement(xmlDoc, xNode2, "ConnectPassword", Encrypt(Password, Encryption))
		SaveFile(xmlFile)
	End Sub

	''' <summary>
	''' Matches on server and database only, ignoring case, so entries that differ only by DLL or
	''' user resolve to the first one found; for example a Server of "SQL1" matches a stored "sql1".
	''' </summary>
	Function FindPassword(ByVal DLL As String, ByVal Server As String, ByVal DB As String, ByVal User As String) As String

		Dim i As Integer

        GetConnectList()

        For i = 0 To xmlConnectlist.Count - 1
            ' Each scan overwrites the public Connect fields, so after a miss they hold the values
            ' of the last entry in the list.
            ScanConnectNode(i)
            If ConnectServer.ToLower = Server.ToLower And ConnectDB.ToLower = DB.ToLower Then
                Return ConnectPassword
            End If
        Next

		' When no entry matches, a new one with an empty password is stored and saved, so a later
		' call with the same server and database finds it and returns "".
		Add(DLL, Server, DB, User, "")
		GetConnectList()
		Return ""
	End Function

	Sub Initialise()

		Dim xRoot, xElement As XmlNode

        ' Clear resets the document to a bare ConnectionDoc root, discarding any existing entries
        ' before the settings element is appended.
        Clear(xmlFile, "ConnectionDoc")
        xRoot = xmlDoc.SelectSingleNode("ConnectionDoc")

        xElement = xmlDoc.CreateElement("Connection_Settings")
        xRoot.AppendChild(xElement)
        SaveFile(xmlFile)
        Encryption = "2008 CTL"

	End Sub

	Sub ClearConnectNode()
        ConnectDLL = ""
        ConnectServer = ""
        ConnectDB = ""
        ConnectUser = ""
        ConnectPassword = ""
	End Sub

	''' <summary>
	''' Rebuilds the element at iNode from the public fields, so callers set them, usually after
	''' ScanConnectNode, before calling; ConnectDLL is written only when it is non-empty.
	''' </summary>
	Sub SaveConnectNode(ByVal iNode As Integer)

		Dim xNode As XmlNode

        GetConnectList()
		xNode = xmlConnectlist.Item(iNode)

        If xNode Is Nothing Then Return

		xNode.RemoveAll()
		If ConnectDLL <> "" Then AddXMLElement(xmlDoc, xNode, "ConnectDLL", ConnectDLL)
		AddXMLElement(xmlDoc, xNode, "ConnectServer", ConnectServer)
		AddXMLElement(xmlDoc, xNode, "ConnectDB", ConnectDB)
		AddXMLElement(xmlDoc, xNode, "ConnectUser", ConnectUser)
        AddXMLElement(xmlDoc, xNode, "ConnectPassword", Encrypt(ConnectPassword, Encryption))

	End Sub

	Sub RemoveNode(ByVal iNode As Integer, ByVal cServer As String, ByVal cDB As String)

		Dim xNode1, xNode2 As XmlNode
		Dim sServer, sDB As String

        xNode1 = xmlDoc.SelectSingleNode("ConnectionDoc")
        ' iNode counts the Connect entries, as ScanConnectNode does, not the settings element.
        GetConnectList()
		If iNode >= 0 And iNode < Count() Then
            xNode2 = xmlConnectlist(iNode)
            sServer = SearchForTag(xNode2, "ConnectServer")
            sDB = SearchForTag(xNode2, "ConnectDB")
            ' The server and database strings guard against removing the wrong entry when the
            ' index has shifted; this comparison is case-sensitive, unlike the one in
            ' FindPassword.
            If sServer = cServer And sDB = cDB Then
                xNode2 = xNode1.RemoveChild(xNode2)
            End If
        End If

	End Sub

End Class
