Imports Xunit
Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports cViewCLASS
Imports Elletra.StaticElletra

' Rules of the helper modules (Elletra) that the jobs rest on, through the library's own
' callers where it is short. Covered elsewhere: the parameter-range helpers by
' ServerReportTests.DueReportIsExportedLoggedAndRescheduled and
' ServerCoreTests.ConsoleRequestsAreAppliedInTheOrderQueued; an empty licence code (trial) by
' LicenseTests.NoLicenceFileStartsTheTrial.
Public Class HelperModuleTests
    Implements IDisposable

    Private ReadOnly D As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(D & "/Log")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(D, True)
    End Sub

    ' Log dates written by one clsLog are read back by the next under the machine's culture.
    <Theory>
    <InlineData("en-GB")>
    <InlineData("th-TH")>
    Public Sub LogDatesReadBackUnderTheCulture(ByVal sCulture As String)
        Dim oCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo(sCulture)
        Try
            Dim dRun As Date = #3/16/2040 8:05:09 PM#
            Dim W As New clsLog With {.xmlFile = D & "/cViewLOG.xml", .xmlDir = D}
            W.Initialise()
            W.DeleteLogDate = dRun.AddDays(7)
            W.SaveLogHeader()
            W.Add("7", dRun, dRun, "ran", 0, False)
            Dim R As New clsLog
            R.LoadFile(D & "/cViewLOG.xml", "cViewLogDoc")
            R.ProcessHeader() : R.GetLogList() : R.ScanLogNode(0)
            Assert.Equal({dRun, dRun.AddDays(7), dRun.Date}, {R.LogStart, R.DeleteLogDate, CDate(DateFormat(dRun))})
        Finally
            Thread.CurrentThread.CurrentCulture = oCulture
        End Try
    End Sub

    ' A password saved by one clsConnect is read back by the next, and never stored in plain
    ' text unless the method is "None".
    <Theory>
    <InlineData("Original")>
    <InlineData("2008 CTL")>
    <InlineData("CTL-2008")>
    <InlineData("")>
    <InlineData("None")>
    Public Sub ConnectPasswordRoundTripsForEachMethod(ByVal sMethod As String)
        Dim W As New clsConnect With {.Encryption = sMethod}
        W.LoadFile(D & "/Connect.xml", "ConnectionDoc")
        W.Add("", "SQL1", "Sales", "rep", "pä ss")
        Dim R As New clsConnect With {.Encryption = sMethod}
        R.LoadFile(D & "/Connect.xml", "ConnectionDoc")
        Assert.Equal("pä ss", R.FindPassword("", "SQL1", "Sales", "rep"))
        Assert.Equal(sMethod = "None", File.ReadAllText(D & "/Connect.xml").Contains(">pä ss<"))
    End Sub

    ' The run logs are written only when WriteEventFiles asks for them.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub VersionLogIsWrittenOnlyWhenAsked(ByVal bWrite As Boolean)
        Dim S As New clsSchedule With {.xmlFile = D & "\cView.xml"}
        S.Initialise()
        S.xmlDir = D : S.WriteEventFiles = bWrite
        S.SaveVersionSettings(True)
        Assert.Equal(bWrite, File.Exists(D & "/Log/Version.log"))
        If bWrite Then Assert.Contains("Searching for Schedule Node" & vbCrLf & "Found Current-Version Node", File.ReadAllText(D & "/Log/Version.log"))
    End Sub

    <Theory>
    <InlineData("ZZ-Q7-XY", True)>
    <InlineData("", False)>
    Public Sub SearchStringFindsAnyKeyOfTheList(ByVal sCode As String, ByVal bFound As Boolean)
        Assert.Equal(bFound, SearchString(sCode, "R9;Q7"))
    End Sub

    <Fact>
    Public Sub LicenceCodeWithoutTheKeysIsInvalid()
        Dim lic As New clsLicense
        lic.LoadFile(D & "/license.xml", "LicenseDoc")
        lic.LicenseCode = "ZZ-Q7-XY"
        Assert.Equal("Invalid", lic.GetStatus("cViewHelperTest", "S1;R1"))
    End Sub

    ' As DoHTMLExport empties its folders with HTMLDeleteMask: a folder, or the folder of a file.
    <Theory>
    <InlineData("", "*.png;*.htm", 2, "c.txt")>
    <InlineData("\out.html", "*.png", 1, "b.htm|c.txt")>
    <InlineData("", "", 0, "a.png|b.htm|c.txt")>
    Public Sub CreateEmptyFolderCountsWhatItDeletes(ByVal sPath As String, ByVal sMask As String, ByVal iCount As Integer, ByVal sLeft As String)
        For Each sFile As String In {"a.png", "b.htm", "c.txt"}
            File.WriteAllText(D & "/" & sFile, "")
        Next
        Assert.Equal(iCount, CreateEmptyFolder(D & sPath, sMask))
        Assert.Equal(sLeft, String.Join("|", Directory.GetFiles(D).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f)))
    End Sub

    ' A cfg file as written on Windows; a missing key sends the callers to their default folder.
    <Theory>
    <InlineData("Log=1|DataFolder=/srv/data|", "/srv/data")>
    <InlineData("Log=1|", "")>
    Public Sub ConfigFileValueOrEmpty(ByVal sText As String, ByVal sValue As String)
        File.WriteAllText(D & "/cViewSERVER12.cfg", sText.Replace("|", vbCrLf))
        Assert.Equal(sValue, GetConfigFile(D & "\cViewSERVER12.cfg", "DataFolder"))
    End Sub

End Class
