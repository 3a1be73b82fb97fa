' Manages supplier invoice headers in dt_fatfor_head: it picks view or edit mode from the record
' lock, creates a header and copies the element's notes onto it, and passes header edits and
' counter changes to helpers. Each public method without a connection argument opens its own ODBC
' connection and transaction. It calls the same-named overload that takes a caller's connection
' and transaction, commits only when that overload reports success, and otherwise rolls back. The
' inner overloads catch and log their own exceptions and report failure only through their return
' value (False, -1 or 0), so a caller passing its own transaction must check that value and roll
' back itself. Creating a header runs the causale lookup, then the row insert, then the note copy,
' all in the caller's transaction.
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Globalization

Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Decides the mode from the lock state on dt_fatfor_head and the requested mode, and returns
    ''' the lock information through RecordLock. If the record is locked by this session and
    ''' "visualizza" is requested, it tries to unlock: success gives Visualizzazione and failure
    ''' leaves Modifica. If the record is locked by this session and anything else is requested, the
    ''' result is Modifica. If another session holds the lock, the result is Visualizzazione. If the
    ''' record is unlocked and "modifica" is requested, it tries to lock: success gives Modifica and
    ''' failure gives Visualizzazione. Every other case gives Visualizzazione.
    ''' </summary>
    Public Function ImpostaModalitaFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda

        Try

            ImpostaModalitaFattura = Nothing

            Dim CondizioneWhere As New System.Collections.Specialized.StringCollection()
            ' The key is an Integer, so it is concatenated into the condition without quoting, as
            ' in CHIAVE=42.
            CondizioneWhere.Add("CHIAVE=" & ChiaveFattura)

            RecordLock = (Utility.IsDBRecordLock(DBdata, DBdataTran, CondizioneWhere, "dt_fatfor_head", True))

            If RecordLock.isLock Then
                'sono nella condizione di un record bloccato
                If RecordLock.UserCode = Login.SessionID Then
                    'il record è bloccato dall'utente 
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        'mi volevano bloccare passando visuliazza, mi devo sbloccare se possibile 
                        If SbloccaRecordFattura(DBdata, DBdataTran, False, "SessionID") Then ImpostaModalitaFattura = Utility.ModalitaScheda.Visualizzazione Else ImpostaModalitaFattura = Utility.ModalitaScheda.Modifica

                    Else
                        'mi volevano bloccare o passando modifica o senza parametro
                        'sono bloccato in modifica e va bene così mi direzionano nella modalita in cui sono

                        ImpostaModalitaFattura = Utility.ModalitaScheda.Modifica
                    End If
                Else
                    'il record è bloccato da un utente differente. mi devo mettere in visualizzazioe
                    'sono bloccato da un altro utente
                    ImpostaModalitaFattura = Utility.ModalitaScheda.Visualizzazione
                End If

            Else
                'nessuno blocca il record
                If ModalitaDaImpostare.ToLower = "modifica" Then 'voglio andare in modifica 
                    'mi devo bloccare
                    If BloccaRecordFattura(DBdata, DBdataTran, ChiaveFattura) Then ImpostaModalitaFattura = Utility.ModalitaScheda.Modifica Else ImpostaModalitaFattura = Utility.ModalitaScheda.Visualizzazione
                Else
                    'qualcuno mi sloccava el record in visualizza o senza parametro. Non mi devo far nulla
                    ImpostaModalitaFattura = Utility.ModalitaScheda.Visualizzazione
                End If
            End If

        Catch ex As Exception
            ' Any exception, including a Nothing ModalitaDaImpostare failing in ToLower, is logged
            ' and turned into Errore rather than passed to the caller.
            Utility.LogRecord(ex, Login.Utente)
            ImpostaModalitaFattura = Utility.ModalitaScheda.Errore
        End Try
    End Function

    ''' <summary>
    ''' Works inside the caller's transaction and never commits. A False result from the helper
    ''' becomes an exception only so that it is logged the same way as other errors, and the method
    ''' then returns False.
    ''' </summary>
    Public Function SettaContatoreProtocolloFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ProtocolloFattura As String, ByVal AnnoContatore As Integer, ByVal listConfNumDoc As ArrayList) As Boolean


        Try
            'almento il contatore del numero doc
            Dim cFunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            If Not cFunzioniPegasoWeb.SettaContatoreNumeroDoc(DBdata, DBdataTran, ProtocolloFattura, AnnoContatore, listConfNumDoc) Then
                Throw New Exception("er_SettaContatoreNumeroDoc")
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Runs the unlock in a short transaction of its own. The commit happens only when the
    ''' transactional overload returns True, and any failure rolls back.
    ''' </summary>
    Public Function SbloccaContatore(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Dim DBdata As New Odbc.OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaContatore_" & SbloccaInteroLogin & " " & SessionID)
            Else
                DBdataTran.Commit()
                DBdata.Close()
                Return True
            End If

        Catch ex As Exception
            ' DBdataTran stays Nothing if Open or BeginTransaction failed, so the rollback is
            ' skipped in that case.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Close has already run on the success path, so this only closes the connection after
            ' an exception.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Delegates to FunzioniPegasoWeb.SbloccaContatore with an empty last argument, in the caller's
    ''' transaction, and turns its False result into a logged False.
    ''' </summary>
    Public Function SbloccaContatore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Try
            Dim cFunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            If Not cFunzioniPegasoWeb.SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID, "") Then
                Throw New Exception("er_SbloccaContatore")
            Else
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#Region "Testata"

    'Metodo che crea la testata della fattura con solo l'obbligatorio
    Public Function CreaTestataFatturaFornitore(ByVal NumeroFattutra As String, ByVal DataFattura As Integer, ByVal Protocollo As String, ByVal TipoFattura As TipoFatturaFornitore, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal Valuta As String, ByVal Cambio As Double, ByVal DataRegistrazione As Integer, ByVal ValoreTotale As Double, ByVal TotaleAMagazzino As Double, ByVal TotaleAcconto As Double, ByVal ModalitaPagamento As String, ByVal CreataAutomaticamente As Boolean, ByVal Prefattura As Boolean, ByVal causale As String, ByVal BolloVirtuale As Boolean, ByVal Cig As String, ByVal Cup As String, ByVal BancaAppPag As String, ByVal BancaForn As String, ByVal CodCausCont As String, ByVal BancaAppForz As Boolean, ByVal ListaParametriFatFor As Generic.Dictionary(Of String, String), ByVal FattDaRice As Boolean, ByVal Riferimenti As String, ByVal IdDocumentoEsterno As String, ByVal DataFattDaRice As Integer) As Integer

        ' Owns the connection and transaction for the whole creation, so the header row and its
        ' copied notes are committed or rolled back together.
        Dim DBdata As New Odbc.OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim Chiave As Integer = CreaTestataFatturaFornitore(DBdata, DBdataTran, NumeroFattutra, DataFattura, Protocollo, TipoFattura, TipoElemento, CodiceElemento, Valuta, Cambio, DataRegistrazione, ValoreTotale, TotaleAMagazzino, TotaleAcconto, ModalitaPagamento, CreataAutomaticamente, Prefattura, causale, BolloVirtuale, Cig, Cup, BancaAppPag, BancaForn, CodCausCont, BancaAppForz, ListaParametriFatFor, FattDaRice, Riferimenti, IdDocumentoEsterno, DataFattDaRice)

            ' The inner overload swallows its exceptions and returns -1, so failure shows up only
            ' in the key. Throwing here is what triggers the rollback of a header row that may
            ' already have been inserted.
            If Not Chiave > 0 Then
                Throw New Exception("er_CreaTestataFatturaFornitore")
            Else
                DBdataTran.Commit()
                DBdata.Close()
                Return Chiave
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    'Metodo che crea la testata della fattura con solo l'obbligatorio
    Public Function CreaTestataFatturaFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal NumeroFattutra As String, ByVal DataFattura As Integer, ByVal Protocollo As String, ByVal TipoFattura As TipoFatturaFornitore, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal Valuta As String, ByVal Cambio As Double, ByVal DataRegistrazione As Integer, ByVal ValoreTotale As Double, ByVal TotaleAMagazzino As Double, ByVal TotaleAcconto As Double, ByVal ModalitaPagamento As String, ByVal CreataAutomaticamente As Boolean, ByVal Prefattura As Boolean, ByVal causale As String, ByVal BolloVirtuale As Boolean, ByVal Cig As String, ByVal Cup As String, ByVal BancaAppPag As String, ByVal BancaForn As String, ByVal CodCausCont As String, ByVal BancaAppForz As Boolean, ByVal ListaParametriFatFor As Generic.Dictionary(Of String, String), ByVal FattDaRice As Boolean, ByVal Riferimenti As String, ByVal IdDocumentoEsterno As String, ByVal DataFattDaRice As Integer) As Integer

        ' Works in the caller's transaction. A -1 return can come after the header row is already
        ' written, for example when the note copy fails, so the caller must roll back on -1 rather
        ' than commit.
        Try

            Dim cFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim cFunzioniDocumentale As New FunzioniDocumentale(Login)

            'se non mi è stato passato il cambio e la valuta è quella di base inserisco 1 come cambio
            If Cambio = 0 AndAlso (Valuta & "").Trim().ToUpper() = (Login.ValutaAzienda & "").Trim().ToUpper() Then
                Cambio = 1
            End If

            Dim causaleContabile As FunzioniAnagrafiche.CausaleContabile = Nothing
            Dim CodiceContatoreProto As String = ""
            ' Pre-invoices skip the causale lookup, so their CodiceContatoreProto stays "" and
            ' CodCausCont is not validated.
            If Not Prefattura Then
                'recupero il codice del contatore dalla causalecontabile 
                causaleContabile = cFunzioniAnagrafiche.RecuperaCausaleContabile(DBdata, DBdataTran, CodCausCont)
                ' An empty Codice means the causale was not found, and creation aborts before any
                ' row is inserted.
                If (causaleContabile.Codice & "").Trim() = "" Then
                    Throw New Exception("er_RecuperaCausaleContabile_" & CodCausCont)
                End If

                CodiceContatoreProto = (causaleContabile.CodContatoreNumProto & "").Trim()
            End If

            'inserisco il record testata
            Dim Chiave As Integer = InserisciTestataFatturaFornitore(DBdata, DBdataTran, NumeroFattutra, DataFattura, Protocollo, TipoFattura, TipoElemento, CodiceElemento, Valuta, Cambio, DataRegistrazione, ValoreTotale, TotaleAMagazzino, TotaleAcconto, ModalitaPagamento, CreataAutomaticamente, Prefattura, causale, BolloVirtuale, Cig, Cup, BancaAppPag, BancaForn, CodCausCont, BancaAppForz, CodiceContatoreProto, FattDaRice, Riferimenti, IdDocumentoEsterno, DataFattDaRice)

            ' The insert returns -1 on an exception and 0 when the new key cannot be read back,
            ' and both cases abort creation here.
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciTestataFatturaFornitore")
            End If

            ' This only checks that a document type is configured for FATFOR. A blank result
            ' aborts creation after the header was inserted, which leaves the rollback to the
            ' caller.
            Dim TipoDocFatFor As String = cFunzioniDocumentale.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "FATFOR", FunzioniAnagrafiche.TipoCausale.Nessuno, "", "")
            If TipoDocFatFor Is Nothing OrElse TipoDocFatFor.Trim() = "" Then
                Throw New Exception("Er_RecuperaTipoDoc_DaCausale_FATFOR_")
            End If

            Dim TipoDocumento As String = "FATTURAFORNITORE"
            'recupero tutte le note ancora valide dell'elemento 
            Dim cFunzioniElementi As New FunzioniElementi(Login)

            Dim CondizioneWhere As New System.Collections.Specialized.StringCollection()
            'condizione base
            CondizioneWhere.Add("ARGOMENTONOTA IN ('','PO')")


            Dim arrayNote As ArrayList = cFunzioniElementi.RecuperaNote(DBdata, DBdataTran, CodiceElemento, FunzioniCommenti.NoteDaRecuperare.Tutte, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, CondizioneWhere)

            If arrayNote.Count > 0 Then
                For Each kv As FunzioniCommenti.Nota In arrayNote
                    ' A commercial note keeps the Commerciale type on the invoice, and every other
                    ' type is stored as RiportataDaElemento.
                    Dim tipoNotaDaCreare As FunzioniCommenti.TipoNota = FunzioniCommenti.TipoNota.RiportataDaElemento
                    If kv.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.Commerciale Then
                        tipoNotaDaCreare = FunzioniCommenti.TipoNota.Commerciale
                    End If

                    ' AndAlso binds tighter than OrElse, so a note is copied in two cases. The
                    ' first is a commercial note when RIPORTONOTECOMMERCIALI is present and parses
                    ' as True. The second is any note whose TIPIDOCUMENTO is non-empty and
                    ' contains "FATTURAFORNITORE" as a substring. A blank value counts as False;
                    ' any other value that Boolean.Parse rejects throws and aborts the whole
                    ' creation.
                    If Not (tipoNotaDaCreare <> FunzioniCommenti.TipoNota.Commerciale OrElse Not ListaParametriFatFor.ContainsKey("RIPORTONOTECOMMERCIALI") OrElse If(ListaParametriFatFor("RIPORTONOTECOMMERCIALI"), "").Trim() = "" OrElse Not Boolean.Parse(ListaParametriFatFor("RIPORTONOTECOMMERCIALI"))) OrElse (kv.CampiCodice.Item("TIPIDOCUMENTO") & "").trim() <> "" AndAlso kv.CampiCodice.Item("TIPIDOCUMENTO").ToString().IndexOf(TipoDocumento) <> -1 Then
                        ' Each selected note is written at position "FONDO" with its original
                        ' topic and expiry date. A single failed insert aborts the loop and
                        ' returns -1, with earlier notes still in the transaction.
                        If Not InserisciNotaTestataFatturaFornitore(DBdata, DBdataTran, Chiave, kv.pa, "FONDO", True, kv.CampiCodice.Item("ARGOMENTONOTA"), kv.CampiCodice.Item("DATASCADENZA"), tipoNotaDaCreare) Then
                            Throw New Exception("er_InserisciNotaTestataFatturaFornitore")
                        End If
                    End If
                Next
            End If


            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    Private Function InserisciTestataFatturaFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal NumeroFattutra As String, ByVal DataFattura As Integer, ByVal Protocollo As String, ByVal TipoFattura As TipoFatturaFornitore, ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal Valuta As String, ByVal Cambio As Double, ByVal DataRegistrazione As Integer, ByVal ValoreTotale As Double, ByVal TotaleAMagazzino As Double, ByVal TotaleAcconto As Double, ByVal ModalitaPagamento As String, ByVal CreataAutomaticamente As Boolean, ByVal Prefattura As Boolean, ByVal causale As String, ByVal BolloVirtuale As Boolean, ByVal Cig As String, ByVal Cup As String, ByVal BancaAppPag As String, ByVal BancaForn As String, ByVal CodCausCont As String, ByVal BancaAppForz As Boolean, ByVal CodiceContProto As String, ByVal FattDaRice As Boolean, ByVal Riferimenti As String, ByVal IdDocumentoEsterno As String, ByVal DataFattDaRice As Integer) As Integer

        Try
            ' The license check comes before any SQL, so an invalid license produces -1 with
            ' nothing written.
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            Dim stringaSql As String = ""
            Dim Cmd As OdbcCommand = Nothing

            ' The configuration is read here from GestioneFattureFornitore, separately from the
            ' ListaParametriFatFor the caller passed in.
            Dim parametriFatFor As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureFornitore", "", True)

            Dim nuovaFormatInfo As New NumberFormatInfo()
            nuovaFormatInfo.CurrencyDecimalSeparator = ","

            Dim importoBolloDefault As Decimal = 0

            ' The default stamp amount is used only for virtual-stamp invoices with a non-empty
            ' IMPORTOBOLLODEF, and otherwise 0 is stored.
            If parametriFatFor.ContainsKey("IMPORTOBOLLODEF") AndAlso parametriFatFor("IMPORTOBOLLODEF") <> "" AndAlso BolloVirtuale Then
                ' Commas become dots before parsing, so a configured "2,00" becomes "2.00" and
                ' parses as 2 under the default number separator of a new NumberFormatInfo.
                importoBolloDefault = Decimal.Parse(parametriFatFor("IMPORTOBOLLODEF").Replace(",", "."), nuovaFormatInfo)
            End If

            ' The VALUES list below is positional, so each value must sit at the same index as its
            ' column here. Adding or moving a column needs the matching change in the values.
            stringaSql = "INSERT INTO dt_fatfor_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO," &
                            "CHIAVE,NUMEROFATTURA,DATAFATTURA,PROTOCOLLO,TIPOFATTURA,TIPOELEMENTO,CODICEELEMENTO,VALUTA,CAMBIO,DATAREGISTRAZIONE,VALORETOTALE,"
            stringaSql += "CREATAAUTOMATICAMENTE,ACCONTOSTORNATO,VALOREACCONTOSTORNATO,RIFERIMENTICOMMESSE,RIFERIMENTINUMEROORDINICONTOLAVORO,RIFERIMENTINUMEROORDINIACQUISTO,RIFERIMENTINUMERODDTFORNITORE,TOTALEAMAGAZZINO,TOTALEACCONTO,MODALITAPAGAMENTO,"
            stringaSql += " STAMPATO,ESENZIONEIVA,AVANZAMENTOPAGAMENTO,TOTALEIMPOSTE,TOTALEIMPSPLIT,TOTALEIMPACCONTO,TOTALEIMPSPLITACCONTO,SENTCONTABILITA,ALLINEAMENTOSCADENZE,PREFATTURA,CAUSALE,BOLLOVIRTUALE,IMPORTOBOLLO,CIG,CUP,TOTALEOMAGGI,CHIAVENOTIFICA,"
            stringaSql += " IDSDI,BANCAAPPOGGIO,BANCAFORN,DATACOMPETENZA,TOTALERITENUTA, USERCREAZIONE, DATACREAZIONE,TOTESENZIONE,CAUSCONT,TOTALEVALAZIENDA,TOTENASARCO,FORNITOREINTRA,BANCAAPPFORZ,CODICECONTPROTO,FATTDARICE,DATAFATTDARICE,ERCONTABILI,STATOAPPROVAZIONE,KTICKETCOSTAPP,"
            stringaSql += " RIFERIMENTI,IDESTERNO,TOTALIFORZATI,ESEGUITOSUDDCOAN,CONTROLLARATRIS,DATAULTPAG)"

            ' USERINUSE is set to this SessionID, which is what the read-back query further down
            ' uses to find the new row.
            stringaSql &= " VALUES(0,'" & Login.SessionID & "','',"
            stringaSql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            stringaSql &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Sql) & "','',"
            ' The key is computed inside the INSERT as the highest existing key plus 1, or 1 when
            ' the table is empty.
            stringaSql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatfor_head AS NEWK),"
            stringaSql &= "'" & Utility.ValidateString(NumeroFattutra, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            stringaSql &= DataFattura & ","
            stringaSql &= "'" & Utility.ValidateString(Protocollo, TelnoVan.TelnoVan.MatchType.Sql) & "',"

            ' Only these two TipoFattura values write a value. Any other leaves this column
            ' without a value, so the value count no longer matches the column list and the insert
            ' fails.
            Select Case TipoFattura
                Case TipoFatturaFornitore.FatturaFornitore
                    stringaSql &= "'F',"
                Case TipoFatturaFornitore.FatturaAcconto
                    stringaSql &= "'A',"
            End Select

            stringaSql &= "'" & Utility.ValidateString(TipoElemento, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            stringaSql &= "'" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            stringaSql &= "'" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.Sql) & "',"
            ' Double.ToString follows the current culture, so 1,5 under a comma-decimal culture is
            ' changed to 1.5 for the SQL literal. The same applies to every amount below.
            stringaSql &= Math.Round(Cambio, 6).ToString().Replace(",", ".") & ","
            stringaSql &= DataRegistrazione & ","
            stringaSql &= Math.Round(ValoreTotale, 6).ToString().Replace(",", ".") & ","


            ' This flag is stored as the text 'true' or 'false', while PREFATTURA, BOLLOVIRTUALE
            ' and the other flags go through Convert_BooleanToInt.
            stringaSql &= "'" & CreataAutomaticamente.ToString().ToLower() & "',"
            stringaSql &= "'N',"
            stringaSql &= "0,"
            stringaSql &= "'',"     'riferimenti commesse
            stringaSql &= "'',"     'riferimenti numero ordini conto lavoro
            stringaSql &= "'',"     'riferimenti numero ordini acquisto
            stringaSql &= "'',"     'riferimentinumeroddtfornitore
            stringaSql &= Math.Round(TotaleAMagazzino, 6).ToString().Replace(",", ".") & ","
            stringaSql &= Math.Round(TotaleAcconto, 6).ToString().Replace(",", ".") & ","
            ' The first ODBC placeholder is filled with the payment terms. ODBC binds "?" by
            ' position and ignores parameter names, so this must stay the first "?".
            stringaSql &= "?,"
            stringaSql &= "'false',"    'stampato
            stringaSql &= "0,"    'esenzioneiva
            stringaSql &= "0,0,0,0,0,0,"
            stringaSql &= "'false',"
            stringaSql &= Utility.Convert_BooleanToInt(Prefattura) & ","
            ' The second placeholder, for CAUSALE, has to stay after the one for MODALITAPAGAMENTO
            ' to match the order in which the parameters are added.
            stringaSql &= "?,"

            stringaSql &= Utility.Convert_BooleanToInt(BolloVirtuale) & ","
            stringaSql &= Math.Round(importoBolloDefault, 6).ToString().Replace(",", ".") & ","
            stringaSql &= "'" & Utility.ValidateString((Cig & "").Trim(), TelnoVan.TelnoVan.MatchType.Sql) & "',"
            stringaSql &= "'" & Utility.ValidateString((Cup & "").Trim(), TelnoVan.TelnoVan.MatchType.Sql) & "',"
            stringaSql &= "0,0,'',"

            stringaSql &= "'" & Utility.ValidateString((BancaAppPag & "").Trim(), TelnoVan.TelnoVan.MatchType.Sql) & "',"
            stringaSql &= "'" & Utility.ValidateString((BancaForn & "").Trim(), TelnoVan.TelnoVan.MatchType.Sql) & "',"
            stringaSql &= "0,0,"    'data competenza e tot ritenuta

            stringaSql &= "'" & Login.Utente & "',"
            ' DATACREAZIONE is stored as an eight-digit yyyyMMdd integer taken from the server
            ' clock, followed by 0 for TOTESENZIONE.
            stringaSql &= DateTime.Now.ToString("yyyyMMdd") & ",0,"
            stringaSql &= "'" & Utility.ValidateString((CodCausCont & "").Trim(), TelnoVan.TelnoVan.MatchType.Sql) & "',"     'causcont
            stringaSql &= "0,0,'',"
            stringaSql &= Utility.Convert_BooleanToInt(BancaAppForz) & ","
            stringaSql &= "'" & Utility.ValidateString((CodiceContProto & "").Trim(), TelnoVan.TelnoVan.MatchType.Sql) & "',"
            stringaSql &= Utility.Convert_BooleanToInt(FattDaRice) & ","

            stringaSql &= DataFattDaRice & ","

            stringaSql &= " '',"
            stringaSql &= 0 & ","
            stringaSql &= "0,"
            stringaSql &= "'" & Utility.ValidateString((Riferimenti & "").Trim(), TelnoVan.TelnoVan.MatchType.Sql) & "',"

            stringaSql &= "'" & Utility.ValidateString((IdDocumentoEsterno & "").Trim(), TelnoVan.TelnoVan.MatchType.Sql) & "'"

            ' These last four values fill TOTALIFORZATI, ESEGUITOSUDDCOAN, CONTROLLARATRIS and
            ' DATAULTPAG.
            stringaSql &= ",0,0,0,0)"

            ' The highest key stays locked until the transaction ends, so the key computed inside the
            ' INSERT cannot be computed by another session at the same time.
            Dim CmdLock As New OdbcCommand("SELECT MAX(CHIAVE) FROM dt_fatfor_head FOR UPDATE", DBdata, DBdataTran)
            CmdLock.ExecuteScalar()

            Cmd = New OdbcCommand(stringaSql, DBdata, DBdataTran)
            ' The null-safe concatenation sends "" instead of Nothing for a missing payment term
            ' or causale.
            Cmd.Parameters.AddWithValue("@MODALITAPAGAMENTO", ModalitaPagamento & "")
            Cmd.Parameters.AddWithValue("@CAUSALE", causale & "")

            ' Any count other than exactly one inserted row is treated as a failure.
            If Not Cmd.ExecuteNonQuery() = 1 Then
                Throw New Exception("er_Inserisci")
            End If

            Dim chiave As Integer = 0

            ' The new row carries this session in USERINUSE and the key was built as MAX+1, so
            ' within this transaction the session's highest key is the row just inserted.
            stringaSql = "SELECT MAX(CHIAVE) FROM dt_fatfor_head WHERE USERINUSE='" & Login.SessionID & "'"

            Cmd = New OdbcCommand(stringaSql, DBdata, DBdataTran)

            ' Concatenating with "" turns a Nothing or DBNull result into "", which leaves chiave
            ' at 0 so that callers treat it as a failure.
            Dim RisultatoScalar As String = Cmd.ExecuteScalar & ""

            If RisultatoScalar <> "" Then
                chiave = Integer.Parse(RisultatoScalar)
            End If

            Return chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Opens a transactional connection and a second connection that has no transaction. It passes
    ''' both to the overload that takes a read connection, and commits only if that overload returns
    ''' True.
    ''' </summary>
    Public Function ModificaTestataFatturaFornitore(ByVal ChiaveFattura As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal Protocollo As String, ByVal Valuta As String, ByVal Cambio As Double, ByVal DataRegistrazione As Integer, ByVal ModalitaPagamento As String, ByVal EsenzioneIva As Integer, ByVal BolloVirtuale As Boolean, ByVal Cig As String, ByVal Cup As String, ByVal IdSdi As String, ByVal BancaAppPag As String, ByVal BancaForn As String, ByVal DataCompetenza As Integer, ByVal CodCausCont As String, ByVal BancaappForz As Boolean, ByVal CodiceContProto As String, ByVal ListaParametriFatFor As Generic.Dictionary(Of String, String), ByVal FattDaRice As Boolean, ByVal Riferimenti As String, ByVal DataFattDaRice As Integer, Optional ByVal SettaContatoreProtocollo As Boolean = True) As Boolean

        Dim DBdata As New Odbc.OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing
        ' Despite its name, this is a plain second connection with no transaction and is never
        ' committed. It is only opened and closed here.
        Dim DBDataReadTran As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            DBDataReadTran.ConnectionString = Login.DBAziendaString
            DBDataReadTran.Open()


            If Not ModificaTestataFatturaFornitore(DBdata, DBdataTran, DBDataReadTran, ChiaveFattura, NumeroFattura, DataFattura, Protocollo, Valuta, Cambio, DataRegistrazione, ModalitaPagamento, EsenzioneIva, BolloVirtuale, Cig, Cup, IdSdi, BancaAppPag, BancaForn, DataCompetenza, CodCausCont, BancaappForz, CodiceContProto, ListaParametriFatFor, FattDaRice, Riferimenti, DataFattDaRice, SettaContatoreProtocollo) Then
                Throw New Exception("er_ModificaTestataFatturaFornitore")
            Else
                DBdataTran.Commit()
                DBdata.Close()
                DBDataReadTran.Close()
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The rollback covers only DBdata. Nothing in this method writes through the second
            ' connection.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            If Not DBDataReadTran.State = ConnectionState.Closed Then DBDataReadTran.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's connection and transaction, opens only a separate read connection, and
    ''' never commits. A False result must lead the caller to roll back.
    ''' </summary>
    Public Function ModificaTestataFatturaFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal Protocollo As String, ByVal Valuta As String, ByVal Cambio As Double, ByVal DataRegistrazione As Integer, ByVal ModalitaPagamento As String, ByVal EsenzioneIva As Integer, ByVal BolloVirtuale As Boolean, ByVal Cig As String, ByVal Cup As String, ByVal IdSdi As String, ByVal BancaAppPag As String, ByVal BancaForn As String, ByVal DataCompetenza As Integer, ByVal CodCausCont As String, ByVal BancaappForz As Boolean, ByVal CodiceContProto As String, ByVal ListaParametriFatFor As Generic.Dictionary(Of String, String), ByVal FattDaRice As Boolean, ByVal Riferimenti As String, ByVal DataFattDaRice As Integer, Optional ByVal SettaContatoreProtocollo As Boolean = True) As Boolean

        Dim DBReadData As New Odbc.OdbcConnection()

        Try
            DBReadData.ConnectionString = Login.DBAziendaString
            DBReadData.Open()

            If Not ModificaTestataFatturaFornitore(DBdata, DBdataTran, DBReadData, ChiaveFattura, NumeroFattura, DataFattura, Protocollo, Valuta, Cambio, DataRegistrazione, ModalitaPagamento, EsenzioneIva, BolloVirtuale, Cig, Cup, IdSdi, BancaAppPag, BancaForn, DataCompetenza, CodCausCont, BancaappForz, CodiceContProto, ListaParametriFatFor, FattDaRice, Riferimenti, DataFattDaRice, SettaContatoreProtocollo) Then
                Throw New Exception("er_ModificaTestataFatturaFornitore")
            Else
                DBReadData.Close()
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success the read connection is already closed, so this only closes it after an
            ' exception.
            If Not DBReadData.State = ConnectionState.Closed Then DBReadData.Close()
        End Try

    End Function


#End Region

End Class
