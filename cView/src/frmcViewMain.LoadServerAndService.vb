' Connects the console to a schedule database and installs or removes the cViewSERVER12 Windows
' service. LoadServer checks the file's application tag, fills the clsSchedule with paths and
' license data, and may reload and recheck the license. It then warns on remote user counts,
' watches the file for changes and builds the tree. Last, it records the path in the registry,
' where Main looks for a license on the next start. ShowStartup lists first-run guidance in the
' grid and may open a cView.xml through LoadServer. InstallService runs InstallUtil through a
' batch file and reads the installed services before and after.
Imports cViewCLASS
Imports System.IO
Imports System.ServiceProcess
Imports Elletra.StaticElletra

Partial Public Class frmcViewMain

    Private Sub LoadServer(ByVal FName As String)
        Dim sType As String
        Dim sStatus As String = ""
        Dim iCount As Integer
        ' The full path is the one ScheduleWatch reports, so RefreshSchedule matches it with xmlFile.
        FName = Path.GetFullPath(FName)
        ' xmlServer is replaced before the tag is checked, so a rejected file is still loaded in
        ' it when the close handler runs.
        xmlServer = New clsSchedule
        xmlServer.AppName = AppName
        xmlServer.AppVersion = AppVersion
        xmlServer.LoadFile(FName, "Schedule")
        sType = xmlServer.GetApplicationTag.ToLower
        ' The tag is lower-cased, so the check ignores case. On a mismatch the console is closed,
        ' as File > Close leaves it, and nothing below runs.
        If sType <> "cviewserver12" Then
            MsgBox("That is not a valid schedule database file", MsgBoxStyle.Critical, "Invalid Schedule")
            mnuCloseSchedule_Click(Nothing, Nothing)
            Return
        End If
        xmlServer.ServerApp = FName
        xmlServer.ServerDir = Path.GetDirectoryName(FName)
        xmlServer.ServerVersion = AppVersion
        ' These copy the license loaded before the reload below, not the one it may load.
        xmlServer.LicenseCode = xRemoteLicense.LicenseCode
        xmlServer.LicenseName = xRemoteLicense.LicenseName
        ' A license in the program folder is loaded without a status check. Otherwise the
        ' schedule's xmlDir license is used if present, and the status is always checked. If
        ' CheckExpired leaves mnuExpired visible, the load stops with no watcher, tree or registry
        ' entry.
        If File.Exists(AppDir & "\license.xml") Then
            xRemoteLicense = New clsLicense
            xRemoteLicense.LoadFile(AppDir & "\license.xml", "LicenseDoc")
        Else
            If File.Exists(xmlServer.xmlDir & "\license.xml") Then
                xRemoteLicense = New clsLicense
                xRemoteLicense.LoadFile(xmlServer.xmlDir & "\license.xml", "LicenseDoc")
            End If
            sStatus = xRemoteLicense.GetStatus("cViewSERVER12", "S1;R1")
            CheckExpired(sStatus, xRemoteLicense.LicenseName, False)
            If mnuExpired.Visible Then Return
        End If
        If File.Exists(xmlServer.ServerDir & "\Users.xml") Then
            xRemoteUsers = New clsUsers
            xRemoteUsers.LoadFile(xmlServer.ServerDir & "\Users.xml", "UserDoc")
            ' A LicenseCount of 0 or 1 counts as 2. So with 3 users in Users.xml and a count of 1,
            ' the warning shows, and the load still goes on.
            iCount = xRemoteUsers.LicenseCount
            If iCount <= 1 Then iCount = 2
            If xRemoteUsers.Count > iCount Then
                MsgBox("You do not have sufficient remote user licenses for this server." & vbCrLf & _
                    "You may continue if you plan to obtain additional licenses or reset the user count.", MsgBoxStyle.Exclamation, "Remote Licenses")
            End If
        End If
        sbRemote.Text = "License: " & xmlServer.LicenseName
        Elletra.StaticElletra.SaveAppKey("Scheduler", "cViewSERVER12")
        Elletra.StaticElletra.SaveAppKey("LogFolder", xmlServer.ServerDir & "\Remote")
        xmlServer.LoadMap(xmlServer.xmlDir)
        ' The watcher filters on the file name alone within ServerDir, and each load replaces it.
        ScheduleWatch = New FileSystemWatcher(xmlServer.ServerDir, Path.GetFileName(FName))
        ScheduleWatch.EnableRaisingEvents = True
        LoadTree()
        mnuWriteEventLogs.Checked = xmlServer.WriteEventFiles
        ' This is reached only after a full load, so a rejected or expired schedule is never
        ' remembered.
        Elletra.StaticElletra.SetUserReg("Software\Elletra Technologies\cViewREMOTE12\System", "Server", FName)
    End Sub

    ''' <summary>
    ''' True installs and false uninstalls. The service name is compared without regard to case,
    ''' both before and after the batch runs.
    ''' </summary>
    Public Sub InstallService(ByVal bInstall As Boolean)
        Dim command, sCaption As String
        Dim svc As ServiceController
        Dim svs() As ServiceController
        Dim bInstalled As Boolean
        Dim p As Process
        Dim sw As StreamWriter
        Dim sService As String = "cViewSERVER12"

        If bInstall Then
            command = "InstallUtil.exe cViewSERVER12.exe"
            sCaption = "Install Service"
        Else
            command = "InstallUtil.exe cViewSERVER12.exe /u"
            sCaption = "Uninstall Service"
        End If

        svs = ServiceController.GetServices
        bInstalled = False
        For Each svc In svs
            If svc.ServiceName.ToLower = sService.ToLower Then
                bInstalled = True
                Exit For
            End If
        Next
        If bInstall And bInstalled Then
            MsgBox("cViewSERVER12 already installed as a service", MsgBoxStyle.OkOnly, sCaption)
            Exit Sub
        ElseIf Not bInstall And Not bInstalled Then
            MsgBox("cViewSERVER12 not currently installed as a service", MsgBoxStyle.OkOnly, sCaption)
            Exit Sub
        End If

        ' Both programs must sit in AppDir, because the batch calls them by bare name from that
        ' folder.
        If Not File.Exists(AppDir & "\cViewSERVER12.exe") Then
            MsgBox("Cannot find cViewSERVER12", MsgBoxStyle.Exclamation, sCaption)
            Exit Sub
        End If
        If Not File.Exists(AppDir & "\InstallUtil.exe") Then
            MsgBox("Cannot find service installer", MsgBoxStyle.Exclamation, sCaption)
            Exit Sub
        End If

        ' The batch file is rewritten on every call. Its commands use bare file names, so it first
        ' changes to the program folder, where they are.
        sw = New StreamWriter(AppDir & "\InstallService.bat")
        sw.WriteLine("cd /d """ & AppDir & """")
        sw.WriteLine(command)
        If bInstall Then
            sw.WriteLine("sc description cViewSERVER12 ""Schedule Crystal Reports and Database Utilities""")
        End If
        sw.Close()

        ' WaitForExit holds the form until the batch ends, so the second scan sees its result.
        p = Process.Start(AppDir & "\InstallService.bat")
        p.WaitForExit()

        ' After an install, finding the service starts it and shows the text ServiceStart returns.
        ' After an uninstall, the service still being found means removal failed.
        svs = ServiceController.GetServices
        bInstalled = False
        For Each svc In svs
            If svc.ServiceName.ToLower = sService.ToLower Then
                bInstalled = True
                If bInstall Then
                    MsgBox(ServiceStart("cViewSERVER12"), MsgBoxStyle.OkOnly, "cViewSERVER12 status")
                End If
                Exit For
            End If
        Next
        If Not bInstall Then
            If bInstalled Then
                MsgBox("Failed to remove service", MsgBoxStyle.Exclamation, sCaption)
            Else
                MsgBox("cViewSERVER12 service no longer installed", MsgBoxStyle.OkOnly, sCaption)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The guidance rows depend on whether cViewSERVER12.exe is in AppDir and, if so, whether the
    ''' service is installed.
    ''' </summary>
    Private Sub ShowStartup(ByVal sFile As String)
        ClearGridTable()
        LoadGridRow("New System", "This appears to be the first time here", "", "")
        If File.Exists(AppDir & "\cViewSERVER12.exe") Then
            LoadGridRow("cViewSERVER12", "is installed in this program folder", "", "")
            ' The menu route is offered only before Vista, and the batch file route on every
            ' version.
            If Elletra.StaticElletra.ServiceStatus("cViewSERVER12") = "Not Installed" Then
                LoadGridRow("Next Task", "Install the cViewSERVER12 service", "", "")
                LoadGridRow("How?", "Run the InstallService.bat command line", "", "")
                If Not IsVista() Then
                    LoadGridRow("Or", "Use the Menu Item Tools/InstallService", "", "")
                End If
            Else
                ' A copy in the program folder sets DataDir to AppDir, so the data folder check
                ' that follows tests that same folder.
                If File.Exists(AppDir & "\cView.xml") Then
                    DataDir = AppDir
                    LoadGridRow("Autorun", "Will Open cView.xml file in this folder", "", "")
                    HideMenus(True)
                    LoadServer(AppDir & "\cView.xml")
                End If
                If File.Exists(DataDir & "\cView.xml") Then
                    LoadGridRow("Autorun", "Will Open cView.xml file in the data folder", "", "")
                    HideMenus(True)
                    LoadServer(DataDir & "\cView.xml")
                End If
            End If
        Else
            LoadGridRow("cViewSERVER12", "is not installed in this program folder", "", "")
            LoadGridRow("Next Task", "Use File Open to connect the the schedule database", "", "")
            LoadGridRow("Look For", "the cView.xml file in the cViewSERVER12 program folder", "", "")
        End If
        ' The grid is shown after any automatic load, under the startup caption.
        DisplayGrid("cViewSERVER12 start up")
    End Sub

End Class
