' Holds one mail message as public fields, loads it from and saves it to an XML document under a
' cViewMAILDoc root, and sends it over SMTP with System.Net.Mail. LoadMsg clears the fields and
' has the base class read the file. ScanXMLDoc then copies the first MailMessage element's
' children into the fields, and ProcessExtras applies body substitutions, HTML inclusions and
' attachment lists. SendMsg either mails one message to the To, CC and BCC addresses or, when
' MsgToList is set, hands off to SendMsgGroup, which sends one copy per non-empty line of that
' list file. Outcomes are recorded through AddLog, which writes nothing unless LogFile is set.
Option Explicit On
Imports System.Xml

Public Class clsCViewMAIL
    Inherits clsCViewDoc
    Public DocType As String
    Public Server As String = ""
    Public MsgFrom As String = ""
    Public MsgTo As String = ""
    Public MsgToList As String = ""
    Public MsgCC As String = ""
    Public MsgBCC As String = ""
    Public MsgBody As String = ""
    ''' <summary>
    ''' When set, SendMsg uses this file's text as the body in place of MsgBody, and leaves the file
    ''' with the same path out of the FolderAttach files.
    ''' </summary>
    Public HTMLBodyFile As String = "" 'for UDV email group alerts
    ''' <summary>
    ''' Only the exact value "HTML" makes the sent body HTML; ProcessExtras sets it when it reads an
    ''' HTML-File extra.
    ''' </summary>
    Public MsgFormat As String = "Text"
    Public MsgSubject As String = ""
    ''' <summary>
    ''' Attachment paths joined by "|"; empty pieces are skipped when sending.
    ''' </summary>
    Public MsgAttach As String = ""
    ''' <summary>
    ''' Folder whose files SendMsg attaches on the single-message path, apart from HTMLBodyFile.
    ''' </summary>
    Public FolderAttach As String = ""

    Public User As String ' added 06/12/2016
    Public Password As String ' added 06/12/2016
    ''' <summary>
    ''' Key passed to Chelsea.Encrypt and Chelsea.Decrypt for the SMTP password; the value "None"
    ''' makes ScanXMLDoc take the stored password as it is.
    ''' </summary>
    Public Encryption As String = ""
    Public iSMTPLoop As Short
    Public SMTPWelcome As String
    ''' <summary>
    ''' SMTP port, set to 25 by ClearMsg.
    ''' </summary>
    Public iPort As Integer
    Public ReportID As String = "MAIL"
    Public OutboxFolder As String
    Public LogFile As String
    ''' <summary>
    ''' Only the exact value "Yes" turns on per-message success logging and the delivered count in
    ''' SendMsgGroup.
    ''' </summary>
    Public LogShowMail As String

    Public xmlServer As String
    Private iFile As Integer
    Private sFind As String
    ' provide procedures for building, saving and sending mail messages

    Public Sub ClearMsg()
        ' Resets the message fields before a load; Encryption, User, Password, MsgFormat,
        ' HTMLBodyFile, FolderAttach, OutboxFolder and the log settings keep their values.
        Server = ""
        MsgFrom = ""
        MsgTo = ""
        MsgToList = ""
        MsgCC = ""
        MsgBCC = ""
        MsgBody = ""
        MsgSubject = ""
        MsgAttach = ""
        iSMTPLoop = 20
        SMTPWelcome = "EHLO"
        iPort = 25
        ReportID = "MAIL"
        sFind = ""
    End Sub

    ''' <summary>
    ''' Clearing first makes elements missing from the file leave fields empty instead of holding
    ''' the previous message; the root name matches what SaveMsg writes.
    ''' </summary>
    Public Sub LoadMsg(ByVal sFile As String)
        ClearMsg()
        MyBase.LoadFile(sFile, "cViewMAILDoc")
        ScanXMLDoc()
    End Sub

    Public Sub ScanXMLDoc()
        Dim xList As XMLNodeList
        Dim xThis As XMLNode, sName As String

        ' Only the first MailMessage element is read, and one must exist, since its children are
        ' used without a check.
        xList = xmlDoc.GetElementsByTagName("MailMessage")
        ' Elements are handled in document order, so Find/Replace under Extras acts on whatever
        ' Body has already set; SaveMsg writes Body ahead of Extras.
        For Each xThis In xList(0).ChildNodes
            sName = xThis.Name
            ' Element names not listed here are ignored.
            Select Case sName
                Case "Server"
                    Server = xThis.InnerText
                Case "SMTPUser"
                    User = xThis.InnerText
                ' The password is decoded with the Encryption value current at this point: the
                ' object's own, or an Encryption element's only if that element came earlier;
                ' SaveMsg writes no Encryption element.
                Case "SMTPPassword"
                    If Encryption = "None" Then
                        Password = xThis.InnerText
                    Else
                        Password = Chelsea.Decrypt(xThis.InnerText, Encryption)
                    End If
                Case "Encryption"
                    Encryption = xThis.InnerText
                Case "From"
                    MsgFrom = xThis.InnerText
                Case "To"
                    MsgTo = xThis.InnerText
                Case "ToList"
                    MsgToList = xThis.InnerText
                Case "ToCC"
                    MsgCC = xThis.InnerText
                Case "ToBCC"
                    MsgBCC = xThis.InnerText
                Case "Subject"
                    MsgSubject = xThis.InnerText
                Case "Body"
                    MsgBody = xThis.InnerText
                Case "ReportID"
                    ReportID = xThis.InnerText
                Case "Extras"
                    ProcessExtras(xThis)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Applies the children of an Extras element, in order, to MsgBody, MsgFormat and MsgAttach. A
    ''' Find is held in the local sFind until the next Replace, which swaps every occurrence in the
    ''' body and then clears it. Each Replace therefore needs its own Find, and a Replace with no
    ''' pending Find does nothing.
    ''' </summary>
    Private Sub ProcessExtras(ByVal xExtra As XMLNode)
        Dim sName As String, sThis As String, sFind As String = ""
        Const sFileSep As String = "|"
        Dim xNode As XMLNode

        sThis = ""
        For Each xNode In xExtra.ChildNodes
            sName = xNode.Name
            Select Case sName
                Case "Find"
                    sFind = xNode.InnerText
                Case "Replace"
                    If sFind <> "" Then MsgBody = MsgBody.Replace(sFind, xNode.InnerText)
                    sFind = ""
                ' The file's text is appended to the body, and the whole message becomes HTML even
                ' if the body held plain text before.
                Case "HTML-File"
                    'to include a html file in the email
                    MsgBody += Chelsea.GetFileString(xNode.InnerText)
                    MsgFormat = "HTML"
                Case "Attach"
                    sThis = xNode.InnerText
                    ' A path containing * is expanded through Chelsea.FileWildCardNames before it
                    ' is joined.
                    If sThis.IndexOf("*") >= 0 Then sThis = Chelsea.FileWildCardNames(sThis)
                    ' Paths are joined with "|", the separator SendMsg splits on; for example,
                    ' a.pdf then b.pdf gives a.pdf|b.pdf.
                    If MsgAttach = "" Then
                        MsgAttach = sThis
                    Else
                        MsgAttach += sFileSep & sThis
                    End If
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the document from the fields and writes it to sFile. Only Attach is written under
    ''' Extras, so Find/Replace and HTML-File entries read earlier survive only through the body
    ''' text they already changed.
    ''' </summary>
    Public Sub SaveMsg(ByVal sFile As String)
        Dim xParent As XMLNode, xNew As XMLNode, xExtraNew As XMLNode

        Clear(sFile, "cViewMAILDoc")
        xParent = xmlDoc.SelectSingleNode("cViewMAILDoc")

        xNew = AddXMLElement(xmlDoc, xParent, "MailMessage", "")
        AddXMLElement(xmlDoc, xNew, "Server", Server)
        ' Credentials are written only when there is a user name; the password is stored through
        ' Chelsea.Encrypt with the current Encryption, which is not saved itself.
        If User <> "" Then
            AddXMLElement(xmlDoc, xNew, "SMTPUser", User)
            AddXMLElement(xmlDoc, xNew, "SMTPPassword", Chelsea.Encrypt(Password, Encryption))
        End If
        AddXMLElement(xmlDoc, xNew, "From", MsgFrom)
        ' Empty recipient fields and an empty ReportID are left out, while Server, From, Subject
        ' and Body are always written, even when empty.
        If MsgTo <> "" Then AddXMLElement(xmlDoc, xNew, "To", MsgTo)
        If MsgToList <> "" Then AddXMLElement(xmlDoc, xNew, "ToList", MsgToList)
        If MsgCC <> "" Then AddXMLElement(xmlDoc, xNew, "ToCC", MsgCC)
        If MsgBCC <> "" Then AddXMLElement(xmlDoc, xNew, "ToBCC", MsgBCC)
        AddXMLElement(xmlDoc, xNew, "Subject", MsgSubject)
        If ReportID <> "" Then AddXMLElement(xmlDoc, xNew, "ReportID", ReportID)
        AddXMLElement(xmlDoc, xNew, "Body", MsgBody)
        xExtraNew = AddXMLElement(xmlDoc, xNew, "Extras", "")

        If MsgAttach <> "" Then AddXMLElement(xmlDoc, xExtraNew, "Attach", MsgAttach)

        SaveFile(sFile)
    End Sub

    ''' <summary>
    ''' Sends nothing without a sender and a server. A mailing-list file takes precedence over
    ''' MsgTo; otherwise MsgTo must be non-empty.
    ''' </summary>
    Public Sub SendMsg()
        If MsgFrom = "" Then Exit Sub
        If Server = "" Then Exit Sub
        'just log all the reports sent to UDVs
        If MsgToList <> "" Then
            Dim dt1 As Date
            ' The start time is taken before the group send, so the log entry spans the whole run.
            dt1 = Now
            SendMsgGroup()
            AddLog("cViewMAIL", dt1, Now, "Finished sending mail to list=" & MsgToList, 0)
        Else
            If MsgTo = "" Then Exit Sub
            Dim i As Integer
            Dim objMessage As New System.Net.Mail.MailMessage()
            Dim Attachment As System.Net.Mail.Attachment
            Dim mailClient As System.Net.Mail.SmtpClient
            Dim sThis As String, sFile As String
            Dim aLetters() As String
            ' Create the message.
            'add properties for the message
            objMessage.From = New System.Net.Mail.MailAddress(MsgFrom)
            ' To addresses are separated by ";", and empty pieces such as one after a trailing ";"
            ' are skipped.
            aLetters = Split(MsgTo, ";")
            For Each sThis In aLetters
                'now without Add - "objMessage.To =" overwrites all earlier users
                'can also use multilple assignment statements
                If sThis <> "" Then objMessage.To.Add(sThis)
            Next sThis
            If MsgCC <> "" Then
                ' CC and BCC are separated by spaces, not ";", and each piece is added with no
                ' check for emptiness.
                aLetters = Split(MsgCC, " ")
                For Each sThis In aLetters
                    objMessage.CC.Add(sThis)
                Next sThis
            End If
            If MsgBCC <> "" Then
                aLetters = Split(MsgBCC, " ")
                For Each sThis In aLetters
                    objMessage.Bcc.Add(sThis)
                Next sThis
            End If
            objMessage.Subject = MsgSubject
            ' A set HTMLBodyFile replaces MsgBody entirely but does not by itself turn on HTML.
            If HTMLBodyFile = "" Then
                objMessage.Body = MsgBody
            Else
                'important to match the names in the two files
                objMessage.Body = Chelsea.GetFileString(HTMLBodyFile)
            End If
            If MsgFormat = "HTML" Then
                'To send an HTML message body, set HtmlBody to a valid and complete HTML document AFTER setting the Body property.
                objMessage.IsBodyHtml = True
            Else
                objMessage.IsBodyHtml = False
            End If
            'add attachments
            objMessage.Attachments.Clear()
            ' A missing attachment file is logged and skipped, and the send goes ahead.
            If MsgAttach <> "" Then
                aLetters = Split(MsgAttach, "|")
                For i = 0 To UBound(aLetters)
                    sFile = aLetters(i)
                    If sFile <> "" Then
                        If System.IO.File.Exists(sFile) Then
                            Attachment = New System.Net.Mail.Attachment(sFile)
                            objMessage.Attachments.Add(Attachment)
                        Else
                            AddLog("cViewMAIL", Now, Now, "ERROR: Cannot find attachment=" & sFile, 0)
                        End If
                    End If
                Next
            End If 'if message contains an attachment
            If FolderAttach <> "" Then
                ' Each file in FolderAttach is attached except one whose path text equals
                ' HTMLBodyFile exactly.
                aLetters = System.IO.Directory.GetFiles(FolderAttach)
                For i = 0 To UBound(aLetters)
                    sFile = aLetters(i)
                    ' added as need to exclude the html file
                    If sFile <> "" Then
                        If System.IO.File.Exists(sFile) And sFile <> HTMLBodyFile Then
                            Attachment = New System.Net.Mail.Attachment(sFile)
                            objMessage.Attachments.Add(Attachment)
                        End If
                    End If
                Next
            End If
            ' Send failures are logged with ReportID and the exception text and are not rethrown,
            ' so the caller gets no sign of failure.
            Try
                ' Set Server and send the message.
                mailClient = New System.Net.Mail.SmtpClient
                mailClient.Host = Server
                mailClient.Port = iPort
                ' Without a user name, no credentials are set on the client.
                If User <> "" Then mailClient.Credentials = New System.Net.NetworkCredential(User, Password)
                mailClient.Send(objMessage)
                If LogShowMail = "Yes" Then AddLog(ReportID, Now, Now, "[" & MsgSubject & "] sent to " & MsgTo, 0)

            Catch ex As Exception
                AddLog(ReportID, Now, Now, "cViewMAIL Cannot send message to " & MsgTo & "  Subject: " & MsgSubject & ex.Message, 0)
            End Try
            ' Releases the attached files, which stay open for reading until then.
            objMessage.Attachments.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Reads MsgToList as a file of lines through Chelsea.GetFileArray and sends a separate message
    ''' for each non-empty line. Every copy goes to MsgTo with the same subject, body and
    ''' attachments; the line text appears only in that copy's log entry.
    ''' </summary>
    Private Sub SendMsgGroup()
        'send to many users - the names are in MsgToList a mailing list text file
        Dim i, iCount As Integer
        Dim oSender As System.Net.Mail.MailAddress, oReceiver As System.Net.Mail.MailAddress
        Dim objMessage As System.Net.Mail.MailMessage
        Dim Attachment As System.Net.Mail.Attachment
        Dim mailClient As System.Net.Mail.SmtpClient
        Dim aLetters() As String
        Dim sUDV As String, sFile As String
        Dim aNames() As String

        iCount = 0
        AddLog(ReportID, Now, Now, "[" & MsgSubject & "] -Start send to list file=" & MsgToList & ")", 0)
        'attachments are generic

        aNames = Chelsea.GetFileArray(MsgToList)
        'now loop through the list of UDV Work Orders
        For Each sUDV In aNames
            If sUDV <> "" Then
                oReceiver = New System.Net.Mail.MailAddress(MsgTo)
                oSender = New System.Net.Mail.MailAddress(MsgFrom)
                objMessage = New System.Net.Mail.MailMessage(oSender, oReceiver)
                If MsgCC <> "" Then
                    ' Here CC and BCC are each taken as one whole address, unlike the
                    ' space-separated lists in SendMsg.
                    objMessage.CC.Add(New System.Net.Mail.MailAddress(MsgCC))
                End If
                If MsgBCC <> "" Then
                    objMessage.Bcc.Add(New System.Net.Mail.MailAddress(MsgBCC))
                End If
                objMessage.Subject = MsgSubject
                objMessage.Body = MsgBody
                If MsgFormat = "HTML" Then
                    'To send an HTML message body, set HtmlBody to a valid and complete HTML document AFTER setting the Body property.
                    objMessage.IsBodyHtml = True
                Else
                    objMessage.IsBodyHtml = False
                End If
                'add attachments
                objMessage.Attachments.Clear()
                ' A missing attachment file is skipped here without a log entry.
                If MsgAttach <> "" Then
                    aLetters = Split(MsgAttach, "|")
                    For i = 0 To UBound(aLetters)
                        sFile = aLetters(i)
                        If sFile <> "" Then
                            If System.IO.File.Exists(sFile) Then
                                Attachment = New System.Net.Mail.Attachment(sFile)
                                objMessage.Attachments.Add(Attachment)
                            End If
                        End If
                    Next
                End If 'if message contains an attachment
                Try
                    ' Set Server and send the message.
                    mailClient = New System.Net.Mail.SmtpClient
                    mailClient.Host = Server
                    mailClient.Port = iPort
                    If User <> "" Then mailClient.Credentials = New System.Net.NetworkCredential(User, Password)
                    mailClient.Send(objMessage)
                    'controll the message that comes up
                    If LogShowMail = "Yes" Then
                        iCount += 1
                    End If
                    AddLog(ReportID, Now, Now, "cViewMAIL sends message to " & sUDV, 0)
                Catch ex As Exception
                    AddLog(ReportID, Now, Now, "cViewMAIL Cannot send message to " & MsgTo & "  Subject: " & MsgSubject & ex.Message, 0)
                End Try
                ' Releases this copy's attached files before the next copy opens them again.
                objMessage.Dispose()
            End If
        Next sUDV
        'give the count of deliveries here
        AddLog(ReportID, Now, Now, "[" & MsgSubject & "] sent to " & iCount.ToString & " names on the list file=" & MsgToList, 0)
    End Sub

    ''' <summary>
    ''' Adds one entry to the log document in LogFile, and an empty LogFile turns off all logging.
    ''' Each call creates a clsLog and loads the file again before adding the entry.
    ''' </summary>
    Public Sub AddLog(ByVal LogReportID As String, ByVal dtStart As Date, ByVal dtFinish As Date, ByVal sEntry As String, ByVal iPage As Long)
        Dim xLog As clsLog

        If LogFile = "" Then Exit Sub

        xLog = New clsLog
        xLog.AppName = AppName
        xLog.AppVersion = AppVersion
        xLog.LoadFile(LogFile, "cViewLogDoc")
        xLog.Add(LogReportID, dtStart, dtFinish, sEntry, iPage, False)
        xLog = Nothing
    End Sub
End Class
