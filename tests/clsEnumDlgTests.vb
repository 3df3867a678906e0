''' <summary>
''' Checks clsEnumDlg against window lists read from the file that STUB_WINDOWS names, and each test
''' points it at its own copy. A dialog comes back as a Collection whose first item is an array
''' holding its handle, class and title, with the two warning texts in slots 5 and 6. One array per
''' child control follows.
''' </summary>
Public Class clsEnumDlgTests
    ''' <summary>
    ''' Points the desktop stand-in at a copy of stubs/windows.txt under a name of the test's own, so
    ''' that it is read afresh, without the titles another test has set.
    ''' </summary>
    Private Shared Sub UseWindows(ByVal name As String)
        Dim fn As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "windows.txt"), fn, True)
        Environment.SetEnvironmentVariable("STUB_WINDOWS", fn)
    End Sub

    Private Shared Function DialogHandles(ByVal dlgs As Collection) As Object()
        ' Collection items are numbered from 1, so inf(1)(0) is the handle in the dialog's first
        ' array.
        Return dlgs.Cast(Of Collection)().Select(Function(inf) inf(1)(0)).ToArray()
    End Function

    <Fact>
    Public Sub GetAllWindowsGivesTheDialogsThatMustWarn()
        UseWindows("detect.txt")
        Dim msg1() As String = clsEnv.Fields.WarningMsg1
        Dim dlgs As Collection = clsEnumDlg.GetAllWindows(New String() {"C"})
        Assert.Equal(New Object() {110, 310, 510}, DialogHandles(dlgs))
        Assert.Equal(New Object() {110, "#32770", "ファイルの削除の確認", Nothing, Nothing, msg1(0), msg1(1), Nothing, Nothing, Nothing}, dlgs(1)(1))
        Dim rows As Collection = dlgs(1)
        Assert.Equal(3, rows.Count)
        Assert.Equal(New Object() {111, "Static", "'report.doc' を削除しますか?"}, CType(rows(2), Object()).Take(3))
        Assert.Equal(New Object() {112, "Button", "はい(&Y)"}, CType(rows(3), Object()).Take(3))
        Assert.Equal(msg1(1), dlgs(2)(1)(6))
        Assert.Equal(clsEnv.Fields.WarningMsg2(0), dlgs(3)(1)(5))
        Assert.Equal(clsEnv.Fields.WarningMsg2(1), dlgs(3)(1)(6))

        ' Passing only D also reports handle 210, so which dialogs match depends on the drive
        ' letters given.
        Assert.Equal(New Object() {110, 210, 310, 510}, DialogHandles(clsEnumDlg.GetAllWindows(New String() {"D"})))
    End Sub

    <Fact>
    Public Sub StatusBarPartsAreJoinedWithCommas()
        UseWindows("statusbar.txt")
        Assert.Equal(",インターネット,", clsEnumDlg.GetStatusBarText(301))
    End Sub

    <Fact>
    Public Sub WarningTicksAppendEachMessageInTurnToTheOriginalTitle()
        UseWindows("start.txt")
        Dim title As String = "ファイルの削除の確認"
        For Each msg As String In clsEnv.Fields.WarningMsg2
            modMain.DlgCheckTick()
            modMain.WarningTick()
            Dim dlgs As Collection = clsEnumDlg.GetAllWindows(New String() {"C"})
            ' blnBlink starts False, so the first pass appends slot 5, which is WarningMsg2(0),
            ' and the second appends slot 6, which is WarningMsg2(1), both to the same original
            ' title.
            Assert.Equal(title & msg, dlgs(3)(1)(2))
        Next
    End Sub
End Class
