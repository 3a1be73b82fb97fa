' Writes the header row of a sales invoice into dt_fatven_head and returns its CHIAVE key, or -1
' on any failure. The public entry point opens two connections to the company database: one with a
' transaction and one plain. It passes both to the overload that takes them, and commits only when
' that overload returns a positive key. The header insert first resolves a document-numbering
' counter code through recuperaCodiceContatore, which reads the sale cause and its numbering
' configuration on the same connection and transaction. All three methods catch their own
' exceptions, log them and report failure through a sentinel return value ("" or -1) instead of
' throwing.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Returns the counter code from the FATVEN numbering configuration linked to the given sale
    ''' cause, or "" when the cause is unknown, the configuration is empty or anything throws. Reads
    ''' run on the caller's connection and transaction, so they see rows the caller has not yet
    ''' committed.
    ''' </summary>
    Private Function recuperaCodiceContatore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Causale As String) As String
        Try
            Dim FPW As New FunzioniPegasoWeb(Login)
            Dim FA As New FunzioniAnagrafiche(Login)

            Dim CV As FunzioniAnagrafiche.CausaleVendita
            ' The cause is read inside the caller's transaction; its Codice and TipoCausale are
            ' the inputs of the numbering lookup below.
            CV = FA.RecuperaCausaleVendita(DBdata, DBdataTran, Causale)
            ' Appending "" turns a Nothing code into an empty string, so a missing cause and a
            ' blank code raise the same error.
            If (CV.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperacausaleVen_" + Causale)
            End If

            Dim codice As String = ""

            Dim ListaTemp As ArrayList = Nothing
            ' The lookup is keyed by document type FATVEN, the sale cause family, the cause's own
            ' type and its code. The result maps configuration keys to lists of confCodici.
            Dim hashTable As Hashtable = FPW.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "FATVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CV.TipoCausale, CV.Codice)
            ' A Nothing table would throw here instead; either way the Catch below turns it into
            ' "".
            If hashTable.Count <= 0 Then
                Throw New Exception("er_hashConfNumDoc_vuoto_FATVEN")
            End If
            ' Hashtable enumeration order is not defined, so when several entries have a non-blank
            ' key, which list is chosen depends on hashing rather than insertion order.
            Dim enumHashConfNumDoc As IDictionaryEnumerator = hashTable.GetEnumerator()
            While enumHashConfNumDoc.MoveNext()
                Dim DoC As DictionaryEntry = enumHashConfNumDoc.Current
                ' Entries with a blank key are skipped; the loop stops at the first entry with a
                ' non-blank key and uses its value as the list.
                If (DoC.Key & "").Trim <> "" Then
                    ListaTemp = DoC.Value
                    Exit While
                End If
            End While
            ' If no entry had a non-blank key, ListaTemp is still Nothing and this Count access
            ' throws, which also ends in the Catch returning "".
            If ListaTemp.Count <= 0 Then
                Throw New Exception("er_listConfNumDoc_FATVEN")
            End If

            ' Only the first confCodici of the list is used. An empty codice there is returned as
            ' "", and the caller treats that as a failure.
            For Each confCodici As FunzioniPegasoWeb.confCodici In ListaTemp
                codice = confCodici.codice
                Exit For
            Next

            Return codice
        Catch ex As Exception
            ' Errors are logged under the fixed tag PWNET rather than the current user. The thrown
            ' message, such as er_hashConfNumDoc_vuoto_FATVEN, acts as the error code in the log.
            Utility.LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Inserts one header row inside the caller's transaction and returns the new CHIAVE, or -1 on
    ''' failure. Totals, weights, packages and the electronic-invoice status start at zero. The row
    ''' is stamped with the session, user, program and company from Login. The caller must commit or
    ''' roll back; this method does neither.
    ''' </summary>
    Private Function InserisciTestataFatturaVendita_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                         ByVal NumeroFattura As String, _
                                                         ByVal DataFattura As Integer, _
                                                         ByVal Intestatario As String, _
                                                         ByVal ClienteFatturazione As String, _
                                                         ByVal indirizzoClieFatt As Integer, _
                                                         ByVal rifClieSped As String, _
                                                         ByVal IndirizzoClieSped As Integer, _
                                                         ByVal CausaleVendita As String, _
                                                         ByVal ModalitaPagamento As String, _
                                                         ByVal Valuta As String, _
                                                         ByVal AspettoEsterioreDeiBeni1 As String, _
                                                         ByVal AspettoEsterioreDeiBeni2 As String, _
                                                         ByVal ModalitaConsegna As String, _
                                                         ByVal ModalitaSpedizione As String, _
                                                         ByVal Vettore As String, _
                                                         ByVal Vettore2 As String, _
                                                         ByVal RiferimentiFatture As String,
                                                         ByVal ContoCliente As String,
                                                         ByVal EsenzioneIva As Integer,
                                                         ByVal RegistroIVA As String, _
                                                         ByVal ContattoRifFatturazione As Integer, _
                                                         ByVal ContattoRifSpedizione As Integer, _
                                                         ByVal BancaAppoggio As String, _
                                                         ByVal OrigineMerce As String, _
                                                         ByVal ScontoPagamento As Decimal, _
                                                         ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag, _
                                                         ByVal ContattoRifIntestatario As Integer, _
                                                         ByVal IndirizzoIntestatario As Integer, _
                                                         ByVal BancaCliente As String, _
                                                         ByVal DataDecorrenzaPag As Integer, _
                                                         ByVal PreFattura As Boolean, _
                                                         ByVal PIVACodFisc As String, _
                                                         ByVal Raggruppa As RaggrupaRighe, _
                                                         ByVal Origine As String, _
                                                         ByVal RiferimentiDDT As String, _
                                                         ByVal DataDDTRiferimento As Integer,
                                                         ByVal MotivazioneDoc As String,
                                                         ByVal Cambio As Decimal,
                                                         ByVal BolloVirtuale As Boolean,
                                                         ByVal ImportoBollo As Decimal,
                                                         ByVal RifFattEle As String,
                                                         ByVal FattDaEmettere As Boolean,
                                                         ByVal DataFattDaEmettere As Integer) As Integer
        Try
            ' Without a valid license nothing is read or written and the method returns -1.
            If Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If

            ' The counter code is resolved before the INSERT is built, so a missing numbering
            ' configuration stops the insert before anything is written.
            Dim codice As String = recuperaCodiceContatore(DBdata, DBdataTran, CausaleVendita)
            If codice = "" Then
                Throw New Exception("er_recuperaCodiceContatore")
            End If

            ' The column list and the VALUES list must keep the same order and count; adding a
            ' column means adding its value at the matching position below.
            Dim sqlQuery As String = "INSERT INTO dt_fatven_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,INTESTATARIO,NUMEROFATTURA,"
            sqlQuery += "DATAFATTURA,CLIENTEFATTURAZIONE,INDIRIZZOCLIEFATT,RIFCLIESPED,INDIRIZZOCLIESPED,STAMPATO,INVIATO,CAUSALE,MODALITAPAGAMENTO,DATACONSEGNA,COLLI,PALLET,VALUTA,PESODERIVATO,PESONETTO,PESOLORDO,PESOPALLET,"
            sqlQuery += "ASPETTOESTERIOREDEIBENI1,ASPETTOESTERIOREDEIBENI2,TOTALE,MODALITACONSEGNA,MODALITASPEDIZIONE,AVANZAMENTOPAGAMENTO,ALLINEAMENTOSCADENZE,ESITOPAGAMENTO,VETTORE,VETTORE2,"
            sqlQuery += "RIFERIMENTIFATTURE,CONTOCLIENTE,ESENZIONEIVA,REGISTROIVA,CONTATTORIFFATTURAZIONE,CONTATTORIFSPEDIZIONE,BANCAAPPOGGIO,ORIGINEMERCE,TOTALEACCONTI,TOTALEIMPOSTE,SENTCONTABILITA,"
            sqlQuery += "CAMBIO,TOTALEVALAZIENDA,TOTALEIMPSPLIT,SCONTOPAGAMENTO,TIPOSCONTOPAG,VASCONTOPAG,CONTATTORIFINTESTATARIO,INDIRIZZOINTESTATARIO,BANCACLIENTE,DATADECORRENZAPAG,PREFATTURA,TOTALEOMAGGI,"
            sqlQuery += "PIVACODFISC,DATACOMPETENZA,STATOFATTELETTRONICA,RAGGRUPPARIGHE, ORIGINE,DDTRIF,DATADDTRIF,MOTIVAZIONEDOC,INVIATOFLUSSO,BOLLOVIRTUALE,IMPORTOBOLLO,IDSDI,USERCREAZIONE,DATACREAZIONE,ANNO,"
            sqlQuery += "CODCONTATORE,FORNITOREAUTOFATT,TOTALERITENUTA,TOTESENZIONE,RIFFATTELE,CHIAVIORDINE,ESEGUITOSUDDCOAN,FATTDAEMETTERE,DATAFATTDAEMETTERE)"
            ' INUSE is 0, USERINUSE is the session ID and PRGINUSE is empty. The session ID stored
            ' here is what the key read-back after the insert filters on.
            sqlQuery += " VALUES(0,'" & Login.SessionID & "','',"
            sqlQuery += "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            ' DITTA is the company code from Login, passed through ValidateString like the other
            ' text values; STATO starts empty.
            sqlQuery += "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.text) & "','',"
            ' The key is computed inside the INSERT as the highest existing CHIAVE plus one across
            ' the whole table, not per company. On an empty table COALESCE yields 1.
            sqlQuery += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatven_head AS NEWK),"
            sqlQuery += "'" & Utility.ValidateString(Intestatario, TelnoVan.TelnoVan.MatchType.text) & "',"
            sqlQuery += "'" & Utility.ValidateString(NumeroFattura, TelnoVan.TelnoVan.MatchType.text) & "',"
            ' Integer values are concatenated without quotes, so they reach SQL as plain numbers.
            sqlQuery += DataFattura & ","
            sqlQuery += "'" & Utility.ValidateString(ClienteFatturazione, TelnoVan.TelnoVan.MatchType.text) & "',"
            sqlQuery += indirizzoClieFatt & ","
            ' If(x, "") replaces Nothing with an empty string before validation, so the column
            ' receives '' rather than a null.
            sqlQuery += "'" & Utility.ValidateString(If(rifClieSped, ""), TelnoVan.TelnoVan.MatchType.text) & "',"
            sqlQuery += IndirizzoClieSped & ","
            ' STAMPATO is 'false' and INVIATO is 'N', so a new invoice starts unprinted and
            ' unsent.
            sqlQuery += "'false',"
            sqlQuery += "'N',"
            sqlQuery += "'" & Utility.ValidateString(CausaleVendita, TelnoVan.TelnoVan.MatchType.text) & "',"
            ' Each ? is a positional ODBC marker. Four are used, for MODALITAPAGAMENTO, VALUTA,
            ' REGISTROIVA and PIVACODFISC, in that order. DATACONSEGNA, COLLI and PALLET follow as
            ' 0.
            sqlQuery += "?,0,"
            sqlQuery += "0,0,"
            sqlQuery += "?,"
            ' PESODERIVATO, PESONETTO, PESOLORDO and PESOPALLET all start at 0, and TOTALE after
            ' the two appearance fields does too.
            sqlQuery += "0,0,0,0,"
            sqlQuery += "'" & Utility.ValidateString(AspettoEsterioreDeiBeni1, TelnoVan.TelnoVan.MatchType.text) & "',"
            sqlQuery += "'" & Utility.ValidateString(AspettoEsterioreDeiBeni2, TelnoVan.TelnoVan.MatchType.text) & "',"
            sqlQuery += "0,"
            sqlQuery += "'" & Utility.ValidateString(ModalitaConsegna, TelnoVan.TelnoVan.MatchType.text) & "',"
            sqlQuery += "'" & Utility.ValidateString(ModalitaSpedizione, TelnoVan.TelnoVan.MatchType.text) & "',"
            ' AVANZAMENTOPAGAMENTO 'N', ALLINEAMENTOSCADENZE 'false' and ESITOPAGAMENTO 'X' are
            ' the starting payment states.
            sqlQuery += "'N','false','X',"
            sqlQuery += "'" & Utility.ValidateString(If(Vettore, ""), TelnoVan.TelnoVan.MatchType.text) & "',"
            sqlQuery += "'" & Utility.ValidateString(If(Vettore2, ""), TelnoVan.TelnoVan.MatchType.text) & "',"
            sqlQuery += "'" & Utility.ValidateString(If(RiferimentiFatture, ""), TelnoVan.TelnoVan.MatchType.text) & "',"
            sqlQuery += "'" & Utility.ValidateString(If(ContoCliente, ""), TelnoVan.TelnoVan.MatchType.text) & "',"
            ' EsenzioneIva is turned into text for validation but left unquoted, so the column
            ' receives it as a number.
            sqlQuery += Utility.ValidateString(EsenzioneIva & "", TelnoVan.TelnoVan.MatchType.text) & ","
            sqlQuery += "?,"
            sqlQuery += ContattoRifFatturazione & ","
            sqlQuery += ContattoRifSpedizione & ","
            sqlQuery += "'" & Utility.ValidateString(If(BancaAppoggio, ""), TelnoVan.TelnoVan.MatchType.text) & "',"
            sqlQuery += "'" & Utility.ValidateString(If(OrigineMerce, ""), TelnoVan.TelnoVan.MatchType.text) & "',"
            ' TOTALEACCONTI, TOTALEIMPOSTE and SENTCONTABILITA start at 0.
            sqlQuery += "0,0,0,"
            ' Decimals are rounded to six places, printed with the current culture, and a decimal
            ' comma is swapped for a point. For example, 1.23456789 rounds to 1.234568; a comma
            ' culture prints that as 1,234568, and the replace turns it into 1.234568.
            sqlQuery += System.Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            sqlQuery += "0,0,"
            sqlQuery += System.Math.Round(ScontoPagamento, 6).ToString.Replace(",", ".") & ","
            ' The enum is concatenated with &, which writes its underlying numeric value; the
            ' following 0 is VASCONTOPAG.
            sqlQuery += tipoScontoPag & ",0,"
            sqlQuery += ContattoRifIntestatario & ","
            sqlQuery += IndirizzoIntestatario & ","
            sqlQuery += "'" & Utility.ValidateString(If(BancaCliente, ""), TelnoVan.TelnoVan.MatchType.text) & "',"
            sqlQuery += DataDecorrenzaPag & ","
            ' Booleans go through Utility.Convert_BooleanToInt and are written unquoted, unlike
            ' STAMPATO and ALLINEAMENTOSCADENZE, which are written as the literal 'false'.
            sqlQuery += Utility.Convert_BooleanToInt(PreFattura) & ","
            sqlQuery += "0,"
            ' This ? is PIVACODFISC; DATACOMPETENZA and STATOFATTELETTRONICA follow as 0.
            sqlQuery += "?"
            sqlQuery += ",0,"
            sqlQuery += 0 & ","
            ' Raggruppa is also an enum and is written into RAGGRUPPARIGHE as its number.
            sqlQuery += Raggruppa & ","
            sqlQuery += "'" & Utility.ValidateString(If(Origine, ""), TelnoVan.TelnoVan.MatchType.text) & "',"
            sqlQuery += "'" & Utility.ValidateString(RiferimentiDDT, TelnoVan.TelnoVan.MatchType.text) & "',"
            sqlQuery += DataDDTRiferimento & ","
            sqlQuery += "'" & Utility.ValidateString(MotivazioneDoc, TelnoVan.TelnoVan.MatchType.text) & "',"
            sqlQuery += "0,"
            sqlQuery += Utility.Convert_BooleanToInt(BolloVirtuale) & ","
            sqlQuery += System.Math.Round(ImportoBollo, 6).ToString.Replace(",", ".") & ","
            ' IDSDI starts empty. USERCREAZIONE and DATACREAZIONE then record the current user and
            ' the database's current time.
            sqlQuery += "'',"
            sqlQuery += "'" & Login.Utente & "',"
            sqlQuery += "CURRENT_TIMESTAMP,"
            ' ANNO is the first four characters of DataFattura, so the date is expected as an
            ' integer with the year first, such as a yyyyMMdd value. With fewer than four digits,
            ' Substring throws and the method returns -1.
            sqlQuery += DataFattura.ToString().Substring(0, 4) & ","
            ' CODCONTATORE receives the counter code as a quoted literal. FORNITOREAUTOFATT starts
            ' empty, and TOTALERITENUTA and TOTESENZIONE start at 0.
            sqlQuery += "'" & codice & "', '',0,0,"
            ' RifFattEle is trimmed, with Nothing becoming "", before validation.
            sqlQuery += "'" & Utility.ValidateString((RifFattEle & "").Trim, TelnoVan.TelnoVan.MatchType.text) & "',"
            sqlQuery += "'',"
            sqlQuery += "0,"
            sqlQuery += Utility.Convert_BooleanToInt(FattDaEmettere) & ","
            sqlQuery += DataFattDaEmettere & ")"

            ' The command is bound to the caller's transaction, so the insert stays uncommitted
            ' until the caller commits.
            Dim DBcommand As OdbcCommand = New OdbcCommand(sqlQuery, DBdata, DBdataTran)
            ' OdbcCommand binds parameters by position, not by name, so these four calls must stay
            ' in the order of the ? markers above; the names are only labels. Nothing becomes "",
            ' so no parameter is sent as a null reference.
            DBcommand.Parameters.AddWithValue("@ModalitaPagamento", If(ModalitaPagamento, ""))
            DBcommand.Parameters.AddWithValue("@Valuta", If(Valuta, ""))
            DBcommand.Parameters.AddWithValue("@RegistroIVA", If(RegistroIVA, ""))
            DBcommand.Parameters.AddWithValue("@PIVACodFisc", If(PIVACodFisc, ""))
            ' Any count other than exactly one affected row is treated as a failure and ends in
            ' -1.
            If DBcommand.ExecuteNonQuery = 1 Then
                Dim KeyRecord As Integer = 0
                'Verifico inserimento
                sqlQuery = "SELECT MAX(CHIAVE) FROM dt_fatven_head WHERE USERINUSE='" & Login.SessionID & "'"
                ' The key is read back as the highest CHIAVE among rows whose USERINUSE is this
                ' session ID, within the same transaction. That is the new row as long as no
                ' higher-keyed row carries the same session ID.
                DBcommand = New OdbcCommand(sqlQuery, DBdata, DBdataTran)
                ' Appending "" turns a Nothing or DBNull result into "", which leaves KeyRecord at
                ' 0, so Integer.Parse only sees a non-empty result.
                Dim tmp As String = DBcommand.ExecuteScalar() & ""
                If tmp <> "" Then
                    KeyRecord = Integer.Parse(tmp)
                End If

                ' A return of 0 means the insert succeeded but no key was found; the public caller
                ' below treats any value of 0 or less as failure.
                Return KeyRecord
            Else
                Throw New Exception("er_InserisciTestataFatturaVendita_Dati")
            End If

        Catch ex As Exception
            ' Logged under the current user. -1 signals failure, and any row already written is
            ' left for the caller's rollback.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Crea la fattura salvando i dati testata partendo da un allestimento
    ''' </summary>
    ''' <returns>Restituisce la key se inserita, altrimenti -1</returns>
    Public Function CreaTestataFatturaVenditaDaAllestimento(ByVal KAllestimento As Integer,
                                                            ByVal NumeroFattura As String,
                                                            ByVal DataFattura As Integer,
                                                            ByVal codIntestatario As String,
                                                            ByVal codClieFat As String,
                                                            ByVal indirizzoClieFatt As Integer,
                                                            ByVal rifClieSped As String,
                                                            ByVal IndirizzoClieSped As Integer,
                                                            ByVal CausaleVendita As String,
                                                            ByVal ModalitaPagamento As String,
                                                            ByVal Valuta As String,
                                                            ByVal AspettoEsterioreDeiBeni1 As String,
                                                            ByVal AspettoEsterioreDeiBeni2 As String,
                                                            ByVal ModalitaConsegna As String,
                                                            ByVal ModalitaSpedizione As String,
                                                            ByVal Vettore As String,
                                                            ByVal Vettore2 As String,
                                                            ByVal EsenzioneIva As Integer,
                                                            ByVal ContattoRifFatturazione As Integer,
                                                            ByVal ContattoRifSpedizione As Integer,
                                                            ByVal BancaAppoggio As String,
                                                            ByVal OrigineMerce As String,
                                                            ByVal ScontoPagamento As Decimal,
                                                            ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag,
                                                            ByVal ContattoRifIntestatario As Integer,
                                                            ByVal IndirizzoIntestatario As Integer,
                                                            ByVal BancaCliente As String,
                                                            ByVal InserisciNoteElemento As Boolean,
                                                            ByVal RicalcolaEsenzioneIVA As Boolean,
                                                            ByVal DataDecorrenzaPag As Integer,
                                                            ByVal ComportamentoKitMellalia As Boolean,
                                                            ByVal InserisciDistintaBaseInTabellaDistinta As Boolean,
                                                            ByVal PreFattura As Boolean,
                                                            ByVal Raggruppa As RaggrupaRighe,
                                                            ByVal Origine As String,
                                                            ByVal Cambio As Decimal,
                                                            ByVal RifFattEle As String,
                                                            ByVal FattDaEmettere As Boolean,
                                                            ByVal DataFattDaEmettere As Integer) As Integer
        ' DBdata carries the transaction used for the writes. DBDatarif is a second connection to
        ' the same database, opened without a transaction and handed to the overload.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBDatarif As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction starts right after opening, so every write of the overload falls
            ' inside it and can be rolled back together.
            DBdataTran = DBdata.BeginTransaction

            ' DBDatarif uses the same connection string, so both connections reach the same
            ' company database.
            DBDatarif.ConnectionString = Login.DBAziendaString
            DBDatarif.Open()

            ' Passes both connections and the transaction to the overload that takes them first;
            ' that overload does the actual work and returns the new key.
            Dim KeyRecord As Integer = CreaTestataFatturaVenditaDaAllestimento(DBdata, DBdataTran, DBDatarif,
                                                                               KAllestimento,
                                                                               NumeroFattura,
                                                                               DataFattura,
                                                                               codIntestatario,
                                                                               codClieFat,
                                                                               indirizzoClieFatt,
                                                                               rifClieSped,
                                                                               IndirizzoClieSped,
                                                                               CausaleVendita,
                                                                               ModalitaPagamento,
                                                                               Valuta,
                                                                               AspettoEsterioreDeiBeni1,
                                                                               AspettoEsterioreDeiBeni2,
                                                                               ModalitaConsegna,
                                                                               ModalitaSpedizione,
                                                                               Vettore,
                                                                               Vettore2,
                                                                               EsenzioneIva,
                                                                               ContattoRifFatturazione,
                                                                               ContattoRifSpedizione,
                                                                               BancaAppoggio,
                                                                               OrigineMerce,
                                                                               ScontoPagamento,
                                                                               tipoScontoPag,
                                                                               IndirizzoIntestatario,
                                                                               ContattoRifIntestatario,
                                                                               BancaCliente,
                                                                               InserisciNoteElemento,
                                                                               RicalcolaEsenzioneIVA,
                                                                               DataDecorrenzaPag,
                                                                               ComportamentoKitMellalia,
                                                                               InserisciDistintaBaseInTabellaDistinta,
                                                                               PreFattura,
                                                                               Raggruppa,
                                                                               Origine,
                                                                               Cambio,
                                                                               RifFattEle,
                                                                               FattDaEmettere,
                                                                               DataFattDaEmettere
                                                                               )
            ' A key of 0 or -1 raises an error, so the Catch rolls the transaction back instead of
            ' committing a partial invoice.
            If KeyRecord <= 0 Then
                Throw New Exception("er_CreaTestataFatturaVenditaDaAllestimento")
            End If
            ' The commit happens only after a positive key. The connections are then closed here,
            ' and Finally skips them because their state is already Closed.
            DBdataTran.Commit()
            DBdata.Close()
            DBDatarif.Close()

            Return KeyRecord

        Catch ex As Exception
            ' DBdataTran stays Nothing when opening the connection or starting the transaction
            ' fails, hence the check before rolling back.
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return -1
        Finally
            ' Finally runs on both success and failure, closing whichever connection is still
            ' open, including when Open or the overload threw.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBDatarif.State <> ConnectionState.Closed Then
                DBDatarif.Close()
            End If
        End Try
    End Function

End Class
