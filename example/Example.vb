' Lists a server's databases and logins through MSDEManager.
' Start: mono Example.exe LicenseePassword Server UserName Password
Module Example
    Sub Main(ByVal Args() As String)
        Dim mgrServer As New MSDEManager
        Try
            mgrServer.LicenseePassword = Args(0)
            mgrServer.ConnectSQL(Args(1), Args(2), Args(3))
            Console.WriteLine("Databases:" & vbLf & Replace(mgrServer.ListDatabases(), vbTab, vbLf))
            Console.WriteLine("Logins:" & vbLf & Replace(mgrServer.ListLogins(), vbTab, vbLf))
            mgrServer.Disconnect()
        Catch
            Console.WriteLine(Err.Description)
            Console.WriteLine("LastErrorNumber " & mgrServer.LastErrorNumber _
                & ", LastErrorDescription " & mgrServer.LastErrorDescription)
        End Try
    End Sub
End Module
