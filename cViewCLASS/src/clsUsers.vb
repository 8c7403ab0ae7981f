' Tracks remote users and their licenses in an XML document under a UserDoc root, with one
' UserNode element per user. AddUser appends a node, and RebuildCount then recomputes every node's
' RemoteCount through CalcCount, zeroing repeats of a license, and saves. UserExists stamps a
' matching user's RemoteRecent and saves. LicenseCount sums the stored counts, and ParseXML copies
' one given UserNode into the public fields.
Option Explicit On
Imports System.Xml

Public Class clsUsers
    Inherits clsCViewDoc
    Public RemoteUser As String
    Public RemotePC As String
    Public RemoteLicense As String
    Public RemoteLicenseName As String
    Public RemoteFirst As Date
    Public RemoteRecent As Date
    Public RemoteStatus As String
    Public RemoteCount As Integer
    Public Encryption As String = ""
    'procedures to maintain a users.cvdx file always in the cView folder
    'only the UserNode branch is carried in the xml file
    Private xmlUserNodes As XMLNodeList

    ''' <summary>
    ''' The node list is fetched again on every call, so it includes nodes added since.
    ''' </summary>
    Public Sub GetUserNodes()
        xmlUserNodes = xmlDoc.GetElementsByTagName("UserNode")
    End Sub

    Public Function Count() As Integer
        GetUserNodes()
        If xmlUserNodes Is Nothing Then Return 0
        Return xmlUserNodes.Count
    End Function

    ''' <summary>
    ''' RemoteFirst, RemoteRecent and RemoteStatus are not reset.
    ''' </summary>
    Public Sub ClearUser()
        RemoteUser = ""
        RemotePC = ""
        RemoteLicense = ""
        RemoteLicenseName = ""
        RemoteCount = 0
    End Sub

    'each maindoc will have two UserNode branches
    Public Sub ParseXML(ByVal xUser As XMLNode)
        Dim sName As String
        Dim xThis As XMLNode

        ' A Nothing node leaves the fields unchanged.
        If xUser Is Nothing Then Exit Sub

        For Each xThis In xUser.ChildNodes
            sName = xThis.Name
            Select Case sName
                Case "RemoteUser"
                    RemoteUser = xThis.InnerText
                Case "RemotePC"
                    RemotePC = xThis.InnerText
                Case "RemoteLicense"
                    RemoteLicense = xThis.InnerText
                Case "RemoteLicenseName"
                    RemoteLicenseName = Chelsea.Decrypt(xThis.InnerText, Encryption)
                Case "RemoteFirst"
                    ' A date that does not parse leaves the previous value, whereas RemoteCount
                    ' must be numeric or CInt raises an error.
                    If IsDate(xThis.InnerText) Then RemoteFirst = CDate(xThis.InnerText)
                Case "RemoteRecent"
                    If IsDate(xThis.InnerText) Then RemoteRecent = CDate(xThis.InnerText)
                Case "RemoteCount"
                    RemoteCount = CInt(xThis.InnerText)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Looks for a UserNode whose RemoteUser text equals ThisUser exactly. On a match it also sets
    ''' that node's RemoteRecent to now and saves the file, so the check changes the file.
    ''' </summary>
    Public Function UserExists(ByVal ThisUser As String) As Boolean
        Dim xUser As XMLNode, xThis As XMLNode
        Dim sName As String
        Dim xNode As XMLNode

        GetUserNodes()
        If xmlUserNodes Is Nothing Then
            Return False
        End If

        For Each xUser In xmlUserNodes
            For Each xThis In xUser
                 sName = xThis.Name
                 If sName = "RemoteUser" Then
                    If xThis.InnerText = ThisUser Then
                        For Each xNode In xUser
                            sName = xNode.Name
                            If sName = "RemoteRecent" Then
                                xNode.InnerText = Chelsea.DateTimeFormat(Now)
                                'rewrite the file
                                SaveFile(xmlFile)
                            End If
                        Next

                        Return True
                    End If
                End If
            Next

        Next

        Return False
    End Function

    ''' <summary>
    ''' Adds up every RemoteCount element in the document; after RebuildCount, repeated licenses add
    ''' 0.
    ''' </summary>
    Public Function LicenseCount() As Integer
        Dim xThis As XMLNode
        Dim xList As XMLNodeList
        'must assume only one node
        Dim iCount As Integer
        xList = xmlDoc.GetElementsByTagName("RemoteCount")
        iCount = 0
        If xList Is Nothing Then Return 0

        For Each xThis In xList
            iCount += CInt(xThis.InnerText)
        Next
        Return iCount

    End Function

    ''' <summary>
    ''' Does nothing for an empty user name or when there is no UserDoc root. The new node's count
    ''' comes from the plain license name, which is stored encrypted.
    ''' </summary>
    Public Sub AddUser(ByVal User As String, ByVal PC As String, ByVal License As String, ByVal LicName As String)
        Dim xParent As XMLNode, xNew As XMLNode

        xParent = xmlDoc.SelectSingleNode("UserDoc")
        If User = "" Then Exit Sub
        If xParent Is Nothing Then Exit Sub
        xNew = AddXMLElement(xmlDoc, xParent, "UserNode", "")

        AddXMLElement(xmlDoc, xNew, "RemoteUser", User)
        AddXMLElement(xmlDoc, xNew, "RemotePC", PC)
        AddXMLElement(xmlDoc, xNew, "RemoteLicense", License)
        AddXMLElement(xmlDoc, xNew, "RemoteLicenseName", Chelsea.Encrypt(LicName, Encryption))
        AddXMLElement(xmlDoc, xNew, "RemoteFirst", Chelsea.DateTimeFormat(Now))
        AddXMLElement(xmlDoc, xNew, "RemoteRecent", Chelsea.DateTimeFormat(Now))
        AddXMLElement(xmlDoc, xNew, "RemoteCount", CalcCount(LicName, License).ToString)
        ' now rebuild the count and save the file
        RebuildCount()
    End Sub

    ''' <summary>
    ''' Walks the nodes in document order, keeping a "|"-joined string of the licenses seen. The
    ''' first node with a license gets its CalcCount value and later nodes with that license get
    ''' "0"; for example, licenses A, B, A give n, m, 0. Every node's RemoteRecent is restamped and
    ''' the file is saved.
    ''' </summary>
    Public Sub RebuildCount()
        'rebuild the counts of the users after every login. Block licence counting by looking for
        'the same licence appearing twice and splitting it out.
        Dim sLicense As String, sCount As String
        Dim sName As String, sTags As String = ""
        Dim xList As XMLNodeList
        Dim xNode As XMLNode, xUpdate As XMLNode

        xList = xmlDoc.GetElementsByTagName("RemoteLicenseName")
        If xList Is Nothing Then Exit Sub
        For Each xNode In xList
            sName = Chelsea.Decrypt(xNode.InnerText, Encryption)
            sLicense = Chelsea.SearchForTag(xNode.ParentNode, "RemoteLicense")
            If sTags.IndexOf(sLicense) >= 0 Then
                'this license is already counted, so this is an intruder
                xUpdate = Chelsea.SearchForNode(xNode.ParentNode, "RemoteCount")
                xUpdate.InnerText = "0"
            Else
                sTags &= "|" & sLicense
                sCount = CalcCount(sName, sLicense)
                xUpdate = Chelsea.SearchForNode(xNode.ParentNode, "RemoteCount")
                xUpdate.InnerText = sCount
            End If
            xUpdate = Chelsea.SearchForNode(xNode.ParentNode, "RemoteRecent")
            xUpdate.InnerText = Chelsea.DateTimeFormat(Now)
        Next
        'now resave the file
        SaveFile(xmlFile)

    End Sub

    ''' <summary>
    ''' Derives a seat count from the license name's text between "(" and the first space after it.
    ''' For "Desk (5 users)" the space is 2 characters past "(", so the text is "5" and "5" is
    ''' returned, while "(Site licence)" gives "99999". With no "(", a code starting "S1" gives "2"
    ''' and any other code "1". No space gives "1", and a non-numeric word gives "2" only if the
    ''' word starts "S1". Any exception gives "1".
    ''' </summary>
    Private Function CalcCount(ByVal sName As String, ByVal sCode As String) As String
        'calcuate the actual count for a specific license
        Dim i As Integer
        Dim j As Integer

        Try
            i = sName.IndexOf("(")
            If i = -1 Then
                If sCode.StartsWith("S1") Then
                    Return "2"
                Else
                    Return "1"
                End If
            Else
                j = sName.Substring(i).IndexOf(" ")
                If j = -1 Then
                    Return "1"
                Else
                    ' j counts from the "(", so j - 1 is the length of the text between "(" and
                    ' the space.
                    sCode = sName.Substring(i + 1, j - 1)
                    If sCode = "Site" Then
                        Return "99999"
                    Else
                        If IsNumeric(sCode) Then
                            Return sCode
                        Else
                            If sCode.StartsWith("S1") Then
                                Return "2"
                            Else
                                Return "1"
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Return "1"
        End Try
    End Function
End Class
