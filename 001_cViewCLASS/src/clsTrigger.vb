Imports System.IO

Public Class clsTrigger

    Public TriggerType As String
    Public TriggerFilepath As String
    Public TriggerDelay As Integer = 10 ' in Ms
    Public TriggerEnabled As Boolean = False

    Public TriggerActionCount As Integer
    Public TriggerActionName() As String
    Public TriggerActionType() As String
    Public TriggerActionVal() As String
    Public TriggerActionMessage() As String

    Private WithEvents TriggerWatch As FileSystemWatcher

    Private ActionNumber As Integer

    Public Sub SetTrigger()

        TriggerEnabled = True

        If TriggerWatch Is Nothing Then TriggerWatch = New FileSystemWatcher

        TriggerWatch.Filter = Path.GetFileName(TriggerFilepath)
        ' TriggerFilepath needs a directory part, because setting an empty or missing Path throws.
        TriggerWatch.Path = Path.GetDirectoryName(TriggerFilepath)

        TriggerWatch.NotifyFilter = IO.NotifyFilters.CreationTime


        TriggerWatch.EnableRaisingEvents = True

    End Sub

    Public Sub StopTrigger()

        TriggerEnabled = False
        ' Call only after SetTrigger, which creates the watcher.
        TriggerWatch.EnableRaisingEvents = False

    End Sub

    Private Sub FileCreated(ByVal sender As Object, ByVal e As FileSystemEventArgs) Handles TriggerWatch.Created

        ' Drops events that were already queued when StopTrigger ran.
        If TriggerEnabled = False Then Exit Sub

        ' Sleep takes milliseconds and blocks the thread raising this event for the whole delay.
        System.Threading.Thread.Sleep(TriggerDelay)
        If TriggerActionCount > 0 Then
            ' Each action array needs at least TriggerActionCount entries.
            For ActionNumber As Integer = 0 To TriggerActionCount - 1
                Select Case TriggerActionType(ActionNumber)
                    Case "Write Event"
                    Case "Send Email"
                    Case "Run a schedule item"
                    Case "Move File"
                    Case "Delete File"
                End Select
            Next
        End If

    End Sub

End Class
