' Stand-in for the Windows service control manager, which is not available on this machine.
' A service counts as installed when the InstallUtil stand-in (stubs/InstallUtil) has recorded it:
' a file <service name>.service in StoreFolder holding the full path of the service exe. It runs
' under mono-service, whose lock file holds the pid of its live process. Another machine name is
' answered from this same store: no network call is made.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Threading

<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("InstallUtil")>

Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending
        StopPending
        Running
        ContinuePending
        PausePending
        Paused
    End Enum

    Public Class ServiceController
        Private mName As String
        Private mMachine As String = "."

        Public Sub New(ByVal name As String)
            mName = name
        End Sub

        Public Sub New(ByVal name As String, ByVal machineName As String)
            mName = name
            mMachine = machineName
        End Sub

        ' The folder that the InstallUtil stand-in writes.
        Friend Shared Function StoreFolder() As String
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ServiceControlManager")
        End Function

        ' The store file of this service, found ignoring case as service names are; "" when not installed.
        Friend Function ServiceFile() As String
            If Directory.Exists(StoreFolder) Then
                For Each sFile As String In Directory.GetFiles(StoreFolder, "*.service")
                    If String.Compare(Path.GetFileNameWithoutExtension(sFile), mName, True) = 0 Then Return sFile
                Next
            End If
            Return ""
        End Function

        Public Shared Function GetServices() As ServiceController()
            Return GetServices(".")
        End Function

        Public Shared Function GetServices(ByVal machineName As String) As ServiceController()
            Dim list As New List(Of ServiceController)
            If Directory.Exists(StoreFolder) Then
                For Each sFile As String In Directory.GetFiles(StoreFolder, "*.service")
                    list.Add(New ServiceController(Path.GetFileNameWithoutExtension(sFile), machineName))
                Next
            End If
            Return list.ToArray
        End Function

        Public Property ServiceName() As String
            Get
                Return mName
            End Get
            Set(ByVal value As String)
                mName = value
            End Set
        End Property

        ' Read live on every call, so Refresh has nothing to reload.
        Public ReadOnly Property Status() As ServiceControllerStatus
            Get
                If ProcessId(ImagePath) <> 0 Then Return ServiceControllerStatus.Running
                Return ServiceControllerStatus.Stopped
            End Get
        End Property

        Public Sub Start()
            Dim sExe As String = ImagePath()
            If ProcessId(sExe) <> 0 Then Throw New InvalidOperationException("An instance of the service " & mName & " is already running.")
            If Not File.Exists(sExe) Then Throw New InvalidOperationException("Cannot start service " & mName & " on computer '" & mMachine & "': " & sExe & " not found.")
            ' mono-service will not start while a lock file is left from a process that is gone.
            File.Delete(LockFile(sExe))
            Dim psi As New ProcessStartInfo("mono-service", "-l:" & LockFile(sExe) & " -d:" & Path.GetDirectoryName(sExe) & " " & sExe)
            psi.UseShellExecute = False
            psi.EnvironmentVariables("MONO_IOMAP") = "all"
            Process.Start(psi).WaitForExit()
            ' mono-service goes to the background; wait a while for its lock file to name the live process.
            For i As Integer = 1 To 100
                If ProcessId(sExe) <> 0 Then Exit For
                Thread.Sleep(100)
            Next
        End Sub

        Public Sub [Stop]()
            Dim sExe As String = ImagePath()
            Dim iPid As Integer = ProcessId(sExe)
            If iPid = 0 Then Throw New InvalidOperationException("Cannot stop service " & mName & " on computer '" & mMachine & "': it is not running.")
            ' mono-service ends the service, calling OnStop, on SIGTERM.
            Process.Start("kill", iPid.ToString).WaitForExit()
            For i As Integer = 1 To 300
                If Not Directory.Exists("/proc/" & iPid) Then Exit For
                Thread.Sleep(100)
            Next
            ' Killed before its handlers were set up, mono-service leaves its lock file behind.
            If ProcessId(sExe) = 0 Then File.Delete(LockFile(sExe))
        End Sub

        Public Sub Refresh()
        End Sub

        Private Function ImagePath() As String
            Dim sFile As String = ServiceFile()
            If sFile = "" Then Throw New InvalidOperationException("Service " & mName & " was not found on computer '" & mMachine & "'.")
            Return File.ReadAllText(sFile).Trim
        End Function

        ' The lock file that mono-service keeps for this exe: the pid of its process while it runs.
        Private Shared Function LockFile(ByVal sExe As String) As String
            Return Path.Combine(Path.GetTempPath, Path.GetFileName(sExe) & ".lock")
        End Function

        ' The pid of the live mono-service process hosting sExe, else 0.
        Private Shared Function ProcessId(ByVal sExe As String) As Integer
            Dim iPid As Integer
            Try
                If Not Integer.TryParse(File.ReadAllText(LockFile(sExe)).Trim, iPid) Then Return 0
                If File.ReadAllText("/proc/" & iPid & "/cmdline").Contains(Path.GetFileName(sExe)) Then Return iPid
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
            Return 0
        End Function
    End Class

End Namespace
