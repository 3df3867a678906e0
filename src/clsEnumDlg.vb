' Finds open delete-confirmation dialogs and decides, for each one, whether a warning text should
' be attached to it. GetAllWindows stores the drive list, then EnumWindows calls EnumWindowsProc
' for every top-level window. A window is kept when its class, its title and its topmost owner all
' match, and a second scan of child windows does not clear it: status bar text for Explorer
' windows, label text for the desktop. Each kept dialog becomes a Collection whose first item
' describes the dialog, and GetAllWindows then appends one item per child window. All state lives
' in shared fields, so Initialize should run before the first scan, and scans share colWindows and
' the two flags.
Imports System.Runtime.InteropServices

Public Class clsEnumDlg
    ''' <summary>
    ''' Callback shape for EnumWindows and EnumChildWindows: returning nonzero continues the
    ''' enumeration, and zero stops it.
    ''' </summary>
    Private Delegate Function D_EnumWindowsProc(ByVal hWnd As Integer, ByVal lParam As Integer) As Integer
    Private Delegate Function D_EnumChildWindowsProc(ByVal hWnd As Integer, ByVal lParam As Integer) As Integer
    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function EnumWindows( _
         ByVal lpEnumFunc As D_EnumWindowsProc, _
         ByVal lParam As Integer _
         ) As Integer
    End Function
    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function EnumChildWindows( _
         ByVal hWndParent As Integer, _
         ByVal lpEnumFunc As D_EnumChildWindowsProc, _
         ByVal lParam As Integer _
         ) As Integer
    End Function
    ''' <summary>
    ''' The Ansi entry points return class names and text in the system code page, so the byte
    ''' comparisons against the Shift-JIS patterns below only line up when that code page is
    ''' Shift-JIS.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetClassNameA", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function GetClassName( _
         ByVal hWnd As Integer, _
         ByVal lpClassName() As Byte, _
         ByVal nMaxCount As Integer _
         ) As Integer
    End Function
    ''' <summary>
    ''' WM_GETTEXT is marshaled by the system across processes, so a local byte buffer works with
    ''' it; status bar messages are not marshaled and go through SendMessageByVAEString instead.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessageA", SetLastError:=True, CharSet:=CharSet.Ansi)> _
     Private Shared Function SendMessage( _
          ByVal hWnd As Integer, _
          ByVal wMsg As Integer, _
          ByVal wParam As Integer, _
          ByVal lParam() As Byte _
          ) As Integer
    End Function
    Private Const WM_GETTEXT = &HD

    ''' <summary>
    ''' Each check below compares only indexes 0 to UBound of the pattern, so a pattern matches any
    ''' buffer that starts with it; '#32770' is the standard dialog class.
    ''' </summary>
    Private Shared ChkClassName() As Byte = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes("#32770")
    ''' <summary>
    ''' Delete-confirmation titles for older systems; Initialize replaces them with the newer
    ''' wording.
    ''' </summary>
    Private Shared ChkClassTitle1() As Byte = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes("ファイルの削除の確認")
    Private Shared ChkClassTitle2() As Byte = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes("フォルダの削除の確認")
    Private Shared ChkClassTitle3() As Byte = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes("複数ファイルの削除の確認")
    ''' <summary>
    ''' Accepted classes for the topmost ancestor: two Explorer window classes and the desktop's
    ''' Progman.
    ''' </summary>
    Private Shared ChkClassPapa1() As Byte = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes("CabinetWClass")
    Private Shared ChkClassPapa2() As Byte = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes("ExploreWClass")
    Private Shared ChkClassPrgm() As Byte = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes("Progman")
    ''' <summary>
    ''' Child classes searched for: an Explorer window's status bar and a dialog's static labels.
    ''' </summary>
    Private Shared ChkClassStsbar() As Byte = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes("msctls_statusbar32")
    Private Shared ChkClassStatic() As Byte = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes("Static")

    ''' <summary>
    ''' Result of the current scan; EnumWindowsProc appends one Collection per kept dialog, and
    ''' EnumChildWindowsProc appends to the Collection at index lParam.
    ''' </summary>
    Private Shared colWindows As Collection = New Collection()
    ''' <summary>
    ''' Drive letters that have a recycle bin, as passed to GetAllWindows; when the list is empty,
    ''' the drive loop never runs.
    ''' </summary>
    Private Shared RecyclerDrive() As String = New String() {}
    ''' <summary>
    ''' Out-flags of the child callbacks, which can only report through shared state; each is
    ''' cleared just before the EnumChildWindows call that may set it.
    ''' </summary>
    Private Shared blnIntraNet As Boolean
    Private Shared blnRecycler As Boolean

    ''' <summary>
    ''' Must run before GetAllWindows on NT version 6 or later, or dialogs titled with the newer
    ''' wording do not match the older, longer patterns.
    ''' </summary>
    Public Shared Sub Initialize()
        On Error Resume Next
        Dim nv As OperatingSystem
        '現在の実行環境を戻す
        nv = System.Environment.OSVersion
        'WindowsNT系 OS Major6以上(WindowsVista以降)
        If (nv.Platform = PlatformID.Win32NT And nv.Version.Major >= 6) Then
            ChkClassTitle1 = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes("ファイルの削除")
            ChkClassTitle2 = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes("フォルダーの削除")
            ChkClassTitle3 = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetBytes("複数ファイルの削除")
        End If
    End Sub

    Public Shared Function GetAllWindows(ByVal rccDrv() As String) As Collection
        On Error Resume Next
        Dim lngRet As Long
        Dim i As Long

        ' Both fields are replaced on each call, so a Collection returned by an earlier scan is
        ' not changed by a later one.
        RecyclerDrive = rccDrv
        colWindows = New Collection
        lngRet = EnumWindows(AddressOf EnumWindowsProc, 0)
        For i = 1 To colWindows.Count
            ' colWindows(i).Item(1)(0) is the dialog handle stored first by EnumWindowsProc;
            ' passing the 1-based index i as lParam tells EnumChildWindowsProc which dialog's
            ' Collection to append to.
            lngRet = EnumChildWindows(colWindows(i).Item(1)(0), AddressOf EnumChildWindowsProc, i)
        Next i
        GetAllWindows = colWindows
    End Function

    ''' <summary>
    ''' EnumWindows callback that always returns 1, so every top-level window is visited and a
    ''' failing window is just skipped. A kept dialog's record is an Object(9): 0 = handle, 1 =
    ''' class, 2 = title, 5 and 6 = warning texts, and the other slots stay Nothing.
    ''' </summary>
    Public Shared Function EnumWindowsProc(hWnd As Integer, lParam As Integer) As Integer
        On Error Resume Next

        Dim lBytesCopied As Long, i As Integer
        Dim blnTitleMatch As Boolean, blnPapaMatch As Boolean, blnDesktopPapa As Boolean
        Dim lngHwndTop As Integer, lngHwndPapa As Integer
        Dim bytClass(64) As Byte, bytClass2() As Byte, bytTitle(128) As Byte, bytText() As Byte
        Dim DltWndInf1 As Collection
        Dim DltWndItems1() As Object, DltWndInf2 As Collection
        Dim DltWndItems2() As Object

        ' nMaxCount is 64 against a 65-byte buffer, which leaves room for the terminator.
        lBytesCopied = GetClassName(hWnd, bytClass, UBound(bytClass))
        For i = 0 To UBound(ChkClassName)
            If bytClass(i) <> ChkClassName(i) Then
                EnumWindowsProc = 1
                Exit Function
            End If
        Next i

        lBytesCopied = SendMessage(hWnd, WM_GETTEXT, UBound(bytTitle), bytTitle)
        blnTitleMatch = True
        ' The three title patterns are tried in turn, and blnTitleMatch ends true if any one of
        ' them matches as a prefix.
        For i = 0 To UBound(ChkClassTitle1)
            If bytTitle(i) <> ChkClassTitle1(i) Then
                blnTitleMatch = False
                Exit For
            End If
        Next i
        If Not blnTitleMatch Then
            blnTitleMatch = True
            For i = 0 To UBound(ChkClassTitle2)
                If bytTitle(i) <> ChkClassTitle2(i) Then
                    blnTitleMatch = False
                    Exit For
                End If
            Next i
        End If
        If Not blnTitleMatch Then
            blnTitleMatch = True
            For i = 0 To UBound(ChkClassTitle3)
                If bytTitle(i) <> ChkClassTitle3(i) Then
                    blnTitleMatch = False
                    Exit For
                End If
            Next i
        End If
        If Not blnTitleMatch Then
            EnumWindowsProc = 1
            Exit Function
        End If

        ' For a top-level window, GetParent returns its owner, so this climbs the owner chain to
        ' the topmost window; a dialog with no owner is skipped.
        lngHwndTop = GetParent(hWnd)
        If lngHwndTop = 0 Then
            EnumWindowsProc = 1 : Exit Function
        Else
            Do
                lngHwndPapa = GetParent(lngHwndTop)
                If lngHwndPapa <> 0 Then
                    lngHwndTop = lngHwndPapa
                Else
                    Exit Do
                End If
            Loop
        End If
        ' The topmost ancestor must be an Explorer window or the desktop; any other owner leaves
        ' blnPapaMatch false and skips the dialog.
        ReDim bytClass2(64)
        lBytesCopied = GetClassName(lngHwndTop, bytClass2, UBound(bytClass2))
        blnPapaMatch = True
        For i = 0 To UBound(ChkClassPapa1)
            If bytClass2(i) <> ChkClassPapa1(i) Then
                blnPapaMatch = False
                Exit For
            End If
        Next i
        If Not blnPapaMatch Then
            blnPapaMatch = True
            For i = 0 To UBound(ChkClassPapa2)
                If bytClass2(i) <> ChkClassPapa2(i) Then
                    blnPapaMatch = False
                    Exit For
                End If
            Next i
        End If
        ' blnDesktopPapa ends up true only when the ancestor matched Progman. A CabinetWClass or
        ' ExploreWClass ancestor leaves it false.
        blnDesktopPapa = False
        If Not blnPapaMatch Then
            blnPapaMatch = True
            blnDesktopPapa = True
            For i = 0 To UBound(ChkClassPrgm)
                If bytClass2(i) <> ChkClassPrgm(i) Then
                    blnPapaMatch = False
                    blnDesktopPapa = False
                    Exit For
                End If
            Next i
        End If
        If Not blnPapaMatch Then
            EnumWindowsProc = 1
            Exit Function
        End If

        If Not blnDesktopPapa Then
            ReDim bytText(512)
            ' For an Explorer-owned dialog, the owner's title shows which location is being
            ' deleted from.
            lBytesCopied = SendMessage(lngHwndTop, WM_GETTEXT, UBound(bytText), bytText)
            ' The decision rests on the first two bytes of the owner's title. A title that starts
            ' with two backslashes falls through, and the dialog is recorded.
            If (bytText.Length >= 2 AndAlso bytText(0) = Asc("\"c)) And bytText(1) = Asc("\"c) Then
                '(一部の)デスクトップアプリケーションからの削除の場合？
                ' NOOP
            ElseIf bytText.Length >= 2 AndAlso bytText(1) = Asc(":"c) Then
                ' A title such as 'D:\Work' yields 'D'; if RecyclerDrive holds 'D', the dialog is
                ' skipped. Entries must be single uppercase letters to match.
                For i = 0 To UBound(RecyclerDrive)
                    If Chr(bytText(0)).ToString.ToUpper = RecyclerDrive(i) Then
                        'ゴミ箱のあるドライブである
                        EnumWindowsProc = 1
                        Exit Function
                    End If
                Next i
            Else
                ' A title that is neither a backslash path nor a drive path keeps the dialog only
                ' when the owner's status bar mentions an intranet or internet zone.
                blnIntraNet = False
                lBytesCopied = EnumChildWindows(lngHwndTop, AddressOf EnumChildWindowsProc2, 0)
                If Not blnIntraNet Then
                    EnumWindowsProc = 1
                    Exit Function
                End If
            End If

            ' Recorded with WarningMsg1. An empty WarningMsg1 leaves slots 5 and 6 Nothing, and a
            ' one-element array fills only slot 5.
            ReDim DltWndItems1(9)
            DltWndItems1(0) = hWnd
            DltWndItems1(1) = StripNulls(bytClass)
            DltWndItems1(2) = StripNulls(bytTitle)
            If UBound(clsEnv.Fields.WarningMsg1) >= 0 Then DltWndItems1(5) = clsEnv.Fields.WarningMsg1(0)
            If UBound(clsEnv.Fields.WarningMsg1) >= 1 Then DltWndItems1(6) = clsEnv.Fields.WarningMsg1(1)
            DltWndInf1 = New Collection
            DltWndInf1.Add(DltWndItems1)
            colWindows.Add(DltWndInf1)
        Else
            ' For a desktop-owned dialog, its own labels are scanned: the dialog is skipped when
            ' the first qualifying label names the recycle bin ('ごみ箱'), and otherwise it is
            ' recorded with WarningMsg2.
            blnRecycler = False
            lBytesCopied = EnumChildWindows(hWnd, AddressOf EnumChildWindowsProc3, 0)
            If blnRecycler Then
                EnumWindowsProc = 1
                Exit Function
            End If

            ReDim DltWndItems2(9)
            DltWndItems2(0) = hWnd
            DltWndItems2(1) = StripNulls(bytClass)
            DltWndItems2(2) = StripNulls(bytTitle)
            If UBound(clsEnv.Fields.WarningMsg2) >= 0 Then DltWndItems2(5) = clsEnv.Fields.WarningMsg2(0)
            If UBound(clsEnv.Fields.WarningMsg2) >= 1 Then DltWndItems2(6) = clsEnv.Fields.WarningMsg2(1)
            DltWndInf2 = New Collection
            DltWndInf2.Add(DltWndItems2)
            colWindows.Add(DltWndInf2)

        End If
        EnumWindowsProc = 1
    End Function

    ''' <summary>
    ''' Appends each descendant's handle, class and text to colWindows(lParam), in the same slot
    ''' layout as the dialog record, and returns 1 so that all descendants are listed.
    ''' </summary>
    Private Shared Function EnumChildWindowsProc(hWnd As Integer, lParam As Integer) As Integer
        On Error Resume Next

        Dim bytClass(64) As Byte
        Dim bytText(128) As Byte
        Dim lBytesCopied As Long

        lBytesCopied = GetClassName(hWnd, bytClass, UBound(bytClass))
        lBytesCopied = SendMessage(hWnd, WM_GETTEXT, UBound(bytText), bytText)

        Dim ary(9) As Object
        ary(0) = hWnd
        ary(1) = StripNulls(bytClass)
        ary(2) = StripNulls(bytText)
        colWindows(lParam).Add(ary)

        EnumChildWindowsProc = 1
    End Function

    ''' <summary>
    ''' Decodes the whole buffer as Shift-JIS and cuts it at the first NUL; the bytes 'Static',0,0,…
    ''' give 'Static', and a buffer with no NUL is returned whole.
    ''' </summary>
    Private Shared Function StripNulls(bytOrg() As Byte) As String
        On Error Resume Next

        Dim ip As Integer
        StripNulls = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetString(bytOrg)
        ip = StripNulls.IndexOf(Chr(0))
        If (ip >= 0) Then StripNulls = StripNulls.Substring(0, ip)
    End Function

    ''' <summary>
    ''' Other child windows return 1 to keep looking. The first status bar found stops the
    ''' enumeration with 0 whether its text matched or not, and blnIntraNet is set only when its
    ''' joined text contains either zone word.
    ''' </summary>
    Private Shared Function EnumChildWindowsProc2(hWnd As Integer, lParam As Integer) As Integer
        On Error Resume Next

        Dim bytClass(64) As Byte
        Dim lBytesCopied As Long
        Dim i As Integer, strText As String

        lBytesCopied = GetClassName(hWnd, bytClass, UBound(bytClass))
        For i = 0 To UBound(ChkClassStsbar)
            If bytClass(i) <> ChkClassStsbar(i) Then
                EnumChildWindowsProc2 = 1
                Exit Function
            End If
        Next i
        strText = GetStatusBarText(hWnd)
        If (strText.IndexOf("イントラネット") < 0 And strText.IndexOf("インターネット") < 0) Then
            EnumChildWindowsProc2 = 0
            Exit Function
        End If
        blnIntraNet = True
        EnumChildWindowsProc2 = 0
    End Function

    ''' <summary>
    ''' Static children whose text is empty or contains '%' are passed over. The first other label
    ''' stops the enumeration and sets blnRecycler when it contains 'ごみ箱'. Non-Static children
    ''' return 1.
    ''' </summary>
    Private Shared Function EnumChildWindowsProc3(hWnd As Integer, lParam As Integer) As Integer
        On Error Resume Next

        Dim bytClass(64) As Byte
        Dim bytText(512) As Byte
        Dim lBytesCopied As Long
        Dim i As Integer, strText As String

        lBytesCopied = GetClassName(hWnd, bytClass, UBound(bytClass))
        For i = 0 To UBound(ChkClassStatic)
            If bytClass(i) <> ChkClassStatic(i) Then
                EnumChildWindowsProc3 = 1
                Exit Function
            End If
        Next i
        lBytesCopied = SendMessage(hWnd, WM_GETTEXT, UBound(bytText), bytText)
        strText = StripNulls(bytText)
        If strText.Length > 0 AndAlso strText.IndexOf("%") < 0 Then
            If strText.IndexOf("ごみ箱") >= 0 Then
                blnRecycler = True
            End If
            EnumChildWindowsProc3 = 0
            Exit Function
        End If

        EnumChildWindowsProc3 = 1
    End Function


    ''' <summary>
    ''' SB_GETPARTS with a null array returns the part count, and the parts are joined with commas,
    ''' empty ones included: parts 'A', '' and 'B' give 'A,,B', and zero parts give ''.
    ''' </summary>
    Public Shared Function GetStatusBarText(ByVal hwnd As Integer) As String
        GetStatusBarText = ""
        On Error Resume Next

        Dim TextLength As Integer, lRet As Integer, idx As Integer
        Dim buf() As Byte

        ReDim buf(255)

        lRet = SendMessage2(hwnd, SB_GETPARTS, 0, 0)
        'ステータスバーの各領域から文字列を取得する。

        For idx = 0 To lRet - 1
            TextLength = SendMessage2(hwnd, SB_GETTEXTLENGTH, idx, 0)
            ' The low word of the SB_GETTEXTLENGTH reply is the length; the high word carries
            ' drawing-type flags.
            TextLength = TextLength And &HFFFF&
            If TextLength > 0 Then
                ' The status bar's process cannot read a pointer into this one, so the 256-byte
                ' buffer is passed through memory allocated in that process.
                SendMessageByVAEString(hwnd, SB_GETTEXT, idx, buf)
                GetStatusBarText = GetStatusBarText & StripNulls(buf)
            End If
            If idx < lRet - 1 Then
                GetStatusBarText = GetStatusBarText & ","
            End If
        Next
    End Function


    ''' <summary>
    ''' Status bar messages are offsets from WM_USER; the constant resolves even though it is
    ''' declared after them.
    ''' </summary>
    Private Const SB_GETPARTS = (WM_USER + 6) '// 0x0406
    Private Const SB_GETTEXT = (WM_USER + 2) '     // 0x0402
    Private Const SB_GETTEXTLENGTH = (WM_USER + 3)  '// 0x0403
    Private Const WM_USER = &H400

    ''' <summary>
    ''' Access rights and allocation flags used by SendMessageByVAEString to borrow memory in the
    ''' target process.
    ''' </summary>
    Private Const PROCESS_VM_OPERATION = &H8&
    Private Const PROCESS_VM_READ = &H10&
    Private Const PROCESS_VM_WRITE = &H20&
    Private Const MEM_RESERVE = &H2000&
    Private Const MEM_COMMIT = &H1000&
    Private Const MEM_RELEASE = &H8000&
    Private Const PAGE_READWRITE = &H4&

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function GetParent(ByVal hWnd As Integer) As Integer
    End Function

    <DllImport("user32", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function GetWindowThreadProcessId(ByVal hwnd As Integer, ByRef lplngProcessId As Integer) As Integer
    End Function

    <DllImport("kernel32", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function OpenProcess(ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal lngProcessId As Integer) As Integer
    End Function

    <DllImport("kernel32", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function CloseHandle(ByVal hObject As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function VirtualAllocEx(ByVal lngProcessH As Integer, ByVal lpAddress As Integer, ByVal dwSize As Integer, ByVal flAllocationType As Integer, ByVal flProtect As Integer) As Integer
    End Function

    <DllImport("kernel32", SetLastError:=True, CharSet:=CharSet.Ansi)> _
     Private Shared Function VirtualFreeEx(ByVal lngProcessH As Integer, ByVal lpAddress As Integer, ByVal dwSize As Integer, ByVal dwFreeType As Integer) As Integer
    End Function

    <DllImport("kernel32", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function ReadProcessMemory(ByVal lngProcessH As Integer, ByVal lpBaseAddress As Integer, ByVal lpBuffer() As Byte, ByVal nSize As Integer, ByVal lpNumberOfBytesWritten As Integer) As Integer
    End Function

    <DllImport("kernel32", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function WriteProcessMemory(ByVal lngProcessH As Integer, ByVal lpBaseAddress As Integer, ByVal lpBuffer() As Byte, ByVal nSize As Integer, ByVal lpNumberOfBytesWritten As Integer) As Integer
    End Function

    ''' <summary>
    ''' SendMessageA bound with an integer lParam, used for numeric arguments and for passing an
    ''' address in another process.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessageA", SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function SendMessage2(ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    ''' <summary>
    ''' Allocates lParam.Length bytes in the window's process, copies the buffer there, sends the
    ''' remote address, and copies the reply back into lParam. Returns SendMessage's result, or 0
    ''' when any step, cleanup included, fails; each failure path frees what was acquired before it.
    ''' </summary>
    Public Shared Function SendMessageByVAEString(ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam() As Byte) As Integer
        On Error Resume Next

        Dim hProcess As Integer, mAddress As Integer, ret As Integer, ProcessID As Integer

        GetWindowThreadProcessId(hwnd, ProcessID)
        hProcess = OpenProcess(PROCESS_VM_OPERATION Or PROCESS_VM_READ Or PROCESS_VM_WRITE, 0, ProcessID)
        If hProcess = 0 Then
            Return 0
        End If

        mAddress = VirtualAllocEx(hProcess, 0, lParam.Length, MEM_RESERVE Or MEM_COMMIT, PAGE_READWRITE)
        If mAddress = 0 Then
            SendMessageByVAEString = 0
            CloseHandle(hProcess)
            Exit Function
        End If

        ret = WriteProcessMemory(hProcess, mAddress, lParam, lParam.Length, 0)
        If ret = 0 Then
            SendMessageByVAEString = 0
            ' With MEM_RELEASE the size must be 0, and the whole region from VirtualAllocEx is
            ' freed.
            VirtualFreeEx(hProcess, mAddress, 0, MEM_RELEASE)
            CloseHandle(hProcess)
            Exit Function
        End If

        SendMessageByVAEString = SendMessage2(hwnd, wMsg, wParam, mAddress)

        ' The reply is copied back over the caller's array, which is how GetStatusBarText receives
        ' the text.
        ret = ReadProcessMemory(hProcess, mAddress, lParam, lParam.Length, 0)
        If ret = 0 Then
            SendMessageByVAEString = 0
            VirtualFreeEx(hProcess, mAddress, 0, MEM_RELEASE)
            CloseHandle(hProcess)
            Exit Function
        End If

        ret = VirtualFreeEx(hProcess, mAddress, 0, MEM_RELEASE)
        If ret = 0 Then
            SendMessageByVAEString = 0
        End If

        ret = CloseHandle(hProcess)
        If ret = 0 Then
            SendMessageByVAEString = 0
        End If

        Return SendMessageByVAEString

    End Function

End Class
