Partial Public Class FunzioniStampe

    ''' <summary>
    ''' Inserisce un documento e rettifica la giacenza pallet generica
    ''' </summary>
    ''' <param name="PercorsoDocumento">Indirizzo su server del documento da aprire</param>
    ''' <param name="Stampante">Stampante internet in cui devo spedire il documento</param>
    ''' <param name="ForzaUtente">Indica il nome utente che effettua la stampa</param>
    ''' <param name="CodiceDoc">Codice del documento di tipo SGR</param>
    ''' <param name="Tipologia">Indica la tipologia del primo parametro, percorso documento</param>
    ''' <param name="Quantita">Quantità da rettificare (pezzi pallet)</param>
    ''' <param name="ChiaveOrigine">Può essere vuota oppure inviata nella coda ad indicare l'origine della rettifica (maggiorazione)</param>
    ''' <param name="KConfEtich">Indica la tipologia di conferimento etichette sulla coda</param>
    ''' <param name="QtaEtich">Indica il numero di etichette intere da stampare</param> 
    ''' <param name="KEtich">Etichetta specifica da stampare (eventuale se vuoto tutte le etichette specificate dal punto precedente)</param> 
    ''' <param name="CodaStampa">Indica una codaStampa eventuale da specificare (In sua mancanza si utilizzerà quella della stampante internet)</param>
    ''' <param name="IncrementaEtich">Indica se devo incrementare in memoria con la procedura wi_GetNextID il codice dell'etichetta (standard TRUE)</param> 
    ''' <param name="ParametriStampa">Variante del parametro impostato dalla funzione di CostruisciParametriStampa</param>
    ''' <returns>True - False</returns>
    ''' <remarks>
    ''' Effettuare questa procedura in atomica permette a riparazione di un errore di scovare il documento stampato
    ''' </remarks>
    Public Function InserisciDocumentoDaStampare(
                                        ByVal PercorsoDocumento As String,
                                        ByVal Stampante As String,
                                        ByVal ForzaUtente As String,
                                        ByVal CodiceDoc As Integer, ByVal Tipologia As FunzioniStampe.Tipologia,
                                        ByVal Quantita As Decimal, ByVal ChiaveOrigine As String,
                                        ByVal KConfEtich As Integer, ByVal QtaEtich As Integer, ByVal KEtich As Integer, ByVal CodaStampa As String,
                                        ByVal IncrementaEtich As Boolean, ByVal ParametriStampa As String) As Boolean
        ' DBTran starts as Nothing so the Catch can tell whether a transaction was ever opened.
        Dim DBData As New Odbc.OdbcConnection, DBTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBTran = DBData.BeginTransaction

            ' The inner overload reports failure only by returning False. Throwing here routes
            ' that failure to the rollback in the Catch.
            If Not Me.InserisciDocumentoDaStampare(DBData, DBTran, PercorsoDocumento, Stampante, ForzaUtente, CodiceDoc, Tipologia,
                                                   Quantita, ChiaveOrigine,
                                                   KConfEtich, QtaEtich, KEtich, CodaStampa,
                                                   IncrementaEtich, ParametriStampa) Then _
                                                    Throw New Exception("er_InserisciDocumentoDaStampare")

            ' The commit happens only after the inner insert has succeeded.
            DBTran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            ' DBTran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' This closes the connection on every path that did not reach the explicit Close.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un documento e rettifica la giacenza pallet generica
    ''' </summary>
    ''' <param name="DBdata">Oggetto connessione</param>
    ''' <param name="PercorsoDocumento">Indirizzo su server del documento da aprire</param>
    ''' <param name="Stampante">Stampante internet in cui devo spedire il documento</param>
    ''' <param name="ForzaUtente">Indica il nome utente che effettua la stampa</param>
    ''' <param name="CodiceDoc">Codice del documento di tipo SGR</param>
    ''' <param name="Tipologia">Indica la tipologia del primo parametro, percorso documento</param>
    ''' <param name="Quantita">Quantità da rettificare (pezzi pallet)</param>
    ''' <param name="ChiaveOrigine">Può essere vuota oppure inviata nella coda ad indicare l'origine della rettifica (maggiorazione)</param>
    ''' <param name="KConfEtich">Indica la tipologia di conferimento etichette sulla coda</param>
    ''' <param name="QtaEtich">Indica il numero di etichette intere da stampare</param> 
    ''' <param name="KEtich">Etichetta specifica da stampare (eventuale se vuoto tutte le etichette specificate dal punto precedente)</param> 
    ''' <param name="CodaStampa">Indica una codaStampa eventuale da specificare (In sua mancanza si utilizzerà quella della stampante internet)</param>
    ''' <param name="IncrementaEtich">Indica se devo incrementare in memoria con la procedura wi_GetNextID il codice dell'etichetta (standard TRUE)</param> 
    ''' <param name="ParametriStampa">Variante del parametro impostato dalla funzione di CostruisciParametriStampa</param>
    ''' <returns>True - False</returns>
    ''' <remarks>
    ''' Effettuare questa procedura in atomica permette a riparazione di un errore di scovare il documento stampato
    ''' </remarks>
    Public Function InserisciDocumentoDaStampare(ByRef DBdata As Odbc.OdbcConnection,
                                                 ByRef DBdataTran As Odbc.OdbcTransaction,
                                                 ByVal PercorsoDocumento As String,
                                                 ByVal Stampante As String,
                                                 ByVal ForzaUtente As String,
                                                 ByVal CodiceDoc As Integer, ByVal Tipologia As FunzioniStampe.Tipologia,
                                                 ByVal Quantita As Decimal, ByVal ChiaveOrigine As String,
                                                 ByVal KConfEtich As Integer, ByVal QtaEtich As Integer, ByVal KEtich As Integer, ByVal CodaStampa As String,
                                                 ByVal IncrementaEtich As Boolean, Optional ByVal ParametriStampa As String = "") As Boolean
        ' This overload never commits or rolls back: the caller owns the connection and the
        ' transaction and must act on a False return.
        Try
            Dim CMDString, Chiave As String, CMD As Odbc.OdbcCommand, KeyID As Integer = 1

            ' The maximum is read with the caller's connection and transaction, so the insert
            ' below sees the same data this key was computed from.
            CMDString = "SELECT MAX(CHIAVE) FROM dt_arch_xstampa"

            CMD = New Odbc.OdbcCommand(CMDString, DBdata, DBdataTran)

            ' A table with no rows makes MAX return NULL, and concatenating with an empty string
            ' turns that (or Nothing) into "", so the check below can see it.
            Chiave = CMD.ExecuteScalar & ""

            ' The new key is one more than the highest stored key, and 1 when the queue is empty.
            ' For example, a MAX of 41 gives key 42. A value that does not parse as an integer
            ' throws here and the insert is not attempted.
            If Chiave <> "" Then KeyID = Integer.Parse(Chiave) + 1

            ' The logged-in user is the default owner of the queue entry. A non-empty ForzaUtente
            ' replaces it.
            Dim UtentePrint As String = Login.Utente

            'Se riscontro la background la lascio nel suo ordine di stampa
            If ForzaUtente <> "" Then UtentePrint = ForzaUtente

            ' The column list and the VALUES list below are matched purely by position. Any column
            ' added or moved must be added or moved in both, in the same place.
            CMDString = "INSERT INTO dt_arch_xstampa (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,PERCORSODOCUMENTO,STAMPANTE,CODICEDOC,TIPOLOGIA,QUANTITA,CHIAVEORIGINE,KCONFETICH,QUANTITAETICH,KETICH,CODASTAMPA,INCREMENTAETICH,PARAMETRISTAMPA)"
            ' A new entry starts as not in use, with no user or program holding it and an empty
            ' STATO.
            CMDString &= " VALUES(0,'','',"
            CMDString &= "CURRENT_TIMESTAMP,'" & Utility.ValidateString(UtentePrint & "", TelnoVan.TelnoVan.MatchType.SQL) & "','" & Utility.ValidateString(Login.ApplicazioneDelTab & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"
            CMDString &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.SQL) & "','',"
            ' Numeric fields are concatenated without quotes. Only the string fields go through
            ' ValidateString and are wrapped in quotes.
            CMDString &= KeyID & ","
            CMDString &= "'" & Utility.ValidateString(PercorsoDocumento & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"
            CMDString &= "'" & Utility.ValidateString(Stampante & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"
            CMDString &= CodiceDoc & ","
            ' Tipologia is an enum and is concatenated as its underlying integer value, so the
            ' stored number changes if the enum members are renumbered.
            CMDString &= Tipologia & ","
            ' Decimal.ToString follows the current culture, which may use a comma as decimal
            ' separator. SQL needs a dot. For example, 12.3456789 rounds to 12.345679, which may
            ' print as "12,345679" and is sent as 12.345679.
            CMDString &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            CMDString &= "'" & Utility.ValidateString(ChiaveOrigine, TelnoVan.TelnoVan.MatchType.SQL) & "',"
            CMDString &= KConfEtich & ","
            CMDString &= QtaEtich & ","
            CMDString &= KEtich & ","
            CMDString &= "'" & Utility.ValidateString(CodaStampa & "", TelnoVan.TelnoVan.MatchType.SQL) & "',"
            CMDString &= Utility.Convert_BooleanToInt(IncrementaEtich) & ","
            CMDString &= "'" & Utility.ValidateString(ParametriStampa & "", TelnoVan.TelnoVan.MatchType.SQL) & "')"

            CMD = New Odbc.OdbcCommand(CMDString, DBdata, DBdataTran)
            ' Exactly one inserted row counts as success. Any other count throws and ends in a
            ' False return.
            If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciDocumentoDaStampare")

            Return True

        Catch ex As Exception
            ' Errors are logged and turned into False instead of being rethrown, so callers must
            ' check the return value.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '''<Summary>
    '''Costruisce i parametri di stampa da inserire nella coda del documento da stampare
    '''Sperimentale non di uso abituale 
    '''Riferimento OrdTer - RdoP (da estendere eventualmente ad altri rif)
    ''' Sperimentale modalità per il momento non verify non commit e con apertura del connessione autonoma
    '''</Summary>
    '''<args name="KOrdineProd">Integer chiave dell’ordine di produzione su cui sto lavorando</args>
    '''<args name="KVersamento">Integer chiave del versamento su cui sto lavorando</args>
    '''<args name="KeysRowDDTFor">Keys delle righe ddt fornitore da cui visualizzo alcuni dati (anche multiplo es 12,4,20)</args>
    '''<args name="KRowOrdTer">Keys riga ordine driver conto lavoro riferimento che contiene il codice prodotto da cui devo copiare il tratteggio</args>
    '''<args name="KRowOrdAcq">Keys riga ordine driver acquisti riferimento che contiene il codice prodotto da cui devo copiare il tratteggio</args>
    '''<args name="Quantita">Quantita reale della commessa di uno specifico codice PID(ES 147</args>
    '''<args name="PalletID">Insieme di stringhe, PID o lotto su cui sto lavorando</args>
    '''<args name="UsaFittizio">Chiedo se il PalletID è già stato inclusivo di maggiorazione e quindi sarà preceduto dalla R</args>
    '''<args name="EtichetteStampate">Numero di etichette che voglio stampare sul PID indicato</args>
    '''<args name="ValoreIniziale">Valore iniziale del campo contatore da cui partire per la stampa nella modalità lotto </args>
    '''<args name="Prodotto">’Oggetto prodotto relativo alle operazioni correnti con i valori anagrafici relativi a vedere estensione oggetto</args>
    ''' <args name="ParametriStampa">Restituisce una stringa organizzata in modo da sostituire un intero gruppo di variabili dichiarate su cda</args>
    ''' <args name="Settimana">Indica la settimana di produzione richiesta da maschera di stampa</args>
    ''' <args name="Impianto">Indica l'impianto di produzione richiesto da maschera di stampa</args>
    ''' <args name="Note">Indica una nota specifica richiesta da maschera di stampa</args>
    ''' <args name="ObjElementoReferenza">Nel caso sia stato richiesto l'elemento restituisco l'oggetto relativo</args>
    Public Function CostruisciParametriStampa(ByVal KOrdineProd As Integer, ByVal KVersamento As Integer, ByVal KeysRowDDTFor As String,
                                              ByVal KRowOrdTer As Integer, ByVal KRowOrdAcq As Integer, ByVal CodProdotto As String, ByVal QtaToPrint As Decimal, ByVal KLotto As Integer,
                                              ByVal AzPID As FunzioniEtichette.AzionePalletID, ByVal KPalletID As String, ByVal UsaFittizio As Boolean,
                                              ByVal Provenienza As String, ByVal EtichetteStampate As Integer, ByVal ValoreIniziale As Integer,
                                              ByRef ParametriStampa As String, ByVal Settimana As Integer, ByVal Impianto As String, ByVal Note As String, ByVal ObjElementoReferenza As FunzioniElementi.AnagraficaElementi) As Boolean
        ' Two connections are opened: the company database and the system database. Both are
        ' handed to the inner overload.
        Dim DBdata As New Odbc.OdbcConnection, DBSys As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            ' The product code is trimmed, and Nothing becomes "", before it is passed on. No
            ' transaction is opened, so nothing here is committed.
            If Not Me.CostruisciParametriStampa(DBSys, DBdata, KOrdineProd, KVersamento, KeysRowDDTFor, KRowOrdTer, KRowOrdAcq, (CodProdotto & "").Trim, QtaToPrint, KLotto, AzPID, KPalletID, UsaFittizio,
                                                Provenienza, EtichetteStampate, ValoreIniziale, ParametriStampa, Settimana, Impianto, Note, ObjElementoReferenza) Then _
                                                Throw New Exception("er_CostruisciParametriStampa")

            DBdata.Close()
            DBSys.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    '''<Summary>
    '''Costruisce i parametri di stampa da inserire nella coda del documento da stampare
    '''Sperimentale non di uso abituale 
    '''Riferimento OrdTer - RdoP (da estendere eventualmente ad altri rif)
    ''' Sperimentale modalità per il momento non verify non commit e con apertura del connessione esterna
    '''</Summary>
    '''<args name="DBdata">Oggetto connessione</args>
    '''<args name="KOrdineProd">Integer chiave dell’ordine di produzione su cui sto lavorando</args>
    '''<args name="KVersamento">Integer chiave del versamento su cui sto lavorando</args>
    '''<args name="KeysRowDDTFor">Keys delle righe ddt fornitore da cui visualizzo alcuni dati (anche multiplo es 12,4,20)</args>
    '''<args name="KRowOrdTer">Keys riga ordine driver conto lavoro riferimento che contiene il codice prodotto da cui devo copiare il tratteggio</args>
    '''<args name="KRowOrdAcq">Keys riga ordine driver acquisti riferimento che contiene il codice prodotto da cui devo copiare il tratteggio</args>
    '''<args name="Quantita">Quantita reale della commessa di uno specifico codice PID(ES 147</args>
    '''<args name="PalletID">Insieme di stringhe, PID o lotto su cui sto lavorando</args>
    '''<args name="UsaFittizio">Chiedo se il PalletID è già stato inclusivo di maggiorazione e quindi sarà preceduto dalla R</args>
    '''<args name="EtichetteStampate">Numero di etichette che voglio stampare sul PID indicato</args>
    '''<args name="ValoreIniziale">Valore iniziale del campo contatore da cui partire per la stampa nella modalità lotto </args>
    '''<args name="Prodotto">’Oggetto prodotto relativo alle operazioni correnti con i valori anagrafici relativi a vedere estensione oggetto</args>
    ''' <args name="ParametriStampa">Restituisce una stringa organizzata in modo da sostituire un intero gruppo di variabili dichiarate su cda</args>
    ''' <args name="Settimana">Indica la settimana di produzione richiesta da maschera di stampa</args>
    ''' <args name="Impianto">Indica l'impianto di produzione richiesto da maschera di stampa</args>
    ''' <args name="Note">Indica una nota specifica richiesta da maschera di stampa</args>
    ''' <args name="ObjElementoReferenza">Nel caso sia stato richiesto l'elemento restituisco l'oggetto relativo</args>
    Public Function CostruisciParametriStampa(ByRef DBSys As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection,
                                              ByVal KOrdineProd As Integer, ByVal KVersamento As Integer, ByVal KeysRowDDTFor As String,
                                              ByVal KRowOrdTer As Integer, ByVal KRowOrdAcq As Integer, ByVal CodProdotto As String, ByVal QtaToPrint As Decimal, ByVal KLotto As Integer,
                                              ByVal AzPID As FunzioniEtichette.AzionePalletID, ByVal KPalletID As String, ByVal UsaFittizio As Boolean,
                                              ByVal Provenienza As String, ByVal EtichetteStampate As Integer, ByVal ValoreIniziale As Integer,
                                              ByRef ParametriStampa As String, ByVal Settimana As Integer, ByVal Impianto As String, ByVal Note As String, ByVal ObjElementoReferenza As FunzioniElementi.AnagraficaElementi) As Boolean
        Try
            ' Nothing is passed as the transaction, so the commands below run outside any
            ' transaction. DBData must therefore have no pending transaction of its own.
            If Not Me.CostruisciParametriStampa(DBSys, DBData, Nothing, KOrdineProd, KVersamento, KeysRowDDTFor, KRowOrdTer, KRowOrdAcq, (CodProdotto & "").Trim, QtaToPrint, KLotto, AzPID, KPalletID, UsaFittizio,
                                                Provenienza, EtichetteStampate, ValoreIniziale, ParametriStampa, Settimana, Impianto, Note, ObjElementoReferenza) Then _
                                                Throw New Exception("er_CostruisciParametriStampa")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '''<Summary>
    '''Costruisce i parametri di stampa da inserire nella coda del documento da stampare
    '''Sperimentale non di uso abituale 
    '''Riferimento OrdTer - RdoP (da estendere eventualmente ad altri rif)
    ''' Sperimentale modalità per il momento non verify non commit 
    '''</Summary>
    '''<args name="DBdata">Oggetto connessione</args>
    '''<args name="KOrdineProd">Integer chiave dell’ordine di produzione su cui sto lavorando</args>
    '''<args name="KVersamento">Integer chiave del versamento su cui sto lavorando</args>
    '''<args name="KeysRowDDTFor">Keys delle righe ddt fornitore da cui visualizzo alcuni dati (anche multiplo es 12,4,20)</args>
    '''<args name="KRowOrdTer">Keys riga ordine driver conto lavoro riferimento che contiene il codice prodotto da cui devo copiare il tratteggio</args>
    '''<args name="KRowOrdAcq">Keys riga ordine driver acquisti riferimento che contiene il codice prodotto da cui devo copiare il tratteggio</args>
    '''<args name="Quantita">Quantita reale della commessa di uno specifico codice PID(ES 147</args>
    '''<args name="PalletID">Insieme di stringhe, PID o lotto su cui sto lavorando</args>
    '''<args name="UsaFittizio">Chiedo se il PalletID è già stato inclusivo di maggiorazione e quindi sarà preceduto dalla R</args>
    '''<args name="EtichetteStampate">Numero di etichette che voglio stampare sul PID indicato</args>
    '''<args name="ValoreIniziale">Valore iniziale del campo contatore da cui partire per la stampa nella modalità lotto </args>
    '''<args name="Prodotto">’Oggetto prodotto relativo alle operazioni correnti con i valori anagrafici relativi a vedere estensione oggetto</args>
    ''' <args name="ParametriStampa">Restituisce una stringa organizzata in modo da sostituire un intero gruppo di variabili dichiarate su cda</args>
    ''' <args name="Settimana">Indica la settimana di produzione richiesta da maschera di stampa</args>
    ''' <args name="Impianto">Indica l'impianto di produzione richiesto da maschera di stampa</args>
    ''' <args name="Note">Indica una nota specifica richiesta da maschera di stampa</args>
    ''' <args name="ObjElementoReferenza">Nel caso sia stato richiesto l'elemento restituisco l'oggetto relativo</args>
    Public Function CostruisciParametriStampa(ByRef DBSys As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                              ByVal KOrdineProd As Integer, ByVal KVersamento As Integer, ByVal KeysRowDDTFor As String,
                                              ByVal KRowOrdTer As Integer, ByVal KRowOrdAcq As Integer, ByVal CodProdotto As String, ByVal QtaToPrint As Decimal, ByVal KLotto As Integer,
                                              ByVal AzPID As FunzioniEtichette.AzionePalletID, ByVal KPalletID As String, ByVal UsaFittizio As Boolean,
                                              ByVal Provenienza As String, ByVal EtichetteStampate As Integer, ByVal ValoreIniziale As Integer,
                                              ByRef ParametriStampa As String, ByVal Settimana As Integer, ByVal Impianto As String, ByVal Note As String, ByVal ObjElementoReferenza As FunzioniElementi.AnagraficaElementi) As Boolean
        ' Each source record is loaded only when its key is given. A key that is given but not
        ' found aborts the whole build with False.
        Try
            Dim ObjFunzOrdFor As New FunzioniOrdiniAcquisto(Login), ObjFunzOrdTer As New FunzioniOrdiniContoLavoro(Login)
            Dim ObjFunzDDTFor As New FunzioniDDTFornitore(Login), ObjFunzOrdProd As New FunzioniOrdiniProduzione(Login)
            Dim ObjFunzProdotti As New FunzioniProdotti(Login), ObjFunzElementi As New FunzioniElementi(Login)
            ' Every record is created empty up front, so the object-based overload always receives
            ' instances, even for sources that were not requested.
            Dim OrdProduzione As New FunzioniOrdiniProduzione.OrdineProduzione, Versamento As New FunzioniOrdiniProduzione.VersamentoProduzione,
                Prodotto As New FunzioniProdotti.Prodotto, RigaDDT As New FunzioniDDTFornitore.RigaDDT, RigaOrdTer As New FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro,
                RigaOrdAcq As New FunzioniOrdiniAcquisto.RigaOrdineAcquisto

            'Procedo con estraggo l'ordine conto lavoro se presente per codice prodotto merceologico e tratteggio
            If KRowOrdTer > 0 Then
                RigaOrdTer = ObjFunzOrdTer.RecuperaRigaOrdineContoLavoro(DBData, DBdataTran, KRowOrdTer, False, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                ' A returned Chiave of zero or less means the row was not found.
                If RigaOrdTer.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & KRowOrdTer)

            End If

            'Procedo con estraggo l'ordine acquisto se presente per codice prodotto merceologico e tratteggio
            If KRowOrdAcq > 0 Then
                RigaOrdAcq = ObjFunzOrdFor.RecuperaRigaOrdineAcquisto(DBData, DBdataTran, KRowOrdAcq, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                If RigaOrdAcq.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & KRowOrdAcq)
            End If

            'Procedo con estraggo la riga DDT acquisto se presente per codice prodotto merceologico e tratteggio
            If (KeysRowDDTFor & "").Trim <> "" Then
                ' Only the first key of a comma-separated list is used. For example, "12,4,20"
                ' loads row 12. A first token that is not numeric, such as in ",4", makes CInt
                ' throw.
                RigaDDT = ObjFunzDDTFor.RecuperaRigaDDTFornitore(DBData, DBdataTran, CInt((KeysRowDDTFor & "").Trim.Split(","c)(0)), True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore_" & (KeysRowDDTFor & "").Trim.Split(","c)(0))

            End If

            'Procedo con estraggo l'ordine di produzione e il versamento se presenti per codice prodotto e tratteggio
            If KOrdineProd > 0 Then

                OrdProduzione = ObjFunzOrdProd.RecuperaRigaOrdineProduzione(DBData, DBdataTran, KOrdineProd, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                If OrdProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & KOrdineProd)

            End If

            ' The delivery is loaded independently of the production order, so either key can be
            ' given without the other.
            If KVersamento > 0 Then
                Versamento = ObjFunzOrdProd.RecuperaVersamentoProduzione(DBData, DBdataTran, KVersamento)

                If Versamento.Chiave <= 0 Then Throw New Exception("er_RecuperaVersamentoProduzione_" & KVersamento)

            End If

            'Procedo con estraggo codice prodotto se presente per codice prodotto e tratteggio
            If (CodProdotto & "").Trim <> "" Then

                ' An explicit product code takes priority over every loaded source.
                Prodotto = ObjFunzProdotti.PrelevaProdotto(DBData, DBdataTran, (CodProdotto & "").Trim, False, False)

                ' An empty Codice means the product was not found. The build fails, with no
                ' fallback to the other sources.
                If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("erPrelevaProdotto_" & (CodProdotto & "").Trim)

            Else 'Se nell'ordine produzione ho codice e Tratteggio procedo
                ' Without an explicit code, the product comes from the first loaded source that
                ' carries a code, in this order: production order, DDT row, subcontracting row,
                ' purchase row. If none has a code, Prodotto stays empty and the build still
                ' continues.
                If OrdProduzione.Chiave > 0 AndAlso (OrdProduzione.CodiceProdotto & "").Trim <> "" Then

                    Prodotto = ObjFunzProdotti.PrelevaProdotto(DBData, DBdataTran, (OrdProduzione.CodiceProdotto & "").Trim, False, False)

                    If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("erPrelevaProdotto_" & (OrdProduzione.CodiceProdotto & "").Trim)

                Else 'Se nella riga ddt ho codice e Tratteggio procedo
                    If RigaDDT.Chiave > 0 AndAlso (RigaDDT.Prodotto & "").Trim <> "" Then

                        Prodotto = ObjFunzProdotti.PrelevaProdotto(DBData, DBdataTran, (RigaDDT.Prodotto & "").Trim, False, False)

                        If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("erPrelevaProdotto_" & (RigaDDT.Prodotto & "").Trim)

                    Else 'Se nella riga ord ter ho codice e Tratteggio procedo
                        If RigaOrdTer.Chiave > 0 AndAlso (RigaOrdTer.Prodotto & "").Trim <> "" Then

                            Prodotto = ObjFunzProdotti.PrelevaProdotto(DBData, DBdataTran, (RigaOrdTer.Prodotto & "").Trim, False, False)

                            If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("erPrelevaProdotto_" & (RigaOrdTer.Prodotto & "").Trim)

                        Else 'Se nella riga ord acq ho codice e Tratteggio procedo
                            If RigaOrdAcq.Chiave > 0 AndAlso (RigaOrdAcq.Prodotto & "").Trim <> "" Then

                                Prodotto = ObjFunzProdotti.PrelevaProdotto(DBData, DBdataTran, (RigaOrdAcq.Prodotto & "").Trim, False, False)

                                If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("erPrelevaProdotto_" & (RigaOrdAcq.Prodotto & "").Trim)

                            End If
                        End If
                    End If
                End If
            End If

            ' Records that were never requested are passed as freshly created objects, so the
            ' overload below receives them with whatever defaults a new instance has.
            If Not Me.CostruisciParametriStampa(DBSys, DBData, DBdataTran, OrdProduzione, Versamento, RigaDDT, RigaOrdTer, RigaOrdAcq,
                                                Prodotto, QtaToPrint, KLotto, AzPID, KPalletID, UsaFittizio,
                                                Provenienza, EtichetteStampate, ValoreIniziale, ParametriStampa, Settimana, Impianto,
                                                Note, ObjElementoReferenza) Then Throw New Exception("er_CostruisciParametriStampa")

            Return True

        Catch ex As Exception
            ' Any failure is logged and reported as False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


End Class
