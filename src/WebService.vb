Option Strict Off


Public Class WebService

    ''' <summary>
    ''' strTipo is passed unchanged to getListaIncarichi and also picks the INBOX subject; A to D
    ''' have labels, while any other value still queries the server but stores an empty subject.
    ''' </summary>
    Public Shared Function Scarica(ByVal strTipo As String) As Long

        'DATI INCARICO
        Dim intErrori As Integer
        Dim allegatiRef As it.collaboratorionline.www.AllegatoRef()

        Dim allegatoInfo As it.collaboratorionline.www.AllegatoInfo
        Dim incaricoInfo As it.collaboratorionline.www.IncaricoInfo
        Dim incaricoRef As it.collaboratorionline.www.IncaricoRef

        Dim guidMessaggio As String
        Dim guidAllegato As String
        Dim numAttach As Long

        Dim strSQL As String
        Dim intCounter As Integer
        Dim intCounterAttach As Integer
        Dim oIncaricoWsBean As it.collaboratorionline.www.IncaricoWSLocalService
        Dim strCarica As String

        oIncaricoWsBean = New it.collaboratorionline.www.IncaricoWSLocalService
        ' An empty setting keeps the URL built into the proxy.
        If strUrlWebService <> "" Then oIncaricoWsBean.Url = strUrlWebService
        Dim blnError As Boolean
        blnError = False
        intErrori = 0

        Try

            Select Case strTipo
                Case "A"
                    strCarica = "Incarico / Comunicazione aggiuntiva"
                Case "B"
                    strCarica = "Incarico"
                Case "C"
                    strCarica = "Comunicazione aggiuntiva"
                Case "D"
                    strCarica = "Ricevuta di ritorno"
                Case Else
                    strCarica = ""
            End Select

            ' With PreAuthenticate set, the credentials go with the first request instead of
            ' waiting for a challenge.
            oIncaricoWsBean.Credentials = New Net.NetworkCredential(strUserID, strPassword, "") 'may be left blank
            oIncaricoWsBean.PreAuthenticate = True

            Console.WriteLine("Recupero lista incarichi...")
            Dim incarichi As it.collaboratorionline.www.IncaricoRef()
            ' If this call or the Length below fails, the outer Catch logs it and no assignment is
            ' processed.
            incarichi = oIncaricoWsBean.getListaIncarichi(strTipo)

            Console.WriteLine("La lista contiene " & incarichi.Length.ToString & " incarichi")
            Console.WriteLine()
            Console.WriteLine("Download in corso...")

            ' For an empty array the bounds are 0 and -1, so the body is skipped; in every case
            ' intCounter ends at Length, which the summary message below reports as the total.
            For intCounter = incarichi.GetLowerBound(0) To incarichi.GetUpperBound(0)

                ' Reset for each assignment, so an earlier failure does not block confirmation of
                ' later ones, and a later failure removes no rows of an earlier one.
                blnError = False
                ' If a failure comes before getGuid, the cleanup deletes match the empty id rather
                ' than the previous assignment's rows.
                guidMessaggio = ""

                Try

                    incaricoRef = incarichi(intCounter)

                    Console.WriteLine("")
                    ' The progress text shows the index against the upper bound, so five
                    ' assignments print 0 di 4 through 4 di 4.
                    Console.WriteLine("Ottenimento incarico: " + intCounter.ToString + " di " + incarichi.GetUpperBound(0).ToString)
                    incaricoInfo = oIncaricoWsBean.getIncaricoInfo(incaricoRef)
                    Console.WriteLine("Incarico: " + intCounter.ToString + " di " + incarichi.GetUpperBound(0).ToString + " recuperato!")
                Catch ex As Exception
                    blnError = True
                    WriteError(ex, "Errore ottenimento incarico n°: " + intCounter.ToString, "WebService.Scarica()")

                    ' Only failures of getIncaricoInfo are counted; attachment failures set
                    ' blnError but not intErrori.
                    intErrori += 1


                End Try

                If Not blnError Then
                    Try
                        ' A null incaricoRef or allegatiRef throws here and is caught by the Catch
                        ' further down, before any row is written.
                        Console.WriteLine("Salvataggio sul DB incarico COD_MANDATO_FORNIT: " + incaricoInfo.incaricoRef.COD_MANDATO_FORNIT.ToString)

                        Console.WriteLine("N° allegati incarico: " + incaricoInfo.allegatiRef.Length.ToString)
                        allegatiRef = incaricoInfo.allegatiRef

                        ' The count includes the messaggio.ini file written below, so three server
                        ' attachments give upper bound 2 and numAttach 4.
                        numAttach = allegatiRef.GetUpperBound(0) + 2

                        'Salvataggio sul DB messaggio incarico
                        guidMessaggio = getGuid()
                        strSQL = "INSERT INTO INBOX ("
                        strSQL += "F_INB__MESSAGEID, F_INB_______FROM, F_INB_EMAIL_FROM, F_INB_________TO, F_INB____SUBJECT, "
                        strSQL += "F_INB_DATAARRIVO, F_INB__MESSAGGIO, F_INB_ORIGINALID, F_INB__NUMATTACH, F_INB__FLAGLETTO, "
                        strSQL += "F_INB_CANCELLATO, F_INB___RICEVUTA) VALUES ("
                        ' The same guid fills both the message id and the original id columns.
                        strSQL = strSQL & cp_ToStr("T", guidMessaggio) & ", "
                        strSQL = strSQL & cp_ToStr("T", "Lorviro") & ", "
                        strSQL = strSQL & cp_ToStr("T", "wsdl:lorviro") & ", "
                        strSQL = strSQL & cp_ToStr("T", strUserID) & ", "
                        strSQL = strSQL & cp_ToStr("T", strCarica) & ", "
                        ' The arrival time is written as a #-delimited, month-first literal
                        ' without seconds.
                        strSQL = strSQL & "#" & Format(Now, "MM/dd/yyyy HH:mm") & "#, "
                        strSQL = strSQL & cp_ToStr("T", "") & ", "
                        strSQL = strSQL & cp_ToStr("T", guidMessaggio) & ", "
                        strSQL = strSQL & cp_ToStr("N", numAttach) & ", "
                        ' The read, deleted and receipt flags all start at 0.
                        strSQL += "0, 0, 0)"
                        ExecuteSQL(strSQL)

                        'Salvataggio sul DB allegato messaggio
                        guidAllegato = getGuid()

                        ' The assignment's INI text is saved as a file named only by the
                        ' attachment guid, directly under strPathAttach.
                        SaveTextToFile(incaricoInfo.FILE_INI, strPathAttach & guidAllegato, "")

                        'Modifica il campo ricevuta in N in modo che non venga chiesta la ricevuta all'utente 
                        FileIni.Write("MESSAGGIO", "RicevutaRitorno", "N", strPathAttach & guidAllegato)

                        strSQL = "INSERT INTO ATTACH ("
                        strSQL += "F_ATT__MESSAGEID, F_ATT__ORIGINALE, F_ATT___ATTACHID ) VALUES ("
                        strSQL = strSQL & cp_ToStr("T", guidMessaggio) & ", "
                        ' The original name messaggio.ini is the marker Carica looks for to find
                        ' the primary file of a message.
                        strSQL = strSQL & cp_ToStr("T", "messaggio.ini") & ", "
                        strSQL = strSQL & cp_ToStr("T", guidAllegato) & ") "
                        ExecuteSQL(strSQL)


                        'Salvataggio sul DB allegati associati all'incarico
                        For intCounterAttach = allegatiRef.GetLowerBound(0) To allegatiRef.GetUpperBound(0)

                            ' Each attachment gets its own guid, which is both its file name and
                            ' its ATTACH id.
                            guidAllegato = getGuid()

                            Try
                                Console.WriteLine("Download allegato: " + intCounterAttach.ToString)
                                allegatoInfo = oIncaricoWsBean.getAllegatoInfo(allegatiRef(intCounterAttach))
                                SaveBinaryToFile(allegatoInfo.documento, strPathAttach & guidAllegato, "")

                                strSQL = "INSERT INTO ATTACH ("
                                strSQL += "F_ATT__MESSAGEID, F_ATT__ORIGINALE, F_ATT___ATTACHID ) VALUES ("
                                strSQL = strSQL & cp_ToStr("T", guidMessaggio) & ", "
                                strSQL = strSQL & cp_ToStr("T", allegatoInfo.nomeFile) & ", "
                                strSQL = strSQL & cp_ToStr("T", guidAllegato) & ") "
                                ExecuteSQL(strSQL)

                            Catch ex As Exception
                                ' The loop keeps going with the remaining attachments, but this
                                ' flag makes the whole assignment be removed and left unconfirmed.
                                blnError = True
                                WriteError(ex, "Errore download allegato " + intCounterAttach.ToString + " dell'incarico: " + intCounter.ToString, "WebService.Scarica()")
                            End Try

                        Next


                    Catch ex As Exception
                        blnError = True
                        WriteError(ex, "Errore ottenimento allegati incarico: " + intCounter.ToString, "WebService.Scarica()")
                    End Try

                    ' A failed assignment keeps no rows in the archive, so the next run downloads
                    ' it whole again instead of adding a second INBOX row.
                    If blnError Then
                        ' Both deletes run outside any inner Try, so a failure here ends the whole
                        ' download loop in the outer Catch.
                        ExecuteSQL("DELETE FROM ATTACH WHERE F_ATT__MESSAGEID = ?", guidMessaggio)
                        ExecuteSQL("DELETE FROM INBOX WHERE F_INB__MESSAGEID = ?", guidMessaggio)
                    End If

                    'Cancella l'incarico dal server
                    If Not blnError And blnCancellaImportati Then
                        ' A failed confirmation is logged; the remaining assignments still follow.
                        Try
                            ' Confirmation uses the reference from the original list, not
                            ' incaricoInfo.incaricoRef.
                            oIncaricoWsBean.conferma(incarichi(intCounter))
                            Console.WriteLine("Incarico: " + intCounter.ToString + " confermato sul server!")
                        Catch ex As Exception
                            WriteError(ex, "Errore conferma incarico: " + intCounter.ToString, "WebService.Scarica()")
                        End Try
                    End If
                End If
            Next


            If intErrori > 0 Then
                ' For example, two failed retrievals out of five report 2 su 5.
                WriteError(New Exception("Incarichi non recuperati: " + intErrori.ToString + " su " + intCounter.ToString), Nothing, "WebService.Scarica()")
            End If

        Catch ex As Exception
            ' Errors outside the inner Try blocks end the run here, such as list retrieval, the
            ' cleanup deletes or an INBOX insert failing before its Try.
            WriteError(ex, Nothing, "WebService.Scarica()")
        End Try

    End Function

    ''' <summary>
    ''' Nothing here reads the INBOX data written by Scarica; this method works from OUTBOX rows and
    ''' their ATTACH rows.
    ''' </summary>
    Public Shared Function Carica() As Long

        Dim allegati As it.collaboratorionline.www.AllegatoInfo()
        Dim oIncaricoWsBean As it.collaboratorionline.www.IncaricoWSLocalService
        oIncaricoWsBean = New it.collaboratorionline.www.IncaricoWSLocalService()
        If strUrlWebService <> "" Then oIncaricoWsBean.Url = strUrlWebService
        ' Uploads can carry many files in one call, so the timeout is raised here, while Scarica
        ' keeps the proxy's default.
        oIncaricoWsBean.Timeout = 3000000 'timeout 50 minuti

        oIncaricoWsBean.Credentials = New Net.NetworkCredential(strUserID, strPassword, "") 'may be left blank
        oIncaricoWsBean.PreAuthenticate = True

        Dim rOutbox, rAttach As DataRow
        Dim rsOutbox, rsAttach As DataSet
        Dim strSQL As String

        strSQL = "SELECT * FROM OUTBOX WHERE F_OUT_FLGSTA = 'D' ORDER BY F_OUT_DATMES"
        ' This query runs before the Try, so a failure in it is not caught by either handler in
        ' this method.
        rsOutbox = LeggiRecordset(strSQL)

        ' This Try covers the loop as a whole; each report has its own Try, so one failing upload
        ' is logged, leaves its row in state D and does not stop the later ones.
        Try

        For Each rOutbox In rsOutbox.Tables(0).Rows
            Try

            Dim guid As String
            Dim strPath As String
            guid = rOutbox("F_OUT_IDMESS")
            ' Outgoing attachments are read from a subfolder named by the message id, holding one
            ' file per attachment id.
            strPath = strPathAttach + guid + "\"

            'Costruisce sql per reperire allegato primario
            strSQL = "SELECT * FROM ATTACH WHERE F_ATT__MESSAGEID = " & cp_ToStr("T", guid)

            rsAttach = LeggiRecordset(strSQL)

            Dim num_allegati As Long
            Dim i As Integer

            num_allegati = rsAttach.Tables(0).Rows.Count

            Dim FilePrimario As String

            'Se almeno un allegato è associato allora è un incarico/carica
            If num_allegati <> 0 Then

                ' One slot per ATTACH row, so three rows give indices 0 to 2; the messaggio.ini
                ' row is uploaded too.
                ReDim allegati(num_allegati - 1)

                i = 0

                'Reperisce il nome dell'allegato primario
                FilePrimario = ""
                For Each rAttach In rsAttach.Tables(0).Rows

                    ' The match ignores case, and the first matching row is used. If no row
                    ' matches, nothing is uploaded and the row stays in state D.
                    If LCase(rAttach("F_ATT__ORIGINALE")) = "messaggio.ini" Then
                        FilePrimario = strPath & rAttach("F_ATT___ATTACHID")
                        Exit For
                    End If

                Next

                'Procede solo se l'allegato primario è stato trovato
                If FilePrimario <> "" Then

                    'Dichiara variabili dell'allegato
                    Dim numsinistro As Long

                    'Prepara l'allegato incarico
                    Dim CodiceMandato As Long
                    ' Val reads only the leading number, so text such as 123A gives 123 and
                    ' non-numeric text gives 0.
                    CodiceMandato = Val(FileIni.Read("MESSAGGIO", "CODICEMANDATO", FilePrimario))

                    Dim CompagniaID As Integer
                    CompagniaID = Val(FileIni.Read("PERIZIA", "COMPAGNIA", FilePrimario))

                    Dim NumeroSinistro As String
                    NumeroSinistro = FileIni.Read("PERIZIA", "NUMEROSINISTRO", FilePrimario)

                    Dim carattere As Char

                    Dim builder As New System.Text.StringBuilder()
                    ' Only digits are kept, so a claim number written as RC 12-345 becomes 12345;
                    ' one with no digits ends as Val of an empty string, which is 0.
                    For Each carattere In NumeroSinistro.ToCharArray()

                        If Char.IsDigit(carattere) Then
                            builder.Append(carattere)
                        End If

                    Next

                    numsinistro = Val(builder.ToString) 'Estrae solo i caratteri numerici

                    'Carica gli allegati
                    For Each rAttach In rsAttach.Tables(0).Rows

                        'Prepara il messaggio
                        Dim allegato As it.collaboratorionline.www.AllegatoInfo
                        allegato = New it.collaboratorionline.www.AllegatoInfo()

                        'Prepara riferimento all'allegato
                        Dim Riferimento As it.collaboratorionline.www.AllegatoRef
                        Riferimento = New it.collaboratorionline.www.AllegatoRef()

                        ' i restarts at 0 for each report and is raised before use, so PRG_DOC
                        ' runs 1 to n in row order while the array fills indices 0 to n-1.
                        i = i + 1

                        Dim nomefile As String
                        nomefile = strPath & rAttach("F_ATT___ATTACHID")

                        'carica il file di messaggio sull'array di bytes
                        allegato.documento = ReadFileToBinary(nomefile, "")
                        allegato.nomeFile = rAttach("F_ATT__ORIGINALE")

                        'Dichiara la riferimento dell'allegato
                        Riferimento.COD_COMPAGNIA = CompagniaID
                        Riferimento.NUM_SINISTRO = numsinistro
                        ' The damage and sending counters are always 1; only the document number
                        ' varies.
                        Riferimento.PRG_DANN = 1
                        Riferimento.PRG_INVIO = 1
                        Riferimento.PRG_DOC = i

                        allegato.allegatoRef = Riferimento
                        allegati(i - 1) = allegato

                    Next

                    Console.WriteLine("Upload in corso... num. sinistro: " & numsinistro.ToString & " " & "Codice mandato: " & CodiceMandato.ToString)
                    Dim esito As String
                    ' esito is the server's reply text and decides the new state of the row.
                    esito = oIncaricoWsBean.uploadPerizia(CodiceMandato, allegati)
                    Console.WriteLine("Esito: " + esito)

                    'Aggiorna il campo della tabella delle pratiche inviate
                    Dim sqlUpdate As String
                    sqlUpdate = ""
                    ' The reply is trimmed and upper-cased, so ok followed by a space still counts
                    ' as OK; any other text becomes E. A Nothing reply also becomes E, because
                    ' Trim turns it into an empty string.
                    Select Case UCase(Trim(esito))
                        Case "OK" : sqlUpdate = "F_OUT_FLGSTA = 'I',"
                        Case Else : sqlUpdate = "F_OUT_FLGSTA = 'E',"
                    End Select

                    ' The trailing comma in the state fragment joins it to the ESITO assignment,
                    ' and the row is matched by its F_OUT_ID.
                    sqlUpdate = "UPDATE OUTBOX SET " + sqlUpdate + " F_OUT__ESITO = " + cp_ToStr("T", esito) + " WHERE F_OUT_ID = " & rOutbox("F_OUT_ID")
                    ExecuteSQL(sqlUpdate)

                End If
            End If
            Catch ex As Exception
                ' The message id is logged and the loop moves on to the next OUTBOX row.
                WriteError(ex, "Errore invio perizia: " & rOutbox("F_OUT_IDMESS"), "WebService.Carica()")
            End Try
        Next

        'Stampa eccezzioni a video
        Catch ex As Exception

            Dim LogError As String
            Dim LogWriter As System.IO.StreamWriter

            ' The log file takes the assembly's file name, so app.exe writes app.log, appended in
            ' the startup folder.
            LogError = System.IO.Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetExecutingAssembly().CodeBase) & ".log"
            LogWriter = New System.IO.StreamWriter(System.Windows.Forms.Application.StartupPath & "\" & LogError, True)
            LogWriter.WriteLine("")
            LogWriter.WriteLine("-------------------------------------------------------------------")
            LogWriter.WriteLine("Date: " & System.DateTime.Now.ToString)
            LogWriter.WriteLine("-------------------------------------------------------------------")
            LogWriter.WriteLine("Error: " & ex.Message)
            LogWriter.WriteLine("Procedura: WebService.Carica()")
            Console.WriteLine("Error: " & ex.Message)
            LogWriter.Flush()
            LogWriter.Close()

            ' The method waits here for Enter, so an unattended run does not return until someone
            ' answers.
            Console.ReadLine()

        End Try

    End Function

End Class
