Imports System.IO
Imports System.Xml.Serialization
Public Class clsEnv
    Private Const FLD_SETTINGS As String = "Env"
    Private Const FIL_SETTINGS As String = "Env.xml"

    Public Const VersionDateOrg As Long = 20090701000003

    ''' <summary>
    ''' Starts with the defaults below, so the settings remain usable when deserialize fails before
    ''' its assignment.
    ''' </summary>
    Public Shared Fields As New clsEnvF()
    Public Class clsEnvF

        Public EvaFlag As Boolean = False
        Public DlgCheckTimer As Integer = 100
        Public WarningTimer As Integer = 500
        Public RecyclerTimer As Integer = 5000
        ''' <summary>
        ''' clsEnumDlg copies these into slots 5 and 6 of its dialog records: WarningMsg1 for
        ''' Explorer-owned dialogs and WarningMsg2 for desktop-owned ones.
        ''' </summary>
        Public WarningMsg1 As String() = New String() {"  <☆★(注意)ごみ箱に入りません★☆>", "  <★☆(注意)ごみ箱に入りません☆★>"}
        Public WarningMsg2 As String() = New String() {"  <☆★(注意)ごみ箱に入る？？？★☆>", "  <★☆(注意)ごみ箱に入る？？？☆★>"}
        ''' <summary>
        ''' Stored as a String, but deserialize compares it numerically with VersionDateOrg.
        ''' </summary>
        Public VersionDate As String = VersionDateOrg

        ''' <summary>
        ''' XmlSerializer needs a public parameterless constructor, and fields missing from the XML
        ''' keep these defaults.
        ''' </summary>
        Public Sub New()
        End Sub
    End Class

    Public Shared Sub initialize()

        Call deserialize()

    End Sub

    Public Shared Sub serialize()

        Dim sPath As String = System.AppDomain.CurrentDomain.BaseDirectory
        Dim msg As String
        Dim fn As String = sPath & "Env\Env.xml"

        Try
            ' Makes the relative FLD_SETTINGS folder resolve under the base directory; fn itself
            ' is already absolute.
            System.IO.Directory.SetCurrentDirectory(sPath)
            If IO.Directory.Exists(FLD_SETTINGS) = False Then
                IO.Directory.CreateDirectory(FLD_SETTINGS)
            End If

            ' Overwrites any existing file using the system default ANSI encoding, which
            ' deserialize also reads with.
            Dim myStreamWriter As StreamWriter = New StreamWriter(fn, False, System.Text.Encoding.Default)
            Try
                Dim mySerializer As New XmlSerializer(GetType(clsEnvF))
                ' シリアル化し、XMLファイルに書き込む。
                mySerializer.Serialize(myStreamWriter, Fields)
            Catch exp As Exception
                msg = "環境設定ファイル(" & fn & ")の書き込みに失敗しました。"
                WriteTraceLog("Serialize Error:" & msg, Nothing)
                WriteTraceLog("Serialize Error:" & exp.Message, Nothing)
                Throw New Exception(msg, exp)
            Finally
                myStreamWriter.Close()
            End Try
        Catch exp As Exception
            ' Callers receive an Exception that carries this message, with the cause as its inner
            ' exception.
            msg = "環境設定ファイル(" & fn & ")の書き込みに失敗しました。"
            WriteTraceLog("Serialize Error:" & msg, Nothing)
            WriteTraceLog("Serialize Error:" & exp.Message, Nothing)
            Throw New Exception(msg, exp)
        End Try
    End Sub

    Public Shared Sub deserialize()

        Dim sPath As String = System.AppDomain.CurrentDomain.BaseDirectory
        Dim msg As String
        Dim fn As String = sPath & "Env\Env.xml"

        Try
            System.IO.Directory.SetCurrentDirectory(sPath)
            ' A missing file or folder raises its exception here, outside the inner Try, so it
            ' reaches the matching handlers below.
            Dim myStreamReader As StreamReader = New StreamReader(fn, System.Text.Encoding.Default)
            Try
                Dim mySerializer As New XmlSerializer(GetType(clsEnvF))
                'XMLファイルから読み込み、デシリアライズする。
                Fields = CType(mySerializer.Deserialize(myStreamReader), clsEnvF)
            Catch exp As Exception
                msg = "環境設定ファイル(" & fn & ")の読み込みに失敗しました。"
                WriteTraceLog("Deserialize Error:" & msg, Nothing)
                WriteTraceLog("Deserialize Error:" & exp.Message, Nothing)
                ' Rethrown to the general handler below, which logs it and returns with Fields
                ' unchanged.
                Throw New Exception(msg, exp)
            Finally
                myStreamReader.Close()
            End Try

            If Fields.VersionDate < VersionDateOrg Then
                Fields.VersionDate = VersionDateOrg
                Call serialize()
            End If

        Catch exp As FileNotFoundException
            ' An exception thrown by serialize here is not caught by the sibling handlers and
            ' propagates out of deserialize.
            Call serialize()
            msg = "環境設定ファイル(" & fn & ")を作成しました。"
            WriteTraceLog("Deserialize Info:" & msg, Nothing)
        Catch exp As DirectoryNotFoundException
            Call serialize()
            msg = "環境設定ファイル(" & fn & ")を作成しました。"
            WriteTraceLog("Deserialize Info:" & msg, Nothing)
        Catch exp As Exception
            ' Other read errors are only logged, and deserialize returns normally with the current
            ' Fields.
            msg = "環境設定ファイル(" & fn & ")の読み込みに失敗しました。"
            WriteTraceLog("Deserialize Error:" & msg, Nothing)
            WriteTraceLog("Deserialize Error:" & exp.Message, Nothing)
        End Try
    End Sub

End Class
