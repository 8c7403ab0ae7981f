' Watches one file path and, when a file matching it is created, runs a configured list of actions
' in order. SetTrigger splits TriggerFilepath into a directory and a file-name filter and starts
' the watcher, and StopTrigger clears TriggerEnabled and halts its events. The action arrays are
' parallel, read from index 0 to TriggerActionCount - 1. Schedule supplies the log, mail settings
' and server message queue, so it must be set before a ServerLog, Send Email or Run Schedule Item
' action fires.
Imports System.IO

Public Class clsTrigger

    Public TriggerType As String
    Public TriggerFilepath As String
    ''' <summary>
    ''' Slept on the watcher's event thread before any action runs.
    ''' </summary>
    Public TriggerDelay As Integer = 10 ' in Ms
    Public TriggerEnabled As Boolean = False

    ''' <summary>
    ''' Every action array must hold at least this many entries.
    ''' </summary>
    Public TriggerActionCount As Integer
    Public TriggerActionName() As String
    Public TriggerActionType() As String
    Public TriggerActionValue() As String
    Public TriggerActionMessage() As String
    Public Schedule As clsSchedule

    Private WithEvents TriggerWatch As FileSystemWatcher

    Private ActionNumber As Integer

    Public Sub SetTrigger()

        TriggerEnabled = True

        ' The watcher is created once and reused, so calling SetTrigger again only repoints it at
        ' the current TriggerFilepath.
        If TriggerWatch Is Nothing Then TriggerWatch = New FileSystemWatcher

        TriggerWatch.Filter = Path.GetFileName(TriggerFilepath)
        TriggerWatch.Path = Path.GetDirectoryName(TriggerFilepath)

        ' The Created event is the only event handled, and it drives the actions.
        TriggerWatch.NotifyFilter = IO.NotifyFilters.CreationTime Or IO.NotifyFilters.FileName


        TriggerWatch.EnableRaisingEvents = True

    End Sub

    Public Sub StopTrigger()

        TriggerEnabled = False
        ' The watcher exists only after SetTrigger has run.
        TriggerWatch.EnableRaisingEvents = False

    End Sub

    Private Sub FileCreated(ByVal sender As Object, ByVal e As FileSystemEventArgs) Handles TriggerWatch.Created

        ' Events that arrive while TriggerEnabled is False run no actions.
        If TriggerEnabled = False Then Exit Sub

        System.Threading.Thread.Sleep(TriggerDelay)
        If TriggerActionCount > 0 Then
            For ActionNumber As Integer = 0 To TriggerActionCount - 1
                ' An action type that matches no case is skipped.
                Select Case TriggerActionType(ActionNumber)
                    Case "WindowsLog"
                        Chelsea.StaticChelsea.WriteEventLog("cViewSERVER", TriggerActionMessage(ActionNumber))
                    Case "ServerLog"
                        Schedule.AddLog("SERVER", Now, Now, TriggerActionMessage(ActionNumber))
                    Case "Send Email"
                        ' A suspended mail method sends nothing, as for the schedule's own mail.
                        If Schedule.SMTPMethod <> "Suspended" Then
                            Dim hMAIL As New clsCViewMAIL
                            hMAIL.ClearMsg()
                            hMAIL.Server = Schedule.SMTPServer
                            hMAIL.iPort = Schedule.SMTPPort
                            hMAIL.User = Schedule.SMTPUser
                            hMAIL.Password = Schedule.SMTPPassword
                            hMAIL.LogFile = Schedule.xmlDir & "\cViewLOG.xml"
                            hMAIL.MsgFrom = Schedule.SMTPFrom
                            ' For mail, the action value is the recipient, and the subject names
                            ' the created file's full path.
                            hMAIL.MsgTo = TriggerActionValue(ActionNumber)
                            hMAIL.MsgSubject = "cViewSERVER trigger: " & e.FullPath
                            hMAIL.MsgBody = TriggerActionMessage(ActionNumber)
                            hMAIL.SendMsg()
                        End If
                    Case "Run Schedule Item"
                        ' Queued as a remote RunNowID request, so the item runs on the server's next tick.
                        Schedule.ServerMsgNew()
                        Schedule.ServerMsgBuild("RunNowID", TriggerActionValue(ActionNumber))
                        Schedule.ServerMsgSave()
                    Case "Move File"
                    Case "Delete File"
                End Select
            Next
        End If

    End Sub

End Class
