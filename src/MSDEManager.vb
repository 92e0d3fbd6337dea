Option Compare Text

Imports System.ComponentModel
Imports System.Data.SqlClient

Public Class MSDEManager
    Inherits Component

#Region "Module Variables"
    Private mconADO As SqlConnection
    Private mintLastErrorNumber As Integer
    Private mstrLastErrorDescription As String
    Private mboolLicensed As Boolean = False
    Private mdatExpiryDate As Date = DateSerial(1900, 1, 1)
    Private mintCommandTimeout As Integer = 30
#End Region

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            If Not (mconADO Is Nothing) Then mconADO.Close()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As   _
                System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'MSDEManager
        '

    End Sub

#End Region

#Region "Main Public Properties"

    Public ReadOnly Property About() As String
        Get
            Return "Copyright 2004 Sample Author - Sample Software - Build 040203"
        End Get
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' This reports only whether a connection object is held. It does not check the
            ' connection's state.
            Return Not (mconADO Is Nothing)
        End Get
    End Property

    Public ReadOnly Property LastErrorDescription() As String
        Get
            Return mstrLastErrorDescription
        End Get
    End Property

    ''' <summary>
    ''' Stored as Integer and widened to Long on return.
    ''' </summary>
    Public ReadOnly Property LastErrorNumber() As Long
        Get
            Return mintLastErrorNumber
        End Get
    End Property

    Public ReadOnly Property LicenseeName() As String
        Get
            If mboolLicensed = True Then
                ' Format with no pattern gives the date in the general format of the current
                ' culture.
                Return "Evaluation only to " & Format(mdatExpiryDate)
            Else
                Return "Expired License or License Password not yet set"
            End If
        End Get
    End Property

    Public WriteOnly Property LicenseePassword() As String
        Set(ByVal Value As String)
            ' Option Compare Text makes this comparison case-insensitive, so "DEMO" is accepted
            ' too.
            If Value = "demo" Then
                'Check Registry for Expiry Date
                Dim strExpiryDateCode As String = GetSetting("MSDEManager", "Parameters", "FileSizeD", "")
                ' The code is created and saved only when the registry has no value. Every later
                ' run reads the stored code, so the period is not restarted.
                If strExpiryDateCode = "" Then
                    'Have not been run before
                    'Set default expiry date for builder
                    strExpiryDateCode = MakeExpiryCode()
                    SaveSetting("MSDEManager", "Parameters", "FileSizeD", strExpiryDateCode)
                End If
                mdatExpiryDate = ExtractExpiryDate(strExpiryDateCode)
                If mdatExpiryDate < Today() Then
                    MsgBox("Sorry but your evaluation period has expired!", _
                            MsgBoxStyle.ApplicationModal + _
                            MsgBoxStyle.Exclamation, "MSDE Manager")
                    mboolLicensed = False
                Else
                    'Evaluation license is OK
                    mboolLicensed = True
                End If
            Else
                ' Any other value clears an earlier successful licence.
                mboolLicensed = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' A value in seconds, applied to commands run through ExecuteSQL, ExecuteScalarCommand and
    ''' RetrieveVectorListAsString. The reader-based role queries use the SqlCommand default.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Return mintCommandTimeout
        End Get
        Set(ByVal Value As Integer)
            mintCommandTimeout = Value
        End Set
    End Property

#End Region

#Region "Connect and Disconnect Methods and Properties"

    Public Sub ConnectSQL(ByVal Server As String, _
                            ByVal UserName As String, _
                            ByVal Password As String)
        If mboolLicensed = False Then
            MsgBox("You must set the LicenseePassword before you can connect. " _
                    & "For evaluation, use the password 'demo'.", _
                MsgBoxStyle.ApplicationModal + _
                MsgBoxStyle.Exclamation, "MSDE Manager")
            ' Custom error numbers are offset from vbObjectError so they cannot collide with
            ' system error numbers.
            Err.Raise(vbObjectError + 513, "MSDEManager", "Licensee Password not yet set.")
        Else
            MsgBox("Evaluation ends " & Format(mdatExpiryDate), _
                    MsgBoxStyle.ApplicationModal + _
                    MsgBoxStyle.Information, "MSDE Manager")
            'Open MSDE with given parameters
            mintLastErrorNumber = 0
            mstrLastErrorDescription = ""
            Try
                If Not (mconADO Is Nothing) Then mconADO.Close()
                mconADO = New SqlConnection
                Dim bldConnect As New SqlConnectionStringBuilder
                bldConnect.DataSource = Server
                bldConnect.UserID = UserName
                bldConnect.Password = Password
                ' The session starts in master. Most commands then switch databases explicitly.
                bldConnect.InitialCatalog = "master"
                ' The connect timeout is fixed here. The Timeout property applies only to
                ' commands.
                bldConnect.ConnectTimeout = 30
                mconADO.ConnectionString = bldConnect.ConnectionString
                mconADO.Open()
            Catch
                ' The error is stored before it is raised again, so a caller that catches it can
                ' still read LastErrorNumber and LastErrorDescription.
                mintLastErrorNumber = Err.Number
                mstrLastErrorDescription = Err.Description
                ' Setting the connection to Nothing makes IsConnected return False after a failed
                ' open.
                mconADO = Nothing
                Err.Raise(Err.Number, "MSDEManager", Err.Description)
            End Try
        End If
    End Sub

    Public Sub ConnectWindows(ByVal Server As String)

        If mboolLicensed = False Then
            MsgBox("You must set the LicenseePassword before you can connect. " _
                    & "For evaluation, use the password 'demo'.", _
                MsgBoxStyle.ApplicationModal + _
                MsgBoxStyle.Exclamation, "MSDE Manager")
            Err.Raise(vbObjectError + 513, "MSDEManager", "Licensee Password not yet set.")
        Else
            MsgBox("Evaluation ends " & Format(mdatExpiryDate), _
                    MsgBoxStyle.ApplicationModal + _
                    MsgBoxStyle.Information, "MSDE Manager")
            'Open MSDE with given parameters
            mintLastErrorNumber = 0
            mstrLastErrorDescription = ""
            Try
                If Not (mconADO Is Nothing) Then mconADO.Close()
                mconADO = New SqlConnection
                Dim bldConnect As New SqlConnectionStringBuilder
                bldConnect.DataSource = Server
                bldConnect.IntegratedSecurity = True
                bldConnect.InitialCatalog = "master"
                bldConnect.ConnectTimeout = 30
                mconADO.ConnectionString = bldConnect.ConnectionString
                mconADO.Open()
            Catch
                mintLastErrorNumber = Err.Number
                mstrLastErrorDescription = Err.Description
                ' Setting the connection to Nothing makes IsConnected return False after a failed
                ' open.
                mconADO = Nothing
                Err.Raise(Err.Number, "MSDEManager", Err.Description)
            End Try
        End If

    End Sub

    Public Sub Disconnect()
        'End the Connection
        Try
            mconADO.Close()
            ' The connection is cleared only after Close succeeds. If Close fails, IsConnected
            ' stays True.
            mconADO = Nothing
        Catch
            mintLastErrorNumber = Err.Number
            mstrLastErrorDescription = Err.Description
            Err.Raise(Err.Number, "MSDEManager", Err.Description)
        End Try
    End Sub

#End Region

#Region "Direct SQL Execution Method"

    ''' <summary>
    ''' Runs in whatever database the connection last selected. No USE is issued here.
    ''' </summary>
    Public Sub ExecuteSQL(ByVal CommandToExecute As String)
        Dim conADOCommand As New SqlCommand
        Try
            conADOCommand.Connection = mconADO
            conADOCommand.CommandText = CommandToExecute
            conADOCommand.CommandTimeout = mintCommandTimeout
            conADOCommand.ExecuteNonQuery()
        Catch
            mintLastErrorNumber = Err.Number
            mstrLastErrorDescription = Err.Description
            Err.Raise(mintLastErrorNumber, "MSDEManager", mstrLastErrorDescription)
        Finally
            'Tidyup
            conADOCommand = Nothing
        End Try
    End Sub

#End Region

#Region "Login administration"

    Public Function ListLogins() As String
        Return RetrieveVectorListAsString( _
            "SELECT sl.loginname FROM master..syslogins AS sl ORDER BY sl.isntgroup,sl.name", _
            "loginname", "master")
    End Function

    Public Sub CreateSQLLogin(ByVal UserName As String, ByVal Password As String)
        ExecuteScalarCommand( _
            "EXEC sp_addlogin @loginame = " & SQLStr(UserName) _
            & ", @passwd = " & SQLStr(Password), "master")
    End Sub

    Public Sub CreateWindowsLogin(ByVal Account As String)
        ExecuteScalarCommand( _
            "EXEC sp_grantlogin @loginame = " & SQLStr(Account), "master")
    End Sub

    ''' <summary>
    ''' Database users mapped to this login are removed first in every database, and then the login
    ''' itself is dropped.
    ''' </summary>
    Public Sub DropSQLLogin(ByVal UserName As String)
        'Drop a login. First, must visit each database on the
        'server and check for this account (as user). If there,
        'revoke access (drop user).
        Dim strDatabases() As String
        Dim intSub As Integer
        Dim strResultList As String
        Dim strResult As String

        'Get a list of databases in this server
        strResultList = RetrieveVectorListAsString( _
            "SELECT sd.name FROM master..sysdatabases AS sd ORDER BY sd.name", _
            "name", "master")

        'Separate into rows in array
        strDatabases = Split(strResultList, vbTab)

        ' Each database is searched by qualified name, so the connection does not need to switch
        ' just to look. It only switches, through ExecuteScalarCommand, when a user has to be
        ' revoked.
        For intSub = LBound(strDatabases) To UBound(strDatabases)
            'For each database, check for a user
            strResult = RetrieveVectorListAsString( _
                "SELECT su.Name FROM " & SQLName(strDatabases(intSub)) _
                & "..sysusers AS su WHERE su.Name = " _
                & SQLStr(UserName), "Name", "")
            If strResult <> "" Then
                'If there, drop the user
                ExecuteScalarCommand( _
                    "EXEC sp_revokedbaccess " & SQLStr(UserName), _
                        strDatabases(intSub))
            End If
        Next

        ' The login is dropped last, after its users have been removed from every database.
        ExecuteScalarCommand( _
            "EXEC sp_droplogin " & SQLStr(UserName), "master")
    End Sub

    Public Sub DropWindowsLogin(ByVal Account As String)
        'Drop a login. First, must visit each database on the
        'server and check for this account (as user). If there,
        'revoke access (drop user).
        Dim strDatabases() As String
        Dim intSub As Integer
        Dim strResultList As String
        Dim strResult As String

        'Get a list of databases in this server
        strResultList = RetrieveVectorListAsString( _
            "SELECT sd.name FROM master..sysdatabases AS sd ORDER BY sd.name", _
            "name", "")

        'Separate into rows in array
        strDatabases = Split(strResultList, vbTab)

        For intSub = LBound(strDatabases) To UBound(strDatabases)
            'For each database, check for a user
            strResult = RetrieveVectorListAsString( _
                "SELECT su.Name FROM " & SQLName(strDatabases(intSub)) _
                & "..sysusers AS su WHERE su.Name = " _
                & SQLStr(Account), "Name", "")
            If strResult <> "" Then
                'If there, drop the user
                ExecuteScalarCommand( _
                    "EXEC sp_revokedbaccess " & SQLStr(Account), _
                        strDatabases(intSub))
            End If
        Next

        ' The login is revoked last, after its users have been removed from every database.
        ExecuteScalarCommand( _
            "EXEC sp_revokelogin " & SQLStr(Account), "master")
    End Sub

    Public Sub ChangeLoginPassword(ByVal UserName As String, ByVal NewPassword As String)
        ExecuteScalarCommand( _
            "EXEC sp_password @loginame = " & SQLStr(UserName) _
                & ", @new = " & SQLStr(NewPassword), "master")
    End Sub

    Public Sub AddLoginToServerRole(ByVal Login As String, ByVal RoleName As String)
        ExecuteScalarCommand( _
            "EXEC sp_addsrvrolemember @loginame = " & SQLStr(Login) _
             & ",@rolename = " & SQLStr(RoleName), "master")
    End Sub

    Public Sub DropLoginFromServerRole(ByVal Login As String, ByVal RoleName As String)
        ExecuteScalarCommand( _
            "EXEC sp_dropsrvrolemember @loginame = " & SQLStr(Login) _
             & ",@rolename = " & SQLStr(RoleName), "master")
    End Sub

    Public Function ListALoginsServerRoles(ByVal Login As String) As String
        Dim conADOCommand As New SqlCommand
        Dim drsList As SqlDataReader
        Dim strRetval As String = ""
        Try
            conADOCommand.Connection = mconADO
            conADOCommand.CommandText = "EXEC sp_helpsrvrolemember"
            drsList = conADOCommand.ExecuteReader()
            While drsList.Read()
                ' The server returns all server role members, and the rows are filtered here.
                ' Option Compare Text makes the login match case-insensitive.
                If drsList.Item("MemberName").ToString() = Login Then
                    If strRetval <> "" Then
                        strRetval &= vbTab
                    End If
                    strRetval &= drsList.Item("ServerRole").ToString()
                End If
            End While
            drsList.Close()
        Catch
            mintLastErrorNumber = Err.Number
            mstrLastErrorDescription = Err.Description
            strRetval = ""
            Err.Raise(Err.Number, "MSDEManager", Err.Description)
        Finally
            'Tidyup
            If Not (drsList Is Nothing) Then drsList.Close()
            conADOCommand = Nothing
            drsList = Nothing
        End Try
        Return strRetval
    End Function

#End Region

#Region "Databases"

    Public Function ListDatabases() As String
        Return RetrieveVectorListAsString( _
            "SELECT sd.name FROM master..sysdatabases AS sd ORDER BY sd.name", _
            "name", "")

    End Function

    Public Sub CreateDatabase(ByVal DatabaseName As String, _
                                Optional ByVal DBLogicalName As String = "", _
                                Optional ByVal DBPhysicalName As String = "", _
                                Optional ByVal DBInitialSizeMB As Long = 1, _
                                Optional ByVal DBAutoGrowMB As Long = 1, _
                                Optional ByVal LogLogicalName As String = "", _
                                Optional ByVal LogPhysicalName As String = "", _
                                Optional ByVal LogInitialSizeMB As Long = 1, _
                                Optional ByVal LogAutoGrowMB As Long = 1)

        Dim strCommand As String

        '1) Determine where default database file directory is
        Dim strDefaultPath As String
        ' New files go in the same folder as master's data file.
        strDefaultPath = ExtractFolderName(RetrieveVectorListAsString( _
            "SELECT sd.filename FROM Master..SysDatabases AS sd WHERE sd.name = 'master'", "filename", ""))

        'Create missing parameters
        If DBLogicalName = "" Then
            ' With only DatabaseName "Sales", the files are Sales_data and Sales_log, stored as
            ' Sales_data.mdf and Sales_log.ldf in master's folder.
            DBLogicalName = DatabaseName & "_data"
        End If
        If DBPhysicalName = "" Then
            DBPhysicalName = AppendSlash(strDefaultPath) & DBLogicalName & ".mdf"
        End If
        If LogLogicalName = "" Then
            LogLogicalName = DatabaseName & "_log"
        End If
        If LogPhysicalName = "" Then
            LogPhysicalName = AppendSlash(strDefaultPath) & LogLogicalName & ".ldf"
        End If

        strCommand = "CREATE DATABASE " & SQLName(DatabaseName)
        strCommand &= " ON ( NAME = " & SQLName(DBLogicalName)
        strCommand &= ",FILENAME = " & SQLStr(DBPhysicalName)
        ' The sizes are whole megabytes. Each default is 1 MB initial size and 1 MB growth.
        strCommand &= ",SIZE = " & DBInitialSizeMB & " MB"
        strCommand &= ",FILEGROWTH = " & DBAutoGrowMB & " MB"
        strCommand &= " ) LOG ON ( "
        strCommand &= " NAME = " & SQLName(LogLogicalName)
        strCommand &= ",FILENAME = " & SQLStr(LogPhysicalName)
        strCommand &= ",SIZE = " & LogInitialSizeMB & " MB"
        strCommand &= ",FILEGROWTH = " & LogAutoGrowMB & " MB"
        strCommand &= " )"
        ExecuteScalarCommand(strCommand, "master")
    End Sub

    Public Sub DropDatabase(ByVal DatabaseName As String)
        ExecuteScalarCommand( _
            "DROP DATABASE " & SQLName(DatabaseName), "master")
    End Sub

    Public Sub BackupDatabase(ByVal DatabaseName As String, ByVal BackupFileName As String)
        ExecuteScalarCommand( _
            "BACKUP DATABASE " & SQLName(DatabaseName) & " TO DISK = " _
            & SQLStr(BackupFileName) & " WITH FORMAT,INIT", "master")
    End Sub

    Public Sub RestoreDatabase(ByVal DatabaseName As String, _
                                ByVal BackupFileName As String, _
                                Optional ByVal DBLogicalName As String = "", _
                                Optional ByVal DBPhysicalName As String = "", _
                                Optional ByVal LogLogicalName As String = "", _
                                Optional ByVal LogPhysicalName As String = "")
        Dim strCommand As String

        '1) Determine where default database file directory is
        Dim strDefaultPath As String
        strDefaultPath = ExtractFolderName(RetrieveVectorListAsString( _
            "SELECT sd.filename FROM Master..SysDatabases AS sd WHERE sd.name = 'master'", "filename", ""))

        'Create missing parameters
        If DBLogicalName = "" Then
            ' The MOVE logical names must match the logical file names recorded in the backup.
            ' These defaults follow the same naming that CreateDatabase uses.
            DBLogicalName = DatabaseName & "_data"
        End If
        If DBPhysicalName = "" Then
            DBPhysicalName = AppendSlash(strDefaultPath) & DBLogicalName & ".mdf"
        End If
        If LogLogicalName = "" Then
            LogLogicalName = DatabaseName & "_log"
        End If
        If LogPhysicalName = "" Then
            LogPhysicalName = AppendSlash(strDefaultPath) & LogLogicalName & ".ldf"
        End If

        strCommand = "RESTORE DATABASE " & SQLName(DatabaseName)
        strCommand &= " FROM DISK = " & SQLStr(BackupFileName)
        strCommand &= " WITH MOVE " & SQLStr(DBLogicalName)
        strCommand &= " TO " & SQLStr(DBPhysicalName)
        strCommand &= ", MOVE " & SQLStr(LogLogicalName)
        strCommand &= " TO " & SQLStr(LogPhysicalName)
        ExecuteScalarCommand(strCommand, "master")
    End Sub

    Public Sub AttachDatabase(ByVal DatabaseName As String, _
                                ByVal DBPhysicalName As String, _
                                Optional ByVal LogPhysicalName As String = "")
        ' With no log path, only the data file is attached and the server creates a new log.
        If LogPhysicalName = "" Then
            ExecuteScalarCommand( _
                "EXEC sp_attach_single_file_db " & SQLStr(DatabaseName) _
                    & "," & SQLStr(DBPhysicalName), "master")
        Else
            ExecuteScalarCommand( _
                "EXEC sp_attach_db " & SQLStr(DatabaseName) & "," _
                & SQLStr(DBPhysicalName) & "," & SQLStr(LogPhysicalName), "master")
        End If
    End Sub

    Public Sub DetachDatabase(ByVal DatabaseName As String)
        ExecuteScalarCommand( _
            "EXEC sp_detach_db " & SQLName(DatabaseName), "master")
    End Sub

    Public Function ListDatabaseRoles(ByVal DatabaseName As String, _
                                        Optional ByVal Login As String = "") As String
        If Login = "" Then
            Return RetrieveVectorListAsString( _
                "SELECT name FROM " & SQLName(DatabaseName) & "..sysusers" _
                & " WHERE issqlrole <> 0 ORDER BY name", "name", "")
        Else
            Dim conADOCommand As SqlCommand
            Dim drsList As SqlDataReader
            Dim strRetval As String = ""
            Try
                conADOCommand = New SqlCommand
                conADOCommand.Connection = mconADO
                mconADO.ChangeDatabase(DatabaseName)
                conADOCommand.CommandText = "EXEC sp_helprolemember"
                drsList = conADOCommand.ExecuteReader()
                While drsList.Read()
                    ' The login match is case-insensitive under Option Compare Text. The result is
                    ' a tab-separated list of role names, or "" when the login has none.
                    If drsList.Item("MemberName").ToString() = Login Then
                        If strRetval <> "" Then
                            strRetval &= vbTab
                        End If
                        strRetval &= drsList.Item("DbRole").ToString()
                    End If
                End While
                drsList.Close()
            Catch
                mintLastErrorNumber = Err.Number
                mstrLastErrorDescription = Err.Description
                strRetval = ""
                Err.Raise(Err.Number, "MSDEManager", Err.Description)
            Finally
                'Tidyup
                If Not (drsList Is Nothing) Then drsList.Close()
                conADOCommand = Nothing
                drsList = Nothing
            End Try
            Return strRetval
        End If
    End Function

    Public Sub CreateDatabaseRole(ByVal DatabaseName As String, _
                                    ByVal RoleName As String)
        ExecuteScalarCommand( _
            "EXEC sp_addrole @rolename = " & SQLStr(RoleName), DatabaseName)
    End Sub

    Public Sub DropDatabaseRole(ByVal DatabaseName As String, _
                                ByVal RoleName As String)
        Dim conADOCommand As SqlCommand
        Dim drsList As SqlDataReader
        Dim strMembers As String
        Dim strResults() As String
        Dim intSub As Integer
        strMembers = ""
        Try
            conADOCommand = New SqlCommand
            conADOCommand.Connection = mconADO
            'Select target database
            mconADO.ChangeDatabase(DatabaseName)
            conADOCommand.CommandText = "EXEC sp_helprolemember @rolename = " & SQLStr(RoleName)
            drsList = conADOCommand.ExecuteReader()
            ' Member names are collected into a string and the reader is closed before any drop
            ' runs. By default a connection allows only one open data reader, so a command cannot
            ' run while this one is still reading.
            While drsList.Read()
                If strMembers <> "" Then
                    strMembers &= vbTab
                End If
                strMembers &= drsList.Item("MemberName").ToString()
            End While
            drsList.Close()
            If strMembers <> "" Then
                strResults = Split(strMembers, vbTab)
                For intSub = LBound(strResults) To UBound(strResults)
                    ExecuteScalarCommand( _
                        "EXEC sp_droprolemember @rolename = " & SQLStr(RoleName) _
                            & ",@membername = " & SQLStr(strResults(intSub)), DatabaseName)
                Next intSub
            End If
            ' sp_droprole is issued only after every member has been removed. A role that still
            ' has members cannot be dropped.
            ExecuteScalarCommand( _
                "EXEC sp_droprole @rolename = " & SQLStr(RoleName), DatabaseName)
        Catch
            mintLastErrorNumber = Err.Number
            mstrLastErrorDescription = Err.Description
            Err.Raise(Err.Number, "MSDEManager", Err.Description)
        Finally
            'Tidyup
            If Not (drsList Is Nothing) Then drsList.Close()
            conADOCommand = Nothing
            drsList = Nothing
        End Try
    End Sub

    Public Sub AddLoginToDatabaseRole(ByVal DatabaseName As String, _
                                        ByVal RoleName As String, _
                                        ByVal Login As String)
        ' The login is granted access to DatabaseName before it is added to the role, unless it is
        ' already a user there.
        Dim conADOCommand As New SqlCommand
        Dim objUser As Object
        Try
            conADOCommand.Connection = mconADO
            conADOCommand.CommandText = "SELECT su.Name FROM " & SQLName(DatabaseName) _
                & "..sysusers AS su WHERE su.Name = @Login"
            conADOCommand.Parameters.AddWithValue("@Login", Login)
            objUser = conADOCommand.ExecuteScalar()
        Catch
            mintLastErrorNumber = Err.Number
            mstrLastErrorDescription = Err.Description
            Err.Raise(Err.Number, "MSDEManager", Err.Description)
        Finally
            'Tidyup
            conADOCommand = Nothing
        End Try
        If objUser Is Nothing Then
            ExecuteScalarCommand( _
                "EXEC sp_grantdbaccess @loginame = " & SQLStr(Login), DatabaseName)
        End If
        ' The user has to exist in the database before it can become a role member.
        ExecuteScalarCommand( _
            "EXEC sp_addrolemember @membername = " & SQLStr(Login) _
                & ",@rolename = " & SQLStr(RoleName), DatabaseName)
    End Sub

    Public Sub DropLoginFromDatabaseRole(ByVal DatabaseName As String, _
                                            ByVal RoleName As String, _
                                            ByVal Login As String)
        ExecuteScalarCommand( _
            "EXEC sp_droprolemember @membername = " & SQLStr(Login) _
                & ",@rolename = " & SQLStr(RoleName), DatabaseName)
    End Sub

#End Region

#Region "Shared Private Functions"

    ''' <summary>
    ''' "C:\Data" becomes "C:\Data\"; "C:\Data\" is returned unchanged.
    ''' </summary>
    Private Function AppendSlash(ByVal PathName As String) As String
        If Mid(PathName, Len(PathName), 1) = "\" Then
            Return PathName
        Else
            Return PathName & "\"
        End If
    End Function

    ''' <summary>
    ''' DateString must be eight digits in year, month, day order: characters 1 to 4 are the year, 5
    ''' to 6 the month and 7 to 8 the day. Any other shape makes CInt or DateSerial throw.
    ''' </summary>
    Private Function ExtractExpiryDate(ByVal DateString As String) As Date
        Return DateSerial(CInt(Mid(DateString, 1, 4)), _
            CInt(Mid(DateString, 5, 2)), CInt(Mid(DateString, 7, 2)))
    End Function

    ''' <summary>
    ''' FileName must contain a backslash. Trailing characters are removed until the last character
    ''' is one. For example, "C:\Data\master.mdf" gives "C:\Data\", with the trailing slash kept.
    ''' </summary>
    Private Function ExtractFolderName(ByVal FileName As String) As String
        Dim strWork As String
        strWork = FileName
        Do Until Mid(strWork, Len(strWork), 1) = "\"
            strWork = Mid(strWork, 1, Len(strWork) - 1)
        Loop
        Return strWork
    End Function

    Private Function LPad(ByVal StringToPad As String) As String
        If Len(StringToPad) = 1 Then
            Return "0" & StringToPad
        Else
            Return StringToPad
        End If
    End Function

    ''' <summary>
    ''' LPad pads the month and day to two digits, so the result always matches the fixed positions
    ''' that ExtractExpiryDate reads.
    ''' </summary>
    Private Function MakeExpiryCode() As String
        'Return string made from the expiry date
        Dim datExpiryDate As Date
        ' Outside this window the returned code decodes to the same date that mdatExpiryDate
        ' starts with. That date is before today, so the licence check fails.
        If Today < DateSerial(2004, 6, 1) Then Return "19000101"
        If Today > DateSerial(2004, 10, 1) Then Return "19000101"
        ' The evaluation period is 30 days, counted from the day the code is first written to the
        ' registry.
        datExpiryDate = DateAdd("d", 30, Today)
        Return datExpiryDate.Year.ToString() _
            & LPad(datExpiryDate.Month.ToString()) _
            & LPad(datExpiryDate.Day.ToString())
    End Function

    ''' <summary>
    ''' Doubles embedded quotes and wraps the value as a string literal. For example, it's becomes
    ''' 'it''s'.
    ''' </summary>
    Private Function SQLStr(ByVal StringToSQLIse As String) As String
        Return "'" & Replace(StringToSQLIse, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Doubles closing brackets and wraps the value as a delimited identifier. For example, a]b
    ''' becomes [a]]b].
    ''' </summary>
    Private Function SQLName(ByVal NameToSQLIse As String) As String
        Return "[" & Replace(NameToSQLIse, "]", "]]") & "]"
    End Function

    ''' <summary>
    ''' After this call the connection stays in DatabaseNeeded, because USE changes the session's
    ''' current database. Later calls that pass an empty DatabaseNeeded run wherever the last USE or
    ''' ChangeDatabase left the connection.
    ''' </summary>
    Private Sub ExecuteScalarCommand(ByVal CommandToExecute As String, _
                                        ByVal DatabaseNeeded As String)
        Dim conADOCommand As New SqlCommand
        Try
            conADOCommand.Connection = mconADO
            If DatabaseNeeded <> "" Then
                conADOCommand.CommandText = "USE " & SQLName(DatabaseNeeded)
                conADOCommand.ExecuteNonQuery()
            End If
            conADOCommand.CommandText = CommandToExecute
            conADOCommand.CommandTimeout = mintCommandTimeout
            conADOCommand.ExecuteNonQuery()
        Catch
            mintLastErrorNumber = Err.Number
            mstrLastErrorDescription = Err.Description
            Err.Raise(Err.Number, "MSDEManager", Err.Description)
        Finally
            'Tidyup
            conADOCommand = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the values of ColumnName from every row, joined with tabs. For example, rows "a" and
    ''' "b" give "a" &amp; vbTab &amp; "b". No rows gives "". Callers split the result on vbTab, so
    ''' a value containing a tab would be read as two entries.
    ''' </summary>
    Private Function RetrieveVectorListAsString( _
                        ByVal CommandToExecute As String, _
                        ByVal ColumnName As String, _
                        ByVal DatabaseNeeded As String) As String
        Dim conADOCommand As New SqlCommand()
        Dim drsRetrieve As SqlDataReader
        Dim strRetval As String = ""
        Try
            conADOCommand.Connection = mconADO
            If DatabaseNeeded <> "" Then
                conADOCommand.CommandText = "USE " & SQLName(DatabaseNeeded)
                conADOCommand.ExecuteNonQuery()
            End If
            conADOCommand.CommandText = CommandToExecute
            conADOCommand.CommandTimeout = mintCommandTimeout
            drsRetrieve = conADOCommand.ExecuteReader()
            While drsRetrieve.Read()
                If strRetval <> "" Then
                    strRetval &= vbTab
                End If
                strRetval &= drsRetrieve.Item(ColumnName).ToString()
            End While
            drsRetrieve.Close()
        Catch
            mintLastErrorNumber = Err.Number
            mstrLastErrorDescription = Err.Description
            strRetval = ""
            Err.Raise(Err.Number, "MSDEManager", Err.Description)
        Finally
            'Tidyup
            If Not (drsRetrieve Is Nothing) Then drsRetrieve.Close()
            conADOCommand = Nothing
            drsRetrieve = Nothing
        End Try
        Return strRetval
    End Function

#End Region

End Class
