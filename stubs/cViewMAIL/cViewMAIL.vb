' Stand-in for the mailer program that Server.xml names as the "cViewMAIL" application, a separate
' program not to be had here. With the SMTP method "cViewMAIL", cViewSERVER12 starts it with a mail
' folder (the data folder's Mail or the Outbox beside this program) and waits: each message file
' in the folder (cViewMAILDoc, as clsCViewMAIL.SaveMsg writes it) is sent through clsCViewMAIL and
' removed. The SMTP port is the one in this program's .config (system.net/mailSettings), else 25.
Imports System.IO

Module cViewMAIL

    Sub Main(ByVal args() As String)
        For Each sFile As String In Directory.GetFiles(args(0), "*.xml")
            Dim oMail As New cViewCLASS.clsCViewMAIL
            oMail.LoadMsg(sFile)
            oMail.iPort = New System.Net.Mail.SmtpClient().Port
            oMail.SendMsg()
            File.Delete(sFile)
        Next
    End Sub

End Module
