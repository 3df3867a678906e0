''' <summary>
''' Checks clsLicense.LicCheck against License.txt, which WriteLicense saves in Shift-JIS with a
''' line end. The default key is accepted once: the check rewrites the file to text starting with
''' ***, marks evaluation in the settings, and refuses the default key afterwards.
''' </summary>
Public Class clsLicenseTests
    Private Shared Sub WriteLicense(ByVal key As String)
        File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "License.txt", key & vbCrLf, System.Text.Encoding.GetEncoding("Shift-JIS"))
    End Sub

    <Fact>
    Public Sub DefaultKeyStartsTheEvaluationOnce()
        RunInAppBase(Sub()
                         WriteLicense(clsLicense.DefLicensekey)
                         Assert.True(clsLicense.LicCheck())
                         Assert.StartsWith("***", File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "License.txt"))
                         ' Fresh fields followed by initialize, so EvaFlag comes from the saved
                         ' settings and not from memory.
                         clsEnv.Fields = New clsEnv.clsEnvF()
                         clsEnv.initialize()
                         Assert.True(clsEnv.Fields.EvaFlag)
                         Assert.True(clsLicense.LicCheck())

                         WriteLicense(clsLicense.DefLicensekey)
                         Assert.False(clsLicense.LicCheck())
                     End Sub)
    End Sub

    <Fact>
    Public Sub EvaluationEndsAfterSevenDays()
        RunInAppBase(Sub()
                         ' An evaluation stamp in the same form of *** plus Triple DES Base64,
                         ' dated eight days back.
                         WriteLicense("***" & clsCriptDes3.CryptDesStrs(Now.AddDays(-8).ToString("yyyy/MM/dd HH:mm:ss"), True, "20050530"))
                         Assert.False(clsLicense.LicCheck())
                     End Sub)
    End Sub

    <Fact>
    Public Sub MissingLicenseFileFails()
        RunInAppBase(Sub()
                         File.Delete(AppDomain.CurrentDomain.BaseDirectory & "License.txt")
                         Assert.False(clsLicense.LicCheck())
                     End Sub)
    End Sub
End Class
