' Adds purchase order rows to the transit table dt_ordacq_tran, attaches notes to them, and wraps
' the edit of such rows in a transaction. Each public operation has a self-contained form and an
' overload that takes a connection and transaction. The self-contained form opens its own ODBC
' connection from Login.DBAziendaString, starts a transaction, calls the overload, then commits or
' rolls back. Inserting writes the row through InserisciRigaOrdineAcquistoInTransito_Dati, which
' uses MAX(CHIAVE)+1 as the new key, and then adds the caller's note, fixed warehouse notes and
' product notes filtered by document type and supplier language. Errors are logged with
' Utility.LogRecord and reported as -1 or False instead of being thrown to the caller.
Imports System.Data.Odbc
Imports System.IO
Imports System.Math
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter

Partial Public Class FunzioniOrdiniAcquisto


    ''' <summary>
    ''' Self-contained insert: owns the connection and transaction, so the row and all its notes are
    ''' committed together or not at all. Returns the new CHIAVE on success and -1 on any failure,
    ''' after rolling back whatever the overload had already written.
    ''' </summary>
    Public Function InserisciRigaOrdineAcquistoInTransito(
                                ByVal CodiceFornitore As String, _
                                ByVal DataConsegnaRichiesta As Integer, _
                                ByVal DataConsegnaConfermata As Integer, _
                                ByVal Prodotto As String, _
                                ByVal UnitaMisura As String, _
                                ByVal Quantita As Decimal, _
                                ByVal Prezzo As Decimal, _
                                ByVal Sconto1 As Decimal, _
                                ByVal Sconto2 As Decimal, _
                                ByVal Sconto3 As Decimal, _
                                ByVal Sconto4 As Decimal, _
                                ByVal Sconto5 As Decimal, _
                                ByVal Sconto6 As Decimal, _
                                ByVal Sconto7 As Decimal, _
                                ByVal Sconto8 As Decimal, _
                                ByVal Sconto9 As Decimal, _
                                ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, _
                                ByVal Valuta As String, _
                                ByVal Riferimenti As String, _
                                ByVal DataRiferimenti As Integer, _
                                ByVal CodiceCommessa As String, _
                                ByVal CreaComponenteInCommessa As TipoCreaComponenteInCommessa, _
                                ByVal VoceDiCosto As String, _
                                ByVal ChiaveStazione As Integer, _
                                ByVal LineaProduzione As String, _
                                ByVal Nota As String, _
                                ByVal TipoNota As TipoNotaRigaOrdineAcquisto, _
                                ByVal RiportaNotaSuOrdine As Boolean, _
                                ByVal DaCommessa As Boolean, _
                                ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, _
                                ByVal ControllaSeSommareRigheOrdine As Boolean, _
                                ByVal InserisciNoteAutomatiche As Boolean, _
                                ByVal DescProdotto As String, _
                                ByVal TipoRiga As TipoRigaCicloAttivo, _
                                ByVal Magazzino As String, _
                                ByVal CodiceIVA As String, _
                                ByVal CentroDiCosto As String, _
                                ByVal KKit As Integer) As Integer

        ' Created here, outside the Try, so the Finally block can always test its State even when
        ' Open fails.
        Dim DBData As New OdbcConnection
        ' Stays Nothing until BeginTransaction succeeds; the Catch block relies on this to skip
        ' the rollback when the connection never opened.
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            'APRO LA CONNESSIONE E LA TRANSAZIONE
            DBData.ConnectionString = Login.DBAziendaString
            ' The connection string comes from the logged-in company, so the row goes to that
            ' company's database.
            DBData.Open()
            ' Every statement issued by the overload below must carry this transaction, because
            ' ODBC commands on a connection with an open transaction have to be enlisted in it.
            DBDataTran = DBData.BeginTransaction

            'INSERISCO LA RIGA DI ORDINE ACQUISTO IN TRANSITO
            Dim Chiave As Integer = InserisciRigaOrdineAcquistoInTransito(DBData, DBDataTran, _
                                                    CodiceFornitore, DataConsegnaRichiesta, DataConsegnaConfermata, _
                                                    Prodotto, UnitaMisura, Quantita, Prezzo, _
                                                    Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, _
                                                    ConfermaPrz, Valuta, Riferimenti, DataRiferimenti, _
                                                    CodiceCommessa, CreaComponenteInCommessa, VoceDiCosto, ChiaveStazione, LineaProduzione, _
                                                    Nota, TipoNota, RiportaNotaSuOrdine, DaCommessa, _
                                                    AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine, InserisciNoteAutomatiche, _
                                                    DescProdotto, TipoRiga, Magazzino, _
                                                    CodiceIVA, CentroDiCosto, KKit)

            ' The overload catches its own errors and returns -1 instead of throwing. Turning a
            ' non-positive key into an exception is what sends control to the Catch block and its
            ' rollback; without it a half-written row plus notes would be committed.
            If Chiave <= 0 Then Throw New Exception("er_InserisciRigaOrdineAcquistoInTransito")

            'CONFERMO LA TRANSAZIONE
            DBDataTran.Commit()
            ' Closed right after commit; the Finally check then finds the connection already
            ' closed and does nothing.
            DBData.Close()

            'INSERIMENTO RIUSCITO
            Return Chiave

        Catch ex As Exception

            ' Undoes the row and any notes already inserted in this transaction. It runs both for
            ' real exceptions and for the -1 result converted above.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            ' Logged against the current user; the caller sees only the -1 result, not the
            ' exception.
            Utility.LogRecord(ex, Login.Utente)
            Return (-1)

        Finally

            ' Covers the failure path, where the connection is still open after rollback, and any
            ' exit that skipped the explicit Close.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try 'OK!

    End Function

    ''' <summary>
    ''' Transactional insert used by the wrapper above and by callers that already hold an open
    ''' connection and transaction. It never commits or rolls back: the caller owns the transaction
    ''' and decides its fate from the return value. Order matters: the row is inserted first,
    ''' because every note is linked to the key that insert returns.
    ''' </summary>
    Public Function InserisciRigaOrdineAcquistoInTransito( _
                                ByRef DBdata As Odbc.OdbcConnection, _
                                ByRef DBdataTran As Odbc.OdbcTransaction, _
                                ByVal CodiceFornitore As String, _
                                ByVal DataConsegnaRichiesta As Integer, _
                                ByVal DataConsegnaConfermata As Integer, _
                                ByVal Prodotto As String, _
                                ByVal UnitaMisura As String, _
                                ByVal Quantita As Decimal, _
                                ByVal Prezzo As Decimal, _
                                ByVal Sconto1 As Decimal, _
                                ByVal Sconto2 As Decimal, _
                                ByVal Sconto3 As Decimal, _
                                ByVal Sconto4 As Decimal, _
                                ByVal Sconto5 As Decimal, _
                                ByVal Sconto6 As Decimal, _
                                ByVal Sconto7 As Decimal, _
                                ByVal Sconto8 As Decimal, _
                                ByVal Sconto9 As Decimal, _
                                ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, _
                                ByVal Valuta As String, _
                                ByVal Riferimenti As String, _
                                ByVal DataRiferimenti As Integer, _
                                ByVal CodiceCommessa As String, _
                                ByVal CreaComponenteInCommessa As TipoCreaComponenteInCommessa, _
                                ByVal VoceDiCosto As String, _
                                ByVal ChiaveStazione As Integer, _
                                ByVal LineaProduzione As String, _
                                ByVal Nota As String, _
                                ByVal TipoNota As TipoNotaRigaOrdineAcquisto, _
                                ByVal RiportaNotaSuOrdine As Boolean, _
                                ByVal DaCommessa As Boolean, _
                                ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, _
                                ByVal ControllaSeSommareRigheOrdine As Boolean, _
                                ByVal InserisciNoteAutomatiche As Boolean, _
                                ByVal DescProdotto As String, _
                                ByVal TipoRiga As TipoRigaCicloAttivo, _
                                ByVal Magazzino As String, _
                                ByVal CodiceIVA As String, _
                                ByVal CentroDiCosto As String, _
                                ByVal Kkit As Integer) As Integer

        ' Any failure from here on returns -1 and leaves the rows already written in this call
        ' pending in the caller's transaction.
        Try

            'CREO L'OGGETTO PER LA GESTIONE DEI PRODOTTI
            Dim FunzioniProdotto As New FunzioniProdotti(Login)

            'INSERISCO LA RIGA DI ORDINE ACQUISTO IN TRANSITO
            Dim Chiave As Integer = 0
            ' Only the row data is passed on; the note parameters and the note flags are handled
            ' in this method after the row exists.
            Chiave = InserisciRigaOrdineAcquistoInTransito_Dati(DBdata, DBdataTran, _
                                                                CodiceFornitore, DataConsegnaRichiesta, DataConsegnaConfermata, _
                                                                Prodotto, UnitaMisura, Quantita, Prezzo, _
                                                                Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, _
                                                                ConfermaPrz, Valuta, Riferimenti, DataRiferimenti, CodiceCommessa, CreaComponenteInCommessa, VoceDiCosto, ChiaveStazione, LineaProduzione, _
                                                                DescProdotto, TipoRiga, Magazzino, CodiceIVA, CentroDiCosto, Kkit)

            ' A -1 from the data insert becomes an exception, so no note is written without its
            ' row.
            If Chiave <= 0 Then Throw New Exception("er_InserisciRigaOrdineAcquistoInTransito_Dati")

            'INSERISCO LA NOTA PASSATA COME PARAMETRO
            If Nota.Trim <> "" Then
                ' A note that is empty or only blanks is skipped. Otherwise it is stored with the
                ' caller's TipoNota and RiportaNotaSuOrdine values and linked by the new key.
                If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, Nota, TipoNota, RiportaNotaSuOrdine) Then Throw New Exception("er_InserisciNotaRigaInTransito")
            End If

            'INSERISCO EVENTUALI NOTE AUTOMATICHE RELATIVE AL PRODOTTO
            If TipoRiga = TipoRigaCicloAttivo.Prodotti Then

                'INSERISCO UNA NOTA PARTICOLARE SE NON STO APRENDO UN ORDINE DAL CLIENTE O DALLA COMMESSA
                'INSERISCO LA NOTA SE NON STO APRENDO UN ORDINE DALLA COMMESSA O DAL CLIENTE
                If (CodiceCommessa & "").Trim <> "" AndAlso CreaComponenteInCommessa = TipoCreaComponenteInCommessa.NonCreare AndAlso DaCommessa = False Then
                ElseIf (CodiceCommessa = "" AndAlso AbilitaInsAutoNoteDettagliProdotto = True) Then 'INSERISCO LE NOTE FISSE SE NECESSARIO

                    'INSERISCO LA PRIMA NOTA
                    Dim Nota1 As String = "MAGAZZINO"
                    ' Reached only for product rows when CodiceCommessa equals "" (Nothing also
                    ' compares equal) and AbilitaInsAutoNoteDettagliProdotto is set. A non-blank
                    ' commessa with NonCreare and DaCommessa False takes the empty first branch,
                    ' and a commessa of only spaces matches neither branch, so in both cases these
                    ' two fixed notes are not written.
                    If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, Nota1, TipoNotaRigaOrdineAcquisto.Automatica1, False) Then Throw New Exception("er_InserisciNotaRigaOrdine")

                    'INSERISCO LA SECONDA NOTA
                    Nota1 = "Ordine per il MAGAZZINO da " & Login.DescrizioneUtente & " il " & DateTime.Now.ToString("dd/MM/yyyy")
                    ' The second fixed note records the user's description and today's date
                    ' formatted dd/MM/yyyy. Like the first, it is stored with RiportaNotaSuOrdine
                    ' False.
                    If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, Nota1, TipoNotaRigaOrdineAcquisto.Automatica2, False) Then Throw New Exception("er_InserisciNotaRigaOrdine")

                End If

                ' Independent of the fixed notes above: it runs for any product row when the flag
                ' is set, whatever the commessa.
                If InserisciNoteAutomatiche = True Then

                    'RECUPERO LE NOTE DEL PRODOTTO
                    Dim ArrayListNote As ArrayList = FunzioniProdotto.RecuperaNote(DBdata, DBdataTran, Prodotto, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                    'PRELEVO L'ELEMENTO DI FIDUCIA DALL'ANAGRAFICA ELEMENTI PER SAPERE IN CHE LINGUA  LE NOTE DEVONO ESSERE INSERITE IN TRANSITO
                    Dim FunzioniElemento = New FunzioniElementi(Login)
                    ' The supplier's master data is read only to learn its language, so addresses
                    ' are not recovered and the five extra options are all passed as False.
                    Dim datiElemento As FunzioniElementi.AnagraficaElementi
                    ' The read runs on the caller's connection and transaction, so it sees the
                    ' same database state as the inserts made so far.
                    datiElemento = FunzioniElemento.PrelevaAnagraficaElementi(DBdata, DBdataTran, _
                                                                              CodiceFornitore, _
                                                                              FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, _
                                                                              False, False, False, False, False)

                    ' An empty Codice means no supplier record was found; the whole insert then
                    ' fails, because the product notes cannot be matched to a language.
                    If (datiElemento.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceFornitore)

                    ' Only notes whose TIPIDOCUMENTO code field is non-blank and contains the
                    ' exact text ORDINEACQUISTO pass the next test. IndexOf is case-sensitive, so
                    ' a lowercase occurrence is not matched.
                    For Each NotaProdotto As FunzioniCommenti.Nota In ArrayListNote

                        'AGGIUNGO SOLO LE NOTE AUTOMATICHE DI TIPO ORDINEACQUISTO. RICORDA CHE NELL'ORDINECLIENTE E' ORDINEACQUISTO
                        If (NotaProdotto.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso NotaProdotto.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ORDINEACQUISTO") <> -1 Then
                            ' A note with a blank LINGUA applies to every supplier. Otherwise the
                            ' languages must match ignoring case, for example a note in "EN"
                            ' matches a supplier whose Lingua is "en".
                            If (NotaProdotto.CampiCodice("LINGUA") & "").trim = "" OrElse (NotaProdotto.CampiCodice("LINGUA") & "").trim.ToLower = datiElemento.Lingua.ToLower Then
                                ' Product notes are stored as RiportataDalProdotto with
                                ' RiportaNotaSuOrdine True, and the text is taken from the note's
                                ' pa member.
                                If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, NotaProdotto.pa, TipoNotaRigaOrdineAcquisto.RiportataDalProdotto, True) Then Throw New Exception("er_InserisciNotaRigaInTransito")
                            End If
                        End If

                    Next
                End If

            End If

            'ESCO 
            Return Chiave

        Catch ex As Exception

            ' No rollback here: the transaction belongs to the caller, which must roll back when
            ' it sees -1, as the self-contained wrapper does.
            Utility.LogRecord(ex, Login.Utente)
            Return (-1)

        End Try

    End Function

    ''' <summary>
    ''' Writes the single transit row and returns its new CHIAVE, or -1 if any step fails. Quantita
    ''' is a Double here while the public overloads pass a Decimal, so the value is widened on the
    ''' call.
    ''' </summary>
    Private Function InserisciRigaOrdineAcquistoInTransito_Dati( _
                                ByRef DBdata As Odbc.OdbcConnection, _
                                ByRef DBdataTran As Odbc.OdbcTransaction, _
                                ByVal CodiceFornitore As String, _
                                ByVal DataConsegnaRichiesta As Integer, _
                                ByVal DataConsegnaConfermata As Integer, _
                                ByVal Prodotto As String, _
                                ByVal UnitaMisura As String, _
                                ByVal Quantita As Double, _
                                ByVal Prezzo As Decimal, _
                                ByVal Sconto1 As Decimal, _
                                ByVal Sconto2 As Decimal, _
                                ByVal Sconto3 As Decimal, _
                                ByVal Sconto4 As Decimal, _
                                ByVal Sconto5 As Decimal, _
                                ByVal Sconto6 As Decimal, _
                                ByVal Sconto7 As Decimal, _
                                ByVal Sconto8 As Decimal, _
                                ByVal Sconto9 As Decimal, _
                                ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, _
                                ByVal Valuta As String, _
                                ByVal Riferimenti As String, _
                                ByVal DataRiferimenti As Integer, _
                                ByVal CodiceCommessa As String, _
                                ByVal CreaComponenteInCommessa As TipoCreaComponenteInCommessa, _
                                ByVal VoceDiCosto As String, _
                                ByVal ChiaveStazione As Integer, _
                                ByVal LineaProduzione As String, _
                                ByVal DescProdotto As String, _
                                ByVal TipoRiga As TipoRigaCicloAttivo, _
                                ByVal Magazzino As String, _
                                ByVal CodiceIVA As String, _
                                ByVal CentroDiCosto As String, _
                                ByVal Kkit As Integer) As Integer

        Try

            ' The default of 1 is kept when the table has no rows, making 1 the first key ever
            ' issued.
            Dim Chiave As Integer = 1

            'PRELEVO LA CHIAVE
            Dim Sql As String = "SELECT MAX(CHIAVE) FROM dt_ordacq_tran"
            ' The MAX query runs on the caller's transaction, so it also counts rows inserted
            ' earlier in the same transaction.
            Dim Cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' On an empty table MAX returns NULL; concatenating with "" turns the DBNull result
            ' into an empty string instead of failing. For example, a stored maximum of 41 gives
            ' "41", which is parsed and becomes key 42.
            Dim ChiaveTemp As String = Cmd.ExecuteScalar & ""

            If ChiaveTemp <> "" Then
                Chiave = Integer.Parse(ChiaveTemp) + 1
            End If

            'OSSERVAZIONE: LA QUANTITA E' INSERITA COME 1 NEL CASO SPESE ACCESSORIE E ONERI FINANZIARI
            If TipoRiga = TipoRigaCicloAttivo.SpeseAccessorie OrElse TipoRiga = TipoRigaCicloAttivo.OneriFinanziari Then Quantita = 1

            'INSERISCO LA RIGA NELL'ORDINE IN TRANSITO
            Sql = "INSERT INTO dt_ordacq_tran " & _
                  "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO," & _
                  "CHIAVE,CODICEFORNITORE,DATACONSEGNARICHIESTA,DATACONSEGNACONFERMATA," & _
                  "DATACREAZIONERIGA,CODICEPRODOTTO,UM,QUANTITA,PREZZO," & _
                  "SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,PREZZODADEFINIRE," & _
                  "VALUTA,RIFERIMENTI,DATARIFERIMENTI,CODICECOMMESSA,CREACOMPONENTEINCOMMESSA," & _
                  "VOCEDICOSTO,CHIAVESTAZIONE,LINEAPRODUZIONE,ANNOCONSEGNA,SETTIMANACONSEGNA," & _
                  "DESCPRODOTTO,TIPORIGA,MAGAZZINO,CODICEIVA,CENTRODICOSTO,KKIT)"

            ' INUSE is written as 0 and USERINUSE and PRGINUSE as empty strings, so a new row
            ' starts out not locked by anyone.
            Sql &= " VALUES(0,'','',"
            ' PWDATA takes the database server's timestamp, while PWUTENTE and PWPROGRAMMA come
            ' from the first two parameters.
            Sql &= "CURRENT_TIMESTAMP,?,?,"
            ' DITTA is a parameter, while STATO is always written as an empty string.
            Sql &= "?,'',"
            ' The remaining 35 placeholders follow the column list from CHIAVE to KKIT in groups
            ' of 9, 10, 5, 5 and 6. ODBC binds "?" by position, so the AddWithValue calls below
            ' must keep exactly this order: 38 parameters in all.
            Sql &= "?,?,?,?,?,?,?,?,?,"
            Sql &= "?,?,?,?,?,?,?,?,?,?,"
            Sql &= "?,?,?,?,?,"
            Sql &= "?,?,?,?,?,"
            Sql &= "?,?,?,?,?,?)"

            ' The enum is stored as a one-letter code, with NonCreare as an empty string. A value
            ' outside the four listed cases leaves it Nothing.
            Dim CreaComponente As String = Nothing
            Select Case CreaComponenteInCommessa
                Case TipoCreaComponenteInCommessa.NonCreare : CreaComponente = ""
                Case TipoCreaComponenteInCommessa.CreaAggiuntivo : CreaComponente = "A"
                Case TipoCreaComponenteInCommessa.CreaAnticipi : CreaComponente = "B"
                Case TipoCreaComponenteInCommessa.CreaComponente : CreaComponente = "C"
            End Select

            ' Year and week stay 0 when the requested delivery date is not a valid date.
            Dim AnnoConsegna As Integer = 0
            Dim SettimanaConsegna As Integer = 0
            If Utility.IsDate(DataConsegnaRichiesta) Then

                ' The date is an integer shaped yyyyMMdd, so its first four digits are the year.
                AnnoConsegna = Integer.Parse(DataConsegnaRichiesta.ToString.Substring(0, 4))
                ' The week number is computed by Utility.WeekOfYear from the same integer date.
                SettimanaConsegna = Utility.WeekOfYear(DataConsegnaRichiesta)

            End If

            ' A new command on the same connection and transaction; the MAX command is not reused
            ' because its text and parameters differ.
            Cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' The parameter names are all "?" and play no part; only the order of the calls
            ' matters.
            Cmd.Parameters.AddWithValue("?", Login.Utente)
            Cmd.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            ' The company code, like most text fields, passes through Utility.ValidateString with
            ' DeleteSimbol before binding. LineaProduzione and Magazzino are bound only with & "".
            Cmd.Parameters.AddWithValue("?", Utility.ValidateString(Login.Azienda, MatchType.DeleteSimbol))
            Cmd.Parameters.AddWithValue("?", Chiave)
            Cmd.Parameters.AddWithValue("?", Utility.ValidateString(CodiceFornitore, MatchType.DeleteSimbol))
            Cmd.Parameters.AddWithValue("?", DataConsegnaRichiesta)
            Cmd.Parameters.AddWithValue("?", DataConsegnaConfermata)
            ' DATACREAZIONERIGA is today's client-side date as an integer in yyyyMMdd form,
            ' separate from the server timestamp in PWDATA.
            Cmd.Parameters.AddWithValue("?", Integer.Parse(DateTime.Now.ToString("yyyyMMdd")))
            Cmd.Parameters.AddWithValue("?", Utility.ValidateString(Prodotto, MatchType.DeleteSimbol))
            Cmd.Parameters.AddWithValue("?", Utility.ValidateString(UnitaMisura, MatchType.DeleteSimbol))

            ' Amounts are rounded to six decimals before binding. For example, 2.1234567 becomes
            ' 2.123457, and Math.Round's default rounds exact midpoints to even.
            Cmd.Parameters.AddWithValue("?", Math.Round(Quantita, 6))
            Cmd.Parameters.AddWithValue("?", Math.Round(Prezzo, 6))

            Cmd.Parameters.AddWithValue("?", Math.Round(Sconto1, 6))
            Cmd.Parameters.AddWithValue("?", Math.Round(Sconto2, 6))
            Cmd.Parameters.AddWithValue("?", Math.Round(Sconto3, 6))
            Cmd.Parameters.AddWithValue("?", Math.Round(Sconto4, 6))
            Cmd.Parameters.AddWithValue("?", Math.Round(Sconto5, 6))
            Cmd.Parameters.AddWithValue("?", Math.Round(Sconto6, 6))
            Cmd.Parameters.AddWithValue("?", Math.Round(Sconto7, 6))
            Cmd.Parameters.AddWithValue("?", Math.Round(Sconto8, 6))
            Cmd.Parameters.AddWithValue("?", Math.Round(Sconto9, 6))
            ' PREZZODADEFINIRE stores the price confirmation state as the enum's integer value.
            Cmd.Parameters.AddWithValue("?", CInt(ConfermaPrz))

            ' Appending "" turns a Nothing argument into an empty string, so optional text columns
            ' receive "" instead of a null parameter.
            Cmd.Parameters.AddWithValue("?", Utility.ValidateString(Valuta & "", MatchType.DeleteSimbol))
            Cmd.Parameters.AddWithValue("?", Utility.ValidateString(Riferimenti, MatchType.DeleteSimbol))
            Cmd.Parameters.AddWithValue("?", DataRiferimenti)
            Cmd.Parameters.AddWithValue("?", Utility.ValidateString(CodiceCommessa & "", MatchType.DeleteSimbol))
            Cmd.Parameters.AddWithValue("?", CreaComponente)

            Cmd.Parameters.AddWithValue("?", Utility.ValidateString(VoceDiCosto & "", MatchType.DeleteSimbol))
            Cmd.Parameters.AddWithValue("?", ChiaveStazione)
            Cmd.Parameters.AddWithValue("?", LineaProduzione & "")
            ' These are the values computed above, and they stay 0 when DataConsegnaRichiesta is
            ' not a valid date.
            Cmd.Parameters.AddWithValue("?", AnnoConsegna)
            Cmd.Parameters.AddWithValue("?", SettimanaConsegna)

            Cmd.Parameters.AddWithValue("?", Utility.ValidateString(DescProdotto & "", MatchType.DeleteSimbol))
            ' The row type is stored as its integer enum value, which is the value the earlier
            ' Quantita override tested.
            Cmd.Parameters.AddWithValue("?", CInt(TipoRiga))
            Cmd.Parameters.AddWithValue("?", Magazzino & "")
            Cmd.Parameters.AddWithValue("?", Utility.ValidateString(CodiceIVA & "", MatchType.DeleteSimbol))
            Cmd.Parameters.AddWithValue("?", Utility.ValidateString(CentroDiCosto & "", MatchType.DeleteSimbol))
            Cmd.Parameters.AddWithValue("?", Kkit)

            ' Exactly one affected row is treated as success; any other count is an error and
            ' returns -1.
            If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaOrdineAcquistoInTransito_Dati")

            'OK
            Return Chiave

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return (-1)

        End Try

    End Function

    ''' <summary>
    ''' Self-contained edit of an existing transit row, identified by ChiaveRiga, following the same
    ''' open, delegate, commit or roll back pattern as the insert wrapper. Returns True only after a
    ''' successful commit.
    ''' </summary>
    Public Function ModificaRigaOrdineAcquistoInTransito(ByVal ChiaveRiga As Integer, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal Quantita As Decimal, ByVal UnitaMisura As String, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal VoceDiCosto As String, ByVal HashNuoveRichieste As Hashtable, ByVal DescProdotto As String, ByVal Magazzino As String, ByVal CodiceIVA As String, ByVal CentroDiCosto As String, ByVal Kkit As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            'APRO LA CONNESSIONE E LA TRANSAZIONE
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction makes all changes made by the overload below either commit together
            ' or roll back together.
            DBDataTran = DBData.BeginTransaction

            'INSERISCO LA RIGA DI ORDINE ACQUISTO IN TRANSITO
            If Not ModificaRigaOrdineAcquistoInTransito(DBData, DBDataTran, ChiaveRiga, DataConsegnaRichiesta, DataConsegnaConfermata, _
                                                        Quantita, UnitaMisura, Prezzo, _
                                                        Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, _
                                                        ConfermaPrz, Riferimenti, DataRiferimenti, VoceDiCosto, HashNuoveRichieste, _
                                                        DescProdotto, Magazzino, CodiceIVA, CentroDiCosto, Kkit) Then Throw New Exception("er_ModificaRigaOrdineAcquistoInTransito")

            'CONFERMO LA TRANSAZIONE
            DBDataTran.Commit()
            ' Closed right after commit, so the Finally check has nothing left to do on success.
            DBData.Close()

            'OK
            Return True

        Catch ex As Exception

            ' Nothing when Open or BeginTransaction failed, in which case there is nothing to roll
            ' back.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally

            ' Closes the connection left open on the failure path after rollback.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try

    End Function


End Class
