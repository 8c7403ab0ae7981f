' Edits the schedule XML held in xmlDoc, covering trigger entries (found by their TriggerName
' child), their properties and action lists, and the TimeZoneItem code/value pairs. Trigger
' actions are first staged in the TriggerAction* arrays through SaveTriggerAction. They are
' written into a trigger only when SaveTrigger receives a property whose name starts with
' "TriggerAction". Time zone lookups share the xmlTimeZones field, which GetTimeZones refills. The
' index-based getters and setters do not refill it, so call TimeZoneCount or TimeZoneList before
' using an index.
Option Strict Off
Option Explicit On

Imports System.Xml

Partial Public Class clsSchedule

    Public Sub SaveTrigger(ByVal sTrigger As String, ByVal sProp As String, ByVal sVal As String)
        Dim N As XmlNode
        Dim xNode As XmlNode = Nothing
        Dim xTriggerNames As XmlNodeList = xmlDoc.GetElementsByTagName("TriggerName")
        ' With no TriggerName anywhere, a trigger is created and the first TriggerName's parent is
        ' used. When triggers exist but none has this name, xNode stays Nothing and nothing is
        ' saved.
        If xTriggerNames.Count = 0 Then
            NewTrigger(sTrigger)
            xTriggerNames = xmlDoc.GetElementsByTagName("TriggerName") 'Get the newly created group name
            xNode = xTriggerNames(0).ParentNode
        Else
            For Each N In xTriggerNames
                If N.InnerText = sTrigger Then
                    xNode = N.ParentNode
                    Exit For
                End If
            Next
        End If
        If xNode Is Nothing Then Exit Sub

        ' UPDATE action steps
        If sProp.StartsWith("TriggerAction") Then
            UpdateTriggerAction(xNode)
            Exit Sub
        End If


        ' UPDATE other time trigger parameters
        For Each N In xNode.ChildNodes
            If N.Name = sProp Then
                N.InnerText = sVal
                Exit Sub
            End If
        Next
        AddXMLElement(xmlDoc, xNode, sProp, sVal)
    End Sub

    ''' <summary>
    ''' Removes only the first Triggers child whose TriggerName matches. Leaving right after
    ''' RemoveChild stops the loop from going on over the collection it just changed.
    ''' </summary>
    Public Sub RemoveTrigger(ByVal sTriggerName As String)
        Dim xTreeTop As XmlNode = xmlDoc.SelectSingleNode("Schedule/Triggers")
        If xTreeTop Is Nothing Then Exit Sub

        Dim xTriggerItem As XmlNode
        Dim N As XmlNode
        For Each xTriggerItem In xTreeTop.ChildNodes
            For Each N In xTriggerItem.ChildNodes
                If N.Name = "TriggerName" And N.InnerText = sTriggerName Then
                    xTreeTop.RemoveChild(xTriggerItem)
                    Exit Sub
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Each TriggerActions child is emptied, then refilled with TriggerActionCount entries.
    ''' TriggerActionType is always written, while name, value and message are written only when not
    ''' empty. If the trigger has no TriggerActions child, nothing is written.
    ''' </summary>
    Public Sub UpdateTriggerAction(ByVal xTrigger As XmlNode)
        Dim i As Integer
        Dim xActions As XmlNode
        Dim xTriggerAction As XmlNode

        For Each xActions In xTrigger
            If xActions.Name = "TriggerActions" Then
                xActions.RemoveAll()
                For i = 0 To TriggerActionCount - 1
                    xTriggerAction = AddXMLElement(xmlDoc, xActions, "TriggerAction", "")
                    If TriggerActionName(i) <> "" Then AddXMLElement(xmlDoc, xTriggerAction, "TriggerActionName", TriggerActionName(i))
                    AddXMLElement(xmlDoc, xTriggerAction, "TriggerActionType", TriggerActionType(i))
                    If TriggerActionValue(i) <> "" Then AddXMLElement(xmlDoc, xTriggerAction, "TriggerActionValue", TriggerActionValue(i))
                    If TriggerActionMessage(i) <> "" Then AddXMLElement(xmlDoc, xTriggerAction, "TriggerActionMessage", TriggerActionMessage(i))
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only changes the in-memory arrays at iStep; unknown tags are ignored. TriggerActionCount is
    ''' not changed here.
    ''' </summary>
    Public Sub SaveTriggerAction(ByVal iStep As Integer, ByVal sTag As String, ByVal sVal As String)

        Select Case sTag
            Case "TriggerActionName" : TriggerActionName(iStep) = sVal
            Case "TriggerActionType" : TriggerActionType(iStep) = sVal
            Case "TriggerActionValue" : TriggerActionValue(iStep) = sVal
            Case "TriggerActionMessage" : TriggerActionMessage(iStep) = sVal

        End Select
    End Sub

    ''' <summary>
    ''' Collects every TimeZoneCode element in the whole document, in document order, and these
    ''' positions are the indexes used below.
    ''' </summary>
    Private Sub GetTimeZones()
        xmlTimeZones = xmlDoc.GetElementsByTagName("TimeZoneCode")
    End Sub

    ''' <summary>
    ''' Joins the codes with "|" and splits them again. A leading empty code is absorbed because
    ''' sList is still "" when the next code arrives: codes "", "EST" give {"EST"}, while "EST", ""
    ''' give {"EST", ""}.
    ''' </summary>
    Public Function TimeZoneList() As String()
        Dim sList As String = ""
        Dim xNode As XmlNode
        GetTimeZones()
        ' Returns an empty array here rather than passing an empty string to Split.
        If xmlTimeZones.Count = 0 Then Return New String() {}
        For Each xNode In xmlTimeZones
            If sList = "" Then
                sList = xNode.InnerText
            Else
                sList &= "|" & xNode.InnerText
            End If
        Next
        Return Split(sList, "|")
    End Function

    ''' <summary>
    ''' Refreshes the list and compares codes exactly with =.
    ''' </summary>
    Public Function TimeZoneExists(ByVal sCode As String) As Boolean
        Dim xNode As XmlNode
        GetTimeZones()

        If xmlTimeZones Is Nothing Then Return False
        For Each xNode In xmlTimeZones
            If sCode = xNode.InnerText Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Creates Schedule/Timezones if it is missing, or logs an error and adds nothing when there is
    ''' no Schedule element. Duplicates are not checked, and each new item starts with the value
    ''' "00:00".
    ''' </summary>
    Private Sub NewTimeZone(ByVal TimeZone As String)
        Dim xtz As XmlNode = xmlDoc.SelectSingleNode("Schedule/Timezones")
        If xtz Is Nothing Then
            Dim xSched As XmlNode = xmlDoc.SelectSingleNode("Schedule")
            If xSched Is Nothing Then
                Chelsea.StaticChelsea.WriteEventError("cViewSERVER", "Cannot add time zones to schedule.")
                Exit Sub
            End If
            xtz = AddXMLElement(xmlDoc, xSched, "Timezones", "")
        End If

        Dim xtzitem As XmlNode = AddXMLElement(xmlDoc, xtz, "TimeZoneItem", "")
        Dim xNode As XmlNode = AddXMLElement(xmlDoc, xtzitem, "TimeZoneCode", TimeZone)
        xNode = AddXMLElement(xmlDoc, xtzitem, "TimeZoneValue", "00:00")
    End Sub

    Public Function TimeZoneCount() As Integer
        GetTimeZones()
        If xmlTimeZones Is Nothing Then Return 0
        Return xmlTimeZones.Count
    End Function

    ''' <summary>
    ''' Uses the cached list without refreshing it, so index must lie within 0 to TimeZoneCount() -
    ''' 1.
    ''' </summary>
    Public Function GetTimeZoneCode(ByVal index As Integer) As String
        If xmlTimeZones Is Nothing Then Return ""
        Return xmlTimeZones.Item(index).InnerText
    End Function

    ''' <summary>
    ''' Reads the TimeZoneValue sibling within the same TimeZoneItem, or returns "" if there is
    ''' none.
    ''' </summary>
    Public Function GetTimeZoneValue(ByVal index As Integer) As String
        If xmlTimeZones Is Nothing Then Return ""
        Dim xNode As XmlNode
        Dim xNodeParent As XmlNode = xmlTimeZones.Item(index).ParentNode
        For Each xNode In xNodeParent.ChildNodes
            If xNode.Name = "TimeZoneValue" Then
                Return xNode.InnerText
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns the value of the first matching code whose item has a TimeZoneValue. A match without
    ''' one falls through to later matches.
    ''' </summary>
    Public Function GetTimeZoneValueByCode(ByVal TZCode As String) As String
        GetTimeZones()
        If xmlTimeZones Is Nothing Then Return ""
        Dim xNode As XmlNode
        For Each xNode In xmlTimeZones
            If xNode.InnerText = TZCode Then
                Dim xNodeParent As XmlNode = xNode.ParentNode
                Dim xNodeTOD As XmlNode
                For Each xNodeTOD In xNodeParent
                    If xNodeTOD.Name = "TimeZoneValue" Then
                        Return xNodeTOD.InnerText
                    End If
                Next
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Renames the code in place in the cached list and logs both the failure and success paths.
    ''' </summary>
    Public Sub SetTimeZoneCode(ByVal index As Integer, ByVal NewCode As String)
        If xmlTimeZones Is Nothing Then
            AddLog("SERVER", Now, Now, "Cannot modify time zone (" & index.ToString & ") =" & NewCode, 0)
            Exit Sub
        End If
        xmlTimeZones.Item(index).InnerText = NewCode
        AddLog("SERVER", Now, Now, "Time zone (" & index.ToString & ") changed to " & NewCode, 0)
    End Sub

    ''' <summary>
    ''' A missing TimeZoneValue sibling is not created; the attempt is only logged as a failure.
    ''' </summary>
    Public Sub SetTimeZoneValue(ByVal index As Integer, ByVal NewValue As String)
        If xmlTimeZones Is Nothing Then
            AddLog("SERVER", Now, Now, "Cannot modify time zone value (" & index.ToString & ") =" & NewValue, 0)
            Exit Sub
        End If
        Dim xNodeTOD As XmlNode
        Dim xNodeParent As XmlNode = xmlTimeZones.Item(index).ParentNode
        For Each xNodeTOD In xNodeParent.ChildNodes
            If xNodeTOD.Name = "TimeZoneValue" Then
                xNodeTOD.InnerText = NewValue
                AddLog("SERVER", Now, Now, "Time zone (" & index.ToString & ") changed to " & NewValue, 0)
                Exit Sub
            End If
        Next
        AddLog("SERVER", Now, Now, "Cannot modify time zone value (" & index.ToString & ") =" & NewValue, 0)
    End Sub

End Class
