''' <summary>
''' Under Mono the test host's BaseDirectory lacks the trailing separator that a started program's
''' has, and that clsEnv joins its paths to. RunInAppBase runs a test body in a domain that has it,
''' with fresh shared fields as at a start, and fails with the body's exception text.
''' </summary>
Public Module AppBase
    Public Class Runner
        Inherits MarshalByRefObject
        Public Function Run(ByVal body As Action) As String
            Try
                body()
                Return Nothing
            Catch exp As Exception
                Return exp.ToString()
            End Try
        End Function
    End Class

    Public Sub RunInAppBase(ByVal body As Action)
        Dim dom As AppDomain = AppDomain.CreateDomain("AppBase", Nothing, AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/", Nothing, False)
        Try
            Dim err As String = CType(dom.CreateInstanceAndUnwrap(GetType(Runner).Assembly.FullName, GetType(Runner).FullName), Runner).Run(body)
            If err IsNot Nothing Then Throw New Xunit.Sdk.XunitException(err)
        Finally
            AppDomain.Unload(dom)
        End Try
    End Sub
End Module
