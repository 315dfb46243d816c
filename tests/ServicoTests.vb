Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The built service in a folder of its own with its own Util\Config.ini, started as start.sh
''' starts it: mono-service.exe linked beside DravaDor.exe, the event log written to files.
''' </summary>
Public Class Servico
    Implements IDisposable

    ''' <summary>
    ''' Pasta is public so that a test can run installutil in this folder.
    ''' </summary>
    Public ReadOnly Pasta As String = Path.Combine(Path.GetTempPath(), "DravaDor-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Processo As Process

    Public Sub New(ByVal Ini As String)
        Directory.CreateDirectory(Path.Combine(Pasta, "Util"))
        ' Only the program and libkernel32.so are copied. The service runs from this folder, so it
        ' reads this folder's own Util\Config.ini and no other.
        For Each Arquivo As String In {"DravaDor.exe", "libkernel32.so"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Arquivo), Path.Combine(Pasta, Arquivo))
        Next
        File.WriteAllText(Path.Combine(Pasta, "Util", "Config.ini"), Ini)
        Executa("ln", "-s /usr/lib/mono/4.5/mono-service.exe " & Pasta)
        ' The -d option makes Pasta the working directory, and -l names the lock file. The Id of
        ' Processo is the pid that Para signals.
        Dim Info As New ProcessStartInfo("mono", String.Format("{0}/mono-service.exe -d:{0} -l:{0}/DravaDor.lock DravaDor.exe", Pasta))
        Info.UseShellExecute = False
        ' MONO_IOMAP=all lets paths with backslashes or a different letter case resolve on Linux.
        ' MONO_EVENTLOG_TYPE sends event log entries to files under Pasta/EventLog, which Eventos
        ' reads.
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Pasta & "/EventLog"
        Processo = Process.Start(Info)
    End Sub

    ' Runs a program to its end and returns what it printed.
    Public Shared Function Executa(ByVal Programa As String, ByVal Argumentos As String, Optional ByVal Diretorio As String = "") As String
        ' Stdout is read to the end before WaitForExit, so a program that prints a lot can't block
        ' on a full pipe. An empty Diretorio keeps the current directory.
        Dim P As Process = Process.Start(New ProcessStartInfo(Programa, Argumentos) With {.UseShellExecute = False, .WorkingDirectory = Diretorio, .RedirectStandardOutput = True})
        Dim Saida As String = P.StandardOutput.ReadToEnd()
        P.WaitForExit()
        Return Saida
    End Function

    Public Function Eventos() As String
        Dim Aplicacao As String = Path.Combine(Pasta, "EventLog", "Application")
        ' The Application folder appears only with the first event, so it gives "" until then.
        ' Espera keeps polling on "", and GeraZeroNaoEscreveNoLog expects exactly "".
        If Not Directory.Exists(Aplicacao) Then Return ""
        Return String.Join(vbLf, Directory.GetFiles(Aplicacao, "*.log").Select(AddressOf File.ReadAllText))
    End Function

    Public Function Espera(ByVal Texto As String, ByVal Segundos As Integer) As Boolean
        ' Espera polls every 200 ms and returns False only once Segundos have passed without Texto
        ' appearing in the log.
        Dim Limite As Date = Now.AddSeconds(Segundos)
        While Not Eventos().Contains(Texto)
            If Now > Limite Then Return False
            Thread.Sleep(200)
        End While
        Return True
    End Function

    ' As the README stops it: SIGTERM to the pid.
    Public Sub Para()
        Executa("kill", CStr(Processo.Id))
        ' The service gets 20 s to exit after SIGTERM; otherwise the test fails here.
        Assert.True(Processo.WaitForExit(20000))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill runs only when Para never stopped the service, for example when an assertion failed
        ' before it.
        If Not Processo.HasExited Then Processo.Kill()
        Directory.Delete(Pasta, True)
    End Sub
End Class

Public Class ServicoTests

    <Fact>
    Public Sub IniciaEParaComLog()
        Using S As New Servico("[Log]" & vbLf & "Gera=1" & vbLf)
            Assert.True(S.Espera("Processo Iniciado", 30))
            S.Para()
            Assert.Contains("Processo Parado", S.Eventos())
        End Using
    End Sub

    <Fact>
    Public Sub GeraZeroNaoEscreveNoLog()
        Using S As New Servico("[Log]" & vbLf & "Gera=0" & vbLf)
            ' With Gera=0 not even the start and stop events may be written, so after 5 s of
            ' running the log folder must still be missing.
            Thread.Sleep(5000)
            S.Para()
            Assert.Equal("", S.Eventos())
        End Using
    End Sub

    <Fact>
    Public Sub InstallutilInstalaOServico()
        ' installutil reads an argument that starts with "/" as an option, so it is run in the folder.
        Using S As New Servico("")
            ' Printed only when it found ProjectInstaller and ran its installers to the end.
            Assert.Contains("OnCommitted", Servico.Executa("mono", "/usr/lib/mono/4.5/installutil.exe DravaDor.exe", S.Pasta))
        End Using
    End Sub

    <Fact>
    Public Sub BackupAgendadoCopiaOZipDeCadaBanco()
        Dim Raiz As String = Path.Combine(Path.GetTempPath(), "DravaDor-" & Guid.NewGuid().ToString("N"))
        ' New Byte(99999) and New Byte(5000) give 100000 and 5001 bytes, filled with random bytes
        ' below and written as Loja.mdf and Caixa.mdf.
        Dim Bancos As New Dictionary(Of String, Byte()) From {{"Loja", New Byte(99999) {}}, {"Caixa", New Byte(5000) {}}}
        Dim Aleatorio As New Random()
        Directory.CreateDirectory(Path.Combine(Raiz, "Dados"))
        For Each Banco As KeyValuePair(Of String, Byte()) In Bancos
            Aleatorio.NextBytes(Banco.Value)
            File.WriteAllBytes(Path.Combine(Raiz, "Dados", Banco.Key & ".mdf"), Banco.Value)
            Directory.CreateDirectory(Path.Combine(Raiz, "Cópias " & Banco.Key))
        Next
        ' The SQL Server stub listens on port 14331 with user sa and password backup, and serves
        ' the .mdf files in Dados.
        Dim SqlServer As Process = Process.Start(New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer.exe") & " 14331 " & Raiz & "/Dados sa backup") With {.UseShellExecute = False})
        ' The first tick comes 10 s after the start: HoraBK is a minute with time left for it.
        If Now.Second > 35 Then Thread.Sleep((61 - Now.Second) * 1000)
        Dim Hora As String = Format(Now, "HH:mm")
        Dim Conexao As String = "Servidor=127.0.0.1,14331" & vbLf & "HoraBK=" & Hora & vbLf & "Usuario=sa" & vbLf
        ' Only Cópias Loja and Cópias Caixa exist as folders. The second section also checks a
        ' lowercase section name and keys with spaces. The last three sections lack Banco, name a
        ' folder that is missing, or give a wrong password.
        Dim Ini As String = "[Log]" & vbLf & "Gera=1" & vbLf &
            "[Conexao]" & vbLf & Conexao & "Senha=backup" & vbLf & "Banco=Loja" & vbLf & "CaminhoBK=" & Raiz & "/Cópias Loja" & vbLf &
            "[conexao0]" & vbLf & Conexao & "senha = backup" & vbLf & " Banco = Caixa " & vbLf & "CaminhoBK=" & Raiz & "/Cópias Caixa" & vbLf &
            "[Conexao1]" & vbLf & Conexao & "Senha=backup" & vbLf & "CaminhoBK=" & Raiz & vbLf &
            "[Conexao2]" & vbLf & Conexao & "Senha=backup" & vbLf & "Banco=Loja" & vbLf & "CaminhoBK=" & Raiz & "/Sem pasta" & vbLf &
            "[Conexao3]" & vbLf & Conexao & "Senha=errada" & vbLf & "Banco=Loja" & vbLf & "CaminhoBK=" & Raiz & vbLf
        Try
            Using S As New Servico(Ini)
                ' The wrong-password login failure is awaited for up to 40 s. The log is passed as
                ' the message, so a failure shows what the service wrote.
                Assert.True(S.Espera("Erro: Login failed for user 'sa'.", 40), S.Eventos())
                ' Splitting on a phrase gives one more part than it has occurrences, so each of
                ' these lines checks for exactly two.
                Assert.Equal(2, S.Eventos().Split({"Backup Executado com Sucesso!"}, StringSplitOptions.None).Length - 1)
                Assert.Equal(2, S.Eventos().Split({"Não foi possivel conectar a base."}, StringSplitOptions.None).Length - 1)
                For Each Banco As KeyValuePair(Of String, Byte()) In Bancos
                    Dim Copia As New MemoryStream
                    ' The backup for each database is read as GZip from a file named after today's
                    ' weekday, and it must decompress to that database's .mdf bytes.
                    Using Zip As New GZipStream(File.OpenRead(Path.Combine(Raiz, "Cópias " & Banco.Key, Format(Now, "ddd") & ".Zip")), CompressionMode.Decompress)
                        Zip.CopyTo(Copia)
                    End Using
                    Assert.Equal(Banco.Value, Copia.ToArray())
                Next
            End Using
        Finally
            ' Killing the SQL Server stub and deleting its data happens whether or not the
            ' assertions pass.
            SqlServer.Kill()
            Directory.Delete(Raiz, True)
        End Try
    End Sub
End Class
