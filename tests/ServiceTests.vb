Imports Xunit
Imports System.IO
Imports System.Diagnostics
Imports System.Reflection
Imports System.Windows.Forms

' The console's install/uninstall decisions (frmcViewMain.InstallService) on the service manager
' stand-in. Needs a display (xvfb-run); each message box is read and closed from a timer.
Public Class ServiceTests

    Private sShown As String

    Private Sub CloseMessage(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms
            If f.GetType.Name = "MessageBoxForm" Then
                sShown = f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                f.Close()
                Exit For
            End If
        Next
    End Sub

    Private Function Message(ByVal frm As cView.frmcViewMain, ByVal bInstall As Boolean) As String
        sShown = ""
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, AddressOf CloseMessage
            t.Start()
            frm.InstallService(bInstall)
        End Using
        Return sShown
    End Function

    <Fact>
    Public Sub InstallServiceChecksServiceAndProgramFolder()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim sXdg As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        Dim fAppDir As FieldInfo = GetType(cView.frmcViewMain).Assembly.GetType("cView.RMain").GetField("AppDir")
        Dim sAppDir As Object = fAppDir.GetValue(Nothing)
        Directory.CreateDirectory(sDir)
        ' The stand-in keeps its installed services under LocalApplicationData, read at each call.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", sDir)
        fAppDir.SetValue(Nothing, sDir)
        Try
            Dim frm As New cView.frmcViewMain
            Assert.Equal("cViewSERVER12 not currently installed as a service", Message(frm, False))
            Assert.Equal("Cannot find cViewSERVER12", Message(frm, True))
            ' Installed as the README does, by the InstallUtil stand-in the build puts in bin/.
            Dim sExe As String = Path.Combine(sDir, "cViewSERVER12.exe")
            File.WriteAllText(sExe, "")
            Dim sTool As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "bin", "InstallUtil.exe")
            Process.Start(New ProcessStartInfo("mono", """" & sTool & """ """ & sExe & """") With {.UseShellExecute = False}).WaitForExit()
            Assert.Equal("cViewSERVER12 already installed as a service", Message(frm, True))
            Assert.Equal("Cannot find service installer", Message(frm, False))
            ' The uninstall script runs its bare names from the program folder, whatever the
            ' console's current folder (Mono cannot start the script itself).
            File.WriteAllText(Path.Combine(sDir, "InstallUtil.exe"), "")
            Try
                Message(frm, False)
            Catch ex As Exception
            End Try
            Assert.Equal({"cd /d """ & sDir & """", "InstallUtil.exe cViewSERVER12.exe /u"}, File.ReadAllLines(Path.Combine(sDir, "InstallService.bat")))
        Finally
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", sXdg)
            fAppDir.SetValue(Nothing, sAppDir)
            Directory.Delete(sDir, True)
        End Try
    End Sub

End Class
