' Helper module Chelsea.StaticChelsea: written for this project from what its callers in
' cViewCLASS and cView need. Members that Elletra.StaticElletra also carries hand on
' to it.
Imports System.Xml
Imports E = Elletra.StaticElletra

Namespace Chelsea

    Public Module StaticChelsea

        ' ---- Dates and text ----

        Public Function DateFormat(ByVal dDate As Date) As String
            Return E.DateFormat(dDate)
        End Function

        Public Function DateTimeFormat(ByVal dDate As Date) As String
            Return E.DateTimeFormat(dDate)
        End Function

        ' A weekday name (or its first three letters, any case) as 1 = Sunday .. 7 = Saturday;
        ' 1 when the text names no day.
        Public Function DayNumber(ByVal sDay As String) As Integer
            Dim i As Integer
            sDay = sDay.Trim.ToLower
            If sDay.Length < 3 Then Return 1
            i = "sunmontuewedthufrisat".IndexOf(sDay.Substring(0, 3))
            If i < 0 Or i Mod 3 <> 0 Then Return 1
            Return i \ 3 + 1
        End Function

        ' A date in text form: CDate reads it, and it is not a plain number.
        Public Function IsChelseaDate(ByVal sText As String) As Boolean
            Return IsDate(sText) AndAlso Not IsNumeric(sText)
        End Function

        ' ---- Parameter text ----

        Public Function GetParmName(ByVal sParm As String) As String
            Return E.GetParmName(sParm)
        End Function

        Public Function GetParmRange(ByVal sParm As String) As String
            Return E.GetParmRange(sParm)
        End Function

        Public Function GetStartRange(ByVal sValue As String) As String
            Return E.GetStartRange(sValue)
        End Function

        Public Function GetEndRange(ByVal sValue As String) As String
            Return E.GetEndRange(sValue)
        End Function

        ' A "start~end" range with its start replaced.
        Public Function SetStartRange(ByVal sValue As String, ByVal sStart As String) As String
            Return sStart & "~" & E.GetEndRange(sValue)
        End Function

        ' A "start~end" range with its end replaced.
        Public Function SetEndRange(ByVal sValue As String, ByVal sEnd As String) As String
            Return E.GetStartRange(sValue) & "~" & sEnd
        End Function

        ' ---- Files and folders ----

        Public Function GetFileString(ByVal sFile As String) As String
            Return E.GetFileString(sFile)
        End Function

        Public Sub PutFileString(ByVal sFile As String, ByVal sText As String)
            E.PutFileString(sFile, sText)
        End Sub

        Public Function GetFileArray(ByVal sFile As String) As String()
            Return E.GetFileArray(sFile)
        End Function

        Public Function FileWildCardNames(ByVal sNames As String) As String
            Return E.FileWildCardNames(sNames)
        End Function

        Public Sub CheckFolder(ByVal sFiles As String)
            E.CheckFolder(sFiles)
        End Sub

        Public Function GetUNCName(ByVal sPath As String) As String
            Return E.GetUNCName(sPath)
        End Function

        ' Downloads url to sFile: "" when done, else the error text.
        Public Function GetWebFile(ByVal sUrl As String, ByVal sFile As String) As String
            Try
                Using wc As New System.Net.WebClient
                    wc.DownloadFile(sUrl, sFile)
                End Using
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ' ---- XML ----

        Public Function SearchForTag(ByVal xNode As XmlNode, ByVal sTag As String) As String
            Return E.SearchForTag(xNode, sTag)
        End Function

        ' The first child named sTag; Nothing when there is none.
        Public Function SearchForNode(ByVal xNode As XmlNode, ByVal sTag As String) As XmlNode
            If xNode Is Nothing Then Return Nothing
            For Each xChild As XmlNode In xNode.ChildNodes
                If xChild.Name = sTag Then Return xChild
            Next
            Return Nothing
        End Function

        ' ---- Encryption ----

        Public Function Encrypt(ByVal sText As String, ByVal sMethod As String) As String
            Return E.Encrypt(sText, sMethod)
        End Function

        Public Function Decrypt(ByVal sText As String, ByVal sMethod As String) As String
            Return E.Decrypt(sText, sMethod)
        End Function

        ' ---- Logs, events, registry and services ----

        Public Function WriteLogMessage(ByVal sFile As String, ByVal sLog As String, ByVal sMessage As String, ByVal bWrite As Boolean) As String
            Return E.WriteLogMessage(sFile, sLog, sMessage, bWrite)
        End Function

        Public Sub WriteEventLog(ByVal sSource As String, ByVal sMessage As String)
            E.WriteEventLog(sSource, sMessage)
        End Sub

        Public Sub WriteEventError(ByVal sSource As String, ByVal sMessage As String)
            E.WriteEventError(sSource, sMessage)
        End Sub

        Public Sub SetUserReg(ByVal sKey As String, ByVal sName As String, ByVal sValue As String)
            E.SetUserReg(sKey, sName, sValue)
        End Sub

        Public Function ServiceStatus(ByVal sService As String) As String
            Return E.ServiceStatus(sService)
        End Function

        Public Function ServiceStatusRemote(ByVal sService As String, ByVal sMachine As String) As String
            Return E.ServiceStatusRemote(sService, sMachine)
        End Function

    End Module

End Namespace
