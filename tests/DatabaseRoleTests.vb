Public Class DatabaseRoleTests
    Inherits ServerTest

    <Fact>
    Public Sub ListDatabaseRolesGivesTheFixedAndOwnRoles()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        mgrSa.CreateDatabaseRole("msdb", "clerks")
        Assert.Equal(Join({"clerks", "db_accessadmin", "db_backupoperator", "db_datareader", "db_datawriter", _
            "db_ddladmin", "db_denydatareader", "db_denydatawriter", "db_owner", "db_securityadmin", "public"}, vbTab), _
            mgrSa.ListDatabaseRoles("msdb"))
        AssertRaised(Sub() mgrSa.CreateDatabaseRole("msdb", "Clerks"))
        Assert.StartsWith("User or role 'Clerks' already exists in the current database.", mgrSa.LastErrorDescription)
    End Sub

    <Fact>
    Public Sub ListDatabaseRolesOfALoginLooksInThatDatabase()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        mgrSa.CreateSQLLogin("joe", "pw")
        mgrSa.CreateDatabaseRole("msdb", "clerks")
        mgrSa.AddLoginToDatabaseRole("msdb", "clerks", "joe")
        mgrSa.AddLoginToDatabaseRole("master", "db_datareader", "joe")
        mgrSa.ExecuteSQL("USE [master]")
        Assert.Equal("clerks", mgrSa.ListDatabaseRoles("msdb", "joe"))
        Assert.Equal("", mgrSa.ListDatabaseRoles("tempdb", "joe"))
    End Sub

    <Fact>
    Public Sub DropDatabaseRoleRemovesItsMembersFirst()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        mgrSa.CreateSQLLogin("joe", "pw")
        mgrSa.CreateDatabaseRole("msdb", "clerks")
        mgrSa.AddLoginToDatabaseRole("msdb", "clerks", "joe")
        mgrSa.DropDatabaseRole("msdb", "clerks")
        Assert.DoesNotContain("clerks", Split(mgrSa.ListDatabaseRoles("msdb"), vbTab))
    End Sub

    <Fact>
    Public Sub LoginsAreAddedToAndDroppedFromDatabaseRoles()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        mgrSa.CreateSQLLogin("joe", "pw")
        mgrSa.AddLoginToDatabaseRole("msdb", "db_datareader", "joe")
        Assert.Equal("db_datareader", mgrSa.ListDatabaseRoles("msdb", "joe"))
        mgrSa.DropLoginFromDatabaseRole("msdb", "db_datareader", "joe")
        Assert.Equal("", mgrSa.ListDatabaseRoles("msdb", "joe"))
        mgrSa.AddLoginToDatabaseRole("msdb", "db_datawriter", "joe")
        Assert.Equal("db_datawriter", mgrSa.ListDatabaseRoles("msdb", "joe"))
    End Sub
End Class
