' Part of the MSDEServer stand-in (see Server.vb): its catalog of logins, fixed server roles and databases,
' and the statements MSDEManager sends, run against it. Database, log and backup files are in the
' stand-in's own plain text format. In every path it is given, \ is read as /.
Public Class Catalog
    Public ReadOnly WindowsAccount As String
    ' Login name -> password, Nothing for a Windows login
    Private ReadOnly mdicLogins As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mdicServerRoles As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mdicDatabases As New Dictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly SystemDatabases() As String = {"master", "model", "msdb", "tempdb"}
    ' A statement's tokens: a quoted string, a bracketed name, <>, .., a word or @name, or any other character
    Public Const TokenPattern As String = "'([^']|'')*'|\[([^\]]|\]\])*\]|<>|\.\.|[@\w\\]+|\S"
    ' Each procedure's parameters in their order
    Private Shared ReadOnly Parameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From { _
        {"sp_addlogin", "loginame passwd"}, {"sp_grantlogin", "loginame"}, {"sp_droplogin", "loginame"}, _
        {"sp_revokelogin", "loginame"}, {"sp_password", "old new loginame"}, _
        {"sp_addsrvrolemember", "loginame rolename"}, {"sp_dropsrvrolemember", "loginame rolename"}, _
        {"sp_helpsrvrolemember", "srvrolename"}, {"sp_helprolemember", "rolename"}, _
        {"sp_addrole", "rolename"}, {"sp_droprole", "rolename"}, {"sp_grantdbaccess", "loginame"}, _
        {"sp_revokedbaccess", "name_in_db"}, {"sp_addrolemember", "rolename membername"}, _
        {"sp_droprolemember", "rolename membername"}, {"sp_detach_db", "dbname"}, _
        {"sp_attach_db", "dbname filename1 filename2"}, {"sp_attach_single_file_db", "dbname physname"}}

    Public Sub New(ByVal DataFolder As String, ByVal SaPassword As String, ByVal WindowsAccount As String)
        Me.WindowsAccount = WindowsAccount
        mdicLogins("sa") = SaPassword
        mdicLogins("BUILTIN\Administrators") = Nothing
        For Each strRole As String In Split("sysadmin securityadmin serveradmin setupadmin processadmin diskadmin dbcreator bulkadmin")
            mdicServerRoles(strRole) = NewSet()
        Next
        mdicServerRoles("sysadmin").UnionWith(mdicLogins.Keys)
        For Each strName As String In SystemDatabases
            Dim strFile As String = (DataFolder.TrimEnd("/"c) & "/" & strName).Replace("/", "\")
            mdicDatabases(strName) = NewDatabase(strName, strName & "_data", strFile & ".mdf", _
                strName & "_log", strFile & ".ldf")
        Next
    End Sub

    Public Function Authenticate(ByVal Name As String, ByVal Password As String, _
                                    ByVal Integrated As Boolean) As Boolean
        SyncLock Me
            ' An integrated sign-in succeeds in this stub only when the account itself is a login
            ' with no password. SQL Server also admits a Windows account through a group login it
            ' belongs to, such as BUILTIN\Administrators.
            Return mdicLogins.ContainsKey(Name) AndAlso If(Integrated, mdicLogins(Name) Is Nothing, _
                mdicLogins(Name) IsNot Nothing AndAlso mdicLogins(Name) = Password)
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs one statement for Session. Returns its rows, or Nothing for a statement that returns none.
    ''' A refusal is thrown as a SqlError.
    ''' </summary>
    Public Function Execute(ByVal Session As Session, ByVal Statement As String) As Table
        Dim lstTokens As List(Of String) = (From m As Match In Regex.Matches(Statement, TokenPattern) _
            Select m.Value).ToList()
        Dim strVerb As String = Word(lstTokens, 0) & If(Word(lstTokens, 1) = "database", " database", "")
        If strVerb = "waitfor" Then
            ' WAITFOR TIME is read in this stub as a length of time to sleep, unlike SQL Server,
            ' which waits until that time of day.
            Threading.Thread.Sleep(TimeSpan.Parse(Value(lstTokens(2))))
            Return Nothing
        End If
        SyncLock Me
            Select Case strVerb
                Case "use"
                    Session.Database = Find(Value(lstTokens(1))).Name
                Case "select"
                    Return SelectRows(Session.Database, lstTokens)
                Case "exec"
                    Return RunProcedure(Session.Database, lstTokens)
                Case "create database"
                    CreateDatabase(lstTokens)
                Case "drop database"
                    DropDatabase(Value(lstTokens(2)))
                Case "backup database"
                    WriteDatabase(Find(Value(lstTokens(2))), Values(lstTokens, "disk", 2)(0))
                Case "restore database"
                    RestoreDatabase(lstTokens)
                Case Else
                    Throw New SqlError(170, "Line 1: Incorrect syntax near '" & lstTokens(0) & "'.")
            End Select
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' SELECT column FROM [db..]table [AS alias] [WHERE column =|&lt;&gt; value] [ORDER BY column,...]
    ''' </summary>
    Private Function SelectRows(ByVal DatabaseName As String, ByVal Tokens As List(Of String)) As Table
        ' Aliases are dropped: sd.name is read as name.
        For intToken As Integer = Tokens.Count - 2 To 0 Step -1
            If Tokens(intToken + 1) = "." Then Tokens.RemoveRange(intToken, 2)
        Next
        Dim strColumn As String = Value(Tokens(1))
        Dim intAt As Integer = 3
        If Word(Tokens, 4) = ".." Then
            DatabaseName = Value(Tokens(3))
            intAt = 5
        End If
        Dim lstRows As List(Of Dictionary(Of String, String)) = Rows(DatabaseName, Word(Tokens, intAt))
        intAt += If(Word(Tokens, intAt + 1) = "as", 3, 1)
        If Word(Tokens, intAt) = "where" Then
            Dim strWhere As String = Value(Tokens(intAt + 1))
            Dim strValue As String = Value(Tokens(intAt + 3))
            Dim boolEqual As Boolean = Tokens(intAt + 2) = "="
            lstRows = lstRows.Where(Function(r) String.Equals(r(strWhere), strValue, _
                StringComparison.OrdinalIgnoreCase) = boolEqual).ToList()
            intAt += 4
        End If
        If Word(Tokens, intAt) = "order" Then
            ' ORDER BY a,b sorts by b, then stably by a.
            For intToken As Integer = Tokens.Count - 1 To intAt + 2 Step -2
                Dim strKey As String = Value(Tokens(intToken))
                lstRows = lstRows.OrderBy(Function(r) r(strKey), StringComparer.OrdinalIgnoreCase).ToList()
            Next
        End If
        Return New Table({strColumn}, From r In lstRows Select New String() {r(strColumn)})
    End Function

    Private Function Rows(ByVal DatabaseName As String, ByVal TableName As String) As List(Of Dictionary(Of String, String))
        Select Case TableName
            Case "syslogins"
                ' Windows accounts of the BUILTIN domain are local groups.
                Return (From l In mdicLogins.Keys Select Row("name", l, "loginname", l, _
                    "isntgroup", If(l.StartsWith("BUILTIN\", StringComparison.OrdinalIgnoreCase), "1", "0"))).ToList()
            Case "sysdatabases"
                Return (From d In mdicDatabases.Values Select Row("name", d.Name, "filename", d.DataFile)).ToList()
            Case "sysusers"
                Dim dbFrom As Database = Find(DatabaseName)
                Return (From u In dbFrom.Users Select Row("name", u, "issqlrole", "0")).Concat( _
                    From r In dbFrom.Roles.Keys Select Row("name", r, "issqlrole", "1")).ToList()
        End Select
        Throw New SqlError(208, "Invalid object name '" & TableName & "'.")
    End Function

    Private Function RunProcedure(ByVal DatabaseName As String, ByVal Tokens As List(Of String)) As Table
        Dim strProcedure As String = Value(Tokens(1)).ToLowerInvariant()
        If Not Parameters.ContainsKey(strProcedure) Then
            Throw New SqlError(2812, "Could not find stored procedure '" & Value(Tokens(1)) & "'.")
        End If
        ' Arguments come by position, or as @name = value, separated by commas.
        Dim strNames() As String = Split(Parameters(strProcedure))
        Dim dicArgs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim intToken As Integer = 2
        For intPosition As Integer = 0 To strNames.Length - 1
            If intToken >= Tokens.Count Then Exit For
            If Tokens(intToken).StartsWith("@") Then
                dicArgs(Tokens(intToken).Substring(1)) = Value(Tokens(intToken + 2))
                intToken += 4
            Else
                dicArgs(strNames(intPosition)) = Value(Tokens(intToken))
                intToken += 2
            End If
        Next
        Dim Arg As Func(Of String, String) = Function(n) If(dicArgs.ContainsKey(n), dicArgs(n), Nothing)
        Dim strLogin As String = Arg("loginame")
        Dim strRole As String = Arg("rolename")
        Dim dbCurrent As Database = Find(DatabaseName)
        ' No procedure in this stub checks the caller's permissions. SQL Server allows these only
        ' to members of roles such as sysadmin, securityadmin or db_owner.
        Select Case strProcedure
            Case "sp_addlogin"
                If mdicLogins.ContainsKey(strLogin) Then
                    Throw New SqlError(15025, "The login '" & strLogin & "' already exists.")
                End If
                mdicLogins(strLogin) = If(Arg("passwd"), "")
            Case "sp_grantlogin"
                ' Only the backslash is checked in this stub. SQL Server resolves the name against
                ' Windows and refuses an account it cannot find.
                If Not strLogin.Contains("\") Then
                    Throw New SqlError(15401, "Windows NT user or group '" & strLogin & "' not found. Check the name again.")
                End If
                mdicLogins(strLogin) = Nothing
            Case "sp_droplogin", "sp_revokelogin"
                ' The sa login can be dropped in this stub. SQL Server refuses to drop it.
                CheckLogin(strLogin)
                If mdicDatabases.Values.Any(Function(d) d.Users.Contains(strLogin)) Then
                    Throw New SqlError(15175, "Login '" & strLogin & "' is aliased or mapped to a user in one or " _
                        & "more database(s). Drop the user or alias before dropping the login.")
                End If
                mdicLogins.Remove(strLogin)
                For Each setMembers As HashSet(Of String) In mdicServerRoles.Values
                    setMembers.Remove(strLogin)
                Next
            Case "sp_password"
                CheckLogin(strLogin)
                ' The old password is ignored in this stub. SQL Server checks it unless the caller
                ' is a sysadmin.
                mdicLogins(strLogin) = Arg("new")
            Case "sp_addsrvrolemember", "sp_dropsrvrolemember"
                CheckLogin(strLogin)
                If Not mdicServerRoles.ContainsKey(strRole) Then
                    Throw New SqlError(15402, "'" & strRole & "' is not a fixed server role.")
                End If
                If strProcedure = "sp_addsrvrolemember" Then
                    mdicServerRoles(strRole).Add(strLogin)
                Else
                    mdicServerRoles(strRole).Remove(strLogin)
                End If
            Case "sp_helpsrvrolemember"
                ' The srvrolename argument is ignored in this stub, so every fixed server role is
                ' listed. SQL Server lists only the named role's members when a role is given.
                Return New Table({"ServerRole", "MemberName"}, _
                    From r In mdicServerRoles, m In r.Value Select New String() {r.Key, m})
            Case "sp_helprolemember"
                If strRole IsNot Nothing Then CheckRole(dbCurrent, strRole)
                Return New Table({"DbRole", "MemberName"}, _
                    From r In dbCurrent.Roles Where strRole Is Nothing OrElse _
                        String.Equals(r.Key, strRole, StringComparison.OrdinalIgnoreCase) _
                    From m In r.Value Select New String() {r.Key, m})
            Case "sp_addrole"
                CheckNewName(dbCurrent, strRole)
                dbCurrent.Roles(strRole) = NewSet()
            Case "sp_droprole"
                ' A fixed database role such as db_datareader can be dropped in this stub once it
                ' is empty. SQL Server never drops fixed roles.
                CheckRole(dbCurrent, strRole)
                If dbCurrent.Roles(strRole).Count > 0 Then
                    Throw New SqlError(15144, "The role has members. It must be empty before it can be dropped.")
                End If
                dbCurrent.Roles.Remove(strRole)
            Case "sp_grantdbaccess"
                CheckLogin(strLogin)
                CheckNewName(dbCurrent, strLogin)
                ' The user always takes the login's name in this stub. SQL Server's
                ' sp_grantdbaccess can give the user another name through name_in_db.
                dbCurrent.Users.Add(strLogin)
            Case "sp_revokedbaccess"
                Dim strUser As String = Arg("name_in_db")
                ' The dbo user can be removed in this stub. SQL Server refuses to drop dbo.
                If Not dbCurrent.Users.Remove(strUser) Then
                    Throw New SqlError(15008, "User '" & strUser & "' does not exist in the current database.")
                End If
                For Each setMembers As HashSet(Of String) In dbCurrent.Roles.Values
                    setMembers.Remove(strUser)
                Next
            Case "sp_addrolemember", "sp_droprolemember"
                CheckRole(dbCurrent, strRole)
                Dim strMember As String = Arg("membername")
                If Not dbCurrent.Users.Contains(strMember) AndAlso Not dbCurrent.Roles.ContainsKey(strMember) Then
                    Throw New SqlError(15410, "User or role '" & strMember & "' does not exist in this database.")
                End If
                If strProcedure = "sp_addrolemember" Then
                    dbCurrent.Roles(strRole).Add(strMember)
                Else
                    dbCurrent.Roles(strRole).Remove(strMember)
                End If
            Case "sp_detach_db"
                ' The data file keeps what an attach needs; both files stay.
                Dim dbDetach As Database = Find(Arg("dbname"))
                WriteDatabase(dbDetach, dbDetach.DataFile)
                mdicDatabases.Remove(dbDetach.Name)
            Case "sp_attach_db", "sp_attach_single_file_db"
                AttachDatabase(Arg("dbname"), If(Arg("filename1"), Arg("physname")), Arg("filename2"))
        End Select
        Return Nothing
    End Function

    Private Sub CreateDatabase(ByVal Tokens As List(Of String))
        Dim strName As String = Value(Tokens(2))
        Dim lstNames As List(Of String) = Values(Tokens, "name", 2)
        Dim lstFiles As List(Of String) = Values(Tokens, "filename", 2)
        If mdicDatabases.ContainsKey(strName) Then
            Throw New SqlError(1801, "Database '" & strName & "' already exists.")
        End If
        ' In this stub CREATE DATABASE needs NAME and FILENAME for both the data file and the log
        ' file, or the list indexing fails. SQL Server also creates a database from defaults when
        ' they are left out.
        Dim dbNew As Database = NewDatabase(strName, lstNames(0), lstFiles(0), lstNames(1), lstFiles(1))
        WriteFiles(dbNew)
        mdicDatabases(strName) = dbNew
    End Sub

    Private Sub DropDatabase(ByVal Name As String)
        If Not mdicDatabases.ContainsKey(Name) Then
            Throw New SqlError(3701, "Cannot drop the database '" & Name & "', because it does not exist in the system catalog.")
        End If
        If SystemDatabases.Contains(Name, StringComparer.OrdinalIgnoreCase) Then
            Throw New SqlError(3708, "Cannot drop the database '" & Name & "' because it is a system database.")
        End If
        File.Delete(LocalPath(mdicDatabases(Name).DataFile))
        File.Delete(LocalPath(mdicDatabases(Name).LogFile))
        mdicDatabases.Remove(Name)
    End Sub

    ''' <summary>
    ''' RESTORE DATABASE [x] FROM DISK = 'backup' WITH MOVE 'logical' TO 'path', ... An existing database
    ''' of that name is replaced.
    ''' </summary>
    Private Sub RestoreDatabase(ByVal Tokens As List(Of String))
        Dim dbRestore As Database = ReadDatabase(Value(Tokens(2)), Values(Tokens, "disk", 2)(0))
        Dim lstLogical As List(Of String) = Values(Tokens, "move", 1)
        Dim lstTargets As List(Of String) = Values(Tokens, "move", 3)
        For intMove As Integer = 0 To lstLogical.Count - 1
            If String.Equals(lstLogical(intMove), dbRestore.DataName, StringComparison.OrdinalIgnoreCase) Then
                dbRestore.DataFile = lstTargets(intMove)
            ElseIf String.Equals(lstLogical(intMove), dbRestore.LogName, StringComparison.OrdinalIgnoreCase) Then
                dbRestore.LogFile = lstTargets(intMove)
            Else
                Throw New SqlError(3234, "Logical file '" & lstLogical(intMove) & "' is not part of database '" _
                    & dbRestore.Name & "'. Use RESTORE FILELISTONLY to list the logical file names.")
            End If
        Next
        WriteFiles(dbRestore)
        mdicDatabases(dbRestore.Name) = dbRestore
    End Sub

    ''' <summary>
    ''' With no LogFile, a new log file is made beside the data file.
    ''' </summary>
    Private Sub AttachDatabase(ByVal Name As String, ByVal DataFile As String, ByVal LogFile As String)
        If mdicDatabases.ContainsKey(Name) Then
            Throw New SqlError(1801, "Database '" & Name & "' already exists.")
        End If
        Dim dbAttach As Database = ReadDatabase(Name, DataFile)
        dbAttach.DataFile = DataFile
        If LogFile Is Nothing Then
            dbAttach.LogFile = Path.GetDirectoryName(LocalPath(DataFile)) & "/" & dbAttach.LogName & ".ldf"
            WriteFiles(dbAttach)
        ElseIf File.Exists(LocalPath(LogFile)) Then
            dbAttach.LogFile = LogFile
        Else
            Throw DeviceError(LogFile)
        End If
        mdicDatabases(Name) = dbAttach
    End Sub

    ''' <summary>
    ''' The data file and a log file, which holds nothing.
    ''' </summary>
    Private Shared Sub WriteFiles(ByVal Source As Database)
        WriteDatabase(Source, Source.DataFile)
        WriteFile(Source.LogFile, {"MSDEServer stand-in log file"})
    End Sub

    Private Shared Sub WriteDatabase(ByVal Source As Database, ByVal FileName As String)
        Dim lstLines As New List(Of String) From {"MSDEServer stand-in database file", _
            Join({"data", Source.DataName, Source.DataFile}, vbTab), Join({"log", Source.LogName, Source.LogFile}, vbTab)}
        lstLines.AddRange(From u In Source.Users Select "user" & vbTab & u)
        lstLines.AddRange(From r In Source.Roles Select Join({"role", r.Key}.Concat(r.Value).ToArray(), vbTab))
        WriteFile(FileName, lstLines)
    End Sub

    Private Shared Function ReadDatabase(ByVal Name As String, ByVal FileName As String) As Database
        If Not File.Exists(LocalPath(FileName)) Then Throw DeviceError(FileName)
        Dim dbRead As New Database With {.Name = Name}
        For Each strLine As String In File.ReadAllLines(LocalPath(FileName)).Skip(1)
            Dim strFields() As String = Split(strLine, vbTab)
            Select Case strFields(0)
                Case "data"
                    dbRead.DataName = strFields(1)
                    dbRead.DataFile = strFields(2)
                Case "log"
                    dbRead.LogName = strFields(1)
                    dbRead.LogFile = strFields(2)
                Case "user"
                    dbRead.Users.Add(strFields(1))
                Case "role"
                    dbRead.Roles(strFields(1)) = NewSet(strFields.Skip(2).ToArray())
            End Select
        Next
        Return dbRead
    End Function

    Private Shared Sub WriteFile(ByVal FileName As String, ByVal Lines As IEnumerable(Of String))
        Try
            File.WriteAllLines(LocalPath(FileName), Lines)
        Catch ex As Exception
            Throw DeviceError(FileName)
        End Try
    End Sub

    Private Shared Function DeviceError(ByVal FileName As String) As SqlError
        Return New SqlError(5105, "Device activation error. The physical file name '" & FileName & "' may be incorrect.")
    End Function

    Private Shared Function LocalPath(ByVal FileName As String) As String
        Return FileName.Replace("\", "/")
    End Function

    Private Shared Function NewDatabase(ByVal Name As String, ByVal DataName As String, ByVal DataFile As String, _
                                        ByVal LogName As String, ByVal LogFile As String) As Database
        Dim dbNew As New Database With {.Name = Name, .DataName = DataName, .DataFile = DataFile, _
            .LogName = LogName, .LogFile = LogFile}
        dbNew.Users.Add("dbo")
        For Each strRole As String In Split("public db_owner db_accessadmin db_securityadmin db_ddladmin " _
                & "db_backupoperator db_datareader db_datawriter db_denydatareader db_denydatawriter")
            dbNew.Roles(strRole) = NewSet()
        Next
        dbNew.Roles("db_owner").Add("dbo")
        Return dbNew
    End Function

    Private Function Find(ByVal Name As String) As Database
        If Not mdicDatabases.ContainsKey(Name) Then
            Throw New SqlError(911, "Could not locate entry in sysdatabases for database '" & Name _
                & "'. No entry found with that name. Make sure that the name is entered correctly.")
        End If
        Return mdicDatabases(Name)
    End Function

    Private Sub CheckLogin(ByVal Login As String)
        If Not mdicLogins.ContainsKey(Login) Then Throw New SqlError(15007, "The login '" & Login & "' does not exist.")
    End Sub

    Private Shared Sub CheckRole(ByVal InDatabase As Database, ByVal Role As String)
        If Not InDatabase.Roles.ContainsKey(Role) Then
            Throw New SqlError(15014, "The role '" & Role & "' does not exist in the current database.")
        End If
    End Sub

    Private Shared Sub CheckNewName(ByVal InDatabase As Database, ByVal Name As String)
        If InDatabase.Users.Contains(Name) OrElse InDatabase.Roles.ContainsKey(Name) Then
            Throw New SqlError(15023, "User or role '" & Name & "' already exists in the current database.")
        End If
    End Sub

    Private Shared Function Word(ByVal Tokens As List(Of String), ByVal At As Integer) As String
        Return If(At < Tokens.Count, Tokens(At).ToLowerInvariant(), "")
    End Function

    ''' <summary>
    ''' 'it''s' gives it's, [a]]b] gives a]b; a word is taken as it stands.
    ''' </summary>
    Private Shared Function Value(ByVal Token As String) As String
        If Token.StartsWith("'") Then Return Token.Substring(1, Token.Length - 2).Replace("''", "'")
        If Token.StartsWith("[") Then Return Token.Substring(1, Token.Length - 2).Replace("]]", "]")
        Return Token
    End Function

    ''' <summary>
    ''' The values that stand Offset tokens after each keyword Key: (tokens, "filename", 2) for FILENAME = '...'.
    ''' </summary>
    Private Shared Function Values(ByVal Tokens As List(Of String), ByVal Key As String, ByVal Offset As Integer) As List(Of String)
        Return (From i In Enumerable.Range(0, Tokens.Count - Offset) Where Word(Tokens, i) = Key _
                Select Value(Tokens(i + Offset))).ToList()
    End Function

    Private Shared Function Row(ByVal ParamArray NamesAndValues() As String) As Dictionary(Of String, String)
        Dim dicRow As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For intAt As Integer = 0 To NamesAndValues.Length - 1 Step 2
            dicRow(NamesAndValues(intAt)) = NamesAndValues(intAt + 1)
        Next
        Return dicRow
    End Function

    Private Shared Function NewSet(ByVal ParamArray Members() As String) As HashSet(Of String)
        Return New HashSet(Of String)(Members, StringComparer.OrdinalIgnoreCase)
    End Function
End Class

Public Class Database
    Public Name, DataName, DataFile, LogName, LogFile As String
    Public ReadOnly Users As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ' Role name -> its members
    Public ReadOnly Roles As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
End Class

Public Class Table
    Public ReadOnly Columns() As String
    Public ReadOnly Rows As List(Of String())

    Public Sub New(ByVal Columns() As String, ByVal Rows As IEnumerable(Of String()))
        Me.Columns = Columns
        Me.Rows = Rows.ToList()
    End Sub
End Class

Public Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(ByVal Number As Integer, ByVal Message As String)
        MyBase.New(Message)
        Me.Number = Number
    End Sub
End Class
