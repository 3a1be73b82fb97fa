' Creates purchase order headers in dt_ordacq_head, copies causal and supplier notes onto them,
' and manages the edit lock that decides whether a header opens for viewing or editing. Most
' public operations come in pairs: one overload opens its own ODBC connection and transaction,
' calls the overload that takes an existing connection and transaction, commits on success and
' rolls back on failure. The inner overloads never commit; they log and return -1 or False so the
' caller decides the outcome. Lock state lives in the USERINUSE and PRGINUSE columns, keyed by the
' login's session id and the program name "GestioneOrdiniAcquisto". ImpostaModalitaOrdineAcquisto
' reads that state and calls the lock or unlock methods to pick the view or edit mode.
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniCommenti

Partial Public Class FunzioniOrdiniAcquisto

    ''' <summary>
    ''' Delegates to FunzioniPegasoWeb.SbloccaContatore with the flag, the session id and an empty
    ''' third argument; the connection and transaction passed in are not used by this body. A False
    ''' result is turned into an exception so it goes through the same logging path and the method
    ''' returns False.
    ''' </summary>
    Public Function SbloccaContatore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Try
            Dim WFP As New FunzioniPegasoWeb(Login)
            Dim retValue As Boolean = WFP.SbloccaContatore(SbloccaInteroLogin, SessionID, "")
            If retValue = False Then
                Throw New Exception("er_SbloccaContatore")
            End If
            Return True
        Catch ex As Exception
            ' Every failure, from the delegated call or from building the helper, ends here: it is
            ' logged with the current user and reported as False rather than rethrown.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Self-contained creation: runs the header insert and all note inserts in one transaction and
    ''' returns the new header key, or -1 on any failure. The alternate-address id arrives as text
    ''' and is converted here before reaching the inner overload.
    ''' </summary>
    Public Function CreaTestataOrdineAcquisto(ByVal NumeroOrdine As String, _
                                          ByVal DataOrdine As Integer, _
                                          ByVal Fornitore As String, _
                                          ByVal Causale As String, _
                                          ByVal Valuta As String, _
                                          ByVal ModalitaSpedizione As String, _
                                          ByVal ModalitaConsegna As String, _
                                          ByVal ModalitaPagamento As String, _
                                          ByVal Vettore As String, _
                                          ByVal Vettore2 As String, _
                                          ByVal IndirizzoPartenza As String, _
                                          ByVal IndirizzoAltElementoAssociato As String, _
                                          ByVal IndirizzoAltIndirizzoAssociato As String, _
                                          ByVal Riferimenti As String, _
                                          ByVal OpzioneIBAN As Boolean, _
                                          ByVal Banca As String, _
                                          ByVal Magazzino As String, _
                                          ByVal DataConsegnaRichiesta As Integer, _
                                          ByVal DataConsegnaConfermata As Integer, _
                                          ByVal ContattoRifFornitore As Integer, _
                                          ByVal ContattoRifSpedizione As Integer, _
                                          ByVal Imballi As String, _
                                          ByVal Ricorsivo As Periodo, _
                                          ByVal ContrattoRiferimento As Integer, _
                                          ByVal StatoApprovazione As StatoApprovazioneDoc, _
                                          ByVal DataDecorrenzaPagamento As Integer) As Integer

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            '* Lettura dati per effettuare la connessione al database
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' One transaction covers the header and every note, so a failure in any note insert
            ' rolls back the header too.
            DBdataTran = DBdata.BeginTransaction()

            Dim IndirizzoAltIndirizzo As Integer = 0
            ' TryParse leaves 0 when the text is empty or not a whole number, so "12" gives 12
            ' while "" or "abc" gives 0 instead of failing.
            Integer.TryParse(IndirizzoAltIndirizzoAssociato, IndirizzoAltIndirizzo)

            Dim retValue As Integer = CreaTestataOrdineAcquisto(DBdata, DBdataTran, NumeroOrdine, DataOrdine, Fornitore, Causale, Valuta, ModalitaSpedizione, ModalitaConsegna, ModalitaPagamento, _
                                                     Vettore, Vettore2, IndirizzoPartenza, IndirizzoAltElementoAssociato, IndirizzoAltIndirizzo, Riferimenti, OpzioneIBAN, Banca, Magazzino, DataConsegnaRichiesta, DataConsegnaConfermata, ContattoRifFornitore, ContattoRifSpedizione, Imballi, Ricorsivo, ContrattoRiferimento, StatoApprovazione, DataDecorrenzaPagamento)
            ' The inner overload reports failure as -1, and it can also return 0 when the new key
            ' could not be read back; both count as failure here, which triggers the rollback.
            If retValue <= 0 Then
                Throw New Exception("er_CreaTestataOrdineAcquisto")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return retValue

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' The transaction is Nothing when Open or BeginTransaction failed, so there is nothing
            ' to roll back in that case.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            ' -1 is the failure value callers must check for; a valid key is always greater than
            ' zero.
            Return -1

        Finally
            ' Covers the exception path, where the explicit Close before Return was never reached;
            ' on success the state is already Closed and no second Close happens.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Creation inside a caller-owned transaction: inserts the header, then the causal's note, then
    ''' the supplier's notes that qualify, and returns the new key. Because nothing is committed
    ''' here, a -1 result leaves the header row inside the caller's transaction, and the caller must
    ''' roll back.
    ''' </summary>
    Public Function CreaTestataOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroOrdine As String, _
                                          ByVal DataOrdine As Integer, _
                                          ByVal Fornitore As String, _
                                          ByVal Causale As String, _
                                          ByVal Valuta As String, _
                                          ByVal ModalitaSpedizione As String, _
                                          ByVal ModalitaConsegna As String, _
                                          ByVal ModalitaPagamento As String, _
                                          ByVal Vettore As String, _
                                          ByVal Vettore2 As String, _
                                          ByVal IndirizzoPartenza As String, _
                                          ByVal IndirizzoAltElementoAssociato As String, _
                                          ByVal IndirizzoAltIndirizzoAssociato As Integer, _
                                          ByVal Riferimenti As String, _
                                          ByVal OpzioneIBAN As Boolean, _
                                          ByVal Banca As String, _
                                          ByVal Magazzino As String, _
                                          ByVal DataConsegnaRichiesta As Integer, _
                                          ByVal DataConsegnaConfermata As Integer, _
                                          ByVal ContattoRifFornitore As Integer, _
                                          ByVal ContattoRifSpedizione As Integer, _
                                          ByVal Imballi As String, _
                                          ByVal Ricorsivo As Periodo, _
                                          ByVal ContrattoRiferimento As Integer, _
                                          ByVal StatoApprovazione As StatoApprovazioneDoc, _
                                          ByVal DataDecorrenzaPagamento As Integer) As Integer

        Try

            ' The options of the purchase-order program are read once; in this method only the
            ' RIPORTONOTECOMMERCIALI entry is consulted.
            Dim OpzioniParam As Dictionary(Of String, String) = Utility.GetParameters("GestioneOrdiniAcquisto", "", True)

            '* Esecuzione della query di inserimento
            Dim retValue As Integer = InserisciTestataOrdineAcquisto(DBdata, DBdataTran, NumeroOrdine, DataOrdine, Fornitore, Causale, Valuta, ModalitaSpedizione, ModalitaConsegna, ModalitaPagamento, _
                                                    Vettore, Vettore2, IndirizzoPartenza, IndirizzoAltElementoAssociato, IndirizzoAltIndirizzoAssociato, Riferimenti, OpzioneIBAN, Banca, Magazzino, DataConsegnaRichiesta, DataConsegnaConfermata, ContattoRifFornitore, ContattoRifSpedizione, Imballi, Ricorsivo, ContrattoRiferimento, StatoApprovazione, DataDecorrenzaPagamento)
            If retValue <= 0 Then
                Throw New Exception("er_InserisciTestataOrdineAcquisto")
            End If


            'INSERIMENTO NOTE PREDEFINITE DALLE CAUSALI
            Dim TipoDoc As String = "ORDINEACQUISTO"
            Dim WFA As New FunzioniAnagrafiche(Login)

            '**** NOTE RICAVATE DALLA CAUSALE
            Dim objCausale As FunzioniAnagrafiche.CausaleAcquisto = WFA.RecuperaCausaleAcquisto(DBdata, DBdataTran, Causale)
            ' A causal code that does not resolve to a record aborts creation; the causal code is
            ' appended to the error text so the log shows which one was missing.
            If (objCausale.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)
            End If
            If (objCausale.Nota & "").Trim <> "" Then
                ' A non-empty causal note is attached to the new header at position "FONDO" and
                ' tagged RiportataDaCausale, with no topic, no expiry and no source key.
                If InserisciNotaTestataOrdineAcquisto(DBdata, DBdataTran, retValue, objCausale.Nota, "FONDO", True, "", 0, TipoNota.RiportataDaCausale, False, 0, False, False) = False Then
                    Throw New Exception("er_InserisciNotaTestataOrdineAcquisto")
                End If
            End If
            

            '******************************************
            '**** NOTE COMMERCIALI RIPORTATE DA FORNITORE
            Dim WFE As New FunzioniElementi(Login)
            ' Only supplier notes whose topic is empty or 'PO' are fetched; this filter is passed
            ' through to RecuperaNote together with the supplier code.
            Dim filterTipoNota As New Specialized.StringCollection From {"ARGOMENTONOTA IN ('','PO')"}
            Dim NoteArray As ArrayList = WFE.RecuperaNote(DBdata, DBdataTran, Fornitore, NoteDaRecuperare.Tutte, ModalitaRestituzioneNota.TextBox, filterTipoNota)
            ' With no qualifying supplier notes the loop is skipped and the key is returned with
            ' only the causal note attached.
            If NoteArray.Count > 0 Then

                '**** NOTE COMMERCIALI
                For Each ElementoNota As Nota In NoteArray

                    ' Every copied note is tagged as coming from the supplier unless its own
                    ' TIPONOTA says it is commercial, in which case it keeps the Commerciale
                    ' origin.
                    Dim Origine As TipoNota = TipoNota.RiportataDaElemento
                    If ElementoNota.CampiCodice.Item("TIPONOTA") = TipoNota.Commerciale Then Origine = TipoNota.Commerciale


                    ' Notes of type RiportataDaCausale are skipped, so causal notes only reach the
                    ' header through the causal record above.
                    If (ElementoNota.CampiCodice.Item("TIPONOTA") = TipoNota.RiportataDaCausale) Then Continue For

                    ' A note is copied in two cases: it is commercial and RIPORTONOTECOMMERCIALI
                    ' is present, non-blank and parses to True, or its TIPIDOCUMENTO contains
                    ' "ORDINEACQUISTO" as a case-sensitive substring. For example, with the option
                    ' "true", a commercial note targeting only "DDTFORNITORE" is copied, while a
                    ' non-commercial note with that same target is not. An option value that
                    ' Boolean.Parse rejects throws and makes creation return -1.
                    If (Origine = TipoNota.Commerciale AndAlso OpzioniParam.ContainsKey("RIPORTONOTECOMMERCIALI") AndAlso If(OpzioniParam.Item("RIPORTONOTECOMMERCIALI"), "").Trim() <> "" AndAlso Boolean.Parse(OpzioniParam.Item("RIPORTONOTECOMMERCIALI"))) OrElse _
                        ((ElementoNota.CampiCodice.Item("TIPIDOCUMENTO") & "").trim <> "" AndAlso ElementoNota.CampiCodice.Item("TIPIDOCUMENTO").ToString.IndexOf(TipoDoc) <> -1) Then
                        '6/2/2020 PROBLEMA NOTE CLIENTE CHE COMPAIONO DOPPIE E TRIPLE IN STAMPA
                        Dim DDT As Boolean = False
                        ' The DDT and Fattura flags record whether the note's TIPIDOCUMENTO also
                        ' names supplier delivery notes or supplier invoices, and are stored with
                        ' the copied note.
                        If (ElementoNota.CampiCodice.Item("TIPIDOCUMENTO") & "").trim <> "" AndAlso ElementoNota.CampiCodice.Item("TIPIDOCUMENTO").ToString.IndexOf("DDTFORNITORE") <> -1 Then DDT = True
                        Dim Fattura As Boolean = False
                        If (ElementoNota.CampiCodice.Item("TIPIDOCUMENTO") & "").trim <> "" AndAlso ElementoNota.CampiCodice.Item("TIPIDOCUMENTO").ToString.IndexOf("FATTURAFORNITORE") <> -1 Then Fattura = True
                        ' DATASCADENZA and the note key go through CInt, so a value that cannot
                        ' convert throws and fails the whole creation; the original note key is
                        ' kept as the source reference.
                        If InserisciNotaTestataOrdineAcquisto(DBdata, DBdataTran, retValue, ElementoNota.Testo, "FONDO", True, CStr(ElementoNota.CampiCodice.Item("ARGOMENTONOTA")), _
                                                                CInt(ElementoNota.CampiCodice.Item("DATASCADENZA")), Origine, _
                                                                    False, CInt(ElementoNota.Chiave), Fattura, DDT) = False Then
                            Throw New Exception("er_InserisciNotaTestataOrdineAcquisto")
                        End If
                    End If

                Next

            End If
            '*******

            Return retValue

        Catch ex As Exception

            ' Any failure, including a failed note insert, is logged and reported as -1; no
            ' rollback happens here because the transaction belongs to the caller.
            Utility.LogRecord(ex, Login.Utente)

            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Builds a single INSERT by string concatenation and returns the key of the new row, 0 if it
    ''' cannot be read back, or -1 on error. Each value in the VALUES list must stay in the same
    ''' position as its column in the column list; adding or moving a column means editing both
    ''' lists in step. Text values are wrapped in quotes after passing through
    ''' Utility.ValidateString, while integers are appended unquoted.
    ''' </summary>
    Private Function InserisciTestataOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroOrdine As String, _
                                     ByVal DataOrdine As Integer, _
                                     ByVal Fornitore As String, _
                                     ByVal Causale As String, _
                                     ByVal Valuta As String, _
                                     ByVal ModalitaSpedizione As String, _
                                     ByVal ModalitaConsegna As String, _
                                     ByVal ModalitaPagamento As String, _
                                     ByVal Vettore As String, _
                                     ByVal Vettore2 As String, _
                                     ByVal IndirizzoPartenza As String, _
                                     ByVal IndirizzoAltElementoAssociato As String, _
                                     ByVal IndirizzoAltIndirizzoAssociato As Integer, _
                                     ByVal Riferimenti As String, _
                                     ByVal OpzioneIBAN As Boolean, _
                                     ByVal Banca As String, _
                                     ByVal Magazzino As String, _
                                     ByVal DataConsegnaRichiesta As Integer, _
                                     ByVal DataConsegnaConfermata As Integer, _
                                     ByVal ContattoRifFornitore As Integer, _
                                     ByVal ContattoRifSpedizione As Integer, _
                                     ByVal Imballi As String, _
                                     ByVal Ricorsivo As Periodo, _
                                     ByVal ContrattoRiferimento As Integer, _
                                     ByVal StatoApprovazione As StatoApprovazioneDoc, _
                                     ByVal DataDecorrenzaPagamento As Integer) As Integer

        Try

            ' The first group of columns carries lock and audit data, DITTA and STATO; the
            ' business fields follow in the order the values are appended below.
            Dim sqlQuery As String = "INSERT INTO dt_ordacq_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sqlQuery += "CHIAVE,NUMEROORDINE,DATAORDINE,CODICEFORNITORE,CAUSALE,VALUTA,MODALITASPEDIZIONE,MODALITACONSEGNA,MODALITAPAGAMENTO,VETTORE,VETTORE2,INDIRIZZOALTELEMENTOASSOCIATO,INDIRIZZOALTINDIRIZZOASSOCIATO,"
            sqlQuery += "DATACREAZIONE,RIFERIMENTI,OPZIONEIBAN,BANCA,MAGAZZINO,AVANZAMENTOBOLLETTAZIONE,AVANZAMENTOFATTURAZIONE,STAMPATO,INVIATO,DATACONSEGNARICHIESTA,DATACONSEGNACONFERMATA,DATACONSEGNAREALE,"
            sqlQuery += "TOTALEORDINE,TOTALEFATTURATO,TOTALEBOLLETTATO,TOTALEACCONTO,TOTALEAMAGAZZINO,INDIRIZZOPARTENZA,CONTATTORIFFORNITORE,CONTATTORIFSPEDIZIONE,IMBALLI,REVISIONE,PREPARATOUSER,PREPARATODATA,APPROVATOUSER,APPROVATODATA,"
            sqlQuery += "ESENZIONEIVA, USERCREAZIONE,RICORSIVO,CONTRATTORIFERIMENTO,STATOAPPROVAZIONE,DATADECORRENZAPAGAMENTO)"
            ' The new row is not marked in use (INUSE 0, empty PRGINUSE) but its USERINUSE is set
            ' to the current session id; the key lookup after the insert depends on that value.
            sqlQuery = sqlQuery & " VALUES(0,'" & Login.SessionID & "',''," '* dati di BLOCCO
            ' PWDATA takes the database server's CURRENT_TIMESTAMP, while the creation and
            ' preparation dates below use the application's local date.
            sqlQuery = sqlQuery & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "'," '* dati di INFO
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(Login.Azienda, MatchType.SQL) & "',''," '* dati di CHIAVE
            ' The key is computed inside the INSERT: one more than the highest existing key, or 1
            ' when the table is empty, so a table whose highest key is 41 gets 42. The alias lets
            ' the subquery read the same table being inserted into.
            sqlQuery += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordacq_head AS NEWK),"
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(NumeroOrdine, MatchType.SQL) & "'," '* dati necessari
            ' Dates are integers and are appended unquoted, so they must be plain numbers for the
            ' SQL to stay valid.
            sqlQuery = sqlQuery & DataOrdine & "," '* dati necessari
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(Fornitore, MatchType.SQL) & "'," '* dati necessari
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(Causale, MatchType.SQL) & "'," '* dati non necessari
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(Valuta, MatchType.SQL) & "'," '* dati necessari
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(ModalitaSpedizione, MatchType.SQL) & "'," '* dati necessari
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(ModalitaConsegna, MatchType.SQL) & "'," '* dati necessari
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(ModalitaPagamento, MatchType.SQL) & "'," '* dati necessari
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(Vettore, MatchType.SQL) & "'," '* dati necessari
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(Vettore2, MatchType.SQL) & "'," '* dati non necessari
            ' Appending an empty string turns a Nothing address code into "" before validation;
            ' the same is done for Banca, Magazzino, IndirizzoPartenza and Imballi.
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(IndirizzoAltElementoAssociato & "", MatchType.SQL) & "'," '* dati necessari
            sqlQuery = sqlQuery & IndirizzoAltIndirizzoAssociato & "," '* dati necessari
            ' DATACREAZIONE is today's local date as a yyyyMMdd number, ignoring the DataOrdine
            ' passed in.
            sqlQuery = sqlQuery & Date.Now.ToString("yyyyMMdd") & "," '* dati necessari
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(Riferimenti, MatchType.SQL) & "'," '* dati necessari
            ' The IBAN option is stored as the lowercase text 'true' or 'false', not as a number.
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(OpzioneIBAN.ToString.ToLower, MatchType.SQL) & "'," '* dati necessari
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(Banca & "", MatchType.SQL) & "'," '* dati necessari
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(Magazzino & "", MatchType.SQL) & "'," '* dati necessari
            ' A new order starts with delivery and invoicing progress set to 'N', STAMPATO 0 and
            ' INVIATO 'N'.
            sqlQuery += "'N'," '* dati necessari
            sqlQuery += "'N'," '* dati necessari
            sqlQuery = sqlQuery & 0 & "," '* dati necessari
            sqlQuery += "'N'," '* dati necessari
            ' Requested and confirmed delivery dates come from the caller; the six zeros that
            ' follow fill DATACONSEGNAREALE and the five totals, which start at zero.
            sqlQuery = sqlQuery & DataConsegnaRichiesta & "," '* dati necessari
            sqlQuery = sqlQuery & DataConsegnaConfermata & "," '* dati necessari
            sqlQuery += "0," '* dato necessario a 0 vuoto nullo
            sqlQuery += "0," '* dato necessario a 0 vuoto nullo
            sqlQuery += "0," '* dato necessario a 0 vuoto nullo
            sqlQuery += "0," '* dato necessario a 0 vuoto nullo
            sqlQuery += "0," '* dato necessario a 0 vuoto nullo
            sqlQuery += "0," '* dato necessario a 0 vuoto nullo
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(IndirizzoPartenza & "", MatchType.SQL) & "'," '* dati necessari
            ' Contact ids are integers appended as they are; 0 is written when the caller has
            ' none.
            sqlQuery = sqlQuery & ContattoRifFornitore & "," ' dati non necessari 
            sqlQuery = sqlQuery & ContattoRifSpedizione & "," ' dati non necessari 
            sqlQuery = sqlQuery & "'" & Utility.ValidateString(Imballi & "", MatchType.SQL) & "'," ' dati non necessari 
            ' Fills REVISIONE 0, PREPARATOUSER and PREPARATODATA with the current user and today,
            ' and leaves APPROVATOUSER empty with APPROVATODATA 0.
            sqlQuery = sqlQuery & "0,'" & Login.Utente & "'," & Date.Now.ToString("yyyyMMdd") & ",'',0," '* dati necessari revisione
            ' ESENZIONEIVA always starts at 0 on creation; the modification path is where a
            ' caller-supplied value is passed.
            sqlQuery += "0," '* dato necessario a 0 vuoto nullo
            sqlQuery = sqlQuery & "'" & Login.Utente & "'," '* dati necessari creazione
            ' Ricorsivo and StatoApprovazione are appended through plain string conversion, so
            ' their text form is what ends up in the statement.
            sqlQuery = sqlQuery & Ricorsivo & "," ' dati non necessari 
            sqlQuery = sqlQuery & ContrattoRiferimento & "," ' dati non necessari 
            sqlQuery = sqlQuery & StatoApprovazione & "," ' dati non necessari 
            sqlQuery = sqlQuery & DataDecorrenzaPagamento ' dati non necessari 
            sqlQuery += ")"

            '* Definisco ed eseguo la query di creazione testata
            Dim cmdQuery As New OdbcCommand(sqlQuery, DBdata, DBdataTran)

            '* Se non ha inserito il record lancio eccezzione
            If cmdQuery.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciTestataOrdineAcquisto")

            '* cerco la chiave appena generata
            Dim Chiave As Integer = 0
            ' The key is read back as the highest CHIAVE among rows tagged with this session;
            ' running inside the same transaction, this sees the row just inserted.
            sqlQuery = "SELECT MAX(CHIAVE) FROM dt_ordacq_head WHERE USERINUSE='" & Login.SessionID & "'"
            cmdQuery = New OdbcCommand(sqlQuery, DBdata, DBdataTran)
            ' MAX over no rows yields a database null, which becomes "" after the concatenation,
            ' so the method returns 0 and the callers' check for values of zero or less treats it
            ' as failure.
            Dim ResultQuery As String = cmdQuery.ExecuteScalar & ""
            If ResultQuery <> "" Then
                Chiave = Integer.Parse(ResultQuery)
            End If

            Return Chiave

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Self-contained lock: acquires the edit lock on one header in its own transaction and returns
    ''' whether it succeeded.
    ''' </summary>
    Public Function BloccaRecordOrdineAcquisto(ByVal ChiaveOrdine As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            '* Lettura dati per effettuare la connessione al database
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' A False from the inner overload is turned into an exception so the transaction is
            ' rolled back and the failure logged.
            If BloccaRecordOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine) = False Then
                Throw New Exception("er_BloccaRecordOrdineAcquisto")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Locks a single header, identified only by its CHIAVE condition. When the record already
    ''' shows a lock, whoever holds it, nothing is written and True is returned;
    ''' ImpostaModalitaOrdineAcquisto checks the holder before it calls this.
    ''' </summary>
    Public Function BloccaRecordOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean

        Try

            '* Lista delle chiavi necessarie per effettuare il blocco
            Dim listaChiavi As New StringCollection
            listaChiavi.Add("CHIAVE=" & CStr(ChiaveOrdine))

            '* Se il record non è già bloccato lo blocco
            If Utility.IsDBRecordLock(DBdata, DBdataTran, listaChiavi, "dt_ordacq_head", True).isLock = False Then
                ' The Boolean after the key list is True here and False in the unlock method. The
                ' lock is stamped with the "SessionID" marker and the program name, which match
                ' the USERINUSE and PRGINUSE conditions the unlock method later uses.
                If Utility.DBRecordLock(DBdata, DBdataTran, "dt_ordacq_head", listaChiavi, True, "SessionID", "GestioneOrdiniAcquisto", True) = False Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' A failed lock check or lock write is logged and reported as False; the enclosing
            ' transaction is left to the caller.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Self-contained unlock: releases this program's header locks in its own transaction and
    ''' returns whether the release succeeded.
    ''' </summary>
    Public Function SbloccaRecordOrdineAcquisto(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            '* Lettura dati per effettuare la connessione al database
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' Arguments are forwarded unchanged, so the same three release scopes apply as in the
            ' inner overload.
            If SbloccaRecordOrdineAcquisto(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) = False Then
                Throw New Exception("er_SbloccaRecordOrdineAcquisto")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Releases locks by session, not by order key, choosing one of three scopes. With
    ''' SbloccaInteroLogin, every row whose USERINUSE starts with the login's IDLogin is released,
    ''' covering all sessions of that login. Otherwise the default marker "SessionID" selects the
    ''' current session, and any other value is taken as the session id to release.
    ''' </summary>
    Public Function SbloccaRecordOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Try

            '* Lista delle chiavi necessarie per effettuare il blocco
            Dim listaChiavi As New StringCollection
            If SbloccaInteroLogin Then
                listaChiavi.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    listaChiavi.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    ' An explicit session id goes through ValidateString before being quoted into
                    ' the condition, whereas the current session id is inserted as is.
                    listaChiavi.Add("USERINUSE='" & Utility.ValidateString(SessionID, MatchType.SQL) & "'")
                End If
            End If
            ' The program condition is always added, so locks held on these rows by other programs
            ' are left alone.
            listaChiavi.Add("PRGINUSE='GestioneOrdiniAcquisto'")

            '* Sblocco il record
            If Utility.DBRecordLock(DBdata, DBdataTran, "dt_ordacq_head", listaChiavi, False, "SessionID", "GestioneOrdiniAcquisto", True) = False Then
                Throw New Exception("er_DBRecordLock")
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Self-contained mode selection: decides view or edit mode in its own transaction and commits,
    ''' so a lock taken or released during the decision persists. Any failure rolls back and falls
    ''' back to Visualizza.
    ''' </summary>
    Public Function ImpostaModalitaOrdineAcquisto(ByVal ChiaveOrdine As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' RecordLock is passed ByRef so the caller gets back the lock state that was read,
            ' including who holds it.
            Dim retValue As ModalitaScheda = ImpostaModalitaOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, RecordLock, ModalitaDaImpostare)

            DBdataTran.Commit()
            DBdata.Close()

            Return retValue

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return ModalitaScheda.Visualizza

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Decides the form mode for one header from its current lock and the requested mode, taking or
    ''' releasing the lock as needed. Requested modes are compared lowercase, so "Modifica" and
    ''' "modifica" behave the same; an empty request gives Visualizza on an unlocked record and
    ''' Modifica on a record this session already holds.
    ''' </summary>
    Public Function ImpostaModalitaOrdineAcquisto(ByRef DB As OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda

        Try

            '* Prepara none variabile di ritorno
            Dim retValue As ModalitaScheda = Nothing

            '* Prepara la lista delle chiavi necessarie per effettuare la lettura
            Dim listaChiavi As New StringCollection
            ' The lock check is keyed on the header's CHIAVE only, the same condition used when
            ' locking.
            listaChiavi.Add("CHIAVE=" & CStr(ChiaveOrdine))

            '* Se il record risulta bloccato provo a vedere se il blocco esistente è mio oppure no
            RecordLock = Utility.IsDBRecordLock(DB, DBdataTran, listaChiavi, "dt_ordacq_head", True)

            '* Se il record è già bloccato controllo se è già bloccato da me oppure no
            If RecordLock.isLock Then

                '* Se il record è già bloccato da me
                If RecordLock.UserCode = Login.SessionID Then

                    '* Se la modalita di ichiesta visualizza prova a sbloccare il record e ad aprirlo in lettura
                    If ModalitaDaImpostare.ToLower = "visualizza" Then

                        '* Task di sblocca record 
                        If SbloccaRecordOrdineAcquisto(DB, DBdataTran, False, "SessionID") = True Then
                            ' Releasing here uses the current-session scope, which frees every
                            ' header this session holds in this program, not only this one.
                            retValue = ModalitaScheda.Visualizza
                        Else
                            '* Se non sono in grado di sbloccare il record lo lascio in modifica
                            retValue = ModalitaScheda.Modifica
                        End If

                        '* Se il record è già bloccato da me lo tengo in modifica
                    Else
                        ' A lock already held by this session is reused for any request other than
                        ' "visualizza", without writing to the table again.
                        retValue = ModalitaScheda.Modifica
                    End If

                    '* Se il record è già bloccato da un alrto apro in visualizza
                Else
                    ' A lock whose UserCode differs from this session's id belongs to someone
                    ' else, so the form opens read-only whatever was requested.
                    retValue = ModalitaScheda.Visualizza
                End If

                '* Se il record non risulta bloccato
            Else

                '* Se il record non è bloccato ed è richiesto di aprirlo in modifica provo ad acquisirne il lock
                If ModalitaDaImpostare.ToLower = "modifica" Then

                    '* Task di blocco record 
                    If BloccaRecordOrdineAcquisto(DB, DBdataTran, ChiaveOrdine) = True Then
                        ' Edit mode is granted only after the lock write succeeds; a failed lock
                        ' gives view mode instead of an error.
                        retValue = ModalitaScheda.Modifica
                    Else
                        '* Se il record non viene bloccato con successo lo apro in visualizza
                        retValue = ModalitaScheda.Visualizza
                    End If
                Else
                    '* Se non lo devo mettere in modifica allora lo apro in visualizza
                    retValue = ModalitaScheda.Visualizza
                End If

            End If


            ' Every branch above assigns retValue, so the Nothing initial value is never what gets
            ' returned.
            Return retValue

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' On error the form opens read-only, and RecordLock keeps whatever value it had been
            ' given by the time of the failure.
            Return ModalitaScheda.Visualizza

        End Try

    End Function

    ''' <summary>
    ''' Self-contained modification of an existing header: forwards every value, plus the connection
    ''' and transaction, to the overload that takes them, commits when it reports success, and rolls
    ''' back otherwise. Unlike creation, the supplier and approval state are not among the values
    ''' passed, and EsenzioneIVA comes from the caller.
    ''' </summary>
    Public Function ModificaTestataOrdineAcquisto(ByVal ChiaveOrdine As Integer, _
                                            ByVal NumeroOrdine As String, _
                                            ByVal DataOrdine As Integer, _
                                            ByVal Causale As String, _
                                            ByVal ModalitaConsegna As String, _
                                            ByVal ModalitaSpedizione As String, _
                                            ByVal ModalitaPagamento As String, _
                                            ByVal Vettore As String, _
                                            ByVal Vettore2 As String, _
                                            ByVal IndirizzoPartenza As String, _
                                            ByVal IndirizzoAltElementoAssociato As String, _
                                            ByVal IndirizzoAltIndirizzoAssociato As Integer, _
                                            ByVal Valuta As String, _
                                            ByVal Banca As String, _
                                            ByVal DataConsegnaRichiesta As Integer, _
                                            ByVal DataConsegnaConfermata As Integer, _
                                            ByVal ContattoRifFornitore As Integer, _
                                            ByVal ContattoRifSpedizione As Integer, _
                                            ByVal Imballi As String, _
                                            ByVal EsenzioneIVA As Integer, _
                                            ByVal Riferimenti As String, _
                                            ByVal Magazzino As String, _
                                            ByVal Ricorsivo As Periodo, _
                                            ByVal ContrattoRiferimento As Integer, _
                                            ByVal DataDecorrenzaPagamento As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The transaction starts before the update, so a False from the inner call leaves the
            ' stored header unchanged after the rollback.
            DBdataTran = DBdata.BeginTransaction()

            '* Task di modifica della testata dell'ordine di acquisto
            If ModificaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, _
                                                NumeroOrdine, _
                                                DataOrdine, _
                                                Causale, _
                                                ModalitaConsegna, _
                                                ModalitaSpedizione, _
                                                ModalitaPagamento, _
                                                Vettore, _
                                                Vettore2, _
                                                IndirizzoPartenza, _
                                                IndirizzoAltElementoAssociato, _
                                                IndirizzoAltIndirizzoAssociato, _
                                                Valuta, _
                                                Banca, _
                                                DataConsegnaRichiesta, _
                                                DataConsegnaConfermata, _
                                                ContattoRifFornitore, _
                                                ContattoRifSpedizione, _
                                                Imballi, _
                                                EsenzioneIVA, _
                                                Riferimenti, _
                                                Magazzino, _
                                                Ricorsivo, _
                                                ContrattoRiferimento, _
                                                DataDecorrenzaPagamento) = False Then

                ' Converting the False result into an exception routes it through logging and the
                ' rollback in the handler.
                Throw New Exception("er_ModificaTestataOrdineAcquisto")

            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' Rollback comes after logging here; the order has no effect on the result, which is
            ' always False on this path.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Return False

        Finally
            ' Closes the connection when an exception skipped the explicit Close; on success it is
            ' already closed.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

End Class
