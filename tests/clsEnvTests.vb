<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class clsEnvTests
    Public Shared Function EnvFile() As String
        ' Joined without a separator, so BaseDirectory must end in one, which RunInAppBase
        ' provides.
        Return AppDomain.CurrentDomain.BaseDirectory & "Env\Env.xml"
    End Function

    <Fact>
    Public Sub MissingFileIsCreatedWithTheDefaults()
        RunInAppBase(Sub()
                         File.Delete(EnvFile)
                         clsEnv.initialize()
                         Assert.True(File.Exists(EnvFile))

                         ' Changed only in memory, so the next initialize reads the file back and
                         ' the default 100 returns.
                         clsEnv.Fields.DlgCheckTimer = 1
                         clsEnv.initialize()
                         Assert.Equal(100, clsEnv.Fields.DlgCheckTimer)
                         Assert.Equal("  <★☆(注意)ごみ箱に入る？？？☆★>", clsEnv.Fields.WarningMsg2(1))
                     End Sub)
    End Sub

    <Fact>
    Public Sub OlderVersionDateIsRaisedAndRewritten()
        RunInAppBase(Sub()
                         clsEnv.Fields.VersionDate = "20000101000000"
                         clsEnv.serialize()
                         ' The stored date is older than VersionDateOrg, so initialize raises it
                         ' and writes the file again.
                         clsEnv.initialize()
                         Assert.Equal(CStr(clsEnv.VersionDateOrg), clsEnv.Fields.VersionDate)
                         Assert.Contains("<VersionDate>20090701000003</VersionDate>", File.ReadAllText(EnvFile))
                     End Sub)
    End Sub

    <Fact>
    Public Sub UnreadableFileIsLoggedAndFieldsKept()
        RunInAppBase(Sub()
                         Dim traceLog As String = AppDomain.CurrentDomain.BaseDirectory & "Trace.log"
                         File.Delete(traceLog)
                         ' Written first so the Env folder exists before its file is overwritten
                         ' with text that is not XML.
                         clsEnv.serialize()
                         File.WriteAllText(EnvFile, "not xml")
                         clsEnv.Fields.WarningTimer = 7
                         ' Reading fails, so the error goes to Trace.log, the value set in memory
                         ' stays, and the bad file is left untouched.
                         clsEnv.initialize()
                         Assert.Equal(7, clsEnv.Fields.WarningTimer)
                         Assert.Contains("Deserialize Error:環境設定ファイル", File.ReadAllText(traceLog))
                         Assert.Equal("not xml", File.ReadAllText(EnvFile))
                     End Sub)
    End Sub
End Class
