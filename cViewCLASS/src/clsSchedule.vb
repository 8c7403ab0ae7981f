' Holds the settings of one report schedule and of the server that runs it as public fields, and
' reads parts of the loaded schedule XML. Two properties translate the single-letter destination
' and scheduling codes to and from display names, with fallbacks for unknown values. NameList and
' GetVersionSettings walk the XML held in xmlDoc. The first builds a text list of report IDs and
' names. The second passes each setting under Current_Version to ParseVersionSettings. Helpers
' classify the report file by its extension, detect UNC paths, and split MappedDrive into its
' volume and path parts.
Imports System.Xml
Imports System.Globalization
Imports System.IO
Imports System.Security.Principal
Imports System.Security
Imports System.Security.AccessControl
Imports Microsoft.Win32
Imports System.Net
Imports System.Net.Mail
Imports cCrypt
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports cWeb
Imports System.Web.HttpUtility

Partial Public Class clsSchedule
    Inherits clsCViewDoc

#Region "Variables"

    Private xmlFolders As XmlNodeList
    ''' <summary>
    ''' NameList overwrites xmlReports each time it runs, so the list reflects the most recent call.
    ''' </summary>
    Private xmlReports As XmlNodeList
    Private xmlPrinters As XmlNodeList
    Private xmlTimeZones As XmlNodeList

    Private xmlRemoteDoc As XmlDocument

    Public xmlConnect As clsConnect

    'Report Document as opened in Crystal Reports (obsolete in Core version)
    Public WithEvents crDoc As ReportDocument

    'Override variables
    Public ReportID As String
    Public ReportName As String
    Public ReportFile As String
    Public ReportDesc As String
    ''' <summary>
    ''' The default matches the name GetAppName returns for .rpt and .rpp files. Its other results
    ''' are "Batch File", "EXE program", "Unknown" or the Application text of an XML file.
    ''' </summary>
    Public ItemApplication As String = "Crystal Report"  'Application to run, derived from file extension
    ''' <summary>
    ''' One-letter code read and written through ReportScheduleName: Y, N or C.
    ''' </summary>
    Public ReportSchedule As String
    Public ReportFrequency As String
    Public FreqTimes As Integer
    ''' <summary>
    ''' One-letter code read and written through ReportDestName: D, E, P or M.
    ''' </summary>
    Public ReportDest As String
    Public ReportLocation As String
    Public ReportFormat As String

    'Multirun variables
    Public MultiRunFile As String
    Public MultiRunParameter As String
    Public MultiRunFormat As String
    Public MultiRunDest As String
    Public MultiRunTableMap As String
    Public MultiRunAttach As String

    Public MailAttach As String

    'Printer variables
    Public ReportPrinter As String
    Public PrinterOrientation As String
    Public PrinterCopies As Integer

    Public ReportGroup As String
    Public ReportSelectionFormula As String
    Public ReportParameters As String
    Public ReportSubReports As String
    Public ReportAlerts As String
    Public NextRun As String
    Public LastRun As String
    Public LastRunMsg As String
    Public NoRecords As String

    'Email variables
    Public EMailAttach As String
    Public EMailDateStamp As String
    Public HTMLPages As String
    Public HTMLDeleteMask As String

    Public EmailReportTo As String
    Public EmailReportFrom As String
    Public EmailReportToCC As String
    Public EmailReportToBCC As String
    Public EmailReportSubject As String
    Public EmailReportMessage As String
    Public EmailNotifyTo As String
    Public EmailNotifyMsg As String
    Public EmailErrorTo As String
    Public EmailErrorMsg As String
    Public EmailAddressType As String = "Standard Address"
    Public EmailAddressFile As String = ""
    Public HTMLMessageFile As String = ""

    'Notification Variables
    Public MultiRunSuccessTo As String
    Public MultiRunSuccessMsg As String
    Public MultiRunErrorTo As String
    Public MultiRunErrorMsg As String

    Public RetainData As String

    Public EnableBlankParamVal As Boolean

    'Multirun controls
    Public MultiRunStart As Integer
    ''' <summary>
    ''' A drive and path such as "X:\Reports", which MappedDriveVol and MappedDrivePath split at the
    ''' first colon.
    ''' </summary>
    Public MappedDrive As String = ""

    Public ScheduleState As String = ""
    'Variables saved in Server file
    Public LicenseCode As String
    Public LicenseName As String
    Public ServerName As String
    Public RegisterDate As String

    'Mail variables for Server file
    Public SMTPServer As String = ""
    ''' <summary>
    ''' 25 is the standard SMTP port, and EHLO is the extended SMTP greeting command.
    ''' </summary>
    Public SMTPPort As Integer = 25
    Public SMTPWelcome As String = "EHLO"
    Public SMTPFrom As String = ""
    Public SMTPWait As Integer = 20
    Public SMTPStdMessage As String = ""
    Public SMTPMethod As String = "cViewSERVER"
    Public SMTPAuthentication As String
    Public SMTPUser As String
    Public SMTPPassword As String

    'Collection variables
    Public CollectionName(9) As String
    ''' <summary>
    ''' CollectionName above and this array are declared with upper bound 9, so each has ten slots
    ''' indexed 0 to 9.
    ''' </summary>
    Private CollectionField(9) As String
    Public CollectionOnCompletion As String
    Private CollectionReportList As String

    'Holiday variables for Server file
    Public TodayAdjust As Integer = 0
    Public WeekStart As Integer = 1
    Public MonthLength As Integer = 0
    ''' <summary>
    ''' Initializers run in declaration order, so PeriodOne can use YearStart. January 1 of the
    ''' current year plus one month minus one day gives January 31. PeriodOneLY and PeriodOneNY are
    ''' that date one year earlier and one year later.
    ''' </summary>
    Public YearStart As Date = DateSerial(Now.Year, 1, 1)
    Public PeriodOne As Date = YearStart.AddMonths(1).AddDays(-1)
    Public PeriodOneLY As Date = PeriodOne.AddYears(-1)
    Public PeriodOneNY As Date = PeriodOne.AddYears(1)

    Public ExcelFormat As String = ""
    Public CrystalFormat As String = ""
    Public TextFormatCPI As String = ""
    Public TextFormatPage As String = ""
    Public BusinessWeek As String = "Monday-Friday"
    Public BusinessMonth As String = "First Day"
    Public BusinessHourStart As String = "9:00"
    Public BusinessHourEnd As String = "17:00"
    Public BusinessHourSchedule As Integer = 60 'Frequency in minutes

    Public DynamicDateString As String
    Public DynamicAdjustmentRange As Integer = 30
    Public ReportDynamicTimeZone As String = ""

    Public HolidayList As String
    ''' <summary>
    ''' No size is given, so the array is Nothing until one is assigned.
    ''' </summary>
    Public Holidays() As String

    Public Encryption As String = ""
    Public TestMessage As String = ""
    Public TestMessageTo As String = ""

    'Scheduler variables
    Public SystemStart As Date
    Public SystemStop As Date

    'Application Status Variables
    Public WebFolder As String
    Public LastReport As String
    Public LastReportID As String
    Public LastReportDate As Date
    Public LastReportMsg As String
    Public CurrentlyProcessingID As String
    Public CurrentlyProcessing As String
    'Variables for remote service refreshing
    Public CurrentRemoteID As String
    Private CurrentRemoteParmID As String
    Private CurrentRemoteGroupID As String
    Public CurrentTriggerID As String
    Private CurrentlyProcessingCollectionID As String
    Private CurrentlyProcessingCollection As String
    Private CurrentlyProcessingCollectionIndex As Integer
    Private CurrentPageCount As Integer

    Public NextScheduleRun As Date
    Public NextScheduleRunID As String
    Public NextScheduleRunName As String

    'Calendar variables
    Public CustomCalendarFile As String

    'Server Log Layout variables
    Public ServerDebug As Integer = 0
    Public HaltReports As Boolean = False
    Public WriteEventFiles As Boolean = False
    Public LogShowSchedule As String = "Yes"
    Public LogShowMail As String = "Yes"
    Public LogShowRemote As String = "Yes"
    Public LogShowServer As String = "Yes"
    ''' <summary>
    ''' Set to one day before the moment the object is created.
    ''' </summary>
    Public LogReviewDate As Date = Now.AddDays(-1)
    Public LogEmailTo As String = ""
    Public LogNextEmailDate As Date = Now.AddDays(-28)
    Public LogLastEmailDate As Date = CDate("1-Jan-1500")
    Public LogEmailFrequency As String = "Last 7 Days"

    'Server variables
    Public ServerUser As String = WindowsIdentity.GetCurrent().Name
    ''' <summary>
    ''' ServerUser and RemoteUser hold the Windows account the process runs as, taken when the
    ''' object is built. The PC fields hold the local host name from Dns.
    ''' </summary>
    Public ServerPC As String = Dns.GetHostName
    Public ServerApp As String
    Public ServerVersion As String
    Public ServerDir As String
    Public ServerProcess As String
    Public CollectionProcess As String

    'Remote User Security Info
    Public RemoteUser As String = WindowsIdentity.GetCurrent().Name
    Public RemotePC As String = Dns.GetHostName
    Public RemoteLicense As String
    Public RemoteLicenseName As String
    Public WindowsVersion As String

    'Management Class variables
    Public BackupDate As Date = Now.AddDays(-1)
    Public BackupFrequency As String = "Daily"
    Public BackupPrevious As String
    Public BackupPreviousFile As String
    Public BackupPurge As Integer = 30
    Public BackupLastPurge As String
    Public BackupManualDate As String
    Public BackupManualFile As String

    'Statistics variables
    Public StatRefreshDate As String = ""
    ''' <summary>
    ''' The first day of the month after construction. An object built in December rolls over to
    ''' January of the next year through AddMonths.
    ''' </summary>
    Public StatRefreshNext As Date = DateSerial(Today.Year, Today.Month, 1).AddMonths(1)
    Public StatRefreshFrequency As String = "Monthly"

    Public StatReportCount As Integer = 0
    Public StatReportTime As Long = 0
    Public ReportProcessCount As Integer = 0
    Public ReportProcessTime As Long = 0
    Public ReportLastTime As Long = 0

    Public RemoteUserAvailable As Integer = 0
    Public RemoteUserUsed As Integer = 0

    'Folder Class variables
    Public FolderID As String
    Public FolderName As String
    Public FolderParent As String

    'Parameter variables
    Public ParameterReportID As String
    Public ParameterName As String
    Public ParameterValueType As String
    Public ParameterValue As String
    Public ParameterMulti As String
    Public ParameterEdit As String
    Public ParameterRange As String

    'Version control variable
    Private sCurrentLists As String
    Private iCurrentConnect As Integer

    ''' <summary>
    ''' Declared with upper bound 10, giving eleven slots indexed 0 to 10.
    ''' </summary>
    Private sFeatures(10) As String

    'Domain List used for Login widget
    Private sDomain(9) As String

    Private NewGroupParent As String = ""

    'Removed Item Variables
    Private RemoveServer As String
    Private RemoveDB As String

    'Table Mapping variable
    Public xmlMap As clsTableMap

    'Trigger Variables
    Public TriggerName As String
    Public TriggerType As String
    Public TriggerDesc As String
    Public TriggerFilePath As String
    Public TriggerDelay As Integer
    Public TriggerEnabled As String

    'Trigger Action Variables
    Public TriggerActionCount As Integer
    ''' <summary>
    ''' These action arrays have no size and stay Nothing until assigned.
    ''' </summary>
    Public TriggerActionName() As String
    Public TriggerActionType() As String
    Public TriggerActionValue() As String
    Public TriggerActionMessage() As String

    'TimeZone Variables
    Private TimeZoneCode(100) As String
    ''' <summary>
    ''' TimeZoneCode and TimeZoneValue each have 101 slots, indexed 0 to 100.
    ''' </summary>
    Private TimeZoneValue(100) As String

    'DiskFile Command
    Public DiskFileCommand As String
    Public DiskFileFrom As String
    Public DiskFileTo As String
    Public DiskFileEditFrom As String
    Public DiskFileEditTo As String
    Public DiskFileReplaceExisting As String


#End Region

#Region "Property Procedures shared by Crystal and Core versions"

    ''' <summary>
    ''' An unknown or unset code reads as "Disk", and an unknown name stores "D", so this property
    ''' always yields one of four names. For example, ReportDest "E" reads as "EMail", and setting
    ''' "Fax" stores "D".
    ''' </summary>
    Public Property ReportDestName() As String
        Get
            Select Case ReportDest
                Case "D"
                    Return "Disk"
                Case "E"
                    Return "EMail"
                Case "P"
                    Return "Printer"
                Case "M"
                    Return "Multirun"
                Case Else
                    Return "Disk"
            End Select
        End Get
        Set(ByVal Value As String)
            Select Case Value
                Case "Disk"
                    ReportDest = "D"
                Case "EMail"
                    ReportDest = "E"
                Case "Printer"
                    ReportDest = "P"
                Case "Multirun"
                    ReportDest = "M"
                Case Else
                    ReportDest = "D"
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Unlike ReportDestName, an unknown name passed to Set leaves ReportSchedule unchanged. An
    ''' unknown or empty code still reads as "Yes (Scheduled)".
    ''' </summary>
    Public Property ReportScheduleName() As String
        Get
            Select Case ReportSchedule
                Case "Y"
                    Return "Yes (Scheduled)"
                Case "N"
                    Return "Not Scheduled"
                Case "C"
                    Return "In Collection"
                Case Else
                    Return "Yes (Scheduled)"
            End Select
        End Get
        Set(ByVal value As String)
            Select Case value
                Case "Yes (Scheduled)"
                    ReportSchedule = "Y"
                Case "Not Scheduled"
                    ReportSchedule = "N"
                Case "In Collection"
                    ReportSchedule = "C"
            End Select
        End Set
    End Property
#End Region

    Public Function DisplayName() As String
        ' For example, ReportID "12" and ReportName "Sales" give "[12] Sales".
        Return "[" & ReportID & "] " & ReportName
    End Function

    ''' <summary>
    ''' Scans every Report element in xmlDoc and joins its ID and name into one string, such as
    ''' vbCrLf &amp; "(12) Sales" for one report.
    ''' </summary>
    Public Function NameList() As String
        'Returns a list of Report Names with report ids
        Dim xmlNode As XmlNode
        Dim xmlChild As XmlNode
        Dim sName As String

        'Preset return list
        NameList = ""
        sName = ""

        'Get Report Nodes
        xmlReports = xmlDoc.GetElementsByTagName("Report")
        If xmlReports Is Nothing Then
            Return ""
        End If

        For Each xmlNode In xmlReports
            ' ReportID must come before ReportName inside each Report. If ReportName comes first,
            ' sName is still empty, so that report is skipped and the loop moves to the next
            ' Report.
            For Each xmlChild In xmlNode
                'Loop through Report child nodes
                Select Case xmlChild.Name
                    Case "ReportID"
                        sName = xmlChild.InnerText
                    Case "ReportName"
                        ' Each entry starts with a line break, so the result begins with vbCrLf. A
                        ' document with no usable reports returns "".
                        If sName <> "" Then NameList = NameList & vbCrLf & "(" & sName & ") " & xmlChild.InnerText
                        sName = ""
                        Exit For
                End Select
            Next
        Next
    End Function

    ''' <summary>
    ''' Valid indexes are 0 to 9, the bounds of sDomain. Any other index throws
    ''' IndexOutOfRangeException, and the same holds for SaveDomain.
    ''' </summary>
    Public Function Domain(ByVal index As Integer) As String
        Domain = sDomain(index)
    End Function

    Public Sub SaveDomain(ByVal index As Integer, ByVal sValue As String)
        sDomain(index) = sValue
    End Sub

    Private Function GetAppName(ByVal sFile As String) As String
        ' ToLower makes the match case-insensitive, so "Sales.RPT" gives "Crystal Report". A file
        ' with no extension yields "" and falls to "Unknown".
        Select Case Path.GetExtension(sFile).ToLower
            Case ".rpt", ".rpp"
                GetAppName = "Crystal Report"
            Case ".bat"
                GetAppName = "Batch File"
            Case ".exe"
                GetAppName = "EXE program"
            Case ".xml"
                GetAppName = GetXMLApp(sFile)
            Case Else
                GetAppName = "Unknown"
        End Select
    End Function

    Private Function GetXMLApp(ByVal sFile As String) As String
        Dim xmlApp As New XmlDocument
        Dim xmlAppNode As XmlNode

        ' With no resolver, Load does not fetch external DTDs or entities that the file refers to.
        xmlApp.XmlResolver = Nothing
        ' Load throws if the file is missing or is not well-formed XML, and that exception passes
        ' out through GetAppName.
        xmlApp.Load(sFile)
        xmlAppNode = xmlApp.SelectSingleNode("*/Application")
        If xmlAppNode Is Nothing Then
            Return "Unknown Application"
        End If
        Return xmlAppNode.InnerText
    End Function


    ''' <summary>
    ''' Clears only the processing ID and name and the two remote IDs. The trigger, remote group and
    ''' collection fields keep their values.
    ''' </summary>
    Public Sub ResetCurrent()
        'Resets processing status items on completion of report processing
        CurrentlyProcessingID = ""
        CurrentlyProcessing = ""
        CurrentRemoteID = ""
        CurrentRemoteParmID = ""
    End Sub

    Public Function MappedDriveVol() As String
        Dim lend As Integer

        ' Keeps everything up to and including the first colon. "X:\Reports" gives "X:", and a
        ' value with no colon gives "".
        lend = MappedDrive.IndexOf(":")
        If lend = -1 Then
            Return ""
        End If
        Return MappedDrive.Substring(0, lend + 1)
    End Function

    Public Function MappedDrivePath() As String
        Dim lend As Integer

        lend = MappedDrive.IndexOf(":")
        ' A value that ends at the colon, like "X:", has no path.
        If lend = -1 Or lend + 2 > MappedDrive.Length Then Return ""
        ' Skips the colon and the one separator after it, so "X:\Reports" gives "Reports" and "X:\"
        ' gives "".
        Return MappedDrive.Substring(lend + 2)
    End Function

    Public Function IsLocalMulti() As Boolean
        'Returns a false if the schedule is a Remote user schedule
        'All schedules with UNC names are Remote User Schedules
        If MultiRunFile.StartsWith("\\") Then Return False
        Return True
    End Function

    Function IsRemoteUser() As Boolean
        'Returns a true if the schedule is a Remote User schedule
        'All schedules with UNC name are Remote User schedules
        If xmlDir.StartsWith("\\") Then Return True
        Return False
    End Function

    Public Function IsCrystal() As Boolean
        Dim sExt As String

        sExt = Path.GetExtension(ReportFile).ToLower
        ' These are the same two extensions that GetAppName reports as "Crystal Report". Or
        ' evaluates both comparisons.
        Return sExt = ".rpt" Or sExt = ".rpp"
    End Function

    Public Sub GetVersionSettings()
        ' Reads the Current version control section of the schedule file and saves all the settings

        Dim xmlRoot As XmlNode
        Dim xmlNode As XmlNode
        Dim xmlChild As XmlNode

        'Get Schedule nodes
        xmlRoot = xmlDoc.SelectSingleNode("Schedule")
        If xmlRoot Is Nothing Then
            'Schedule node not found, exit
            Exit Sub
        End If

        'Loop through Schedule child nodes
        For Each xmlNode In xmlRoot.ChildNodes
            'Loop through settings child nodes
            Select Case xmlNode.Name
                Case "Current_Version"

                    ' An empty Current_Version ends the whole scan, so a later Current_Version
                    ' sibling would not be read.
                    If xmlNode.HasChildNodes = False Then
                        'Current version not found, exit
                        Exit Sub
                    End If

                    For Each xmlChild In xmlNode.ChildNodes
                        ' Each child's element name and full text go to ParseVersionSettings in
                        ' document order. A nested element arrives as the joined text of its
                        ' descendants.
                        ParseVersionSettings(xmlChild.Name, xmlChild.InnerText)
                    Next
            End Select
        Next
    End Sub


End Class
