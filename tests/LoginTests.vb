Public Class LoginTests
    Inherits ServerTest

    <Fact>
    Public Sub ListLoginsPutsWindowsGroupsLast()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        mgrSa.CreateWindowsLogin("TESTDOM\ann")
        Assert.Equal("sa" & vbTab & "TESTDOM\ann" & vbTab & "BUILTIN\Administrators", mgrSa.ListLogins())
    End Sub

    <Fact>
    Public Sub CreateSQLLoginAddsALoginThatCanConnect()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        mgrSa.CreateSQLLogin("joe", "it's")
        Assert.Contains("joe", Split(mgrSa.ListLogins(), vbTab))
        Licensed().ConnectSQL(DataSource, "joe", "it's")
        AssertRaised(Sub() mgrSa.CreateSQLLogin("JOE", "x"))
        Assert.StartsWith("The login 'JOE' already exists.", mgrSa.LastErrorDescription)
    End Sub

    <Fact>
    Public Sub CreateWindowsLoginTakesOnlyADomainAccount()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        AssertRaised(Sub() mgrSa.CreateWindowsLogin("ann"))
        Assert.StartsWith("Windows NT user or group 'ann' not found. Check the name again.", mgrSa.LastErrorDescription)
    End Sub

    <Fact>
    Public Sub ChangeLoginPasswordReplacesThePassword()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        mgrSa.CreateSQLLogin("joe", "old")
        mgrSa.ChangeLoginPassword("joe", "new")
        Dim mgrJoe As MSDEManager = Licensed()
        AssertRaised(Sub() mgrJoe.ConnectSQL(DataSource, "joe", "old"))
        mgrJoe.ConnectSQL(DataSource, "joe", "new")
        Assert.True(mgrJoe.IsConnected)
    End Sub

    <Fact>
    Public Sub DropSQLLoginRevokesItsUsersFirst()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        mgrSa.CreateSQLLogin("joe", "pw")
        mgrSa.AddLoginToDatabaseRole("msdb", "db_datareader", "joe")
        mgrSa.DropSQLLogin("joe")
        Assert.Equal("sa" & vbTab & "BUILTIN\Administrators", mgrSa.ListLogins())
        Assert.Equal("", mgrSa.ListDatabaseRoles("msdb", "joe"))
    End Sub

    <Fact>
    Public Sub DropWindowsLoginRevokesItsUsersFirst()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        mgrSa.CreateWindowsLogin("TESTDOM\ann")
        mgrSa.AddLoginToDatabaseRole("tempdb", "db_datawriter", "TESTDOM\ann")
        mgrSa.DropWindowsLogin("TESTDOM\ann")
        Assert.Equal("sa" & vbTab & "BUILTIN\Administrators", mgrSa.ListLogins())
        Assert.Equal("", mgrSa.ListDatabaseRoles("tempdb", "TESTDOM\ann"))
    End Sub

    <Fact>
    Public Sub ServerRolesAreAddedListedAndDropped()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        mgrSa.CreateSQLLogin("joe", "pw")
        Assert.Equal("", mgrSa.ListALoginsServerRoles("joe"))
        mgrSa.AddLoginToServerRole("joe", "dbcreator")
        mgrSa.AddLoginToServerRole("joe", "diskadmin")
        Assert.Equal("diskadmin" & vbTab & "dbcreator", mgrSa.ListALoginsServerRoles("JOE"))
        mgrSa.DropLoginFromServerRole("joe", "diskadmin")
        Assert.Equal("dbcreator", mgrSa.ListALoginsServerRoles("joe"))
        AssertRaised(Sub() mgrSa.AddLoginToServerRole("joe", "owners"))
        Assert.StartsWith("'owners' is not a fixed server role.", mgrSa.LastErrorDescription)
    End Sub
End Class
