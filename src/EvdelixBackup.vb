' A Windows service that backs up SQL Server databases on a daily schedule read from an INI file.
' Every timer tick checks up to eleven INI sections, and a section whose HoraBK equals the current
' HH:mm is processed. Processing connects with Conecta, writes a backup next to the database's
' data file, gzips it with compactaArquivo into a weekday-named file and copies that file to
' CaminhoBK with CopiarArq. UltAtualizacao is shared between ticks so that a minute is handled
' only once, and GeraLog, read in OnStart, decides whether Mensagem writes anything to the event
' log. Two FTP helpers upload a local file with FtpWebRequest.
Imports System.ServiceProcess
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Text
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.IO.Compression

Public Class EvdelixBackup
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Settings are read again through GetINI on every use, so edits to this file take effect at
    ''' the next tick.
    ''' </summary>
    Private ini As String = Application.StartupPath & "\Util\Config.ini"
    ''' <summary>
    ''' Holds the tick time at which a section last matched. It is compared with the current time to
    ''' the minute, including the date.
    ''' </summary>
    Private UltAtualizacao As DateTime
    ''' <summary>
    ''' Set only in OnStart. While it is False, Mensagem, and so every log call, writes nothing.
    ''' </summary>
    Private GeraLog As Boolean = False
#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
		Dim ServicesToRun() As System.ServiceProcess.ServiceBase

		' More than one NT Service may run within the same process. To add
		' another service to this process, change the following line to
		' create a second service object.
		ServicesToRun = New System.ServiceProcess.ServiceBase() {New EvdelixBackup}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' The timer fires every 10 seconds, so several ticks fall in one minute. UltAtualizacao keeps
    ''' the scheduled minute from running more than once.
    ''' </summary>
    Friend WithEvents Timer1 As System.Timers.Timer
    Friend WithEvents Log As System.Diagnostics.EventLog

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer
        Me.Log = New System.Diagnostics.EventLog
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Log, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 10000
        '
        'Log
        '
        Me.Log.Log = "Application"
        Me.Log.Source = "EvdelixBackup"
        '
        'EvdelixBackup
        '
        Me.CanPauseAndContinue = True
        Me.CanShutdown = True
        Me.ServiceName = "EvdelixBackup"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Log, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
    ''' <summary>
    ''' Returns the key's value, or Padrao when the key is missing, truncated to the 1024-character
    ''' buffer. When nothing is copied it returns String.Empty, so a missing key with default "" and
    ''' a key set to an empty value look the same.
    ''' </summary>
    Private Function GetINI(ByVal Arquivo As String, ByVal Sessao As String, ByVal Chave As String, ByVal Padrao As String) As String
        Dim Tamanho%, RetTemp$
        RetTemp$ = Space$(1024)
        ' The API fills RetTemp in place and returns the number of characters copied, not counting
        ' the terminator.
        Tamanho% = GetPrivateProfileString(Sessao, Chave, Padrao, RetTemp$, RetTemp$.Length, Arquivo)
        If Tamanho% > 0 Then Return RetTemp$.Substring(0, Tamanho%)
        Return String.Empty
    End Function

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Starting one day back makes the first tick's minute string differ, so a section
        ' scheduled for the current minute can still run.
        UltAtualizacao = DateAdd(DateInterval.Day, -1, Now())
        ' A missing key yields the default "0", which disables logging. Any other value, such as
        ' "1" or "S", enables it.
        GeraLog = IIf(GetINI(ini, "Log", "Gera", "0") = "0", False, True)
        Mensagem("Processo Iniciado")

    End Sub

    Protected Overrides Sub OnStop()

        If GeraLog Then Log.WriteEntry("Processo Parado")

    End Sub

    Private Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        Dim Secao As String = "Conexao"
        Dim Horario As Date = Date.Now()
        ' For example, with HoraBK "02:00" a tick at 02:00:05 runs the backup. The tick at
        ' 02:00:15 formats to the same "dd/MM/yyyy HH:mm" string and skips every section. When no
        ' section matches, every tick checks all of them again.
        If Format(UltAtualizacao, "dd/MM/yyyy HH:mm") <> Format(Horario, "dd/MM/yyyy HH:mm") Then
            TestaSessao(Secao, Horario)
            ' Besides Conexao, sections Conexao0 to Conexao9 are checked in order, and each
            ' matching section is processed synchronously before the next one.
            For X As Integer = 0 To 9
                TestaSessao(Secao & X, Horario)
            Next

        End If
    End Sub

    Private Sub TestaSessao(ByVal Secao As String, ByVal Horario As Date)

        ' A section is skipped unless both HoraBK and CaminhoBK are set.
        If Not GetINI(ini, Secao, "HoraBK", "") = "" And Not GetINI(ini, Secao, "CaminhoBK", "") = "" Then
            ' This is an exact text match, so HoraBK must be 24-hour with leading zeros, e.g.
            ' "02:00" rather than "2:00".
            If GetINI(ini, Secao, "HoraBK", "") = Format(Horario, "HH:mm") Then
                ' This is set before the backup starts, so timer events raised later in the same
                ' minute, even while this backup is still running, skip it.
                UltAtualizacao = Horario
                Processo(Secao)
            End If
        End If


    End Sub

    Private Sub Processo(ByVal Secao As String)
        Dim Conn As SqlConnection = Conecta(Secao)

        If Conn Is Nothing Then
            Mensagem("Não foi possivel conectar a base.")
            Exit Sub
        End If
        Dim Comando As New SqlClient.SqlCommand
        Dim Reader As SqlClient.SqlDataReader
        Dim path As String = ""


        Comando.Connection = Conn
        Comando.CommandType = Data.CommandType.Text
        Try
            ' The query reads the first file of type 0 (a data file) of the connected database.
            ' Its folder becomes the place for the .BK and the Zip.
            Comando.CommandText = "select Top 1 name,physical_name as p from sys.database_files where type=0"
            Reader = Comando.ExecuteReader
            Using (Reader)
                If Reader.Read Then
                    path = Reader.GetString(1)
                    ' InStrRev gives the 1-based position of the last backslash, and Left keeps up
                    ' to and including it: "D:\Dados\Loja.mdf" becomes "D:\Dados\". If no row is
                    ' read, path stays empty.
                    path = Microsoft.VisualBasic.Left(path, InStrRev(Reader.GetString(1), "\", -1, CompareMethod.Text))
                End If

            End Using
            Mensagem("backup database " & GetINI(ini, Secao, "Banco", "") & " to disk = '" & path & GetINI(ini, Secao, "Banco", "") & ".BK' with init")
            ' WITH INIT overwrites the backup sets already in the .BK file, so it always holds
            ' only the latest backup.
            Comando.CommandText = "backup database @Banco to disk = @Arquivo with init"
            Comando.Parameters.AddWithValue("@Banco", GetINI(ini, Secao, "Banco", ""))
            Comando.Parameters.AddWithValue("@Arquivo", path & GetINI(ini, Secao, "Banco", "") & ".BK")
            ' 1800 seconds, or 30 minutes, for the backup command.
            Comando.CommandTimeout = 1800
            Comando.ExecuteNonQuery()
            ' The abbreviated weekday name in the current culture (e.g. "Mon" in en-US) gives
            ' seven rotating file names. Each name is overwritten a week later.
            Dim Dia As String = Format(Date.Now, "ddd")
            compactaArquivo(path & GetINI(ini, Secao, "Banco", "") & ".BK", path & Dia & ".Zip")
            ' Overwrite is True, so the destination copy for the same weekday is replaced.
            CopiarArq(path & Dia & ".Zip", GetINI(ini, Secao, "CaminhoBK", "") & "\" & Dia & ".Zip", True)
            ' Logged only when the Zip was made and copied: compactaArquivo and CopiarArq log
            ' their errors and rethrow them.
            Mensagem("Backup Executado com Sucesso!")

        Catch ex As Exception
            ' Failures are only logged. Because UltAtualizacao was already set, the next attempt
            ' for this section comes at its next matching minute.
            Erro(ex)
        Finally
            Comando.Dispose()
            ' Reached only when Conecta returned an open connection, since the Nothing case exits
            ' earlier.
            Conn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing when Servidor or Banco is empty, or when Open fails, and the error is logged
    ''' in that case. SQL Server authentication is used, and the user defaults to "sa".
    ''' </summary>
    Private Function Conecta(ByVal Secao As String) As SqlConnection
        Dim Conn As SqlConnection = Nothing
        Dim ConnStr As String
        Dim Servidor, Banco, User, Senha As String
        Servidor = GetINI(ini, Secao, "Servidor", String.Empty)
        Banco = GetINI(ini, Secao, "Banco", String.Empty)
        User = GetINI(ini, Secao, "Usuario", "sa")
        Senha = GetINI(ini, Secao, "Senha", "<password>")

        If Servidor = String.Empty Or Banco = String.Empty Then
            Return Conn
        End If
        ConnStr = "Data Source=" & Servidor & ";Initial Catalog=" & Banco & ";User ID=" & User & ";Password=" & Senha
        Try
            Conn = New SqlConnection
            Conn.ConnectionString = ConnStr
            Conn.Open()


        Catch ex As Exception
            Erro(ex)
            Conn = Nothing
        End Try
        Return Conn

    End Function
    Private Sub Mensagem(ByVal Texto As String)
        If GeraLog Then Log.WriteEntry(Texto)
    End Sub
    Private Sub Erro(ByVal ex As Exception)
        Mensagem("Erro: " & ex.Message)
    End Sub

    ''' <summary>
    ''' Failures are logged and rethrown.
    ''' </summary>
    Public Sub CopiarArq(ByVal CaminhoFonte As String, ByVal CaminhoDestino As String, Optional ByVal Sobrepor As Boolean = False)
        Try

            Dim VFileInfo As New FileInfo(CaminhoFonte)
            ' When Sobrepor is False, an existing destination file makes CopyTo throw, and that
            ' error is logged and rethrown.
            VFileInfo.CopyTo(CaminhoDestino, Sobrepor)

        Catch ex As Exception
            Call Erro(ex)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Streams LocalPath/LocalFileName to URI/UploadFileName. An empty UploadFileName reuses the
    ''' local name. Returns True only after the server's response arrives, and any error inside the
    ''' Try is logged and returns False.
    ''' </summary>
    Public Function UploadFile(ByVal URI As String, _
                           ByVal UploadFileName As String, _
                           ByVal LocalPath As String, _
                           ByVal LocalFileName As String, _
                           Optional ByVal FTPUserID As String = "", _
                           Optional ByVal FTPPassword As String = "" _
                           ) As Boolean
        Dim sCurrentPath As String = LocalPath + "/" + LocalFileName
        Dim vCurrentFile As New System.IO.FileInfo(sCurrentPath)
        If UploadFileName = "" Then UploadFileName = LocalFileName
        Dim fCurrentStream As System.IO.FileStream
        Dim fCurrentTarget As String = URI + "/" + UploadFileName
        Const iReadBuffSize As Integer = 2048
        ' A VB array bound gives 2049 elements. Reads use only the first 2048.
        Dim bReadBytes(iReadBuffSize) As Byte
        Dim iBytesRead As Integer
        Dim ftpResponse As System.Net.FtpWebResponse = Nothing
        Dim ftpStream As System.IO.Stream = Nothing
        Dim ftpRequest As System.Net.FtpWebRequest
        ' Opened before the Try, so a missing or locked local file throws to the caller instead of
        ' returning False.
        fCurrentStream = vCurrentFile.OpenRead()
        Try
            ftpRequest = FtpWebRequest.Create(New Uri(fCurrentTarget))
            ftpRequest.Credentials = New NetworkCredential(FTPUserID, FTPPassword)
            ftpRequest.KeepAlive = False
            ftpRequest.Method = WebRequestMethods.Ftp.UploadFile
            ftpRequest.UseBinary = True
            ftpRequest.ContentLength = vCurrentFile.Length
            ftpRequest.UsePassive = True
            ftpStream = ftpRequest.GetRequestStream()
            iBytesRead = fCurrentStream.Read(bReadBytes, 0, iReadBuffSize)
            ' The Integer converts to Boolean, so the loop ends when Read returns 0 at end of
            ' file.
            While iBytesRead
                ftpStream.Write(bReadBytes, 0, iBytesRead)
                iBytesRead = fCurrentStream.Read(bReadBytes, 0, iReadBuffSize)
            End While
            ftpStream.Close()
            ' The upload's success or failure from the server surfaces here. An error status
            ' throws and leads to the False return.
            ftpResponse = ftpRequest.GetResponse()
            Return (True)
        Catch ex As Exception
            Me.Mensagem("Erro no envio para o FTP: " & ex.Message)
            Return (False)
        Finally
            If ftpStream IsNot Nothing Then ftpStream.Close()
            fCurrentStream.Close()
            If ftpResponse IsNot Nothing Then ftpResponse.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns False without uploading when FTPBK is empty. FTPBK becomes a folder in the remote
    ''' path, and the file is always stored as backup.zip. The account is [FTP] Usuario and Senha.
    ''' </summary>
    Public Function EnviaFTP(ByVal arquivoOrigem As String, ByVal Secao As String) As Boolean
        Dim fileDetail As String() = New String(3) {}
        If GetINI(ini, Secao, "FTPBK", "") = "" Then Exit Function
        fileDetail(0) = "ftp://ftp.backup.example/private/backup_clientes/" & GetINI(ini, Secao, "FTPBK", "") & "/backup.zip"
        fileDetail(1) = arquivoOrigem
        fileDetail(2) = GetINI(ini, "FTP", "Usuario", "")
        fileDetail(3) = GetINI(ini, "FTP", "Senha", "")
        Try
            Dim uri As Uri = New Uri(fileDetail(0))
            Dim ftpRequest As FtpWebRequest = FtpWebRequest.Create(uri)
            ftpRequest.Method = WebRequestMethods.Ftp.UploadFile
            ftpRequest.UseBinary = True
            Dim fileStream As FileStream = New FileStream(fileDetail(1), FileMode.Open)
            Dim binaryReader As BinaryReader = New BinaryReader(fileStream)
            ' The whole file is loaded into memory before the request stream is opened, which sets
            ' ContentLength exactly.
            Dim fileContents() As Byte = binaryReader.ReadBytes(fileStream.Length)
            binaryReader.Close()
            fileStream.Close()
            ftpRequest.ContentLength = fileContents.Length
            ftpRequest.Credentials = New NetworkCredential(fileDetail(2), fileDetail(3))
            Dim reqStream As Stream = ftpRequest.GetRequestStream()
            reqStream.Write(fileContents, 0, fileContents.Length)
            reqStream.Close()
            Dim ftpResponse As FtpWebResponse = ftpRequest.GetResponse()
            ftpResponse.Close()
            Return True
        Catch ex As Exception
            Me.Mensagem("Erro no envio para o FTP: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the source in 4096-byte chunks through a GZipStream into arquivoDestino, creating or
    ''' truncating it. Errors are logged and rethrown so that Processo skips the copy step.
    ''' </summary>
    Public Sub compactaArquivo(ByVal arquivoOrigem As String, ByVal arquivoDestino As String)

        ' Informar o arquivo a ser compactado
        Dim gzipped As GZipStream = Nothing
        Dim destino As FileStream = Nothing
        Dim inStream As FileStream = Nothing

        Try

            inStream = New FileStream(arquivoOrigem, FileMode.Open, FileAccess.Read)

            destino = New FileStream(arquivoDestino, FileMode.Create, FileAccess.Write)
            ' The leaveOpen argument is True, so closing gzipped does not close destino, and the
            ' Finally block closes destino separately.
            gzipped = New GZipStream(destino, CompressionMode.Compress, True)

            Dim buffer(4096) As Byte

            While True
                Dim n As Integer

                n = inStream.Read(buffer, 0, 4096)

                If (n = 0) Then
                    Exit While
                End If
                gzipped.Write(buffer, 0, n)
            End While

        Catch e As Exception
            Mensagem(e.Message)
            Throw

        Finally
            If inStream IsNot Nothing Then inStream.Close()
            ' gzipped is closed before destino so the compressed trailer is flushed into the file
            ' while it is still open.
            If gzipped IsNot Nothing Then gzipped.Close()
            If destino IsNot Nothing Then destino.Close()

        End Try
    End Sub
End Class
