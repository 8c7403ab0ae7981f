' Helper module Elletra.StaticElletra: written for this project from what its callers in
' cViewCLASS, cViewSERVER12 and cView need. Chelsea.StaticChelsea hands its
' members of the same name on to these.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Globalization
Imports System.Diagnostics
Imports System.ServiceProcess
Imports Microsoft.Win32

Namespace Elletra

    Public Module StaticElletra

        ' ---- Dates and text ----

        ' The date text of every XML file and log. Years follow the current culture's calendar,
        ' as CDate and IsDate read them (a Thai machine counts Buddhist years).
        Public Function DateFormat(ByVal dDate As Date) As String
            Return dDate.ToString("yyyy-MM-dd", CultureInfo.CurrentCulture)
        End Function

        Public Function DateTimeFormat(ByVal dDate As Date) As String
            Return dDate.ToString("yyyy-MM-dd HH':'mm':'ss", CultureInfo.CurrentCulture)
        End Function

        ' A number of seconds as hours:minutes:seconds.
        Public Function DisplayTimeInterval(ByVal lSeconds As Long) As String
            Return String.Format("{0}:{1:00}:{2:00}", lSeconds \ 3600, (lSeconds \ 60) Mod 60, lSeconds Mod 60)
        End Function

        ' One pair of surrounding double quotes, and the blanks around them, are removed.
        Public Function StripQuotes(ByVal sText As String) As String
            sText = sText.Trim
            If sText.Length >= 2 AndAlso sText.StartsWith("""") AndAlso sText.EndsWith("""") Then sText = sText.Substring(1, sText.Length - 2)
            Return sText
        End Function

        ' True when any of the ";"-separated keys occurs in sList; an empty list holds none.
        Public Function SearchString(ByVal sList As String, ByVal sKeys As String) As Boolean
            If sList = "" Then Return False
            For Each sKey As String In Split(sKeys, ";")
                If sKey <> "" AndAlso sList.IndexOf(sKey, StringComparison.Ordinal) >= 0 Then Return True
            Next
            Return False
        End Function

        ' Check digits of a code: the last two of its first iLength characters are a number that,
        ' added to the weighted sum of the characters before them, makes a multiple of 97.
        ' Returns 0 when they agree, else the remainder (or -1 when the code is too short or the
        ' check characters are not digits).
        Public Function CalcCheckDigits(ByVal sCode As String, ByVal iLength As Integer) As Integer
            Dim iSum, i As Integer
            If iLength < 3 Or iLength > sCode.Length Then Return -1
            Dim sCheck As String = sCode.Substring(iLength - 2, 2)
            If Not Char.IsDigit(sCheck, 0) Or Not Char.IsDigit(sCheck, 1) Then Return -1
            For i = 0 To iLength - 3
                iSum = (iSum + (i + 1) * AscW(Char.ToUpperInvariant(sCode.Chars(i)))) Mod 97
            Next
            Return (iSum + CInt(sCheck)) Mod 97
        End Function

        ' ---- Parameter text: "{?Name} From" / "{?Name} To" grid names and "start~end" ranges ----

        ' The bare name, as the schedule stores it: "{?Period} From" gives "Period".
        Public Function GetParmName(ByVal sParm As String) As String
            If sParm.EndsWith(" From") Then sParm = sParm.Substring(0, sParm.Length - 5)
            If sParm.EndsWith(" To") Then sParm = sParm.Substring(0, sParm.Length - 3)
            If sParm.StartsWith("{?") And sParm.EndsWith("}") Then sParm = sParm.Substring(2, sParm.Length - 3)
            Return sParm
        End Function

        Public Function GetParmRange(ByVal sParm As String) As String
            If sParm.EndsWith(" From") Then Return "From"
            If sParm.EndsWith(" To") Then Return "To"
            Return ""
        End Function

        Public Function GetStartRange(ByVal sValue As String) As String
            Dim i As Integer = sValue.IndexOf("~")
            If i < 0 Then Return sValue
            Return sValue.Substring(0, i)
        End Function

        Public Function GetEndRange(ByVal sValue As String) As String
            Dim i As Integer = sValue.IndexOf("~")
            If i < 0 Then Return ""
            Return sValue.Substring(i + 1)
        End Function

        ' ---- Files and folders ----

        ' The folder part of a path written with "\" or "/"; "" when it has none.
        Private Function FolderOf(ByVal sPath As String) As String
            Dim i As Integer = sPath.LastIndexOfAny(New Char() {"\"c, "/"c})
            If i < 0 Then Return ""
            Return sPath.Substring(0, i)
        End Function

        Public Function GetFileString(ByVal sFile As String) As String
            If Not File.Exists(sFile) Then Return ""
            Return File.ReadAllText(sFile)
        End Function

        Public Sub PutFileString(ByVal sFile As String, ByVal sText As String)
            File.WriteAllText(sFile, sText)
        End Sub

        ' The lines of a list file; none when the file is missing.
        Public Function GetFileArray(ByVal sFile As String) As String()
            If Not File.Exists(sFile) Then Return New String() {}
            Return File.ReadAllLines(sFile)
        End Function

        ' Each "|"-separated name holding "*" is replaced by the files that match it, "|"-separated;
        ' "" when nothing is left.
        Public Function FileWildCardNames(ByVal sNames As String) As String
            Dim sOut As String = ""
            For Each sName As String In Split(sNames, "|")
                If sName.IndexOf("*") < 0 Then
                    If sName <> "" Then sOut &= "|" & sName
                Else
                    Dim sDir As String = FolderOf(sName)
                    Dim sMask As String = sName.Substring(If(sDir = "", 0, sDir.Length + 1))
                    Dim sSep As String = If(sDir = "", "", sName.Substring(sDir.Length, 1))
                    If Directory.Exists(If(sDir = "", ".", sDir)) Then
                        For Each sFile As String In Directory.GetFiles(If(sDir = "", ".", sDir), sMask)
                            sOut &= "|" & sDir & sSep & Path.GetFileName(sFile)
                        Next
                    End If
                End If
            Next
            If sOut = "" Then Return ""
            Return sOut.Substring(1)
        End Function

        ' Creates the folder of each "|"-separated file name when it is missing.
        Public Sub CheckFolder(ByVal sFiles As String)
            For Each sFile As String In Split(sFiles, "|")
                Dim sDir As String = FolderOf(sFile)
                If sDir <> "" AndAlso Not Directory.Exists(sDir) Then Directory.CreateDirectory(sDir)
            Next
        End Sub

        ' Makes sure the folder exists (sPath itself when it is a folder, else the folder of the
        ' file sPath) and deletes the files in it that match the ";"-separated masks.
        ' Returns how many files were deleted.
        Public Function CreateEmptyFolder(ByVal sPath As String, ByVal sMask As String) As Integer
            Dim iCount As Integer = 0
            Dim sDir As String = sPath
            If Not Directory.Exists(sDir) Then sDir = FolderOf(sPath)
            If sDir = "" Then Return 0
            Directory.CreateDirectory(sDir)
            For Each sOne As String In Split(sMask, ";")
                If sOne.Trim <> "" Then
                    For Each sFile As String In Directory.GetFiles(sDir, sOne.Trim)
                        File.Delete(sFile)
                        iCount += 1
                    Next
                End If
            Next
            Return iCount
        End Function

        ' The HTML export leaves its pages and images in sFolder: the page named like sFile is
        ' copied to sFile when it is not there, the other files go beside sFile, and sFile's
        ' references to sFolder become plain names.
        Public Sub FixHTMLImages(ByVal sFolder As String, ByVal sFile As String)
            If Not Directory.Exists(sFolder) Then Exit Sub
            Dim sDir As String = FolderOf(sFile)
            Dim sName As String = sFile.Substring(If(sDir = "", 0, sDir.Length + 1))
            For Each sOne As String In Directory.GetFiles(sFolder)
                Dim sTo As String = If(sDir = "", "", sDir & "\") & Path.GetFileName(sOne)
                If Path.GetFileName(sOne) = sName Then
                    If Not File.Exists(sFile) Then File.Copy(sOne, sFile)
                ElseIf sDir <> sFolder Then
                    File.Copy(sOne, sTo, True)
                End If
            Next
            If Not File.Exists(sFile) Then Exit Sub
            Dim sText As String = File.ReadAllText(sFile)
            sText = sText.Replace(sFolder & "\", "").Replace(sFolder.Replace("\", "/") & "/", "")
            File.WriteAllText(sFile, sText)
        End Sub

        ' The tree name of a multirun line: its value.
        Public Function GetMultiRunName(ByVal sValue As String) As String
            Return sValue
        End Function

        ' The shared-drive form of a path. There are no mapped drives here, so it is the path itself.
        Public Function GetUNCName(ByVal sPath As String) As String
            Return sPath
        End Function

        ' The value of the "key=" line of a cfg file; "" when the file or the line is missing.
        Public Function GetConfigFile(ByVal sFile As String, ByVal sKey As String) As String
            If Not File.Exists(sFile) Then Return ""
            For Each sLine As String In File.ReadAllLines(sFile)
                Dim i As Integer = sLine.IndexOf("=")
                If i > 0 AndAlso String.Compare(sLine.Substring(0, i).Trim, sKey, True) = 0 Then Return sLine.Substring(i + 1).Trim
            Next
            Return ""
        End Function

        ' ---- XML ----

        ' The inner text of the first child named sTag; "" when there is none.
        Public Function SearchForTag(ByVal xNode As XmlNode, ByVal sTag As String) As String
            If xNode Is Nothing Then Return ""
            For Each xChild As XmlNode In xNode.ChildNodes
                If xChild.Name = sTag Then Return xChild.InnerText
            Next
            Return ""
        End Function

        ' ---- Encryption: a reversible scheme for stored passwords and names ----
        ' "None" leaves the text as it is; any other method name keys the scheme.

        Private Function Scramble(ByVal bText() As Byte, ByVal sMethod As String) As Byte()
            Dim bKey() As Byte = Encoding.UTF8.GetBytes("#" & sMethod)
            For i As Integer = 0 To bText.Length - 1
                bText(i) = CByte(bText(i) Xor bKey(i Mod bKey.Length) Xor ((i * 7 + 13) And 255))
            Next
            Return bText
        End Function

        Public Function Encrypt(ByVal sText As String, ByVal sMethod As String) As String
            If sMethod = "None" Or sText = "" Then Return sText
            Return Convert.ToBase64String(Scramble(Encoding.UTF8.GetBytes(sText), sMethod))
        End Function

        ' Text that is not in the method's form gives "".
        Public Function Decrypt(ByVal sText As String, ByVal sMethod As String) As String
            If sMethod = "None" Or sText = "" Then Return sText
            Try
                Return Encoding.UTF8.GetString(Scramble(Convert.FromBase64String(sText), sMethod))
            Catch ex As FormatException
                Return ""
            End Try
        End Function

        ' ---- Logs and events ----

        ' Adds sMessage as a new line of sLog and returns it; only when bWrite is True is the
        ' whole text written to sFile.
        Public Function WriteLogMessage(ByVal sFile As String, ByVal sLog As String, ByVal sMessage As String, ByVal bWrite As Boolean) As String
            If sLog = "" Then
                sLog = sMessage
            Else
                sLog = sLog & vbCrLf & sMessage
            End If
            If bWrite Then
                Try
                    File.WriteAllText(sFile, sLog & vbCrLf)
                Catch ex As Exception
                End Try
            End If
            Return sLog
        End Function

        ' The system event log; where there is none, the entry goes nowhere.
        Public Sub WriteEventLog(ByVal sSource As String, ByVal sMessage As String)
            Try
                EventLog.WriteEntry(sSource, sMessage, EventLogEntryType.Information)
            Catch ex As Exception
            End Try
        End Sub

        Public Sub WriteEventError(ByVal sSource As String, ByVal sMessage As String)
            Try
                EventLog.WriteEntry(sSource, sMessage, EventLogEntryType.Error)
            Catch ex As Exception
            End Try
        End Sub

        ' ---- Registry and system ----

        ' A value under HKEY_CURRENT_USER\sKey; "" when it is missing.
        Public Function GetUserReg(ByVal sKey As String, ByVal sName As String) As String
            Try
                Using rKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sKey)
                    If rKey Is Nothing Then Return ""
                    Return CStr(rKey.GetValue(sName, ""))
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public Sub SetUserReg(ByVal sKey As String, ByVal sName As String, ByVal sValue As String)
            Using rKey As RegistryKey = Registry.CurrentUser.CreateSubKey(sKey)
                rKey.SetValue(sName, sValue)
            End Using
        End Sub

        ' Where the applications find each other: their keys under one Applications key.
        Public Sub SaveAppKey(ByVal sApp As String, ByVal sValue As String)
            SetUserReg("Software\Elletra Technologies\Applications", sApp, sValue)
        End Sub

        ' Windows Vista or later.
        Public Function IsVista() As Boolean
            Return Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major >= 6
        End Function

        ' The data folder shared by all users.
        Public Function PublicDataFolder() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        End Function

        ' The state of a service as its status name ("Running", "Stopped", ...), or "Not Installed".
        Public Function ServiceStatus(ByVal sService As String) As String
            Return ServiceStatusRemote(sService, ".")
        End Function

        Public Function ServiceStatusRemote(ByVal sService As String, ByVal sMachine As String) As String
            For Each svc As ServiceController In ServiceController.GetServices(sMachine)
                If String.Compare(svc.ServiceName, sService, True) = 0 Then Return svc.Status.ToString
            Next
            Return "Not Installed"
        End Function

        ' Starts a service and tells its state afterwards, or why it could not be started.
        Public Function ServiceStart(ByVal sService As String) As String
            If ServiceStatus(sService) = "Not Installed" Then Return sService & " is Not Installed"
            Try
                Dim svc As New ServiceController(sService)
                If svc.Status <> ServiceControllerStatus.Running Then svc.Start()
                svc.Refresh()
                Return sService & " is " & svc.Status.ToString
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

    End Module

End Namespace
