' Reads and edits the schedule XML held in xmlDoc (groups, report collections and triggers) and
' applies table-map rewrites to the Crystal Reports connections of crDoc. Most lookups walk the
' GetElementsByTagName list for one tag, match its text and then read a sibling element of the
' matched node's parent record with SearchForTag, so the first matching record wins. The trigger
' readers reset the shared Trigger* fields and action arrays through ClearTriggerValues and then
' refill them from one TriggerItem. LoadMap creates xmlMap, so it has to run before ProcessMaps,
' which reads the map to change server and database names and set credentials on the main report
' and each subreport.
Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Xml
Imports System.IO
Imports Chelsea.StaticChelsea

Partial Public Class clsSchedule

    ''' <summary>
    ''' Returns the GroupParent of the first record whose GroupID text equals GroupID, or "" when no
    ''' GroupID element matches.
    ''' </summary>
    Public Function FindGroupParent(ByVal GroupID As String) As String

        Dim xNode As XmlNode
        'select all groups
        Dim nList As XmlNodeList = xmlDoc.GetElementsByTagName("GroupID")

        If nList.Count = 0 Then Return ""

        For Each xNode In nList
            If xNode.InnerText = GroupID Then
                Return SearchForTag(xNode.ParentNode, "GroupParent")
            End If
        Next

        Return ""

    End Function
    ''' <summary>
    ''' Works like FindGroupParent but reads the GroupName sibling of the matching GroupID.
    ''' </summary>
    Public Function FindGroupName(ByVal GrpId As String) As String

        Dim xNode As XmlNode
        'select all groups
        Dim nList As XmlNodeList = xmlDoc.GetElementsByTagName("GroupID")

        If nList.Count = 0 Then Return ""

        For Each xNode In nList
            If xNode.InnerText = GrpId Then
                Return SearchForTag(xNode.ParentNode, "GroupName")
            End If
        Next

        Return ""

    End Function
    ''' <summary>
    ''' Builds a slash-separated path by recursing up GroupParent links until it reaches a record
    ''' with an empty parent. For example, group 3 named East with parent 1 named Sales, where group
    ''' 1 has no parent, gives "Sales/East".
    ''' </summary>
    Public Function FindGroupPath(ByVal GrpId As String) As String

        Dim xNode As XmlNode
        'select all groups
        Dim nList As XmlNodeList = xmlDoc.GetElementsByTagName("GroupID")
        Dim sParent As String

        If nList.Count = 0 Then Return ""

        For Each xNode In nList
            If xNode.InnerText = GrpId Then
                sParent = SearchForTag(xNode.ParentNode, "GroupParent")
                ' An empty parent marks a top-level group, so the recursion stops here with the
                ' bare name.
                If sParent = "" Then
                    Return SearchForTag(xNode.ParentNode, "GroupName")
                Else
                    Return FindGroupPath(sParent) & "/" & SearchForTag(xNode.ParentNode, "GroupName")
                End If
            End If
        Next

        Return ""

    End Function
    ''' <summary>
    ''' Changes only the GroupName of the first record whose GroupID matches. An unknown id leaves
    ''' the document unchanged.
    ''' </summary>
    Public Sub RenameGroup(ByVal GrpId As String, ByVal NewName As String)

        Dim xNode As XmlNode
        Dim xName As XmlNode
        'select all groups
        Dim nList As XmlNodeList = xmlDoc.GetElementsByTagName("GroupID")

        If nList.Count = 0 Then Exit Sub

        For Each xNode In nList
            If xNode.InnerText = GrpId Then
                xName = SearchForNode(xNode.ParentNode, "GroupName")
                xName.InnerText = NewName
                Exit For
            End If
        Next

    End Sub
    ''' <summary>
    ''' Detaches a group in three passes: it blanks every GroupParent and ReportGroup that points to
    ''' it, then deletes its GroupRecord. Child groups whose parent is blanked become top-level
    ''' groups for FindGroupPath.
    ''' </summary>
    Public Sub RemoveGroup(ByVal GrpID As String)

        Dim xNode As XmlNode
        'select all groups
        Dim nList As XmlNodeList = xmlDoc.GetElementsByTagName("GroupParent")

        'delete all refereces to it as a parent
        For Each xNode In nList
            'check child elements for GroupID elements
            If xNode.InnerText = GrpID Then
                xNode.InnerText = ""
            End If
        Next

        'delete all references to it in reports
        nList = xmlDoc.GetElementsByTagName("ReportGroup")
        For Each xNode In nList
            'check child elements for GroupID elements
            If xNode.InnerText = GrpID Then
                xNode.InnerText = ""
            End If
        Next

        'delete from the groups
        Dim xGroup As XmlNode
        Dim xRecord As XmlNode
        xGroup = xmlDoc.SelectSingleNode("Schedule/Groups")
        ' With no Schedule/Groups node, the references above are already blanked but no record is
        ' removed.
        If xGroup Is Nothing Then Exit Sub
        'find the record
        nList = xmlDoc.GetElementsByTagName("GroupRecord")
        For Each xNode In nList

            For Each xRecord In xNode.ChildNodes
                If xRecord.Name = "GroupID" And xRecord.InnerText = GrpID Then
                    xGroup.RemoveChild(xNode)
                    ' Leaves at once after the removal, so the live node list is never walked
                    ' again after it has changed, and only the first matching record is deleted.
                    Exit Sub
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Collects the ReportName of every record whose Application is "Collection". Each name is
    ''' prefixed with "|", so the array always starts with an empty element. For example,
    ''' collections A and B give "|A|B", which becomes {"", "A", "B"}, and no collections give {""}.
    ''' </summary>
    Public Function CollectionList() As String()

        Dim sList As String = ""
        Dim xNode As XmlNode
        'list all reports that are collections and return as an array
        Dim nList As XmlNodeList = xmlDoc.GetElementsByTagName("Application")

        If nList.Count = 0 Then Return Split(sList, "|")

        For Each xNode In nList
            If xNode.InnerText = "Collection" Then
                sList = sList & "|" & SearchForTag(xNode.ParentNode, "ReportName")
            End If
        Next

        CollectionList = Split(sList, "|")

    End Function
    ''' <summary>
    ''' Matches on any ReportName, not just collections, and returns the ReportID from the same
    ''' record for the first match.
    ''' </summary>
    Public Function FindCollectionId(ByVal sName As String) As String

        Dim xNode As XmlNode
        Dim nList As XmlNodeList = xmlDoc.GetElementsByTagName("ReportName")

        If nList.Count = 0 Then Return ""

        For Each xNode In nList
            If xNode.InnerText = sName Then
                Return SearchForTag(xNode.ParentNode, "ReportID")
            End If
        Next

        Return ""

    End Function
    ''' <summary>
    ''' Counts the CollectionID elements whose text equals sCollectID, which gives one count per
    ''' membership record of that collection.
    ''' </summary>
    Public Function CollectionCount(ByVal sCollectID As String) As Integer

        Dim iCount As Integer
        Dim xNode As XmlNode
        Dim nList As XmlNodeList = xmlDoc.GetElementsByTagName("CollectionID")

        If nList.Count = 0 Then Return 0

        iCount = 0
        For Each xNode In nList
            If xNode.InnerText = sCollectID Then
                iCount += 1
            End If
        Next

        CollectionCount = iCount

    End Function
    ''' <summary>
    ''' Returns the CollectionItem of the iMember-th record (counted from zero) whose CollectionID
    ''' equals sCollectID.
    ''' </summary>
    Public Function CollectionMember(ByVal sCollectID As String, ByVal iMember As Integer) As String

        Dim iCount As Integer
        Dim xNode As XmlNode
        Dim nList As XmlNodeList = xmlDoc.GetElementsByTagName("CollectionID")

        If nList.Count = 0 Then Return ""
        ' Starting at -1 makes the first match count as member 0. For example, with records A, B,
        ' A and iMember 1, the count is 0 after the first A, stays 0 at B, and becomes 1 at the
        ' second A, whose item is returned.
        iCount = -1 ' we should be zero based
        For Each xNode In nList
            If xNode.InnerText = sCollectID Then
                iCount += 1
            End If
            If iCount = iMember Then
                Return SearchForTag(xNode.ParentNode, "CollectionItem")
            End If
        Next

        Return ""

    End Function
    ''' <summary>
    ''' Resolves a member's report id through CollectionMember and formats it as "[id] name" using
    ''' the ReportName of the record with that ReportID.
    ''' </summary>
    Public Function MemberName(ByVal sCollectID As String, ByVal iMember As Integer) As String

        Dim sReportID As String = CollectionMember(sCollectID, iMember)
        Dim xNode As XmlNode
        ' The same text is returned whether the member index is missing or its report id has no
        ' report record.
        If sReportID = "" Then Return "Cannot Find Member memberID=" & iMember.ToString
        Dim nList As XmlNodeList = xmlDoc.GetElementsByTagName("ReportID")

        For Each xNode In nList
            If xNode.InnerText = sReportID Then
                Return "[" & sReportID & "] " & SearchForTag(xNode.ParentNode, "ReportName")
            End If
        Next

        Return "Cannot Find Member memberID=" & iMember.ToString

    End Function
    ''' <summary>
    ''' True when sCollectID appears as a CollectionItem in at least one record, which the string
    ''' overload of CollectionList reports as a non-empty list.
    ''' </summary>
    Public Function BelongsToCollection(ByVal sCollectID As String) As Boolean

        If CollectionList(sCollectID) = "" Then Return False
        Return True

    End Function
    ''' <summary>
    ''' Matches the argument against CollectionItem, not CollectionID, and joins the CollectionIDs
    ''' of the matching records with ", ". For example, item 7 in collections 2 and 5 gives "2, 5".
    ''' </summary>
    Public Function CollectionList(ByVal sCollectID As String) As String

        Dim sList As String = ""
        Dim xNode As XmlNode
        Dim nList As XmlNodeList = xmlDoc.GetElementsByTagName("CollectionItem")

        If nList.Count = 0 Then Return ""

        For Each xNode In nList
            If xNode.InnerText = sCollectID Then
                If sList = "" Then
                    sList = SearchForTag(xNode.ParentNode, "CollectionID")
                Else
                    sList = sList & ", " & SearchForTag(xNode.ParentNode, "CollectionID")
                End If
            End If
        Next
        CollectionList = sList

    End Function
    ''' <summary>
    ''' Replaces xmlMap with a fresh clsTableMap that takes the application name and version before
    ''' anything is loaded.
    ''' </summary>
    Public Sub LoadMap(ByVal xDir As String)
        ' look for the TableMap xml file
        xmlMap = New clsTableMap

        xmlMap.AppName = AppName
        xmlMap.AppVersion = AppVersion

        If File.Exists(xDir & "\TableMap.xml") Then
            xmlMap.LoadFile(xDir & "\TableMap.xml", "TableMappingDoc")
        Else
            ' create a new one with only the declarations
            xmlMap.Clear(xDir & "\TableMap.xml", "TableMappingDoc")
        End If
        ' GetList is called on both paths, before ProcessMaps reads xmlMap.Count and ScanNode.
        xmlMap.GetList()

    End Sub
    ''' <summary>
    ''' For each data source connection of crDoc and then of each subreport, logs the current
    ''' values, applies every table map that passes CheckID(ReportID) in map order, looks up the
    ''' password and user in xmlConnect, and applies either a new connection or just the logon. Each
    ''' WriteLogMessage call returns the accumulated sLog, which is passed back in on the next call.
    ''' </summary>
    Private Sub ProcessMaps()

        Dim xOb As ReportObject
        Dim SubObj As SubreportObject
        Dim crSub As ReportDocument

        Dim i As Integer
        Dim j As Integer

        Dim iCount As Integer = 0

        ' Each report gets its own log file under the Log folder, named with
        ' CurrentlyProcessingID.
        Dim sLogFile As String = xmlDir & "\Log\Tablemap-" & CurrentlyProcessingID & ".log"
        Dim sLog As String = DateTimeFormat(Now) & " cViewSERVER Windows Service TableMap Log"

        Dim sServerName As String
        Dim sDatabase As String
        Dim sUserId As String
        Dim sPassword As String


        ' each connection in the main report
        For i = 0 To crDoc.DataSourceConnections.Count - 1
            sServerName = crDoc.DataSourceConnections.Item(i).ServerName
            sDatabase = crDoc.DataSourceConnections.Item(i).DatabaseName
            sUserId = crDoc.DataSourceConnections.Item(i).UserID
            sLog = WriteLogMessage(sLogFile, sLog, "Server=" & sServerName, WriteEventFiles)
            sLog = WriteLogMessage(sLogFile, sLog, "Database=" & sDatabase, WriteEventFiles)
            sLog = WriteLogMessage(sLogFile, sLog, "User=" & sUserId, WriteEventFiles)
            sLog = WriteLogMessage(sLogFile, sLog, "Type=" & crDoc.DataSourceConnections.Item(i).Type, WriteEventFiles)

            ' Maps are applied one after another to the same variables, so a later map sees the
            ' output of earlier ones.
            For j = 0 To xmlMap.Count - 1

                xmlMap.ScanNode(j)
                If xmlMap.CheckID(ReportID) Then
                    ' A "Partial" map does a case-sensitive substring replace. Any other type
                    ' replaces the whole value only when it equals Find, ignoring case. For
                    ' example, a Partial map with Find "DEV" and Replace "PROD" turns "SQLDEV01"
                    ' into "SQLPROD01".
                    If xmlMap.MapType = "Partial" Then
                        If xmlMap.Find <> "" Then sServerName = sServerName.Replace(xmlMap.Find, xmlMap.Replace)
                        If xmlMap.Find <> "" Then sDatabase = sDatabase.Replace(xmlMap.Find, xmlMap.Replace)
                    Else
                        If xmlMap.Find <> "" And sServerName.ToLower = xmlMap.Find.ToLower Then
                            sServerName = xmlMap.Replace
                        End If
                        If xmlMap.Find <> "" And sDatabase.ToLower = xmlMap.Find.ToLower Then
                            sDatabase = xmlMap.Replace
                        End If
                    End If
                End If
            Next

            ' The lookup uses the mapped server and database, and the user id is then overwritten
            ' with the user that xmlConnect found.
            sPassword = xmlConnect.FindPassword("", sServerName, sDatabase, sUserId)
            sUserId = xmlConnect.ConnectUser

            ' A change is detected by comparing against the values still on the connection, which
            ' are untouched until SetConnection runs.
            If crDoc.DataSourceConnections.Item(i).ServerName <> sServerName Or crDoc.DataSourceConnections.Item(i).DatabaseName <> sDatabase Then
                ' must have a change to apply
                AddLog(ReportID, Now, Now, "Connection changed to Server=" & sServerName & " and database to " & sDatabase, 0)
                sLog = WriteLogMessage(sLogFile, sLog, "New Server=" & sServerName, WriteEventFiles)
                sLog = WriteLogMessage(sLogFile, sLog, "New Database=" & sDatabase, WriteEventFiles)
                crDoc.DataSourceConnections.Item(i).SetConnection(sServerName, sDatabase, sUserId, sPassword)
            Else
                ' An unchanged connection still needs logon credentials, which SetLogon supplies.
                crDoc.DataSourceConnections.Item(i).SetLogon(sUserId, sPassword)
            End If
        Next

        ' now All subreports!
        For Each xOb In crDoc.ReportDefinition.ReportObjects
            ' Only subreport objects are counted and processed. The count includes subreports that
            ' later fail inside the Try.
            If xOb.Kind = ReportObjectKind.SubreportObject Then
                iCount += 1
                ' Errors are caught per subreport, so one failing subreport is logged and the loop
                ' moves on to the next one.
                Try
                    SubObj = xOb
                    crSub = crDoc.OpenSubreport(SubObj.SubreportName)

                    sLog = WriteLogMessage(sLogFile, sLog, "", WriteEventFiles)
                    sLog = WriteLogMessage(sLogFile, sLog, "Processing Subreport=" & SubObj.SubreportName, WriteEventFiles)
                    For i = 0 To crSub.DataSourceConnections.Count - 1
                        sServerName = crSub.DataSourceConnections.Item(i).ServerName
                        sDatabase = crSub.DataSourceConnections.Item(i).DatabaseName
                        sUserId = crSub.DataSourceConnections.Item(i).UserID
                        sLog = WriteLogMessage(sLogFile, sLog, "Server=" & sServerName, WriteEventFiles)
                        sLog = WriteLogMessage(sLogFile, sLog, "Database=" & sDatabase, WriteEventFiles)
                        sLog = WriteLogMessage(sLogFile, sLog, "User=" & sUserId, WriteEventFiles)
                        sLog = WriteLogMessage(sLogFile, sLog, "Type=" & crSub.DataSourceConnections.Item(i).Type, WriteEventFiles)

                        ' Uses the same mapping rules as the main report, filtered by the main
                        ' report's ReportID rather than anything specific to the subreport.
                        For j = 0 To xmlMap.Count - 1

                            xmlMap.ScanNode(j)
                            If xmlMap.CheckID(ReportID) Then
                                If xmlMap.MapType = "Partial" Then
                                    If xmlMap.Find <> "" Then sServerName = sServerName.Replace(xmlMap.Find, xmlMap.Replace)
                                    If xmlMap.Find <> "" Then sDatabase = sDatabase.Replace(xmlMap.Find, xmlMap.Replace)
                                Else
                                    If xmlMap.Find <> "" And sServerName.ToLower = xmlMap.Find.ToLower Then
                                        sServerName = xmlMap.Replace
                                    End If
                                    If xmlMap.Find <> "" And xmlMap.Find.ToLower = sDatabase.ToLower Then
                                        sDatabase = xmlMap.Replace
                                    End If
                                End If
                            End If
                        Next

                        ' As for the main report, credentials are looked up after mapping.
                        sPassword = xmlConnect.FindPassword("", sServerName, sDatabase, sUserId)
                        sUserId = xmlConnect.ConnectUser

                        If crSub.DataSourceConnections.Item(i).ServerName <> sServerName Or crSub.DataSourceConnections.Item(i).DatabaseName <> sDatabase Then
                            ' must have a change to apply
                            AddLog(ReportID, Now, Now, "Connection changed to Server=" & sServerName & " and database to " & sDatabase, 0)
                            sLog = WriteLogMessage(sLogFile, sLog, "New Server=" & sServerName, WriteEventFiles)
                            sLog = WriteLogMessage(sLogFile, sLog, "New Database=" & sDatabase, WriteEventFiles)

                            crSub.DataSourceConnections.Item(i).SetConnection(sServerName, sDatabase, sUserId, sPassword)
                        Else
                            crSub.DataSourceConnections.Item(i).SetLogon(sUserId, sPassword)
                        End If
                    Next

                Catch ex As Exception

                    ' Failures are recorded both in the web trace and in the schedule log under
                    ' CurrentlyProcessingID.
                    SaveWebTrace(ex.Message & "<br>" & ex.StackTrace)
                    AddLog(CurrentlyProcessingID, Now, Now, "ERROR=" & ex.Message, 0)
                End Try

            End If
        Next

        sLog = WriteLogMessage(sLogFile, sLog, "Subreport count=" & iCount.ToString, WriteEventFiles)

    End Sub
    ''' <summary>
    ''' Counts triggers whose TriggerType equals sTriggerType, and an empty sTriggerType counts
    ''' every TriggerType element. The result is zero when there are none.
    ''' </summary>
    Public Function TriggerCount(ByVal sTriggerType As String) As Integer

        Dim iCount As Integer = 0
        'get trigger count

        Dim nList As XmlNodeList = xmlDoc.GetElementsByTagName("TriggerType")
        Dim xNode As XmlNode

        If nList Is Nothing Then Exit Function

        For Each xNode In nList
            If xNode.InnerText = sTriggerType Or sTriggerType = "" Then
                iCount += 1
            End If
        Next
        TriggerCount = iCount
    End Function
    ''' <summary>
    ''' Appends a TriggerItem with the given name, an empty type, a TriggerDelay of "5" and an empty
    ''' TriggerActions node, creating Schedule/Triggers first if it is absent. Names are not checked
    ''' for duplicates, and GetTriggerbyName loads the first one it finds.
    ''' </summary>
    Public Sub NewTrigger(ByVal myTriggerName As String)

        ' create the place holder nodes and add the name
        Dim xNode As XmlNode
        Dim xRoot As XmlNode
        Dim xTriggers As XmlNode

        Dim xTrigger As XmlNode

        xTriggers = xmlDoc.SelectSingleNode("Schedule/Triggers")
        If xTriggers Is Nothing Then
            xRoot = xmlDoc.SelectSingleNode("Schedule")
            ' Without a Schedule root there is nowhere to attach Triggers, so an event error is
            ' written and nothing is added.
            If xRoot Is Nothing Then
                WriteEventError("cViewSERVER", "Cannot add triggers to schedule.")
                Exit Sub
            End If
            xTriggers = AddXMLElement(xmlDoc, xRoot, "Triggers", "")
        End If

        xNode = AddXMLElement(xmlDoc, xTriggers, "TriggerItem", "")

        xTrigger = AddXMLElement(xmlDoc, xNode, "TriggerName", myTriggerName)
        xTrigger = AddXMLElement(xmlDoc, xNode, "TriggerType", "")
        xTrigger = AddXMLElement(xmlDoc, xNode, "TriggerDelay", "5")
        xTrigger = AddXMLElement(xmlDoc, xNode, "TriggerActions", "")

    End Sub
    ''' <summary>
    ''' Loads the trigger at zero-based position iNode among the TriggerName elements into the
    ''' shared fields and returns its name.
    ''' </summary>
    Public Function GetTrigger(ByVal iNode As Integer) As String
        Dim xTrigger As XmlNode
        Dim xTriggers As XmlNode

        ' Clearing first means that elements absent from the record keep their defaults (delay 5,
        ' Enabled) instead of values left over from a previously loaded trigger.
        ClearTriggerValues()

        Dim nList As XmlNodeList = xmlDoc.GetElementsByTagName("TriggerName")

        If nList Is Nothing Then Return ""

        ' The parent of TriggerName is the TriggerItem, and each of its children is passed to
        ' ParseTriggerSettings.
        xTriggers = nList(iNode).ParentNode

        For Each xTrigger In xTriggers.ChildNodes
            ' parse trigger
            ParseTriggerSettings(xTrigger)
        Next
        GetTrigger = nList(iNode).InnerText

    End Function
    ''' <summary>
    ''' Same as GetTrigger but selects the first TriggerItem whose name matches. If nothing matches,
    ''' the fields stay at their cleared defaults.
    ''' </summary>
    Public Sub GetTriggerbyName(ByVal sTriggerName As String)
        Dim xTrigger As XmlNode
        Dim xTriggers As XmlNode
        Dim xNode As XmlNode

        ClearTriggerValues()
        ' find the trigger with this name
        Dim nList As XmlNodeList = xmlDoc.GetElementsByTagName("TriggerName")

        If nList Is Nothing Then Exit Sub

        For Each xTrigger In nList
            If xTrigger.InnerText = sTriggerName Then

                xTriggers = xTrigger.ParentNode
                For Each xNode In xTriggers.ChildNodes
                    ' parse trigger
                    ParseTriggerSettings(xNode)
                Next
                Exit For
            End If
        Next

    End Sub
    ''' <summary>
    ''' Copies one TriggerItem child into the matching shared field by element name and ignores
    ''' unknown names. TriggerName also sets CurrentTriggerID.
    ''' </summary>
    Public Sub ParseTriggerSettings(ByVal xTrigger As XmlNode)
        ' loop through each node and child nodes of a trigger
        Dim sItemName As String
        Dim sItemValue As String

        sItemName = Trim(xTrigger.Name)
        sItemValue = xTrigger.InnerText
        If sItemName = "" Then Exit Sub

        Select Case sItemName
            Case "TriggerName"
                TriggerName = sItemValue
                CurrentTriggerID = sItemValue
            Case "TriggerType"
                TriggerType = sItemValue
            Case "TriggerDesc"
                TriggerDesc = sItemValue
            Case "TriggerFilePath"
                TriggerFilePath = sItemValue
            Case "TriggerDelay"
                ' A non-numeric delay is ignored, so TriggerDelay keeps the value set by
                ' ClearTriggerValues.
                If IsNumeric(sItemValue) Then
                    TriggerDelay = CInt(sItemValue)
                End If
            Case "TriggerEnabled"
                TriggerEnabled = sItemValue
            Case "TriggerActions"
                ParseActionSettings(xTrigger)
        End Select

    End Sub
    ''' <summary>
    ''' Treats each child of TriggerActions as one action and appends it to the four parallel action
    ''' arrays, keeping the count in TriggerActionCount.
    ''' </summary>
    Public Sub ParseActionSettings(ByVal xAction As XmlNode)
        ' get settings for the associated action
        Dim xActionItem As XmlNode
        Dim xActionField As XmlNode
        Dim sItemName As String
        Dim sItemValue As String

        For Each xActionItem In xAction
            TriggerActionCount += 1
            ' Each array's upper bound is grown to the new count while the action is stored at
            ' count - 1, so one spare slot always remains. For example, from the cleared state the
            ' first action raises the count to 1 and fills index 0, and the second raises it to 2
            ' and fills index 1.
            ReDim Preserve TriggerActionName(TriggerActionCount)
            ReDim Preserve TriggerActionType(TriggerActionCount)
            ReDim Preserve TriggerActionValue(TriggerActionCount)
            ReDim Preserve TriggerActionMessage(TriggerActionCount)
            ' loop through node set
            For Each xActionField In xActionItem
                sItemName = xActionField.Name
                sItemValue = xActionField.InnerText
                Select Case sItemName
                    Case "TriggerActionName"
                        TriggerActionName(TriggerActionCount - 1) = sItemValue
                    Case "TriggerActionType"
                        TriggerActionType(TriggerActionCount - 1) = sItemValue
                    Case "TriggerActionValue"
                        TriggerActionValue(TriggerActionCount - 1) = sItemValue
                    Case "TriggerActionMessage"
                        TriggerActionMessage(TriggerActionCount - 1) = sItemValue
                End Select
            Next
        Next

    End Sub
    ''' <summary>
    ''' Sets the trigger fields back to their defaults, a 5 second delay and "Enabled", and empties
    ''' the action arrays.
    ''' </summary>
    Private Sub ClearTriggerValues()

        ' set all values to blank
        TriggerName = ""
        TriggerType = ""
        TriggerFilePath = ""
        TriggerDelay = 5 ' seconds
        TriggerEnabled = "Enabled"

        ClearActionValues()

    End Sub
    ''' <summary>
    ''' Leaves two slots per array with index 0 blanked and the count at zero, which matches the
    ''' count - 1 indexing used in ParseActionSettings.
    ''' </summary>
    Private Sub ClearActionValues()

        TriggerActionCount = 0
        ReDim TriggerActionName(1)
        ReDim TriggerActionType(1)
        ReDim TriggerActionValue(1)
        ReDim TriggerActionMessage(1)
        ' initialize values
        TriggerActionName(0) = ""
        TriggerActionType(0) = ""
        TriggerActionValue(0) = ""
        TriggerActionMessage(0) = ""
    End Sub
    ''' <summary>
    ''' Grows the action arrays when iAction is past their upper bound and then blanks that slot in
    ''' all four. TriggerActionCount is left unchanged.
    ''' </summary>
    Private Sub ResetActionValues(ByVal iAction As Integer)
        If iAction > UBound(TriggerActionName) Then
            'enlarge the arrays
            ReDim Preserve TriggerActionName(iAction)
            ReDim Preserve TriggerActionType(iAction)
            ReDim Preserve TriggerActionValue(iAction)
            ReDim Preserve TriggerActionMessage(iAction)
        End If
        TriggerActionName(iAction) = ""
        TriggerActionType(iAction) = ""
        TriggerActionValue(iAction) = ""
        TriggerActionMessage(iAction) = ""
    End Sub

End Class
