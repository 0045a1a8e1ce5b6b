''' <summary>
''' The jobs of the built program, run as a process as a user runs it. The runs share the INI and
''' the log beside the exe, so they never run in parallel (one class).
''' </summary>
Public Class ProgrammaTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own Programma: a fresh
    ''' archive and folder, and the service on a new port. Dispose stops the service and deletes the
    ''' folder.
    ''' </summary>
    Private ReadOnly prog As New Programma()

    Public Sub Dispose() Implements IDisposable.Dispose
        prog.Dispose()
    End Sub

    <Fact>
    Public Sub Avvio_SenzaArchivio_TerminaConLErroreNelLog()
        File.WriteAllText(Programma.FileIniPath, "[PARAMETRI]" & vbCrLf & "FILEARCHIVIO=" & Path.Combine(prog.Cartella, "manca.mdb") & vbCrLf)
        Dim strUscita As String = prog.Esegui("")
        Assert.DoesNotContain("Connessione DB OK", strUscita)
        Assert.Contains("Procedura: Modulo_SQL.Open_cnGLob()", File.ReadAllText(Programma.FileLog))
        Assert.False(File.Exists(Path.Combine(prog.Cartella, "manca.mdb")))
    End Sub

    <Fact>
    Public Sub Scarica_ScriveIncarichiEAllegatiNellArchivio_EConferma()
        prog.Incarico(101)
        prog.Incarico(102)
        ' Avvia runs the exe with TZ set to Fuso, where it is fifteen hundred now. A time written
        ' on the 12-hour clock as 03:xx parses with HH as twelve hours before prima and fails
        ' InRange.
        Dim prima As Date = TimeZoneInfo.ConvertTime(Date.UtcNow.AddMinutes(-1), Programma.Fuso)
        prog.Esegui("/R")
        Dim dopo As Date = TimeZoneInfo.ConvertTime(Date.UtcNow.AddMinutes(1), Programma.Fuso)
        ' sqlite3 separates rows with LF and columns with "|". Sql trims the last line end, so two
        ' messages give exactly two items.
        Dim inbox() As String = prog.Sql("SELECT F_INB____SUBJECT, F_INB__NUMATTACH, F_INB_DATAARRIVO FROM INBOX").Split(ControlChars.Lf)
        Assert.Equal(2, inbox.Length)
        For Each strRiga As String In inbox
            Dim campi() As String = strRiga.Split("|"c)
            Assert.Equal("Incarico / Comunicazione aggiuntiva", campi(0))
            Assert.Equal("3", campi(1))
            Dim arrivo As Date = Date.ParseExact(campi(2), "MM/dd/yyyy HH:mm", Globalization.CultureInfo.InvariantCulture)
            Assert.InRange(arrivo, prima, dopo)
        Next
        ' Each assignment has two files plus its messaggio.ini, and all three are stored as
        ' attachments of its message.
        Assert.Equal("3" & vbLf & "3", prog.Sql("SELECT COUNT(*) FROM ATTACH GROUP BY F_ATT__MESSAGEID"))
        ' F_ATT___ATTACHID is the name of the stored file directly under PATHATTACH.
        For Each strRiga As String In prog.Sql("SELECT F_ATT__ORIGINALE, F_ATT___ATTACHID FROM ATTACH").Split(ControlChars.Lf)
            Dim campi() As String = strRiga.Split("|"c)
            Dim strFile As String = prog.Allegati & campi(1)
            If campi(0) = "messaggio.ini" Then
                ' Incarico wrote RicevutaRitorno=S, so the N here can only come from the program
                ' rewriting its stored copy.
                Assert.Equal("N", FileIni.Read("MESSAGGIO", "RicevutaRitorno", strFile))
            Else
                ' Attachment names carry the assignment number (foto101.jpg, lettera102.txt), so
                ' the search of DATA finds the one source file, which by now has been moved to
                ' confermati.
                Assert.Equal(File.ReadAllBytes(Directory.GetFiles(prog.Dati, campi(0), SearchOption.AllDirectories)(0)), File.ReadAllBytes(strFile))
            End If
        Next
        ' CANCELLAIMPORTATI is empty in the INI, and every downloaded assignment is confirmed:
        ' conferma moves its folder from incarichi to confermati.
        Assert.Equal(0, Directory.GetDirectories(Path.Combine(prog.Dati, "incarichi")).Length)
        Assert.True(Directory.Exists(Path.Combine(prog.Dati, "confermati", "101")))
        Assert.True(Directory.Exists(Path.Combine(prog.Dati, "confermati", "102")))
    End Sub

    ''' <summary>
    ''' An attachment that the service lists but can't deliver (a broken link in its folder).
    ''' </summary>
    <Fact>
    Public Sub Scarica_AllegatoNonScaricato_NonLasciaRigheENonConferma()
        prog.Incarico(101)
        ' zz.pdf links to a missing target, so the service still lists it but fails when it reads
        ' it. The ordinal sort puts it after foto101.jpg and lettera101.txt.
        Process.Start("ln", "-s manca " & Programma.Quote(Path.Combine(prog.Dati, "incarichi", "101", "zz.pdf"))).WaitForExit()
        prog.Esegui("/R")
        ' The download failed part way, yet neither table keeps a row of the assignment.
        Assert.Equal("0|0", prog.Sql("SELECT (SELECT COUNT(*) FROM INBOX), (SELECT COUNT(*) FROM ATTACH)"))
        Assert.Contains("Errore download allegato 2", File.ReadAllText(Programma.FileLog))
        Assert.True(Directory.Exists(Path.Combine(prog.Dati, "incarichi", "101")))
    End Sub

    <Fact>
    Public Sub Scarica_ConCancellaImportatiN_LasciaGliIncarichiSulServizio()
        prog.Incarico(101)
        ' With CANCELLAIMPORTATI=n the assignment is still imported, but conferma is never called,
        ' so the confermati folder is never created.
        prog.ScriviIni("perito", "segreto", "n")
        prog.Esegui("/R")
        Assert.Equal("1", prog.Sql("SELECT COUNT(*) FROM INBOX"))
        Assert.True(Directory.Exists(Path.Combine(prog.Dati, "incarichi", "101")))
        Assert.False(Directory.Exists(Path.Combine(prog.Dati, "confermati")))
    End Sub

    <Fact>
    Public Sub Scarica_ConAccessoRifiutato_NonScriveNulla()
        prog.Incarico(101)
        ' The wrong password gives a different Authorization header, which Portale answers with
        ' 401.
        prog.ScriviIni("perito", "sbagliata", "")
        prog.Esegui("/R")
        Assert.Equal("0|0", prog.Sql("SELECT (SELECT COUNT(*) FROM INBOX), (SELECT COUNT(*) FROM ATTACH)"))
        Assert.Empty(Directory.GetFileSystemEntries(prog.Allegati))
        ' Mono's message for a refused request leaves out the status code.
        Assert.Matches("HTTP status[^\n]*\nProcedura: WebService.Scarica\(\)", File.ReadAllText(Programma.FileLog))
        Assert.True(Directory.Exists(Path.Combine(prog.Dati, "incarichi", "101")))
    End Sub

    <Fact>
    Public Sub Carica_InviaLePerizieInStatoD_ESegnaLEsito()
        prog.Incarico(101)
        Dim pdf(1999) As Byte
        Call New Random(7).NextBytes(pdf)
        ' M1 is for an issued assignment and M2 for one the service never issued.
        Perizia("M1", 101, pdf)
        Perizia("M2", 999, pdf)
        Perizia("M3", 101, pdf)
        ' The oldest report has lost its document: its upload fails, and the later ones still go.
        Perizia("M0", 101, pdf)
        File.Delete(prog.Allegati & "M0/DOC")
        prog.Sql("INSERT INTO OUTBOX VALUES (0, 'M0', 'D', '2026-11-30', NULL), (1, 'M1', 'D', '2026-12-01', NULL), (2, 'M2', 'D', '2026-12-02', NULL), (3, 'M3', 'I', '2026-12-03', 'inviata')")
        prog.Esegui("/I")
        Dim outbox() As String = prog.Sql("SELECT F_OUT_FLGSTA, F_OUT__ESITO FROM OUTBOX ORDER BY F_OUT_ID").Split(ControlChars.Lf)
        ' The failed M0 keeps state D and an empty outcome, and sending still goes on to M1 and
        ' M2.
        Assert.Equal("D|", outbox(0))
        Assert.Equal("I|OK", outbox(1))
        ' uploadPerizia finds 999 neither in incarichi nor in confermati, so it returns its
        ' refusal, which is stored with state E.
        Assert.Equal("E|Incarico 999 non emesso: perizia rifiutata", outbox(2))
        Assert.Equal("I|inviata", outbox(3))
        Assert.Contains("Errore invio perizia: M0", File.ReadAllText(Programma.FileLog))
        Dim strPerizie As String = Path.Combine(prog.Dati, "perizie", "101")
        ' The uploaded files take the original names from ATTACH, so DOC arrives as perizia.pdf
        ' and INI as messaggio.ini.
        Assert.Equal(pdf, File.ReadAllBytes(Path.Combine(strPerizie, "perizia.pdf")))
        Assert.Equal(File.ReadAllBytes(prog.Allegati & "M1/INI"), File.ReadAllBytes(Path.Combine(strPerizie, "messaggio.ini")))
        Assert.Equal(2, Directory.GetFiles(strPerizie).Length)
        ' The refusal comes before any folder is created for 999.
        Assert.False(Directory.Exists(Path.Combine(prog.Dati, "perizie", "999")))
    End Sub

    ''' <summary>
    ''' A report ready to send: its messaggio.ini and document under PATHATTACH/message id/, and
    ''' their ATTACH rows.
    ''' </summary>
    Private Sub Perizia(ByVal strMessaggio As String, ByVal lngMandato As Long, ByVal documento() As Byte)
        ' A report's files sit in a folder named after the message id, under the names INI and
        ' DOC, and the ATTACH rows map those to their original names.
        Directory.CreateDirectory(prog.Allegati & strMessaggio)
        ' CODICEMANDATO is the assignment number that is sent; M2's 999 is the one refused.
        File.WriteAllText(prog.Allegati & strMessaggio & "/INI", "[MESSAGGIO]" & vbCrLf & "CODICEMANDATO=" & lngMandato & vbCrLf & "[PERIZIA]" & vbCrLf & "COMPAGNIA=7" & vbCrLf & "NUMEROSINISTRO=AB-12/345" & vbCrLf)
        File.WriteAllBytes(prog.Allegati & strMessaggio & "/DOC", documento)
        prog.Sql("INSERT INTO ATTACH VALUES ('" & strMessaggio & "', 'messaggio.ini', 'INI'), ('" & strMessaggio & "', 'perizia.pdf', 'DOC')")
    End Sub

    ''' <summary>
    ''' The window under the X display of the run (xvfb-run): the fields come from the INI; the user
    ''' types the attachments folder and presses "Scarica Incarichi", which saves it and downloads.
    ''' </summary>
    <Fact>
    Public Sub Finestra_SalvaIlPercorsoDigitato_EScarica()
        prog.Incarico(101)
        ' PATHATTACH is blanked so the field starts empty and the value checked at 747 can only
        ' come from what was typed.
        File.WriteAllText(Programma.FileIniPath, File.ReadAllText(Programma.FileIniPath).Replace("PATHATTACH=" & prog.Allegati, "PATHATTACH="))
        ' The window is killed in Finally whether or not the steps succeeded.
        Using finestra As Process = Programma.Avvia("mono", Programma.Quote(Programma.Exe))
            Try
                ' --sync waits until a window with exactly this title exists.
                Xdotool("search --sync --name ^WebServiceLorviro$")
                ' Keys sent before the form has set its focus are lost.
                Threading.Thread.Sleep(3000)
                Xdotool("search --name ^WebServiceLorviro$ windowfocus --sync")
                ' Five Tabs from the form's first focus bring the focus to the attachments folder
                ' field.
                Xdotool("key Tab Tab Tab Tab Tab")
                Xdotool("type " & prog.Allegati)
                ' One more Tab moves to the next control and Return presses it.
                Xdotool("key Tab Return")
                ' Polls for about a minute and stops early once the three rows exist and the
                ' assignment is confirmed. The asserts below decide the outcome either way.
                For i As Integer = 1 To 60
                    If prog.Sql("SELECT COUNT(*) FROM ATTACH") = "3" And Directory.Exists(Path.Combine(prog.Dati, "confermati", "101")) Then Exit For
                    Threading.Thread.Sleep(1000)
                Next
            Finally
                finestra.Kill()
            End Try
        End Using
        Assert.Equal(prog.Allegati, FileIni.Read("PARAMETRI", "PATHATTACH", Programma.FileIniPath))
        ' Three files directly in PATHATTACH: the copy of messaggio.ini and the two attachments of
        ' assignment 101.
        Assert.Equal(3, Directory.GetFiles(prog.Allegati).Length)
        Assert.True(Directory.Exists(Path.Combine(prog.Dati, "confermati", "101")))
    End Sub

    Private Shared Sub Xdotool(ByVal strArgomenti As String)
        Using p As Process = Process.Start("xdotool", strArgomenti)
            ' Fails the test if xdotool has not exited within 30 seconds; its exit code is not
            ' checked.
            Assert.True(p.WaitForExit(30000), "xdotool " & strArgomenti)
        End Using
    End Sub

End Class
