' MSDEServer: a stand-in for an MSDE / SQL Server 2000 server, for tests and the example only. It is not
' that server: it speaks as much TDS as System.Data.SqlClient needs (../../../shared/TDS-NOTES.md) and runs
' the statements MSDEManager sends against its own catalog (Catalog.vb).
' Start: mono MSDEServer.exe Port DataFolder SaPassword DOMAIN\user
' (the Windows account that an integrated sign-in is taken as).
Public Class Server
    Public ReadOnly Port As Integer
    Private ReadOnly mcatCatalog As Catalog
    Private ReadOnly mlisListener As TcpListener

    Public Sub New(ByVal Port As Integer, ByVal DataFolder As String, _
                    ByVal SaPassword As String, ByVal WindowsAccount As String)
        mcatCatalog = New Catalog(DataFolder, SaPassword, WindowsAccount)
        mlisListener = New TcpListener(IPAddress.Loopback, Port)
        mlisListener.Start()
        Me.Port = CType(mlisListener.LocalEndpoint, IPEndPoint).Port
        Dim thrAccept As New Threading.Thread(AddressOf AcceptConnections)
        thrAccept.IsBackground = True
        thrAccept.Start()
    End Sub

    Public Shared Sub Main(ByVal Args() As String)
        Dim srvServer As New Server(CInt(Args(0)), Args(1), Args(2), Args(3))
        Console.WriteLine("MSDEServer stand-in listening on 127.0.0.1," & srvServer.Port)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Private Sub AcceptConnections()
        Do
            Dim thrSession As New Threading.Thread( _
                AddressOf New Session(mcatCatalog, mlisListener.AcceptTcpClient()).Run)
            thrSession.IsBackground = True
            thrSession.Start()
        Loop
    End Sub
End Class

''' <summary>
''' One client connection: PRELOGIN, LOGIN7, then SQL batches and sp_executesql calls, each answered
''' from the catalog.
''' </summary>
Public Class Session
    Public Database As String = "master"
    Private ReadOnly mcatCatalog As Catalog
    Private ReadOnly mcliClient As TcpClient
    Private ReadOnly mstmStream As NetworkStream

    Public Sub New(ByVal Catalog As Catalog, ByVal Client As TcpClient)
        mcatCatalog = Catalog
        mcliClient = Client
        mstmStream = Client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Dim intType As Integer
            Dim bytMessage() As Byte = ReadMessage(intType)
            Do Until bytMessage Is Nothing
                Dim msReply As New MemoryStream
                Dim wrtReply As New BinaryWriter(msReply, Encoding.Unicode)
                Select Case intType
                    Case &H12 'PRELOGIN: version 8.0.2000, encryption not supported
                        wrtReply.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 8, 0, 7, &HD0, 0, 0, 2})
                    Case &H10 'LOGIN7
                        If Not Login(bytMessage, wrtReply) Then
                            Send(msReply.ToArray())
                            Exit Do
                        End If
                    Case 1 'SQL batch, after its ALL_HEADERS
                        Dim intHeaders As Integer = BitConverter.ToInt32(bytMessage, 0)
                        RunBatch(Encoding.Unicode.GetString(bytMessage, intHeaders, _
                            bytMessage.Length - intHeaders), wrtReply)
                    Case 3 'RPC: sp_executesql
                        RunBatch(RpcStatement(bytMessage), wrtReply)
                    Case 6 'Attention
                        WriteDone(wrtReply, &H20, 0)
                End Select
                Send(msReply.ToArray())
                bytMessage = ReadMessage(intType)
            Loop
        Catch ex As IOException
            'The client went away
        Finally
            mcliClient.Close()
        End Try
    End Sub

    Private Function Login(ByVal Message() As Byte, ByVal Reply As BinaryWriter) As Boolean
        Dim strUser As String = LoginField(Message, 40)
        ' The password's bytes are each Xor &HA5 and nibble-swapped.
        Dim intStart As Integer = BitConverter.ToUInt16(Message, 44)
        For intAt As Integer = intStart To intStart + 2 * BitConverter.ToUInt16(Message, 46) - 1
            Dim intByte As Integer = Message(intAt) Xor &HA5
            Message(intAt) = CByte(((intByte << 4) Or (intByte >> 4)) And &HFF)
        Next
        ' An integrated sign-in carries an SSPI token and no user name: it is taken as the set account.
        Dim boolIntegrated As Boolean = BitConverter.ToUInt16(Message, 80) > 0
        If boolIntegrated Then strUser = mcatCatalog.WindowsAccount
        If Not mcatCatalog.Authenticate(strUser, LoginField(Message, 44), boolIntegrated) Then
            WriteError(Reply, 18456, "Login failed for user '" & strUser & "'.")
            WriteDone(Reply, 2, 0)
            Return False
        End If
        WriteEnvChange(Reply, "master", "")
        Reply.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0}) 'ENVCHANGE: the default collation
        Reply.Write(CByte(&HAD))
        Reply.Write(CShort(10 + 2 * "MSDEServer".Length))
        Reply.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteBVarChar(Reply, "MSDEServer")
        Reply.Write(New Byte() {8, 0, 7, &HD0})
        WriteDone(Reply, 0, 0)
        Return True
    End Function

    Private Sub RunBatch(ByVal Statement As String, ByVal Reply As BinaryWriter)
        Dim strBefore As String = Database
        Try
            Dim tblResult As Table = mcatCatalog.Execute(Me, Statement)
            If Database <> strBefore Then WriteEnvChange(Reply, Database, strBefore)
            If tblResult Is Nothing Then
                WriteDone(Reply, 0, 0)
                Return
            End If
            Reply.Write(CByte(&H81))
            Reply.Write(CShort(tblResult.Columns.Length))
            For Each strColumn As String In tblResult.Columns
                ' NVARCHAR(4000) with the default collation
                Reply.Write(New Byte() {0, 0, 0, 0, 9, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
                WriteBVarChar(Reply, strColumn)
            Next
            For Each strRow() As String In tblResult.Rows
                Reply.Write(CByte(&HD1))
                For Each strValue As String In strRow
                    Reply.Write(CShort(2 * strValue.Length))
                    Reply.Write(strValue.ToCharArray())
                Next
            Next
            WriteDone(Reply, &H10, tblResult.Rows.Count)
        Catch ex As Exception
            If TypeOf ex Is SqlError Then
                WriteError(Reply, CType(ex, SqlError).Number, ex.Message)
            Else
                WriteError(Reply, 170, "Line 1: Incorrect syntax near '" & Left(Statement, 40) & "'.")
            End If
            WriteDone(Reply, 2, 0)
        End Try
    End Sub

    ''' <summary>
    ''' An sp_executesql call's NVARCHAR parameters are the statement, its declarations and the values.
    ''' Each @name in the statement is given its value as a string literal: @Login and jo'e give 'jo''e'.
    ''' </summary>
    Private Shared Function RpcStatement(ByVal Message() As Byte) As String
        Dim rdrMessage As New BinaryReader(New MemoryStream(Message), Encoding.Unicode)
        ' ALL_HEADERS, the procedure's id (FFFF 0A00) and the option flags
        rdrMessage.ReadBytes(rdrMessage.ReadInt32() + 2)
        Dim dicValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim lstValues As New List(Of String)
        Do While rdrMessage.BaseStream.Position < Message.Length
            Dim strName As String = New String(rdrMessage.ReadChars(rdrMessage.ReadByte()))
            ' status, type, maximum length and collation
            rdrMessage.ReadBytes(9)
            lstValues.Add(New String(rdrMessage.ReadChars(rdrMessage.ReadUInt16() \ 2)))
            dicValues(strName) = "'" & lstValues.Last().Replace("'", "''") & "'"
        Loop
        Return Regex.Replace(lstValues(0), Catalog.TokenPattern, _
            Function(m) If(m.Value.StartsWith("@"), dicValues(m.Value), m.Value))
    End Function

    Private Shared Function LoginField(ByVal Message() As Byte, ByVal At As Integer) As String
        Return Encoding.Unicode.GetString(Message, BitConverter.ToUInt16(Message, At), _
            2 * BitConverter.ToUInt16(Message, At + 2))
    End Function

    Private Shared Sub WriteBVarChar(ByVal Reply As BinaryWriter, ByVal Value As String)
        Reply.Write(CByte(Value.Length))
        Reply.Write(Value.ToCharArray())
    End Sub

    Private Shared Sub WriteEnvChange(ByVal Reply As BinaryWriter, ByVal NewDatabase As String, _
                                        ByVal OldDatabase As String)
        Reply.Write(CByte(&HE3))
        Reply.Write(CShort(3 + 2 * (NewDatabase.Length + OldDatabase.Length)))
        Reply.Write(CByte(1))
        WriteBVarChar(Reply, NewDatabase)
        WriteBVarChar(Reply, OldDatabase)
    End Sub

    Private Shared Sub WriteError(ByVal Reply As BinaryWriter, ByVal Number As Integer, ByVal Message As String)
        Reply.Write(CByte(&HAA))
        Reply.Write(CShort(14 + 2 * Message.Length + 2 * "MSDEServer".Length))
        Reply.Write(Number)
        Reply.Write(New Byte() {1, 16})
        Reply.Write(CShort(Message.Length))
        Reply.Write(Message.ToCharArray())
        WriteBVarChar(Reply, "MSDEServer")
        WriteBVarChar(Reply, "")
        Reply.Write(1)
    End Sub

    Private Shared Sub WriteDone(ByVal Reply As BinaryWriter, ByVal Status As Short, ByVal RowCount As Long)
        Reply.Write(CByte(&HFD))
        Reply.Write(Status)
        Reply.Write(CShort(0))
        Reply.Write(RowCount)
    End Sub

    ''' <summary>
    ''' Reads the packets of one message and returns their data, or Nothing when the client has gone.
    ''' </summary>
    Private Function ReadMessage(ByRef PacketType As Integer) As Byte()
        Dim msMessage As New MemoryStream
        Dim bytHeader(7) As Byte
        Do
            If Not ReadFully(bytHeader) Then Return Nothing
            PacketType = bytHeader(0)
            ' A pooled connection that is reused is reset: the session is back in master.
            If (bytHeader(1) And 8) <> 0 Then Database = "master"
            Dim bytData(bytHeader(2) * 256 + bytHeader(3) - 9) As Byte
            If Not ReadFully(bytData) Then Return Nothing
            msMessage.Write(bytData, 0, bytData.Length)
            If (bytHeader(1) And 1) <> 0 Then Return msMessage.ToArray()
        Loop
    End Function

    Private Function ReadFully(ByVal Buffer() As Byte) As Boolean
        Dim intRead As Integer = 0
        Do While intRead < Buffer.Length
            Dim intCount As Integer = mstmStream.Read(Buffer, intRead, Buffer.Length - intRead)
            If intCount = 0 Then Return False
            intRead += intCount
        Loop
        Return True
    End Function

    Private Sub Send(ByVal Reply() As Byte)
        Dim intAt As Integer = 0
        Dim intPacketId As Integer = 1
        Do
            Dim intCount As Integer = Math.Min(4088, Reply.Length - intAt)
            Dim bytLast As Byte = If(intAt + intCount = Reply.Length, CByte(1), CByte(0))
            mstmStream.Write(New Byte() {4, bytLast, CByte((intCount + 8) >> 8), CByte((intCount + 8) And &HFF), _
                0, 0, CByte(intPacketId And &HFF), 0}, 0, 8)
            mstmStream.Write(Reply, intAt, intCount)
            intAt += intCount
            intPacketId += 1
        Loop Until intAt = Reply.Length
    End Sub
End Class
