' Decides whether the program may run by reading the first line of License.txt from the base
' directory, decrypting it with clsCriptDes3 when it starts with '***'. A full license key is
' accepted, and so is a start timestamp no more than EvaDays days old. When the file holds
' DefLicensekey and EvaFlag is not set, an evaluation starts: the encrypted current time is
' written back, and EvaFlag is saved through clsEnv.
Imports System.IO
Public Class clsLicense

    Public Const DefLicensekey As String = "20090701112233" 'ライセンスなし＆評価期間中の暗号化されていない文字列
    Public Const EvaDays As Integer = 7 '評価期間(日数)

    Public Const Licensekey1 As String = "DeleteWarning"
    Public Const LicenseDummy1 As String = "DeleteWarning#20090701"
    Public Const LicenseDummy2 As String = "112233#RalroLin........"
    Public Const LicenseDummy3 As String = "RalroLin#20090701......"
    Public Const Licensekey2 As String = "@RalroLin"

    Public Shared Licensekey As String = ""

    Public Shared Function LicCheck() As Boolean

        Dim mName As String, cName As String
        Dim RetBool As Boolean = True

        Dim trace As StackTrace = New StackTrace(False)
        mName = trace.GetFrame(0).GetMethod().ReflectedType.FullName
        cName = trace.GetFrame(0).GetMethod().Name

        Try
            System.IO.Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)

            Dim sReadStream As StreamReader = Nothing
            Try
                sReadStream = New StreamReader("License.txt", System.Text.Encoding.GetEncoding("Shift-JIS"))
                ' A missing file is swallowed and leaves Licensekey as it was. An empty file gives
                ' Nothing, so key.IndexOf throws and the outer handler returns False.
                Licensekey = sReadStream.ReadLine()
            Catch exp As Exception
            Finally
                If Not sReadStream Is Nothing Then sReadStream.Close()
            End Try

            Dim key As String = Licensekey
            If key.IndexOf("***") = 0 And key.Length > 3 Then
                key = key.Substring(3)
                key = clsCriptDes3.CryptDesStrs(key, False, "20050530")
            End If

            ' A matching full key returns True without any date check.
            If key = Licensekey1 & Licensekey2 Then
                RetBool = True
                Exit Try
            End If

            ' Once EvaFlag is set, DefLicensekey no longer starts a period; its 14 characters then
            ' fail the length check below.
            If Not clsEnv.Fields.EvaFlag And key = DefLicensekey Then
                key = Now.ToString("yyyy/MM/dd HH:mm:ss")
                Licensekey = "***" & clsCriptDes3.CryptDesStrs(key, True, "20050530")

                Dim sSaveStream As StreamWriter = Nothing
                Try
                    sSaveStream = New StreamWriter("License.txt", False, System.Text.Encoding.GetEncoding("Shift-JIS"))
                    sSaveStream.WriteLine(Licensekey)
                Catch exp As Exception
                Finally
                    If Not sSaveStream Is Nothing Then sSaveStream.Close()
                End Try

                clsEnv.Fields.EvaFlag = True
                clsEnv.serialize()
            End If

            ' key must be a 19-character timestamp no later than now and no earlier than now minus
            ' EvaDays: a period started three days ago passes, and one started eight days ago
            ' fails. Just after an evaluation starts, key holds the current time and passes.
            If key.Length = "yyyy/MM/dd HH:mm:ss".Length AndAlso IsDate(key) Then
                If Now >= CDate(key) And Now.AddDays(-EvaDays) <= CDate(key) Then
                    RetBool = True
                Else
                    RetBool = False
                End If
            Else
                RetBool = False
            End If

        Catch exp As Exception
            WriteTraceLog(mName & "." & cName, exp)
            RetBool = False
        End Try

        Return RetBool

    End Function

End Class
