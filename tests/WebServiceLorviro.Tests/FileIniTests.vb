''' <summary>
''' FileIni as its callers use it: Main reads the settings (before the INI exists on a first start),
''' Form1 writes them back, Scarica writes RicevutaRitorno into a messaggio.ini of the service.
''' </summary>
Public Class FileIniTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temp folder with a GUID name, so no two tests share an INI
    ''' file, and Dispose deletes the folder with all its contents.
    ''' </summary>
    Private ReadOnly strDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly strFile As String

    Public Sub New()
        Directory.CreateDirectory(strDir)
        strFile = Path.Combine(strDir, "test.ini")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(strDir, True)
    End Sub

    <Fact>
    Public Sub Read_MatchesNamesWithoutCaseAndTrims_AndGivesEmptyWhenMissing()
        ' The file does not exist yet, so Read returns "" instead of throwing.
        Assert.Equal("", FileIni.Read("PARAMETRI", "USERID", strFile))
        ' The USERID under [Altro] must not count. The header " [ parametri ] " matches PARAMETRI
        ' once it is trimmed and compared without case. The "; commento" line has no "=", so Find
        ' never takes it for a key.
        File.WriteAllText(strFile, "[Altro]" & vbCrLf & "USERID=no" & vbCrLf & " [ parametri ] " & vbCrLf & "; commento" & vbCrLf & "  UserId  =  mario rossi  " & vbCrLf & "VUOTO=" & vbCrLf)
        ' "  UserId  =  mario rossi  " gives "mario rossi": the name is trimmed and compared
        ' without case, and the value after the first "=" is trimmed at both ends while the inner
        ' space stays.
        Assert.Equal("mario rossi", FileIni.Read("PARAMETRI", "USERID", strFile))
        ' A key that is present with nothing after "=" reads as "", the same as the missing
        ' PASSWORD below.
        Assert.Equal("", FileIni.Read("PARAMETRI", "VUOTO", strFile))
        Assert.Equal("", FileIni.Read("PARAMETRI", "PASSWORD", strFile))
        Assert.Equal("", FileIni.Read("MANCANTE", "USERID", strFile))
    End Sub

    <Fact>
    Public Sub Write_ReplacesInPlace_AddsToItsSection_AndKeepsOtherLines()
        ' A blank line separates [MESSAGGIO] from [PERIZIA], and the file ends with one more blank
        ' line.
        File.WriteAllText(strFile, "[MESSAGGIO]" & vbCrLf & "CODICEMANDATO=101" & vbCrLf & "ricevutaritorno = S" & vbCrLf & vbCrLf & "[PERIZIA]" & vbCrLf & "COMPAGNIA=7" & vbCrLf & vbCrLf)
        ' Write keeps everything up to the first "=", spaces included, so the line becomes
        ' "ricevutaritorno =N".
        FileIni.Write("MESSAGGIO", "RicevutaRitorno", "N", strFile)
        ' "messaggio" matches [MESSAGGIO]. NUOVA goes in at intEnd, the line after the section's
        ' last non-blank line, so it lands before the blank line and not after it.
        FileIni.Write("messaggio", "NUOVA", "1", strFile)
        ' Split leaves two empty items at the end and Write drops only the last, so the blank line
        ' before [ALTRA] survives. Because the file already uses CRLF, the new lines use CRLF too.
        FileIni.Write("ALTRA", "CHIAVE", "x", strFile)
        Assert.Equal("[MESSAGGIO]" & vbCrLf & "CODICEMANDATO=101" & vbCrLf & "ricevutaritorno =N" & vbCrLf & "NUOVA=1" & vbCrLf & vbCrLf & "[PERIZIA]" & vbCrLf & "COMPAGNIA=7" & vbCrLf & vbCrLf & "[ALTRA]" & vbCrLf & "CHIAVE=x" & vbCrLf, File.ReadAllText(strFile))
        Assert.Equal("N", FileIni.Read("MESSAGGIO", "RICEVUTARITORNO", strFile))
    End Sub

    <Fact>
    Public Sub Write_CreatesAMissingFile()
        ' Here Write starts from an empty list: Find returns -1 for everything, so the section and
        ' the key are appended.
        FileIni.Write("PARAMETRI", "PATHATTACH", "/archivio/", strFile)
        Assert.Equal("/archivio/", FileIni.Read("PARAMETRI", "PATHATTACH", strFile))
    End Sub

    <Fact>
    Public Sub Failures_AreIniExceptionsWithTheCause()
        ' The folder "manca" does not exist, so WriteAllText fails inside Write's Try and the
        ' cause comes back as InnerException.
        Dim ex As IniException = Assert.Throws(Of IniException)(Sub() FileIni.Write("PARAMETRI", "USERID", "u", Path.Combine(strDir, "manca", "test.ini")))
        Assert.IsType(Of DirectoryNotFoundException)(ex.InnerException)
        File.WriteAllText(strFile, "[PARAMETRI]" & vbLf & "USERID=u" & vbLf)
        ' FileShare.None keeps this handle exclusive. File.Exists is still true, so Read goes on
        ' to ReadAllLines, which fails inside the Try.
        Using File.Open(strFile, FileMode.Open, FileAccess.Read, FileShare.None)
            Assert.NotNull(Assert.Throws(Of IniException)(Function() FileIni.Read("PARAMETRI", "USERID", strFile)).InnerException)
        End Using
    End Sub

End Class
