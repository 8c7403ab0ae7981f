' Reads and edits the schedule XML document: it sorts report IDs by a chosen field, manages group
' records and collection memberships, and runs every member of a collection in turn. It also gives
' lazy access to the database connection store in Connect.xml, and uses it to apply stored
' passwords to the tables of a Crystal report and its subreports. Server features are name=program
' pairs kept in Server.xml under ServerDir, which is loaded fresh on every query. Much of the work
' goes through shared class state: xmlDoc, the current report record fields set by GetReportID,
' crDoc, and the status strings ServerProcess and CollectionProcess. Methods that load a record
' replace whatever record was current before.
Option Strict Off
Option Explicit On

Imports System.IO
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Xml

Partial Public Class clsSchedule

    ' XML Schema for Scheduler and Collector
    '   Schedule
    '       Report
    '           ReportID
    '           ReportName
    '           ReportFile
    '           ReportSchedule
    '           ReportFrequency
    '           ReportDest
    '           NextRun
    '           LastRun
    '           EmailReportTo
    '           EmailReportSubject
    '           ServerName
    '           SMTPServer
    '           SMTPFrom
    '           SMTPUser
    '           SMTPPassword
    '           Encryption
    '       Collection
    '           CollectionID
    '           CollectionItem

    Public Function GetSortedList(ByVal Seq As String) As String()

        Dim myReverser As myReverserClass

        Dim sTemp As String
        Dim sValue As String
        Dim sData As String
        Dim dDate As Date
        Dim iNumber As Long

        Dim sArray() As String
        Dim sKey() As String
        Dim iArray() As Integer

        Dim i As Integer
        Dim iCount As Integer
        Dim iNode As Integer

        Dim ReportNodes As System.Xml.XmlNodeList

        sValue = ""
        myReverser = New myReverserClass

        ' An empty sequence name falls back to sorting by ReportID.
        If Seq = "" Then
            Seq = "ReportID"
        End If

        ' GetElementsByTagName searches the whole schedule document for the tag, and iCount sizes
        ' three parallel arrays. With no matches, ReDim(-1) gives empty arrays, so an empty list
        ' is returned.
        ReportNodes = xmlDoc.GetElementsByTagName(Seq)
        iCount = ReportNodes.Count

        ReDim iArray(iCount - 1)
        ReDim sKey(iCount - 1)
        ReDim sArray(iCount - 1)

        ' Each branch builds one sort key per node and puts the matching ReportID in sArray.
        ' Array.Sort(keys, items) then reorders sArray to follow the keys, so the caller always
        ' gets report IDs and never key values. Array.Sort is not stable, so items with equal keys
        ' may come back in any order.
        Select Case Seq
            Case "ReportID"
                For iNode = 0 To iCount - 1
                    ' CInt throws here on a non-numeric ReportID, because this branch has no
                    ' IsNumeric guard.
                    iArray(iNode) = CInt(ReportNodes.Item(iNode).InnerText)
                    sArray(iNode) = ReportNodes.Item(iNode).InnerText
                Next iNode

                Array.Sort(iArray, sArray)

                GetSortedList = sArray
            Case "ReportName"
                For iNode = 0 To iCount - 1
                    sTemp = Chelsea.StaticChelsea.SearchForTag(ReportNodes.Item(iNode).ParentNode, "ReportID")
                    iNumber = CLng(sTemp)
                    ' Padding the ID to ten digits makes duplicate names sort by ID as a
                    ' tie-break. For example, name "Sales" with ID 42 gives the key
                    ' "Sales0000000042".
                    sKey(iNode) = ReportNodes.Item(iNode).InnerText & iNumber.ToString("0000000000")
                    sArray(iNode) = sTemp
                Next iNode

                Array.Sort(sKey, sArray)

                GetSortedList = sArray
            Case "NextRun"
                For iNode = 0 To iCount - 1
                    sData = ReportNodes.Item(iNode).InnerText
                    If IsDate(sData) Then
                        dDate = CDate(sData)
                    Else
                        ' A missing or unparseable NextRun is treated as 20 years ahead, so
                        ' unscheduled reports sort after all real dates.
                        dDate = Today.AddYears(20)
                    End If
                    ' The yyyyMMddHHmm form makes plain string order match date order. Seconds are
                    ' dropped, so runs within the same minute tie.
                    sKey(iNode) = dDate.ToString("yyyyMMddHHmm")
                    sArray(iNode) = Chelsea.StaticChelsea.SearchForTag(ReportNodes.Item(iNode).ParentNode, "ReportID")
                Next iNode

                Array.Sort(sKey, sArray)

                GetSortedList = sArray
            Case "LastRun"
                For iNode = 0 To iCount - 1
                    sData = ReportNodes.Item(iNode).InnerText
                    If IsDate(sData) Then
                        dDate = CDate(sData)
                    Else
                        ' A missing LastRun is treated as 20 years in the past, the opposite end
                        ' from real dates.
                        dDate = Today.AddYears(-20)
                    End If
                    sKey(iNode) = dDate.ToString("yyyyMMddHHmm")
                    sArray(iNode) = Chelsea.StaticChelsea.SearchForTag(ReportNodes.Item(iNode).ParentNode, "ReportID")
                Next iNode

                ' The myReverserClass comparer decides the order here instead of the default
                ' string comparison used by the other branches.
                Array.Sort(sKey, sArray, myReverser)

                GetSortedList = sArray
            Case "ReportFrequency"
                For iNode = 0 To iCount - 1
                    ' The key is the character position of the frequency text inside the list
                    ' string, so reports sort in list order. For example, "Once" is found at 6 and
                    ' "Hour(s)" at 11. Text that is not found gives 0 and sorts first.
                    iArray(iNode) = InStr("List:Once,Hour(s),Minute(s),Day(s),Week(s),Month(s),Business Minute,Business Day,Business Hour,Business Month,Last day of month,Custom Calendar", ReportNodes.Item(iNode).InnerText)
                    sArray(iNode) = Chelsea.StaticChelsea.SearchForTag(ReportNodes.Item(iNode).ParentNode, "ReportID")
                Next iNode

                Array.Sort(iArray, sArray)

                GetSortedList = sArray
            Case "ReportDest"
                For iNode = 0 To iCount - 1
                    sData = ReportNodes.Item(iNode).InnerText
                    sValue = ""
                    ' The key joins the destination kind with its target, so disk reports also
                    ' sort by location and email reports by recipient. An unrecognised code leaves
                    ' an empty key, which sorts first.
                    If sData = "D" Then
                        sValue = "Disk: " & Chelsea.StaticChelsea.SearchForTag(ReportNodes.Item(iNode).ParentNode, "ReportLocation")
                    ElseIf sData = "E" Then
                        sValue = "Email: " & Chelsea.StaticChelsea.SearchForTag(ReportNodes.Item(iNode).ParentNode, "EmailReportTo")
                    ElseIf sData = "P" Then
                        sValue = "Printer: " & Chelsea.StaticChelsea.SearchForTag(ReportNodes.Item(iNode).ParentNode, "ReportPrinter")
                    ElseIf sData = "M" Then
                        sValue = "Multirun"
                    ElseIf sData = "C" Then
                        sValue = "Collection"
                    End If
                    sKey(iNode) = sValue
                    sArray(iNode) = Chelsea.StaticChelsea.SearchForTag(ReportNodes.Item(iNode).ParentNode, "ReportID")
                Next iNode

                Array.Sort(sKey, sArray)

                GetSortedList = sArray
            Case "ReportGroup"
                For iNode = 0 To iCount - 1
                    sValue = ReportNodes.Item(iNode).InnerText
                    If IsNumeric(ReportNodes.Item(iNode).InnerText) Then
                        iArray(iNode) = CInt(ReportNodes.Item(iNode).InnerText)
                    Else
                        iArray(iNode) = 0
                    End If
                    sArray(iNode) = Chelsea.StaticChelsea.SearchForTag(ReportNodes.Item(iNode).ParentNode, "ReportID")
                    If IsNumeric(sArray(iNode)) Then
                        i = CInt(sArray(iNode))
                    Else
                        i = 0
                    End If
                    ' Group and ID are packed into one number so that group decides the order and
                    ' ID breaks ties. For example, group 3 with ID 42 gives 30042. Non-numeric
                    ' values count as 0.
                    iArray(iNode) = iArray(iNode) * 10000 + i
                Next iNode

                Array.Sort(iArray, sArray)

                GetSortedList = sArray
            Case Else
                ' An unknown field returns the sized but unfilled array, with iCount empty
                ' entries.
                GetSortedList = sArray
        End Select

    End Function

    ''' <summary>
    ''' Replaces any existing xmlConnect with a fresh object. The application name and version are
    ''' set before LoadFile reads Connect.xml from xmlDir with the ConnectionDoc root.
    ''' </summary>
    Public Sub LoadConnect()

        ' Loads the information on types of databases and passwords
        xmlConnect = New clsConnect
        xmlConnect.AppName = AppName
        xmlConnect.AppVersion = AppVersion
        xmlConnect.LoadFile(xmlDir & "\Connect.xml", "ConnectionDoc")

    End Sub

    Public Sub CheckConnected()

        ' Make sure xmlConnect is available for use
        If xmlConnect Is Nothing Then
            ' Every Connect* accessor calls this first, so the file is loaded only on first use
            ' and then reused.
            LoadConnect()
        End If

    End Sub

    Public Sub ClearConnect()

        ' This does not call CheckConnected, so xmlConnect must already be loaded. It reuses the
        ' file path of that loaded object.
        xmlConnect.Clear(xmlConnect.xmlFile, "ConnectionDoc")

    End Sub

    Public Function ConnectCount() As Integer

        'Returns the number of database connections configured
        CheckConnected()
        ' The connection list is refreshed before Count is read, so the count reflects the current
        ' file contents.
        xmlConnect.GetConnectList()
        ConnectCount = xmlConnect.Count

    End Function

    Public Function ConnectPassword(ByVal Dll As String, ByVal Server As String, ByVal DB As String, ByVal User As String) As String

        CheckConnected()
        ' The DLL name is passed through unchanged; LoginDatabase passes an empty one.
        ConnectPassword = xmlConnect.FindPassword(Dll, Server, DB, User)

    End Function

    Public Function ConnectEncryption() As String

        CheckConnected()
        ConnectEncryption = xmlConnect.Encryption

    End Function

    Public Sub ConnectSetNode(ByVal iNode As Integer)

        CheckConnected()
        ' The index is stored before scanning, so ConnectID reports the same node that
        ' ScanConnectNode loaded.
        iCurrentConnect = iNode
        xmlConnect.ScanConnectNode(iNode)

    End Sub
    ''' <summary>
    ''' The property only reads or writes the stored index. Setting it does not load the node;
    ''' ConnectSetNode does that.
    ''' </summary>
    Public Property ConnectID() As Integer
        Get
            ConnectID = iCurrentConnect
        End Get
        Set(ByVal Value As Integer)
            iCurrentConnect = Value
        End Set
    End Property

    Public Sub SaveConnectNode(ByVal iNode As Integer)

        CheckConnected()
        xmlConnect.SaveConnectNode(iNode)

    End Sub

    Public Sub SendDatabaseInfo()

        Dim DatabaseInfo As TableLogOnInfo

        Dim xmlRptObj As ReportObject
        Dim sRptObj As SubreportObject
        Dim srcDoc As ReportDocument
        Dim xmlTable As Table
        Dim Subrpt As Integer
        Dim sMail As String
        Dim oMail As clsCViewMAIL

        'Sends the database connection information by email
        sMail = "Database Connection Information"
        ' Builds a plain-text report of the connection details of every table, first in the main
        ' report and then in each subreport. It mails the report to the fixed support mailbox and
        ' also writes it to connect.txt.
        Subrpt = 0
        sMail = sMail & vbCrLf & "Server=" & ServerName
        sMail = sMail & vbCrLf & "ReportID=" & ReportID
        sMail = sMail & vbCrLf & "ReportFile=" & ReportFile & vbCrLf

        'Scan the main report tables
        For Each xmlTable In crDoc.Database.Tables
            ' Only server, database and user are written. The password in LogOnInfo is never added
            ' to the text.
            DatabaseInfo = xmlTable.LogOnInfo
            sMail = sMail & vbCrLf & "Table=" & xmlTable.Name
            sMail = sMail & vbCrLf & "Server=" & DatabaseInfo.ConnectionInfo.ServerName
            sMail = sMail & vbCrLf & "Database=" & DatabaseInfo.ConnectionInfo.DatabaseName
            sMail = sMail & vbCrLf & "User=" & DatabaseInfo.ConnectionInfo.UserID & vbCrLf
        Next xmlTable

        'Scan for subreports
        For Each xmlRptObj In crDoc.ReportDefinition.ReportObjects
            ' Subreport tables are not part of crDoc.Database.Tables, so each subreport must be
            ' opened through OpenSubreport to reach them.
            If xmlRptObj.Kind = ReportObjectKind.SubreportObject Then
                Subrpt = Subrpt + 1
                Try
                    sRptObj = CType(xmlRptObj, SubreportObject)
                    srcDoc = crDoc.OpenSubreport(sRptObj.SubreportName)

                    sMail = sMail & vbCrLf & vbCrLf & "Subreport=" & sRptObj.Name

                    'Scan the subreports tables
                    For Each xmlTable In srcDoc.Database.Tables
                        DatabaseInfo = xmlTable.LogOnInfo
                        sMail = sMail & vbCrLf & "Table=" & xmlTable.Name
                        sMail = sMail & vbCrLf & "Server=" & DatabaseInfo.ConnectionInfo.ServerName
                        sMail = sMail & vbCrLf & "Database=" & DatabaseInfo.ConnectionInfo.DatabaseName
                        sMail = sMail & vbCrLf & "User=" & DatabaseInfo.ConnectionInfo.UserID & vbCrLf
                    Next xmlTable

                Catch excep As Exception
                    ' A failure in one subreport is traced and noted in the text, and the loop
                    ' carries on with the remaining report objects.
                    SaveWebTrace(excep.Message & "<br>" & excep.StackTrace)
                    sMail = sMail & vbCrLf & "Error=" & excep.Message
                End Try

            End If
        Next xmlRptObj

        ' The count includes subreports that failed, because Subrpt is incremented before the Try.
        sMail = sMail & vbCrLf & vbCrLf & Subrpt.ToString & " subreports examined"
        oMail = New clsCViewMAIL
        oMail.ClearMsg()
        oMail.Server = SMTPServer
        oMail.iPort = SMTPPort
        ' Credentials are set only when an SMTP user is configured; otherwise the message goes
        ' without a login.
        If SMTPUser <> "" Then
            oMail.User = SMTPUser
            oMail.Password = SMTPPassword
        End If
        oMail.MsgFrom = SMTPFrom
        oMail.MsgTo = "cViewSUPPORT@vendor.example"
        oMail.MsgSubject = "cViewSERVER Database Connection Information"
        oMail.MsgBody = sMail
        oMail.SendMsg()
        AddLog("SERVER", Now, Now, "Connection information sent to Vendor Support", 0)
        oMail = Nothing

        ' The same text is kept on disk in xmlDir after the mail has been handed to SendMsg.
        Chelsea.StaticChelsea.PutFileString(xmlDir & "\connect.txt", sMail)

    End Sub

    Public Sub LoginDatabase()

        Dim DatabaseInfo As TableLogOnInfo

        Dim xmlRptObj As ReportObject
        Dim sRptObj As SubreportObject
        Dim srcDoc As ReportDocument
        Dim xmlTable As Table
        Dim Subrpt As Integer
        Dim sConnect As String

        Subrpt = 0
        ' When mapping entries exist, ProcessMaps does the whole logon and no stored password from
        ' Connect.xml is applied here.
        If xmlMap.Count > 0 Then
            ProcessMaps()
        Else
            '   Point to the database logon information and set
            '   the database connection logon
            For Each xmlTable In crDoc.Database.Tables
                DatabaseInfo = xmlTable.LogOnInfo
                ' xmlConnect is used here without CheckConnected, so it must already be loaded.
                ' The lookup uses the report's own server, database and user with no DLL name.
                sConnect = xmlConnect.FindPassword("", DatabaseInfo.ConnectionInfo.ServerName, DatabaseInfo.ConnectionInfo.DatabaseName, DatabaseInfo.ConnectionInfo.UserID)
                ' Tables with no stored password keep the logon saved in the report unchanged.
                If sConnect <> "" Then
                    DatabaseInfo.ConnectionInfo.Password = sConnect
                    xmlTable.ApplyLogOnInfo(DatabaseInfo)
                End If
            Next xmlTable

            '   If we are using subreports, we have to repeat the process
            For Each xmlRptObj In crDoc.ReportDefinition.ReportObjects
                If xmlRptObj.Kind = ReportObjectKind.SubreportObject Then
                    Subrpt = Subrpt + 1
                    Try
                        sRptObj = CType(xmlRptObj, SubreportObject)
                        ' Subreport tables need their own logon. Setting it on the main report
                        ' tables does not reach them.
                        srcDoc = crDoc.OpenSubreport(sRptObj.SubreportName)

                        '   Point to the database logon information and set
                        '   the database connection logon
                        For Each xmlTable In srcDoc.Database.Tables
                            DatabaseInfo = xmlTable.LogOnInfo
                            sConnect = xmlConnect.FindPassword("", DatabaseInfo.ConnectionInfo.ServerName, DatabaseInfo.ConnectionInfo.DatabaseName, DatabaseInfo.ConnectionInfo.UserID)
                            If sConnect <> "" Then
                                DatabaseInfo.ConnectionInfo.Password = sConnect
                                xmlTable.ApplyLogOnInfo(DatabaseInfo)
                            End If
                        Next xmlTable

                    Catch excep As Exception
                        SaveWebTrace(excep.Message & "<br>" & excep.StackTrace)
                        ' The error is logged against the report currently being processed, and
                        ' the remaining subreports are still logged in.
                        AddLog(CurrentlyProcessingID, Now, Now, "ERROR=" & excep.Message, 0)
                    End Try

                End If
            Next xmlRptObj
        End If

    End Sub

    Public Function LoadServerFeatures() As String

        Dim FeatureList As String
        Dim ServerFile As String
        Dim xmlTemplate As clsServer

        '   Function to load the list of available server features as
        '   implemented in the Server.xml file
        '   Returns the app and the .exe
        '   app=exe|app=exe

        FeatureList = ""
        xmlTemplate = New clsServer
        ServerFile = ServerDir & "\Server.xml"

        ' A missing Server.xml yields an empty list, so AppList then offers only Crystal Report.
        If File.Exists(ServerFile) Then
            xmlTemplate.LoadFile(ServerFile, "ServerDoc")
            FeatureList = xmlTemplate.GetServerFeatures
            xmlTemplate = Nothing
        Else
            FeatureList = ""
        End If

        LoadServerFeatures = FeatureList

    End Function
    Public Sub InsertServerApplication(ByVal sApp As String, ByVal sEXe As String)

        Dim ServerFile As String
        Dim xmlTemplate As clsServer

        xmlTemplate = New clsServer
        ServerFile = ServerDir & "\Server.xml"

        If File.Exists(ServerFile) Then
            xmlTemplate.LoadFile(ServerFile, "ServerDoc")
        Else
            ' An empty ServerDoc is created and saved so that a Server.xml file exists from here
            ' on.
            xmlTemplate.ClearXML("ServerDoc")
            xmlTemplate.SaveFile(ServerFile)
        End If

        ' An entry is added only if the application has no program yet. An existing entry keeps
        ' its old program, and the file is saved either way.
        If xmlTemplate.FindExe(sApp) = "" Then
            xmlTemplate.Add(sApp, sEXe)
        End If
        xmlTemplate.SaveFile(ServerFile)

    End Sub
    Public Function HasFeature(ByVal sFind As String) As Boolean

        Dim ServerFile As String
        Dim xmlTemplate As clsServer

        '   Function to return if the server.xml feature is present

        HasFeature = False
        xmlTemplate = New clsServer
        ServerFile = ServerDir & "\Server.xml"

        If File.Exists(ServerFile) Then
            xmlTemplate.LoadFile(ServerFile, "ServerDoc")
            ' A feature counts as present only when a non-empty program is registered for it.
            If xmlTemplate.FindExe(sFind) <> "" Then
                HasFeature = True
            End If
            xmlTemplate = Nothing
        Else
            HasFeature = False
        End If

    End Function
    Public Function GetFeatureEXE(ByVal sFind As String) As String

        Dim ServerFile As String
        Dim xmlTemplate As clsServer

        '   Function to return the program of the server.xml feature

        xmlTemplate = New clsServer
        ServerFile = ServerDir & "\Server.xml"

        If File.Exists(ServerFile) Then
            xmlTemplate.LoadFile(ServerFile, "ServerDoc")
            ' The result is empty both when the file is missing and when the feature is absent, so
            ' callers cannot tell these apart.
            GetFeatureEXE = xmlTemplate.FindExe(sFind)
            xmlTemplate = Nothing
        Else
            GetFeatureEXE = ""
        End If

    End Function
    Public Function AppList(ByVal sFilter As String) As String

        Dim ExeList() As String
        Dim sItem As String
        Dim sAns As String
        Dim iEquals As Integer
        Dim iEntry As Integer

        ' Splitting an empty feature string gives one empty item. It contains no "=", so the loop
        ' skips it.
        ExeList = Split(LoadServerFeatures, "|")
        ' Crystal Report always leads the list, whatever the filter.
        sAns = "Crystal Report"

        '   Look for the items with the required filter
        '   Crystal Report=CViewReport.exe
        '   Application name=Program path
        For Each sItem In ExeList

            ' The filter may match anywhere in the entry, in the name or the program. For example,
            ' with "Batch=run.bat|Mailer=mail.exe" and filter ".exe", the result is "List:Crystal
            ' Report,Mailer". An empty filter matches every entry, because IndexOf("") returns 0.
            iEntry = sItem.IndexOf(sFilter)
            If iEntry >= 0 Then
                iEquals = sItem.IndexOf("=")
                ' Requiring the "=" after position 0 skips entries with an empty name.
                If iEquals > 0 Then
                    sAns = sAns & "," & sItem.Substring(0, iEquals)
                End If
            End If
        Next

        AppList = "List:" & sAns

    End Function
    Private Sub NewGroup(ByVal sName As String)

        Dim sID As String

        Dim parentXML As System.Xml.XmlNode
        Dim groupXML As System.Xml.XmlNode
        Dim parentGroups As System.Xml.XmlNode
        Dim xmlItem As System.Xml.XmlNode

        parentXML = xmlDoc.SelectSingleNode("Schedule")
        parentGroups = xmlDoc.SelectSingleNode("Schedule/Groups")
        ' The Groups container is created under Schedule the first time a group is added.
        If parentGroups Is Nothing Then
            parentGroups = AddXMLElement(xmlDoc, parentXML, "Groups", "")
        End If
        groupXML = AddXMLElement(xmlDoc, parentGroups, "GroupRecord", "")
        ' The ID is one more than the highest existing GroupID.
        sID = GetNextGroupID()
        xmlItem = AddXMLElement(xmlDoc, groupXML, "GroupID", sID)
        xmlItem = AddXMLElement(xmlDoc, groupXML, "GroupName", sName)
        xmlItem = AddXMLElement(xmlDoc, groupXML, "GroupParent", NewGroupParent)
        ' NewGroupParent is used once and then cleared, so the next group has no parent unless the
        ' caller sets it again.
        NewGroupParent = ""
        ' Each new group is written to xmlFile at once.
        xmlDoc.Save(xmlFile)

    End Sub
    Private Sub AssignGroup(ByVal sID As String, ByVal sGrp As String)

        Dim XMLnodeList As System.Xml.XmlNodeList
        Dim xmlNode As System.Xml.XmlNode

        XMLnodeList = xmlDoc.GetElementsByTagName("Repor")
        For Each xmlNode In XMLnodeList
            If xmlNode.InnerText = sGrp Then
            End If
        Next xmlNode

    End Sub
    Private Sub NewCollection(ByVal sName As String)

        Dim sNewID As String

        ' The new ID is taken before the current record is cleared. ReportID is set after
        ' ClearRptNode, so the cleared record carries the new ID.
        sNewID = NextReportID()
        ClearRptNode()
        ReportID = sNewID
        ReportName = sName
        ReportFile = "COLLECTION"
        ItemApplication = "Collection"
        ' Destination "C" marks the record as a collection; GetSortedList shows this as
        ' "Collection".
        ReportDest = "C" 'Disk, Email, Printer, Multirun, Collection
        ReportSchedule = "N"
        ReportFrequency = "Week(s)"
        FreqTimes = 1
        NextRun = ""
        LastRun = ""
        ' The new collection record is stored under the ID allocated above.
        SaveNewReport(sNewID)

    End Sub
    Private Sub AssignMember(ByVal sRptName As String, ByVal sCollect As String)

        Dim sMem As String
        Dim iLeft As Integer
        Dim iRight As Integer

        ' A bracketed ID is pulled out of the display name. For example, "Sales [42]" becomes
        ' "42". A name without both brackets is used as it is.
        sMem = sRptName
        'Strips the ID from the report member
        iLeft = sRptName.IndexOf("[")
        If iLeft >= 0 Then
            iRight = sRptName.IndexOf("]")
            If iRight >= 0 Then
                sMem = sRptName.Substring(iLeft + 1, iRight - iLeft - 1)
            End If
        End If

        Dim xmlCollectionsParent As System.Xml.XmlNode
        Dim xmlCollectionParent As System.Xml.XmlNode
        Dim xmlItem As System.Xml.XmlNode

        xmlCollectionsParent = xmlDoc.SelectSingleNode("Schedule/Collections")
        If xmlCollectionsParent Is Nothing Then
            ' Without a Collections container nothing is added; only an event log error is
            ' written.
            Chelsea.StaticChelsea.WriteEventError("cViewSERVER", "Cannot find 'Collections' Node")
        Else
            ' The collection ID is compared with the stripped member ID, which stops a collection
            ' being added as a member of itself.
            If sCollect <> sMem Then
                '   add the member to the collection
                xmlCollectionParent = AddXMLElement(xmlDoc, xmlCollectionsParent, "Collection", "")
                ' The document is saved after each new element is added.
                SaveFile(xmlFile)
                xmlItem = AddXMLElement(xmlDoc, xmlCollectionParent, "CollectionID", sCollect)
                SaveFile(xmlFile)
                xmlItem = AddXMLElement(xmlDoc, xmlCollectionParent, "CollectionItem", sMem)
                SaveFile(xmlFile)
            Else
                Chelsea.StaticChelsea.WriteEventError("cViewSERVER", "Cannot add a collection to itself")
            End If

        End If
    End Sub

    Public Sub RemoveMember(ByVal sRptName As String, ByVal sCollect As String)

        Dim sTmp As String

        Dim sMem As String
        Dim iLeft As Integer
        Dim iRight As Integer

        sMem = sRptName
        'Strips the ID from the report member
        iLeft = sRptName.IndexOf("[")
        If iLeft >= 0 Then
            iRight = sRptName.IndexOf("]")
            If iRight >= 0 Then
                sMem = sRptName.Substring(iLeft + 1, iRight - iLeft - 1)
            End If
        End If

        Dim xmlCollectionsParent As System.Xml.XmlNode
        Dim xmlCollectionParent As System.Xml.XmlNode
        Dim xmlItems As System.Xml.XmlNodeList
        Dim xmlItem As System.Xml.XmlNode

        xmlCollectionsParent = xmlDoc.SelectSingleNode("Schedule/Collections")
        If xmlCollectionsParent Is Nothing Then
            Chelsea.StaticChelsea.WriteEventError("cViewSERVER", "Cannot find 'Collections' Node")
            Exit Sub
        End If

        '   Remove collection from list
        xmlCollectionsParent = xmlDoc.SelectSingleNode("Schedule/Collections")
        If xmlCollectionsParent Is Nothing Then Exit Sub
        ' The search covers every Collection element in the document. A membership matches only
        ' when both its CollectionID and its CollectionItem agree.
        xmlItems = xmlDoc.GetElementsByTagName("Collection")
        For Each xmlCollectionParent In xmlItems
            For Each xmlItem In xmlCollectionParent.ChildNodes
                If xmlItem.Name = "CollectionID" And xmlItem.InnerText = sCollect Then
                    sTmp = Chelsea.StaticChelsea.SearchForTag(xmlCollectionParent, "CollectionItem")
                    If sTmp = sMem Then
                        ' Leaving right after RemoveChild removes only the first match and stops
                        ' the enumeration of a node list that has just changed. The removal is
                        ' made only in memory; nothing here saves the document.
                        xmlCollectionsParent.RemoveChild(xmlCollectionParent)
                        Exit Sub
                    End If
                End If
            Next xmlItem
        Next xmlCollectionParent
    End Sub
    Private Function GetNextGroupID() As String

        Dim idList As System.Xml.XmlNodeList
        Dim idNode As System.Xml.XmlNode
        Dim iID As Integer
        Dim iNewID As Integer

        idList = xmlDoc.GetElementsByTagName("GroupID")
        If idList Is Nothing Then
            GetNextGroupID = "1"
            Exit Function
        End If
        ' With no GroupID elements the loop does not run and "1" is returned. Otherwise the result
        ' is the maximum plus one; for example, IDs 1, 4 and 2 give "5".
        iNewID = 1
        For Each idNode In idList
            ' CInt throws if any GroupID is not numeric.
            iID = CInt(idNode.InnerText)

            If iID >= iNewID Then
                iNewID = iID + 1
            End If
        Next idNode

        GetNextGroupID = iNewID.ToString

    End Function
    Public Sub ProcessCollection(ByVal sID As String)
        Dim iCount As Integer
        Dim i As Integer
        Dim iItem As Integer
        Dim dStartedAt As Date

        Dim sPrefix As String
        Dim sMemberID As String
        Dim sCollectionID As String

        ' The collection ID is kept because each GetReportID call below replaces the current
        ' record with a member's.
        sCollectionID = sID

        iCount = 0
        ServerProcess = ""
        CollectionProcess = ""
        CollectionReportList = ""

        If ServerDebug > 0 Then Chelsea.StaticChelsea.WriteEventLog("cViewSERVER", "ProcessCollection: Getting ReportID=" & sID)
        GetReportID(sID)
        ' An unknown ID leaves at once, before any status fields or log entries change.
        If ReportID = "" Then Exit Sub

        ' Set the collection numbers to the names
        For i = 0 To 9 Step 1
            ' The collection names are copied into CollectionField only for this run; they are
            ' blanked again at the end.
            CollectionField(i) = CollectionName(i)
        Next i

        'Use three levels to display the animation
        CurrentlyProcessingID = ReportID
        CurrentlyProcessing = ReportName & " (Start)"
        CurrentlyProcessingCollectionID = ReportID
        CurrentlyProcessingCollection = ReportName
        CurrentPageCount = 0

        'Indicate that the processing has commenced
        AddLog(sCollectionID, Now, Now, "Start Processing of collection", 0)

        ' With zero members the loop is skipped, but the completion steps and summary still run.
        iCount = CollectionCount(sID)
        If iCount > 0 Then
            '   Now we're ready to do some work....
            For iItem = 0 To iCount - 1 Step 1
                CurrentlyProcessingCollectionIndex = iItem
                dStartedAt = Now
                ' Members are fetched by zero-based index in the order CollectionMember gives
                ' them.
                sMemberID = CollectionMember(sID, CurrentlyProcessingCollectionIndex)
                '       Fetch the report id information
                Call GetReportID(sMemberID)

                Try
                    ' An empty application name is handled as a Crystal report.
                    Select Case ItemApplication
                        'Process this file as a Crystal report
                        Case "Crystal Report", ""
                            If ServerDebug > 0 Then Chelsea.StaticChelsea.WriteEventLog("cViewSERVER", "Processing report file=" & ReportFile)
                            Call ProcessCrystal()
                        'Process this file as an EXE or Batch file
                        Case "EXE program", "Batch File"
                            If ServerDebug > 0 Then Chelsea.StaticChelsea.WriteEventLog("cViewSERVER", "Processing program file=" & ReportFile)
                            Call ProcessBAT()
                        Case "MailMessage"
                            Call ProcessMailMessage()
                        Case "FileCommand"
                            Call ProcessFileCommand()
                        Case Else
                            ' Other application types go to ProcesscViewBATCH when IsCrystal
                            ' returns true, and to ProcessXML otherwise.
                            If IsCrystal() Then
                                Call ProcesscViewBATCH()
                            Else
                                Call ProcessXML()
                            End If
                    End Select
                Catch excep As Exception
                    ' Any exception becomes an "ERROR: " status, which the "ERR" prefix test below
                    ' then picks up.
                    ServerProcess = "ERROR: " & excep.Message
                End Try

                LastRun = Chelsea.StaticChelsea.DateTimeFormat(Now)
                LastRunMsg = ServerProcess
                LastReportID = sMemberID
                LastReport = ReportName
                LastReportMsg = ServerProcess
                LastReportDate = Now

                ' The member's run details above are saved to its own record before the next
                ' member is loaded.
                Call SaveReport(sMemberID, False)

                If ServerProcess.Length >= 3 Then
                    sPrefix = ServerProcess.Substring(0, 3)
                Else
                    sPrefix = ""
                End If
                ' A status that starts with "ERR" counts as a failure, and only the first failure
                ' is kept. For example, if the third member fails, the status reads "ERROR with
                ' Collection Item=2 ERROR: ...", because the index is zero-based.
                If sPrefix = "ERR" Then
                    If CollectionProcess = "" Then
                        CollectionProcess = "ERROR with Collection Item=" & iItem.ToString & " " & ServerProcess
                    End If
                    ' Each member is logged with its own start time and page count, whether it
                    ' passed or failed.
                    AddLog(sMemberID, dStartedAt, Now, ServerProcess, CurrentPageCount)
                Else
                    AddLog(sMemberID, dStartedAt, Now, "Processing completed", CurrentPageCount)
                End If
            Next iItem
        End If

        '   Restore the original record pointer
        Call GetReportID(sCollectionID)

        'When all the collection work has completed
        Select Case CollectionOnCompletion
            ' "Send Email" is the only completion action handled here.
            Case "Send Email"
                DoMail("", "", EmailReportTo, EmailReportToCC, EmailReportToBCC, CheckText(EmailReportSubject))
        End Select
        If CollectionProcess = "" Then
            ' With no failures, a summary is built instead; for example, "Collection Processing
            ' completed. 3 members in collection".
            CollectionProcess = "Collection Processing completed. " & iCount.ToString & " members in collection"
        End If

        CurrentlyProcessingID = ""
        CurrentlyProcessing = ""
        CurrentlyProcessingCollectionID = ""
        CurrentlyProcessingCollection = ""
        CurrentlyProcessingCollectionIndex = 0

        ' Clear the collection values from the data fields
        For i = 0 To 9 Step 1
            CollectionField(i) = ""
        Next i

        ' The overall status ends as either the summary or the first member error.
        ServerProcess = CollectionProcess
        CollectionProcess = ""

        SaveWebStatus(False, True)
        ClearGarbage()
    End Sub
    Public Function GroupList() As String()

        Dim i As Integer
        Dim sGroupIDs() As String
        Dim GroupItems As System.Xml.XmlNodeList
        Dim GroupItem As System.Xml.XmlNode

        GroupItems = xmlDoc.GetElementsByTagName("GroupID")
        If GroupItems.Count = 0 Then
            ' With no groups, the result has one empty entry rather than none, so callers see a
            ' length of 1.
            ReDim sGroupIDs(0)
        Else
            ReDim sGroupIDs(GroupItems.Count - 1)
        End If
        i = 0
        For Each GroupItem In GroupItems
            ' IDs come back in document order, not sorted.
            sGroupIDs(i) = GroupItem.InnerText
            i = i + 1
        Next GroupItem
        GroupList = sGroupIDs

    End Function
    Public Function FindGroupID(ByVal GroupName As String) As String

        Dim GroupItems As System.Xml.XmlNodeList
        Dim GroupItem As System.Xml.XmlNode

        GroupItems = xmlDoc.GetElementsByTagName("GroupName")
        If GroupItems.Count = 0 Then
            FindGroupID = ""
            Exit Function
        End If
        For Each GroupItem In GroupItems
            ' The first group whose name matches exactly wins. Later groups with the same name are
            ' never reached.
            If GroupItem.InnerText = GroupName Then
                FindGroupID = Chelsea.StaticChelsea.SearchForTag(GroupItem.ParentNode, "GroupID")
                Exit Function
            End If
        Next GroupItem
        FindGroupID = ""
    End Function
    Public Function FindGroupPathID(ByVal PathName As String) As String
        Dim GroupItems As System.Xml.XmlNodeList
        Dim GroupItem As System.Xml.XmlNode

        GroupItems = xmlDoc.GetElementsByTagName("GroupID")
        If GroupItems.Count = 0 Then
            FindGroupPathID = ""
            Exit Function
        End If
        For Each GroupItem In GroupItems
            ' The path of each group is built in turn by FindGroupPath. The first group whose path
            ' matches is returned, and an empty string if none does.
            If FindGroupPath(GroupItem.InnerText) = PathName Then
                FindGroupPathID = GroupItem.InnerText
                Exit Function
            End If
        Next GroupItem
        FindGroupPathID = ""
    End Function

End Class
