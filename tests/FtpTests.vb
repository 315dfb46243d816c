Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' UploadFile and EnviaFTP against Debian's pyftpdlib on port 21 of 127.0.0.1, where /etc/hosts
''' points ftp.backup.example, with an account that EnviaFTP reads from [FTP] of Util\Config.ini.
''' </summary>
Public Class FtpTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own random root, its own FTP
    ''' server and its own cleanup in Dispose.
    ''' </summary>
    Private ReadOnly Raiz As String = Path.Combine(Path.GetTempPath(), "DravaDor-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Arquivo As String = Path.Combine(Raiz, "Local", "Tue.Zip")
    Private ReadOnly Servidor As Process
    Private ReadOnly Backup As New EvdelixBackup

    Public Sub New()
        ' The upper bound is 70000, so this is 70001 random bytes, which the upload tests compare
        ' byte for byte.
        Dim Conteudo(70000) As Byte
        Call New Random().NextBytes(Conteudo)
        Directory.CreateDirectory(Path.Combine(Raiz, "Local"))
        ' This nested folder is where EnviaFTP must land for FTPBK=loja1 in the third test.
        Directory.CreateDirectory(Path.Combine(Raiz, "FTP", "private", "backup_clientes", "loja1"))
        File.WriteAllBytes(Arquivo, Conteudo)
        ' The -w option lets the FTP account write, and -d makes Raiz/FTP its root. Stderr is
        ' redirected and read asynchronously so that the server's log can't fill the pipe and
        ' block it.
        Servidor = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 21 -w -u cliente -P segredo -d " & Raiz & "/FTP") With {.UseShellExecute = False, .RedirectStandardError = True})
        Servidor.BeginErrorReadLine()
        ' The loop tries up to 50 connects 200 ms apart, about 10 s, until port 21 accepts. If the
        ' port never opens, the loop just ends and the tests fail later.
        For Tentativa As Integer = 1 To 50
            Try
                Using Conexao As New TcpClient("127.0.0.1", 21)
                End Using
                Exit For
            Catch ex As SocketException
                Thread.Sleep(200)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Servidor.Kill()
        Servidor.WaitForExit()
        Directory.Delete(Raiz, True)
    End Sub

    <Fact>
    Public Sub UploadFileGuardaOsBytesComONomeLocal()
        ' The remote name is empty, and the file turns up as FTP/Tue.Zip, so the local file name
        ' is used.
        Assert.True(Backup.UploadFile("ftp://ftp.backup.example", "", Path.Combine(Raiz, "Local"), "Tue.Zip", "cliente", "segredo"))
        Assert.Equal(File.ReadAllBytes(Arquivo), File.ReadAllBytes(Path.Combine(Raiz, "FTP", "Tue.Zip")))
    End Sub

    <Fact>
    Public Sub UploadFileComSenhaErradaRetornaFalse()
        Assert.False(Backup.UploadFile("ftp://ftp.backup.example", "copia.zip", Path.Combine(Raiz, "Local"), "Tue.Zip", "cliente", "errada"))
        Assert.False(File.Exists(Path.Combine(Raiz, "FTP", "copia.zip")))
    End Sub

    ' EnviaFTP reads FTPBK from Util\Config.ini beside the program that runs it: here the test host.
    <Fact>
    Public Sub EnviaFTPGuardaBackupZipNaPastaDoCliente()
        Dim Util As String = Path.Combine(Application.StartupPath, "Util")
        Directory.CreateDirectory(Util)
        File.WriteAllText(Path.Combine(Util, "Config.ini"), "[FTP]" & vbLf & "Usuario=cliente" & vbLf & "Senha=segredo" & vbLf & "[Cliente]" & vbLf & "FTPBK=loja1" & vbLf & "[SemFTP]" & vbLf & "FTPBK=" & vbLf)
        Try
            Assert.True(Backup.EnviaFTP(Arquivo, "Cliente"))
            Dim Enviado As String = Path.Combine(Raiz, "FTP", "private", "backup_clientes", "loja1", "backup.zip")
            Assert.Equal(File.ReadAllBytes(Arquivo), File.ReadAllBytes(Enviado))
            File.Delete(Enviado)
            ' With an empty FTPBK, nothing may be uploaded. Deleting the earlier upload first lets
            ' the next line expect no file anywhere under FTP.
            Assert.False(Backup.EnviaFTP(Arquivo, "SemFTP"))
            Assert.Empty(Directory.GetFiles(Path.Combine(Raiz, "FTP"), "*", SearchOption.AllDirectories))
        Finally
            Directory.Delete(Util, True)
        End Try
    End Sub
End Class
