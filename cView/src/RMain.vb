' Starts the remote console. It works out the program folder, version and data folder, loads a
' license and passes its status to the main form, then runs the message loop. The public fields
' here hold that startup state, such as AppDir and AppVersion, which later code reads.
Option Strict Off
Option Explicit On 

Imports cViewCLASS
Imports System.ServiceProcess
Imports System.IO
Imports System.Xml
Imports System.Reflection
Imports System.Diagnostics
Imports Elletra.StaticElletra
Imports System.Windows.Forms

Module RMain

    Dim fRForm As New frmcViewMain
    Public xmlServer As clsSchedule
    Public xRemoteLicense As New clsLicense
    Public AppName, AppVersion, AppDir, DataDir As String

    <STAThread()> _
    Public Sub Main()
        Dim sInfo As String
        Dim sStatus As String
        fRForm = New frmcViewMain
        ' FileName is the executable's full path, so AppDir and AppName are split from it below.
        sInfo = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileName
        Elletra.StaticElletra.SaveAppKey("cViewREMOTE12", sInfo)
        AppDir = Path.GetDirectoryName(sInfo)
        AppName = Path.GetFileName(sInfo)
        AppVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileVersion
        DataDir = AppDir
        ' The data folder is the DataFolder entry of cViewSERVER12.cfg in the program folder if
        ' that file exists. Without the file, it is a subfolder of the public data folder on Vista
        ' and later, or c:\Data when that folder comes back empty. Otherwise it is the program
        ' folder.
        If File.Exists(AppDir & "\cViewSERVER12.cfg") Then
            DataDir = Elletra.StaticElletra.GetConfigFile(AppDir & "\cViewSERVER12.cfg", "DataFolder")
        Else
            If Elletra.StaticElletra.IsVista Then
                Dim sD As String = Elletra.StaticElletra.PublicDataFolder
                If sD = "" Then sD = "c:\Data"
                DataDir = sD & "\Elletra Technologies\cViewSERVER12"
            Else
                DataDir = AppDir
            End If
        End If
        ' Covers an empty DataFolder entry in the config file.
        If DataDir = "" Then DataDir = AppDir
        xRemoteLicense = New clsLicense
        xRemoteLicense.AppName = AppName
        xRemoteLicense.AppVersion = AppVersion
        ' If the data folder has no license, the folder of the schedule path that LoadServer last
        ' saved under the same registry key is tried.
        If File.Exists(DataDir & "\license.xml") Then
            xRemoteLicense.LoadFile(DataDir & "\license.xml", "LicenseDoc")
        Else
            Dim sFile As String = GetUserReg("Software\Elletra Technologies\cViewREMOTE12\System", "Server")
            If sFile <> "" AndAlso File.Exists(sFile) Then
                Dim sDir As String = Path.GetDirectoryName(sFile)
                If File.Exists(sDir & "\license.xml") Then
                    xRemoteLicense.LoadFile(sDir & "\license.xml", "LicenseDoc")
                End If
            End If
        End If
        ' The status is asked for even when no license file was loaded.
        sStatus = xRemoteLicense.GetStatus("cViewSERVER12", "S1;R1")
        fRForm.Show()
        fRForm.CheckExpired(sStatus, DateFormat(xRemoteLicense.ExpiredDate), True)
        ' An error a menu handler leaves unhandled is shown in the runtime's error dialog, as .NET
        ' does by default; Mono would otherwise end the program.
        AddHandler System.Windows.Forms.Application.ThreadException, Sub(s, e) Call New ThreadExceptionDialog(e.Exception).ShowDialog()
        ' Run is given no form, so the loop keeps going after windows close, until
        ' Application.Exit or ExitThread ends it.
        System.Windows.Forms.Application.Run()
    End Sub

End Module
