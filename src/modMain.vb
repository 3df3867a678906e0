''' <summary>
''' Watches for dialogs that clsEnumDlg reports for the recycle-bin drives and makes their titles
''' flash a warning. Main loads settings and stops if the license check fails. It then runs three
''' Windows Forms timers on one message loop. RecyclerTick refreshes the fixed drive letters,
''' DlgCheckTick keeps the dialogs found for them, and WarningTick retitles each kept dialog. The
''' ticks share the module's fields on one thread, so they never overlap.
''' </summary>
Public Module modMain
    <DllImport("user32.dll", EntryPoint:="SendMessageA", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Function SendMessage(ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam() As Byte) As Integer
    End Function
    Private Const WM_SETTEXT = &HC

    Private RecyclerDrive() As String = New String() {}
    Private colDlg As Collection = New Collection()
    ''' <summary>
    ''' Holds the first title seen for each window handle, and entries are never replaced, so each
    ''' tick appends to that title rather than to one that already carries a suffix.
    ''' </summary>
    Private OrgTitle As New Dictionary(Of Integer, String)
    Private blnBlink As Boolean

    Public Sub Main()
        clsEnv.initialize()
        If Not clsLicense.LicCheck() Then
            MsgBox("ライセンスが無効か、評価期間が終了しました。", MsgBoxStyle.Critical)
            Exit Sub
        End If
        clsEnumDlg.Initialize()
        ' Filled once up front so the first dialog check already has drives to pass.
        Call RecyclerTick()
        StartTimer(clsEnv.Fields.RecyclerTimer, AddressOf RecyclerTick)
        StartTimer(clsEnv.Fields.DlgCheckTimer, AddressOf DlgCheckTick)
        StartTimer(clsEnv.Fields.WarningTimer, AddressOf WarningTick)
        Application.Run()
    End Sub

    Private Sub StartTimer(ByVal interval As Integer, ByVal tick As EventHandler)
        Dim tmr As New Timer()
        tmr.Interval = interval
        AddHandler tmr.Tick, tick
        tmr.Start()
    End Sub

    ''' <summary>
    ''' The ready fixed drives have a recycle bin. GetAllWindows takes them as single upper-case
    ''' letters.
    ''' </summary>
    Public Sub RecyclerTick()
        Dim drv As New List(Of String)
        For Each d As DriveInfo In DriveInfo.GetDrives()
            If d.IsReady AndAlso d.DriveType = DriveType.Fixed Then drv.Add(d.Name.Substring(0, 1).ToUpper)
        Next
        RecyclerDrive = drv.ToArray()
    End Sub

    Public Sub DlgCheckTick()
        colDlg = clsEnumDlg.GetAllWindows(RecyclerDrive)
    End Sub

    ''' <summary>
    ''' Each dialog's title is its original title followed by warning slot 5 and slot 6 in turn.
    ''' </summary>
    Public Sub WarningTick()
        blnBlink = Not blnBlink
        For Each inf As Collection In colDlg
            Dim items() As Object = inf(1)
            If Not OrgTitle.ContainsKey(items(0)) Then OrgTitle.Add(items(0), items(2))
            ' With blnBlink True, slot 5 is appended, and on the next tick slot 6. The text goes
            ' as Shift-JIS bytes ending in Chr(0), the terminator the ANSI SendMessageA reads up
            ' to.
            Dim bytText() As Byte = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes(OrgTitle(items(0)) & items(If(blnBlink, 5, 6)) & Chr(0))
            SendMessage(items(0), WM_SETTEXT, 0, bytText)
        Next
    End Sub

    Public Sub WriteTraceLog(ByVal msg As String, ByVal exp As Exception)
        Dim line As String = Now.ToString("yyyy/MM/dd HH:mm:ss") & " " & msg
        If exp IsNot Nothing Then line = line & " " & exp.ToString()
        File.AppendAllText(AppDomain.CurrentDomain.BaseDirectory & "Trace.log", line & vbCrLf)
    End Sub
End Module
