Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' One run of the built program as a user runs it: a fresh archive made from stubs/archivio.sql,
''' an attachments folder, the service stand-in started on a free port with its own DATA folder,
''' and WebServiceLorviro.ini beside the exe (the copy in this test's output folder).
''' </summary>
Public Class Programma
    Implements IDisposable

    Public Shared ReadOnly Radice As String = TrovaRadice(AppDomain.CurrentDomain.BaseDirectory)
    Public Shared ReadOnly Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WebServiceLorviro.exe")
    Public Shared ReadOnly FileIniPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WebServiceLorviro.ini")
    Public Shared ReadOnly FileLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WebServiceLorviro.log")
    ''' <summary>
    ''' The time zone of the runs: one where it is three in the afternoon now (UTC-9 to UTC+14;
    ''' Etc/GMT-N is N hours ahead), so that a time written on the 12-hour clock shows.
    ''' </summary>
    Public Shared ReadOnly Fuso As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById("Etc/GMT" & (9 - (48 - Date.UtcNow.Hour) Mod 24).ToString("+0;-0"))

    Public ReadOnly Cartella As String = Path.Combine(Path.GetTempPath(), "wsl-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Archivio As String = Path.Combine(Cartella, "archivio.db")
    Public ReadOnly Allegati As String = Path.Combine(Cartella, "allegati") & "/"
    Public ReadOnly Dati As String = Path.Combine(Cartella, "data")
    Public ReadOnly Url As String
    Private ReadOnly servizio As Process

    Public Sub New()
        Directory.CreateDirectory(Allegati)
        Directory.CreateDirectory(Path.Combine(Dati, "incarichi"))
        Esegui("sqlite3", Quote(Archivio), File.ReadAllText(Path.Combine(Radice, "stubs", "archivio.sql")))
        Dim porta As New TcpListener(IPAddress.Loopback, 0)
        porta.Start()
        Dim intPorta As Integer = CType(porta.LocalEndpoint, IPEndPoint).Port
        porta.Stop()
        Url = "http://127.0.0.1:" & intPorta & "/IncaricoWS.asmx"
        servizio = Avvia("mono", Quote(Path.Combine(Radice, "stubs", "Portale", "bin", "Portale.exe")) & " " & intPorta & " " & Quote(Dati) & " perito segreto")
        Assert.StartsWith("Portale in ascolto", servizio.StandardOutput.ReadLine())
        File.Delete(FileLog)
        ScriviIni("perito", "segreto", "")
    End Sub

    Public Sub ScriviIni(ByVal strUser As String, ByVal strPassword As String, ByVal strCancella As String)
        File.WriteAllText(FileIniPath, "[PARAMETRI]" & vbCrLf & "FILEARCHIVIO=" & Archivio & vbCrLf & "PATHATTACH=" & Allegati & vbCrLf & "USERID=" & strUser & vbCrLf & "PASSWORD=" & strPassword & vbCrLf & "CANCELLAIMPORTATI=" & strCancella & vbCrLf & "URLWEBSERVICE=" & Url & vbCrLf)
    End Sub

    ''' <summary>
    ''' Lays out assignment N in DATA/incarichi/N: its messaggio.ini, a binary and a text attachment.
    ''' </summary>
    Public Sub Incarico(ByVal lngIncarico As Long)
        Dim strDir As String = Path.Combine(Dati, "incarichi", lngIncarico.ToString())
        Dim foto(2999) As Byte
        Call New Random(CInt(lngIncarico)).NextBytes(foto)
        Directory.CreateDirectory(strDir)
        File.WriteAllText(Path.Combine(strDir, "messaggio.ini"), "[MESSAGGIO]" & vbCrLf & "CODICEMANDATO=" & lngIncarico & vbCrLf & "RicevutaRitorno=S" & vbCrLf)
        File.WriteAllBytes(Path.Combine(strDir, "foto" & lngIncarico & ".jpg"), foto)
        File.WriteAllText(Path.Combine(strDir, "lettera" & lngIncarico & ".txt"), "Incarico " & lngIncarico)
    End Sub

    ''' <summary>
    ''' Runs the exe with MONO_IOMAP=all and no console input; returns what it printed.
    ''' </summary>
    Public Function Esegui(ByVal strArgomenti As String) As String
        Return Esegui("mono", Quote(Exe) & " " & strArgomenti, "")
    End Function

    Public Function Sql(ByVal strQuery As String) As String
        Return Esegui("sqlite3", Quote(Archivio) & " " & Quote(strQuery), "").Trim()
    End Function

    Public Shared Function Avvia(ByVal strProgramma As String, ByVal strArgomenti As String) As Process
        Dim info As New ProcessStartInfo(strProgramma, strArgomenti)
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("TZ") = Fuso.Id
        Return Process.Start(info)
    End Function

    Private Shared Function Esegui(ByVal strProgramma As String, ByVal strArgomenti As String, ByVal strInput As String) As String
        Using p As Process = Avvia(strProgramma, strArgomenti)
            Dim uscita As Threading.Tasks.Task(Of String) = p.StandardOutput.ReadToEndAsync()
            p.StandardInput.Write(strInput)
            p.StandardInput.Close()
            If Not p.WaitForExit(120000) Then p.Kill()
            Assert.True(p.HasExited, strProgramma & " non terminato")
            Return uscita.Result
        End Using
    End Function

    Public Shared Function Quote(ByVal s As String) As String
        Return """" & s & """"
    End Function

    Private Shared Function TrovaRadice(ByVal strDir As String) As String
        Do Until Directory.Exists(Path.Combine(strDir, "stubs"))
            strDir = Path.GetDirectoryName(strDir.TrimEnd("/"c))
        Loop
        Return strDir
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        servizio.Kill()
        servizio.WaitForExit()
        Directory.Delete(Cartella, True)
    End Sub

End Class
