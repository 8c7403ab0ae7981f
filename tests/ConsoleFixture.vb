Imports System.IO
Imports System.Data
Imports System.Reflection
Imports System.Windows.Forms
Imports cViewCLASS
Imports Elletra.StaticElletra

' The console's main window beside a server schedule on a temporary data folder: handlers are reached
' by reflection, as the window reaches them, and the server applies the queued requests as its tick
' does. Needs a display (build.sh runs the tests under xvfb-run).
Public MustInherit Class ConsoleFixture
    Implements IDisposable

    ''' <summary>
    ''' The Server value under this key, and the ScheduleSort and HideMembers values under FormKey,
    ''' are read into sSaved before a test runs and written back in Dispose, because the window
    ''' writes these values while it runs.
    ''' </summary>
    Protected Const SysKey As String = "Software\Elletra Technologies\cViewREMOTE12\System"
    Protected Const FormKey As String = "Software\Chelsea Technologies\cViewREMOTE12\MainForm"
    ''' <summary>
    ''' This is a fresh random folder for each fixture instance, and xUnit builds one instance per
    ''' test, so tests share no files. Dispose deletes the folder with all its contents.
    ''' </summary>
    Protected ReadOnly D As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Protected ReadOnly Srv As New clsSchedule
    Protected ReadOnly F As New cView.frmcViewMain
    Protected ReadOnly RMain As Type = GetType(cView.frmcViewMain).Assembly.GetType("cView.RMain")
    ''' <summary>
    ''' Field initialisers run before the constructor body, so these are the values as they stood
    ''' before the fixture touched anything. Dispose restores them by the same index.
    ''' </summary>
    Private ReadOnly sSaved() As String = {GetUserReg(SysKey, "Server"), GetUserReg(FormKey, "ScheduleSort"), GetUserReg(FormKey, "HideMembers")}

    Protected Sub New()
        ' Tick reads the Remote folder for queued requests, and the rpt folder holds the report
        ' files that the tests write.
        For Each sSub As String In {"Remote", "List", "Output", "Web", "Backup", "Log", "Mail", "rpt"}
            Directory.CreateDirectory(Path.Combine(D, sSub))
        Next
        ' Initialise and GetVersionSettings run before the folders and server name are
        ' overwritten. SaveVersionSettings then stores D and "srv1", the name the console shows as
        ' the tree's root.
        Srv.AppName = "cViewSERVER12.exe" : Srv.AppVersion = "12.0.0.0"
        Srv.xmlFile = D & "\cView.xml"
        Srv.Initialise()
        Srv.GetVersionSettings()
        Srv.xmlDir = D : Srv.ServerDir = D : Srv.ServerName = "srv1"
        Srv.SaveVersionSettings(True)
        Srv.InitialiseLog()
        Srv.LoadConnect() : Srv.LoadMap(D)
        ' RMain is found by its name, and its shared fields are set with a Nothing target. This
        ' points the console's application folder at D, where EditConfig writes cViewSERVER12.cfg.
        RMain.GetField("AppDir").SetValue(Nothing, D)
        RMain.GetField("AppVersion").SetValue(Nothing, "12.0.0.0")
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        F.Dispose()
        ' xmlServer is shared and outlives this instance, so it is cleared to keep the next test
        ' from starting with this test's schedule.
        RMain.GetField("xmlServer").SetValue(Nothing, Nothing)
        SetUserReg(SysKey, "Server", sSaved(0))
        SetUserReg(FormKey, "ScheduleSort", sSaved(1))
        SetUserReg(FormKey, "HideMembers", sSaved(2))
        Directory.Delete(D, True)
    End Sub

    Protected Function Run(ByVal sName As String, ByVal ParamArray args() As Object) As Object
        Dim m As MethodInfo = GetType(cView.frmcViewMain).GetMethod(sName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
        ' A handler taking (sender, e) that is called with no arguments gets Nothing and
        ' EventArgs.Empty; for example, Run("SaveDatatoServer") invokes the method with {Nothing,
        ' EventArgs.Empty}. An unknown name gives Nothing from GetMethod, so the next call throws.
        If m.GetParameters.Length = 2 And args.Length = 0 Then args = {Nothing, EventArgs.Empty}
        Return m.Invoke(F, args)
    End Function

    Protected Function Ctl(ByVal sName As String) As Object
        ' Controls are reached as non-public instance properties of the form, such as "tvSchedule"
        ' and "dgSchedule".
        Return GetType(cView.frmcViewMain).GetProperty(sName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(F)
    End Function

    Protected Function Grid() As DataTable
        ' dtGrid is the property/value table behind the schedule grid; tests edit its rows
        ' directly, as a user's cell edits would.
        Return CType(GetType(cView.frmcViewMain).GetField("dtGrid", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(F), DataTable)
    End Function

    Protected Function GridRow(ByVal sProp As String) As DataRow
        ' This takes the first row whose Property column matches; for example,
        ' GridRow("{?Region}") is the row of the Region prompt. A name with no row throws, because
        ' (0) indexes an empty array.
        Return Grid.Select("Property = '" & sProp & "'")(0)
    End Function

    ' File > Open on the server's cView.xml; the console's schedule.
    Protected Function Open() As clsSchedule
        ' The grid is cleared before LoadServer, which fills the tree, and the console's schedule
        ' is then read from the shared xmlServer field.
        Run("ClearGridTable")
        Run("LoadServer", D & "\cView.xml")
        Return CType(RMain.GetField("xmlServer").GetValue(Nothing), clsSchedule)
    End Function

    Protected Function Node(ByVal sTag As String) As TreeNode
        ' This is a depth-first walk with an explicit stack that returns the first node whose Tag
        ' text equals sTag, such as "Report:1" or "Trigger:Inbox", or Nothing when no node
        ' matches.
        Dim stack As New Stack(Of TreeNode)(CType(Ctl("tvSchedule"), TreeView).Nodes.Cast(Of TreeNode))
        While stack.Count > 0
            Dim n As TreeNode = stack.Pop()
            If n.Tag IsNot Nothing AndAlso n.Tag.ToString = sTag Then Return n
            For Each c As TreeNode In n.Nodes : stack.Push(c) : Next
        End While
        Return Nothing
    End Function

    ' The server's tick: the queued requests applied, then cView.xml read back as a new reader would.
    Protected Function Tick() As clsSchedule
        ' This applies and removes the request files that the console queued in D\Remote.
        Srv.ServerMsgProcess(D & "\Remote")
        ' A new schedule is loaded from disk, so assertions see only what the server saved, not
        ' what Srv still holds in memory.
        Dim C As New clsSchedule
        C.LoadFile(D & "\cView.xml", "Schedule")
        C.GetVersionSettings()
        Return C
    End Function

End Class
