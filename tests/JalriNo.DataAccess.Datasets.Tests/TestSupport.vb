' Shared by the 073 tests: a connection string that reaches no server, and calls into private helpers.
Friend Module TestSupport
    Friend Const ConnectionString As String = "Data Source=127.0.0.1;Initial Catalog=JalriNo;Integrated Security=False"

    Friend Function CallPrivate(ByVal Target As Object, ByVal Type As Type, ByVal Name As String, ParamArray Args As Object()) As Object
        Try
            Return Type.GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance).Invoke(Target, Args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function
End Module
