Public Class DatabaseTests
    Inherits ServerTest

    <Fact>
    Public Sub CreateDatabasePutsDefaultFilesInMastersFolder()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        mgrSa.CreateDatabase("Sales")
        Assert.Equal("master" & vbTab & "model" & vbTab & "msdb" & vbTab & "Sales" & vbTab & "tempdb", mgrSa.ListDatabases())
        Assert.True(File.Exists(Path.Combine(Folder, "Sales_data.mdf")))
        Assert.True(File.Exists(Path.Combine(Folder, "Sales_log.ldf")))
        AssertRaised(Sub() mgrSa.CreateDatabase("sales"))
        Assert.StartsWith("Database 'sales' already exists.", mgrSa.LastErrorDescription)
    End Sub

    <Fact>
    Public Sub CreateDatabaseTakesTheGivenFiles()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        mgrSa.CreateDatabase("Orders", "OrdersData", Folder & "/o.mdf", 2, 1, "OrdersLog", Folder & "/o.ldf")
        Assert.True(File.Exists(Path.Combine(Folder, "o.mdf")))
        Assert.True(File.Exists(Path.Combine(Folder, "o.ldf")))
    End Sub

    <Fact>
    Public Sub DropDatabaseRemovesItAndItsFiles()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        mgrSa.CreateDatabase("Sales")
        mgrSa.DropDatabase("Sales")
        Assert.DoesNotContain("Sales", Split(mgrSa.ListDatabases(), vbTab))
        Assert.False(File.Exists(Path.Combine(Folder, "Sales_data.mdf")))
    End Sub

    <Fact>
    Public Sub RestoreDatabaseBringsBackABackup()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        Dim strBackup As String = Folder & "/sales.bak"
        mgrSa.CreateDatabase("Sales")
        mgrSa.CreateDatabaseRole("Sales", "clerks")
        mgrSa.BackupDatabase("Sales", strBackup)
        mgrSa.DropDatabase("Sales")
        mgrSa.RestoreDatabase("Sales", strBackup)
        Assert.Contains("clerks", Split(mgrSa.ListDatabaseRoles("Sales"), vbTab))
        ' Under another name the backup's logical names must be given.
        AssertRaised(Sub() mgrSa.RestoreDatabase("Sales2", strBackup))
        Assert.StartsWith("Logical file 'Sales2_data' is not part of database 'Sales2'.", mgrSa.LastErrorDescription)
        mgrSa.RestoreDatabase("Sales2", strBackup, "Sales_data", Folder & "/s2.mdf", "Sales_log", Folder & "/s2.ldf")
        Assert.Contains("clerks", Split(mgrSa.ListDatabaseRoles("Sales2"), vbTab))
    End Sub

    <Fact>
    Public Sub DetachedDatabaseAttachesWithOrWithoutItsLog()
        Dim mgrSa As MSDEManager = ConnectedAsSa()
        Dim strData As String = Path.Combine(Folder, "Sales_data.mdf")
        Dim strLog As String = Path.Combine(Folder, "Sales_log.ldf")
        mgrSa.CreateDatabase("Sales")
        mgrSa.CreateDatabaseRole("Sales", "clerks")
        mgrSa.DetachDatabase("Sales")
        Assert.DoesNotContain("Sales", Split(mgrSa.ListDatabases(), vbTab))
        mgrSa.AttachDatabase("Sales", strData, strLog)
        Assert.Contains("clerks", Split(mgrSa.ListDatabaseRoles("Sales"), vbTab))
        mgrSa.DetachDatabase("Sales")
        File.Delete(strLog)
        mgrSa.AttachDatabase("Sales", strData)
        Assert.Contains("clerks", Split(mgrSa.ListDatabaseRoles("Sales"), vbTab))
        Assert.True(File.Exists(strLog))
    End Sub
End Class
