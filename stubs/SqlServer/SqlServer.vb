' Stand-in for SQL Server, which can't be had here: a small TDS server on 127.0.0.1 that serves
' each <name>.mdf of a data folder as database <name>, for what EvdelixBackup asks of a server:
' the login, the query on sys.database_files and "backup database ... with init".
' Usage: SqlServer.exe <port> <data folder> <user> <password>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module SqlServer
    Private Const FilesQuery As String = "select Top 1 name,physical_name as p from sys.database_files where type=0"
    Private Const BackupStatement As String = "backup database @Banco to disk = @Arquivo with init"
    ' SQL_Latin1_General_CP1_CI_AS
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private DataFolder, User, Password As String

    Sub Main(ByVal args() As String)
        DataFolder = Path.GetFullPath(args(1))
        User = args(2)
        Password = args(3)
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & args(0) & ", databases in " & DataFolder)
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Session As New Thread(Sub() Serve(Client))
            Session.IsBackground = True
            Session.Start()
        Loop
    End Sub

    Private Function DatabaseFile(ByVal Database As String) As String
        Return Path.Combine(DataFolder, Database & ".mdf")
    End Function

    Private Sub Serve(ByVal Client As TcpClient)
        Dim Stream As NetworkStream = Client.GetStream()
        Dim Database As String = Nothing
        Try
            Do
                Dim Type As Byte
                Dim Data As Byte() = ReadMessage(Stream, Type)
                If Data Is Nothing Then Exit Do
                Dim Reply As New BinaryWriter(New MemoryStream)
                Select Case Type
                    Case &H12 ' PRELOGIN: version 11.0, no encryption, no instance, no MARS
                        Reply.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2, 0, 0})
                    Case &H10
                        Database = Login(Data, Reply)
                    Case 1 ' SQL batch
                        Dim Skip As Integer = BitConverter.ToInt32(Data, 0)
                        Batch(Encoding.Unicode.GetString(Data, Skip, Data.Length - Skip).Trim(), Database, Reply)
                    Case 3
                        Rpc(Data, Reply)
                    Case Else
                        Failure(Reply, 50000, 16, "Request type " & Type & " is not supported.")
                End Select
                Send(Stream, CType(Reply.BaseStream, MemoryStream).ToArray())
                If Database Is Nothing And Type = &H10 Then Exit Do
            Loop
        Catch ex As IOException
        Finally
            Client.Close()
        End Try
    End Sub

    ' Reads the packets of one message up to the one marked end of message; Nothing when the client hung up.
    Private Function ReadMessage(ByVal Stream As Stream, ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream
        Dim Header(7) As Byte
        Do
            If Not ReadAll(Stream, Header) Then Return Nothing
            Type = Header(0)
            Dim Body((Header(2) * 256 + Header(3)) - 9) As Byte
            If Not ReadAll(Stream, Body) Then Return Nothing
            Message.Write(Body, 0, Body.Length)
        Loop Until (Header(1) And 1) = 1
        Return Message.ToArray()
    End Function

    Private Function ReadAll(ByVal Stream As Stream, ByVal Buffer As Byte()) As Boolean
        Dim Done As Integer = 0
        While Done < Buffer.Length
            Dim Count As Integer = Stream.Read(Buffer, Done, Buffer.Length - Done)
            If Count = 0 Then Return False
            Done += Count
        End While
        Return True
    End Function

    ' Sends a tabular result in packets of at most 4096 bytes.
    Private Sub Send(ByVal Stream As Stream, ByVal Data As Byte())
        Dim Offset As Integer = 0
        Dim Number As Byte = 1
        Do
            Dim Size As Integer = Math.Min(4088, Data.Length - Offset)
            Dim Last As Boolean = Offset + Size = Data.Length
            Stream.Write(New Byte() {4, If(Last, 1, 0), (Size + 8) >> 8, (Size + 8) And &HFF, 0, 0, Number, 0}, 0, 8)
            Stream.Write(Data, Offset, Size)
            Offset += Size
            Number = (Number + 1) And &HFF
            If Last Then Exit Do
        Loop
    End Sub

    ' LOGIN7: checks user, password and database; returns the database, or Nothing on failure.
    Private Function Login(ByVal Data As Byte(), ByVal Reply As BinaryWriter) As String
        Dim Name As String = LoginField(Data, 40, False)
        Dim Database As String = LoginField(Data, 68, False)
        If Name <> User Or LoginField(Data, 44, True) <> Password Then
            Failure(Reply, 18456, 14, "Login failed for user '" & Name & "'.")
            Return Nothing
        End If
        If Not File.Exists(DatabaseFile(Database)) Then
            Failure(Reply, 4060, 11, "Cannot open database """ & Database & """ requested by the login. The login failed.")
            Return Nothing
        End If
        Dim Change As BinaryWriter = Body()
        Change.Write(CByte(1))
        VarChar(Change, Database)
        VarChar(Change, "master")
        Token(Reply, &HE3, Change)
        Change = Body()
        Change.Write(CByte(7))
        Change.Write(CByte(Collation.Length))
        Change.Write(Collation)
        Change.Write(CByte(0))
        Token(Reply, &HE3, Change)
        Dim Ack As BinaryWriter = Body()
        Ack.Write(New Byte() {1, &H74, 0, 0, 4}) ' TDS 7.4
        VarChar(Ack, "SQL Server stand-in")
        Ack.Write(New Byte() {11, 0, 0, 0})
        Token(Reply, &HAD, Ack)
        Finish(Reply, &HFD, 0, 0)
        Return Database
    End Function

    ' A UCS-2 string whose offset and length in characters stand at Position; the password is
    ' unscrambled as LOGIN7 requires (XOR &HA5, then the two halves of each byte swapped).
    Private Function LoginField(ByVal Data As Byte(), ByVal Position As Integer, ByVal Scrambled As Boolean) As String
        Dim Bytes(BitConverter.ToUInt16(Data, Position + 2) * 2 - 1) As Byte
        Array.Copy(Data, BitConverter.ToUInt16(Data, Position), Bytes, 0, Bytes.Length)
        If Scrambled Then
            For I As Integer = 0 To Bytes.Length - 1
                Dim B As Byte = Bytes(I) Xor &HA5
                Bytes(I) = (B << 4) Or (B >> 4)
            Next
        End If
        Return Encoding.Unicode.GetString(Bytes)
    End Function

    Private Sub Batch(ByVal Text As String, ByVal Database As String, ByVal Reply As BinaryWriter)
        ' Only this one query, compared whole and without regard to case, gets an answer here; any
        ' other batch fails with error 50000, where SQL Server would run it.
        If Not String.Equals(Text, FilesQuery, StringComparison.OrdinalIgnoreCase) Then
            Failure(Reply, 50000, 16, "Statement not supported by the stand-in: " & Text)
            Return
        End If
        ' Two nvarchar columns, then one row: the name and the data file's path as on Windows.
        Reply.Write(CByte(&H81))
        Reply.Write(CUShort(2))
        For Each Column As String In {"name", "p"}
            Reply.Write(0)
            Reply.Write(CUShort(1))
            Reply.Write(CByte(&HE7))
            Reply.Write(CUShort(520))
            Reply.Write(Collation)
            VarChar(Reply, Column)
        Next
        Reply.Write(CByte(&HD1))
        For Each Value As String In {Database, DatabaseFile(Database).Replace("/", "\")}
            Reply.Write(CUShort(Value.Length * 2))
            Reply.Write(Encoding.Unicode.GetBytes(Value))
        Next
        Finish(Reply, &HFD, &H10, 1)
    End Sub

    ' RPC: sp_executesql with the statement, its declarations, then the named nvarchar values.
    Private Sub Rpc(ByVal Data As Byte(), ByVal Reply As BinaryWriter)
        Dim P As Integer = BitConverter.ToInt32(Data, 0)
        ' Only sp_executesql, sent as procedure id 10 after the &HFFFF marker, is accepted; SQL
        ' Server would also take RPCs to other procedures or to procedures given by name.
        If BitConverter.ToUInt16(Data, P) <> &HFFFF OrElse BitConverter.ToUInt16(Data, P + 2) <> 10 Then
            Failure(Reply, 2812, 16, "Only sp_executesql is supported by the stand-in.")
            Return
        End If
        P += 6
        Dim Values As New List(Of String)
        Dim Names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        While P < Data.Length
            Dim Name As String = Encoding.Unicode.GetString(Data, P + 1, Data(P) * 2)
            P += Data(P) * 2 + 2
            If Data(P) <> &HE7 Then
                Failure(Reply, 8016, 16, "Only nvarchar parameters are supported by the stand-in.")
                Return
            End If
            Dim Value As New MemoryStream
            If BitConverter.ToUInt16(Data, P + 1) = &HFFFF Then ' nvarchar(max): chunks after the total length
                P += 16
                Do
                    Dim Size As Integer = BitConverter.ToInt32(Data, P)
                    Value.Write(Data, P + 4, Size)
                    P += Size + 4
                    If Size = 0 Then Exit Do
                Loop
            Else
                Dim Size As Integer = BitConverter.ToUInt16(Data, P + 8)
                Value.Write(Data, P + 10, Size)
                P += Size + 10
            End If
            Values.Add(Encoding.Unicode.GetString(Value.ToArray()))
            Names(Name) = Values(Values.Count - 1)
        End While
        ' Only the one backup statement is run. Any other statement passed to sp_executesql fails
        ' here, where SQL Server would execute it.
        If Not String.Equals(Values(0).Trim(), BackupStatement, StringComparison.OrdinalIgnoreCase) Then
            Failure(Reply, 50000, 16, "Statement not supported by the stand-in: " & Values(0))
            Return
        End If
        If Not File.Exists(DatabaseFile(Names("@Banco"))) Then
            Failure(Reply, 911, 16, "Database '" & Names("@Banco") & "' does not exist. Make sure that the name is entered correctly.")
            Return
        End If
        Try
            ' The .mdf is copied byte for byte to @Arquivo, with backslashes turned into slashes.
            ' SQL Server instead writes a backup set in its own format, which only RESTORE reads.
            File.Copy(DatabaseFile(Names("@Banco")), Names("@Arquivo").Replace("\", "/"), True)
        Catch ex As Exception
            Failure(Reply, 3201, 16, "Cannot open backup device '" & Names("@Arquivo") & "'. " & ex.Message)
            Return
        End Try
        Finish(Reply, &HFE, 0, 0)
    End Sub

    Private Function Body() As BinaryWriter
        Return New BinaryWriter(New MemoryStream)
    End Function

    Private Sub Token(ByVal Reply As BinaryWriter, ByVal Id As Byte, ByVal Content As BinaryWriter)
        Dim Bytes As Byte() = CType(Content.BaseStream, MemoryStream).ToArray()
        Reply.Write(Id)
        Reply.Write(CUShort(Bytes.Length))
        Reply.Write(Bytes)
    End Sub

    Private Sub VarChar(ByVal Writer As BinaryWriter, ByVal Text As String)
        Writer.Write(CByte(Text.Length))
        Writer.Write(Encoding.Unicode.GetBytes(Text))
    End Sub

    ' DONE or DONEPROC with its status and row count.
    Private Sub Finish(ByVal Reply As BinaryWriter, ByVal Id As Byte, ByVal Status As UShort, ByVal Rows As Long)
        Reply.Write(Id)
        Reply.Write(Status)
        Reply.Write(CUShort(0))
        Reply.Write(Rows)
    End Sub

    ' An ERROR token, then DONE with its error bit.
    Private Sub Failure(ByVal Reply As BinaryWriter, ByVal Number As Integer, ByVal Severity As Byte, ByVal Message As String)
        Dim Content As BinaryWriter = Body()
        Content.Write(Number)
        Content.Write(CByte(1))
        Content.Write(Severity)
        Content.Write(CUShort(Message.Length))
        Content.Write(Encoding.Unicode.GetBytes(Message))
        VarChar(Content, "SqlServer")
        VarChar(Content, "")
        Content.Write(1)
        Token(Reply, &HAA, Content)
        Finish(Reply, &HFD, 2, 0)
    End Sub
End Module
