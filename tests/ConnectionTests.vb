Public Class ConnectionTests
    Inherits ServerTest

    <Fact>
    Public Sub ConnectSQLConnectsAndDisconnects()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        Assert.True(mgrSa.IsConnected)
        mgrSa.Disconnect()
        Assert.False(mgrSa.IsConnected)
    End Sub

    <Fact>
    Public Sub ConnectSQLWithAWrongPasswordIsRefused()
        Dim mgrSa As MSDEManager = Licensed()
        AssertRaised(Sub() mgrSa.ConnectSQL(DataSource, "sa", "wrong"))
        Assert.False(mgrSa.IsConnected)
        Assert.StartsWith("Login failed for user 'sa'.", mgrSa.LastErrorDescription)
    End Sub

    <Fact>
    Public Sub ConnectWindowsIsAcceptedOnceTheAccountIsGranted()
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", _
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/ntlm_user.txt"))
        Dim mgrWindows As MSDEManager = Licensed()
        AssertRaised(Sub() mgrWindows.ConnectWindows(DataSource))
        Assert.StartsWith("Login failed for user 'TESTDOM\tester'.", mgrWindows.LastErrorDescription)
        ConnectedAsSa().CreateWindowsLogin("TESTDOM\tester")
        ' SqlClient repeats a pool's failed open for a while unless the pools are cleared.
        System.Data.SqlClient.SqlConnection.ClearAllPools()
        mgrWindows.ConnectWindows(DataSource)
        Assert.True(mgrWindows.IsConnected)
    End Sub

    <Fact>
    Public Sub ExecuteSQLRunsInTheCurrentDatabaseWithinTheTimeout()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        mgrSa.ExecuteSQL("USE [tempdb]")
        mgrSa.ExecuteSQL("EXEC sp_addrole 'auditors'")
        Assert.Contains("auditors", Split(mgrSa.ListDatabaseRoles("tempdb"), vbTab))
        Assert.DoesNotContain("auditors", Split(mgrSa.ListDatabaseRoles("master"), vbTab))
        ' The default of 30 seconds would let this finish.
        mgrSa.Timeout = 1
        AssertRaised(Sub() mgrSa.ExecuteSQL("WAITFOR DELAY '00:00:03'"))
    End Sub

    <Fact>
    Public Sub AFailedCommandIsRaisedAndReported()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        AssertRaised(Sub() mgrSa.ExecuteSQL("EXEC sp_nothing"))
        Assert.NotEqual(0L, mgrSa.LastErrorNumber)
        Assert.StartsWith("Could not find stored procedure 'sp_nothing'.", mgrSa.LastErrorDescription)
    End Sub
End Class
