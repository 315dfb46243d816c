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

    Public ReadOnly Pasta As String = Path.Combine(Path.GetTempPath(), "DravaDor-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Processo As Process

    Public Sub New(ByVal Ini As String)
        Directory.CreateDirectory(Path.Combine(Pasta, "Util"))
        For Each Arquivo As String In {"DravaDor.exe", "libkernel32.so"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Arquivo), Path.Combine(Pasta, Arquivo))
        Next
        File.WriteAllText(Path.Combine(Pasta, "Util", "Config.ini"), Ini)
        Executa("ln", "-s /usr/lib/mono/4.5/mono-service.exe " & Pasta)
        Dim Info As New ProcessStartInfo("mono", String.Format("{0}/mono-service.exe -d:{0} -l:{0}/DravaDor.lock DravaDor.exe", Pasta))
        Info.UseShellExecute = False
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Pasta & "/EventLog"
        Processo = Process.Start(Info)
    End Sub

    ' Runs a program to its end and returns what it printed.
    Public Shared Function Executa(ByVal Programa As String, ByVal Argumentos As String, Optional ByVal Diretorio As String = "") As String
        Dim P As Process = Process.Start(New ProcessStartInfo(Programa, Argumentos) With {.UseShellExecute = False, .WorkingDirectory = Diretorio, .RedirectStandardOutput = True})
        Dim Saida As String = P.StandardOutput.ReadToEnd()
        P.WaitForExit()
        Return Saida
    End Function

    Public Function Eventos() As String
        Dim Aplicacao As String = Path.Combine(Pasta, "EventLog", "Application")
        If Not Directory.Exists(Aplicacao) Then Return ""
        Return String.Join(vbLf, Directory.GetFiles(Aplicacao, "*.log").Select(AddressOf File.ReadAllText))
    End Function

    Public Function Espera(ByVal Texto As String, ByVal Segundos As Integer) As Boolean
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
        Assert.True(Processo.WaitForExit(20000))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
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
End Class
