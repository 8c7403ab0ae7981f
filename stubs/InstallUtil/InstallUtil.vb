' Stand-in for InstallUtil, the installer of the Windows service control manager, which is not
' available on this machine. "InstallUtil.exe [/u] service.exe" records the service in the store of
' the ServiceController stand-in (stubs/ServiceController), or with /u (before or after the exe)
' stops it if running and removes it. The service name is the exe's file name without extension.
Imports System.IO
Imports System.ServiceProcess

Module InstallUtil

    Function Main(ByVal args() As String) As Integer
        Dim bUninstall As Boolean = False
        Dim sExe As String = ""
        For Each sArg As String In args
            Select Case sArg.ToLower
                Case "/u", "-u", "/uninstall", "-uninstall"
                    bUninstall = True
                Case Else
                    sExe = sArg
            End Select
        Next
        If sExe = "" Then
            Console.WriteLine("Usage: InstallUtil.exe [/u] service.exe")
            Return 1
        End If

        sExe = Path.GetFullPath(sExe)
        Dim sName As String = Path.GetFileNameWithoutExtension(sExe)
        Dim svc As New ServiceController(sName)
        Dim sFile As String = svc.ServiceFile()
        Try
            If bUninstall Then
                If sFile = "" Then
                    Console.WriteLine("Service " & sName & " is not installed: nothing to remove.")
                    Return 1
                End If
                If svc.Status = ServiceControllerStatus.Running Then
                    Console.WriteLine("Stopping service " & sName & "...")
                    svc.Stop()
                End If
                File.Delete(sFile)
                Console.WriteLine("Service " & sName & " has been removed.")
            Else
                If Not File.Exists(sExe) Then
                    Console.WriteLine("Cannot install: " & sExe & " not found.")
                    Return 1
                End If
                If sFile <> "" Then
                    Console.WriteLine("Service " & sName & " is already installed.")
                    Return 1
                End If
                Directory.CreateDirectory(ServiceController.StoreFolder)
                File.WriteAllText(Path.Combine(ServiceController.StoreFolder, sName & ".service"), sExe)
                Console.WriteLine("Service " & sName & " has been installed from " & sExe & ".")
            End If
        Catch ex As Exception
            Console.WriteLine("InstallUtil failed: " & ex.Message)
            Return 1
        End Try
        Return 0
    End Function

End Module
