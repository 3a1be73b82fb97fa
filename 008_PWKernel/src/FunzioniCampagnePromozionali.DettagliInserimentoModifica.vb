' Reads, inserts and updates the detail rows of promotional campaigns in the dt_promo_dett table,
' where each row is one quantity tier (scaglione) of a detail. Rows of one detail share
' CHIAVEDETTAGLIO, which equals the CHIAVE of the tier that started the group, and NUMEROSCAGLIONE
' numbers the tiers from 1. Overloads without a connection open one from Login.DBAziendaString.
' Most of them start a transaction, delegate to the overload that takes connection and
' transaction, and commit only on a positive key or a True result, rolling back otherwise. Errors
' are logged through Utility.LogRecord and returned as Nothing, -1 or False instead of being
' rethrown.
Imports System.Data.Odbc
Imports System.Math
Imports TelnoVan

Partial Public Class FunzioniCampagnePromozionali

#Region "RECUPERO DATI (SINCRONO)"


    ''' <summary>
    ''' Recupera da DB d'azienda il DettaglioCampagna da chiave campagna, tipoelemento, codiceelemento e categoriaelemento. Restituisce solo i dati del primo scaglione (ordinati per tipoentita poi codiceprodotto).
    ''' </summary>
    ''' <param name="DBdata">Connessione aperta sul DB Transaction.</param>
    ''' <param name="DBdataTran">Oggetto Transaction.</param>
    ''' <param name="ChiaveCampagna">Chiave della campagna.</param>
    ''' <param name="TipoElemento">Tipo entità 'xx' o stringa vuota.</param>
    ''' <param name="CodElemento">Codice elemento (es. codice agente) o stringa vuota.</param>
    ''' <param name="CategoriaApp">Categoria elemento o stringa vuota.</param>
    ''' <returns></returns>
    ''' <remarks> Per ogni chiave restituisce il dettaglio e un ArrayList con il suo relativo scaglione.
    ''' </remarks>
    Public Function RecuperaDettaglioCampagnaDaKCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveCampagna As Integer, TipoElemento As String,
                                                         CodElemento As String, CategoriaApp As String, ListaApp As String, CodProdotto As String, Associazione As String) As DettaglioCampagna
        Dim sSQL As String
        Dim DettaglioRestituito As DettaglioCampagna
        Try
            ' Stays Nothing when no row matches, so an empty result comes back as Nothing, just
            ' like a failure.
            DettaglioRestituito = Nothing
            ' The command starts with empty text so parameters can be added while the SQL grows.
            ' ODBC binds ? placeholders by position, so each AddWithValue must follow the order of
            ' its clause, and the parameter names play no part in matching.
            Dim cmdDettagliCampagna As New OdbcCommand("", DBdata, DBdataTran)
            sSQL = "SELECT * FROM dt_promo_dett WHERE CHIAVECAMPAGNA=" & ChiaveCampagna
            ' Only the first tier of each detail is considered, so later tiers of the same detail
            ' never match here.
            sSQL &= " AND NUMEROSCAGLIONE=1"
            ' Each filter is added only when its argument is non-empty, so an empty string means
            ' no restriction on that column.
            If TipoElemento <> "" Then
                sSQL &= " AND TIPOENTITA =?"
                cmdDettagliCampagna.Parameters.AddWithValue("TIPOENTITA", TipoElemento)
            End If
            If CodElemento <> "" Then
                ' The stored column holds a comma-separated list, and wrapping both it and the
                ' searched value in commas makes a whole-item match. With CodElemento "A12", a
                ' stored "A01,A12" becomes ",A01,A12," and matches "%,A12,%", while a stored
                ' "A123" does not.
                sSQL &= " AND CONCAT(',',CODICEENTITA,',') LIKE ?"
                cmdDettagliCampagna.Parameters.AddWithValue("CODICEENTITA", "%," & CodElemento & ",%")
            End If
            If CategoriaApp <> "" Then
                ' Same whole-item list match as for the entity code, applied to the category list.
                sSQL &= " AND CONCAT(',',CATEGORIAELEMENTO,',') LIKE ?"
                cmdDettagliCampagna.Parameters.AddWithValue("CATEGORIAELEMENTO", "%," & CategoriaApp & ",%")
            End If
            If Associazione <> "" Then
                ' Matches one association inside the comma-joined list that the insert overloads
                ' write with String.Join.
                sSQL &= " AND CONCAT(',',ASSOCIAZIONI,',') LIKE ?"
                cmdDettagliCampagna.Parameters.AddWithValue("ASSOCIAZIONI", "%," & Associazione & ",%")
            End If
            ' ListaApp is a comma-separated list of integers. "3, 7" produces "LISTAELEMENTI IN
            ' (?,?)" with parameters 3 and 7, while an item that is not a number makes
            ' Integer.Parse throw, which is logged and gives Nothing.
            If ListaApp.Length > 0 Then
                Dim SegnapostiLista As New Generic.List(Of String)
                For Each ElementoLista As String In ListaApp.Split(","c)
                    SegnapostiLista.Add("?")
                    cmdDettagliCampagna.Parameters.AddWithValue("LISTAELEMENTI", Integer.Parse(ElementoLista.Trim))
                Next
                sSQL &= " AND LISTAELEMENTI IN (" & String.Join(",", SegnapostiLista) & ")"
            End If
            ' The product code is tested after trimming, so a whitespace-only code adds no filter,
            ' unlike the other filters, which compare against the exact empty string.
            If CodProdotto.Trim <> "" Then
                sSQL &= " AND CODICEPRODOTTO=? "
                cmdDettagliCampagna.Parameters.AddWithValue("CODICEPRODOTTO", CodProdotto)
            End If
            ' This ordering decides which row wins when several details match, since only the
            ' first one is returned below.
            sSQL &= " ORDER BY TIPOENTITA,CODICEPRODOTTO"
            cmdDettagliCampagna.CommandText = sSQL

            ' The adapter runs the assembled command with its bound parameters and loads every
            ' matching row before the first one is taken.
            Dim DaDEttagliCampagna As New OdbcDataAdapter(cmdDettagliCampagna)
            Dim dtDettagliCampagna As New DataTable

            DaDEttagliCampagna.Fill(dtDettagliCampagna)

            ' The rows are walked through an IEnumerator because RiempiStrutturaDettaglioCampagna
            ' receives the enumerator and works from its current row.
            Dim READER_DettagliCampagna As Generic.IEnumerator(Of DataRow) = dtDettagliCampagna.Rows.GetEnumerator
            Do While READER_DettagliCampagna.MoveNext
                'estraggo prima i gadget dello scaglione così annullo il contatore della posizione della hastable che verrà riempita con le dataReader
                Dim GadgetInOmaggio As ArrayList = RecuperaGadgetInOmaggioDettaglioCampagna(DBdata, DBdataTran, READER_DettagliCampagna.Current("CHIAVE"))
                DettaglioRestituito = RiempiStrutturaDettaglioCampagna(READER_DettagliCampagna, GadgetInOmaggio)
                ' Leaves after the first row, so at most one detail is returned even when several
                ' match the filters.
                Exit Do
            Loop

            Return DettaglioRestituito
        Catch ex As Exception
            ' Any failure, such as a bad list item or a database error, is logged with the current
            ' user and reported as Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera da db d'azienda gli scaglioni dello stesso dettaglio campagna (stessa chiavedettaglio). Necessario per la stampa dell'elenco condizioni in uso
    ''' </summary>
    ''' <param name="ChiaveDettaglio">Chiave del dettaglioCampagna da restituire insieme ai successivi.</param>
    ''' <returns></returns>
    ''' <remarks>Restituisce un ArrayList con oggetti DettaglioCampagna tutti uguali tranne per gli scaglioni. Restituisce Nothing in caso di problemi
    ''' </remarks>
    Public Function RecuperaScaglioniDettaglioCampagna(ChiaveDettaglio As Integer) As ArrayList
        ' Opens its own connection and runs without a transaction. The Finally block closes the
        ' connection when an exception skips the Close inside Try.
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Try
            DBData.Open()
            ' A Nothing transaction lets the reads run directly on the connection.
            Dim DBTran As OdbcTransaction = Nothing
            Dim ReturnedList = RecuperaScaglioniDettaglioCampagna(DBData, DBTran, ChiaveDettaglio)
            DBData.Close()
            Return ReturnedList
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera da db d'azienda gli scaglioni dello stesso dettaglio campagna (stessa chiavedettaglio). Necessario per la stampa dell'elenco condizioni in uso
    ''' </summary>
    ''' <param name="ChiaveDettaglio">Chiave del dettaglioCampagna da restituire insieme ai successivi.</param>
    ''' <returns></returns>
    ''' <remarks>Restituisce un ArrayList con oggetti DettaglioCampagna tutti uguali tranne per gli scaglioni. Restituisce Nothing in caso di problemi
    ''' </remarks>
    Public Function RecuperaScaglioniDettaglioCampagna(ByRef DBdata As OdbcConnection, ChiaveDettaglio As Integer) As ArrayList
        ' Uses the caller's connection, which must already be open, and passes no transaction.
        Try
            Return RecuperaScaglioniDettaglioCampagna(DBdata, Nothing, ChiaveDettaglio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera da db d'azienda gli scaglioni dello stesso dettaglio campagna (stessa chiavedettaglio). Necessario per la stampa dell'elenco condizioni in uso
    ''' </summary>
    ''' <param name="DBdata">Connessione aperta sul DB Transaction.</param>
    ''' <param name="DBdataTran">Oggetto Transaction.</param>
    ''' <param name="ChiaveDettaglio">Chiave del dettaglioCampagna da restituire insieme ai successivi.</param>
    ''' <returns></returns>
    ''' <remarks>Restituisce un ArrayList con oggetti DettaglioCampagna tutti uguali tranne per gli scaglioni. Restituisce Nothing in caso di problemi
    ''' </remarks>
    Public Function RecuperaScaglioniDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveDettaglio As Integer) As ArrayList
        Dim sSQL As String
        Dim DettaglioRestituito As DettaglioCampagna
        Try
            ' Selects every tier of one detail group. The first tier stores its own CHIAVE in
            ' CHIAVEDETTAGLIO, so passing that key returns the first tier together with every tier
            ' added to it later.
            sSQL = "SELECT * FROM dt_promo_dett WHERE CHIAVEDETTAGLIO=" & ChiaveDettaglio
            ' Keys are assigned as MAX(CHIAVE)+1 on insert, so ordering by CHIAVE lists tiers in
            ' creation order, e.g. keys 41, 42 and 43 for tiers 1, 2 and 3.
            sSQL &= " ORDER BY CHIAVE"

            ' The enumerator comes from Utility.GetIEnumerator with this connection, transaction
            ' and SQL. A Nothing result is turned into an exception, so the method logs it and
            ' returns Nothing instead of failing on MoveNext.
            Dim READER_DettagliCampagna As Generic.IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL, Nothing)

            If READER_DettagliCampagna Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sSQL)

            ' A group with no rows gives an empty list rather than Nothing, so Nothing marks only
            ' errors.
            Dim elencoDettagli As New ArrayList
            Do While READER_DettagliCampagna.MoveNext
                'estraggo prima i gadget dello scaglione così annullo il contatore della posizione della hastable che verrà riempita con le dataReader
                Dim GadgetInOmaggio As ArrayList = RecuperaGadgetInOmaggioDettaglioCampagna(DBdata, DBdataTran, READER_DettagliCampagna.Current("CHIAVE"))
                DettaglioRestituito = RiempiStrutturaDettaglioCampagna(READER_DettagliCampagna, GadgetInOmaggio)
                ' Each tier becomes its own DettaglioCampagna with its own gifts, so the list
                ' holds one object per row.
                elencoDettagli.Add(DettaglioRestituito)
            Loop
            Return elencoDettagli
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "INSERIMENTO (SINCRONO)"

    ''' <summary>
    ''' Gestione inserimento dettaglio campagna
    ''' </summary>
    ''' <param name="ChiaveCampagna"></param>
    ''' <param name="TipoElemento"></param>
    ''' <param name="CodiceElemento"></param>
    ''' <param name="CategoriaElemento"></param>
    ''' <param name="ListaElementi"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciDettaglioCampagna(ChiaveCampagna As Integer, TipoElemento As String, CodiceElemento As String, CategoriaElemento As String, ListaElementi As Integer, CodiceProdotto As String, Imballi As Boolean, QuantitaScaglione As Decimal,
                                               AzionePrezzo As AzionePerPrezzoDettaglioCampagna, PrezzoUnitario As Decimal, azionesconti As AzionePerPrezzoDettaglioCampagna, Sconto1 As Decimal, Sconto2 As Decimal, Sconto3 As Decimal, Sconto4 As Decimal, Sconto5 As Decimal, Sconto6 As Decimal,
                                               Sconto7 As Decimal, Sconto8 As Decimal, Sconto9 As Decimal, AzioneProAge As AzionePerPrezzoDettaglioCampagna, AzioneProCap As AzionePerPrezzoDettaglioCampagna, AzioneProNeg As AzionePerPrezzoDettaglioCampagna,
                                               ProvvigioneAgente As Decimal, ProvvigioneCapozona As Decimal, ProvvigioneNegozio As Decimal, HashGadget As Hashtable, Associazioni As String) As Integer
        ' Owns the connection and transaction for the whole insert, so the detail row and all of
        ' its gift rows are committed together or not at all.
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBTran = DBData.BeginTransaction

            'InserisciDettagliCampagna e get chiavedettaglio
            Dim ChiaveDettaglio = InserisciDettaglioCampagna(DBData, DBTran, ChiaveCampagna, TipoElemento, CodiceElemento, CategoriaElemento, ListaElementi, CodiceProdotto, Imballi, QuantitaScaglione,
                                                             AzionePrezzo, PrezzoUnitario, azionesconti, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9,
                                                             AzioneProAge, AzioneProCap, AzioneProNeg, ProvvigioneAgente, ProvvigioneCapozona, ProvvigioneNegozio, HashGadget, Associazioni)
            ' The inner overload reports failure as -1 instead of throwing, so the key is checked
            ' here to reach the rollback.
            If ChiaveDettaglio <= 0 Then Throw New Exception("er_InserisciDettagliCampagna")

            DBTran.Commit()
            DBData.Close()

            Return ChiaveDettaglio
        Catch ex As Exception
            ' DBTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' -1 marks failure. The insert code treats keys of 0 or less as errors.
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Gestione inserimento dettaglio campagna
    ''' </summary>
    ''' <param name="DBdata">Connessione aperta sul DB Transaction.</param>
    ''' <param name="DBdataTran">Oggetto Transaction.</param>
    ''' <param name="ChiaveCampagna">Chiave della testata della campagna da cui recuperare i campi "validita"</param>
    ''' <param name="TipoElemento">Tipo entità 'xx' o stringa vuota.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveCampagna As Integer, TipoElemento As String, CodiceElemento As String, CategoriaElemento As String, ListaElementi As Integer, CodiceProdotto As String,
                                               Imballi As Boolean, QuantitaScaglione As Decimal, AzionePrezzo As AzionePerPrezzoDettaglioCampagna, PrezzoUnitario As Decimal, azionesconti As AzionePerPrezzoDettaglioCampagna, Sconto1 As Decimal, Sconto2 As Decimal, Sconto3 As Decimal, Sconto4 As Decimal, Sconto5 As Decimal, Sconto6 As Decimal,
                                               Sconto7 As Decimal, Sconto8 As Decimal, Sconto9 As Decimal, AzioneProAge As AzionePerPrezzoDettaglioCampagna, AzioneProCap As AzionePerPrezzoDettaglioCampagna, AzioneProNeg As AzionePerPrezzoDettaglioCampagna,
                                               ProvvigioneAgente As Decimal, ProvvigioneCapozona As Decimal, ProvvigioneNegozio As Decimal, HashGadget As Hashtable, Associazioni As String) As Integer
        Try
            ' The campaign header supplies the validity ranges and Nazione copied onto the new
            ' row. A header Chiave of 0 or less is treated as a failed lookup.
            Dim CampagnaPromo As CampagnaPromozionale = RecuperaCampagnaPromozionale(DBdata, DBdataTran, ChiaveCampagna, False)
            If CampagnaPromo.Chiave <= 0 Then
                Throw New Exception("er_RecuperaCampagnaPromozionale")
            End If

            ' inserisco lo scaglione dettaglioCampagna
            Dim TempChiaveDettaglio = InserisciDettaglioCampagna_Dati(DBdata, DBdataTran, ChiaveCampagna, 0, TipoElemento, CodiceElemento, CategoriaElemento, ListaElementi, CodiceProdotto, CampagnaPromo.ValiditaDa, CampagnaPromo.ValiditaA, CampagnaPromo.ValiditaWebDa, CampagnaPromo.ValiditaWebA,
                                                                      Imballi, QuantitaScaglione, AzionePrezzo, PrezzoUnitario, azionesconti, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9,
                                                                      AzioneProAge, AzioneProCap, AzioneProNeg, ProvvigioneAgente, ProvvigioneCapozona, ProvvigioneNegozio, CampagnaPromo.Nazione, Associazioni)
            ' Passing 0 as ChiaveDettaglio above makes the new row start its own group, with
            ' NUMEROSCAGLIONE 1 and CHIAVEDETTAGLIO equal to its own CHIAVE.
            If TempChiaveDettaglio <= 0 Then Throw New Exception("er_InserisciDettaglioCampagna_Dati")

            ' Each Hashtable entry becomes one gift row linked to the new detail key, with the
            ' entry's key and value passed unchanged. An empty table adds no gifts, and the first
            ' failed insert aborts so that the wrapping transaction can be rolled back.
            For Each GadgetInOmaggio As DictionaryEntry In HashGadget
                Dim NextChiave = InserisciGadgetInOmaggioDettaglioCampagna(DBdata, DBdataTran, ChiaveCampagna, TempChiaveDettaglio, GadgetInOmaggio.Key, GadgetInOmaggio.Value)
                If NextChiave <= 0 Then Throw New Exception("er_InserisciGadgetInOmaggioDettaglioCampagna")
            Next
            Return TempChiaveDettaglio
        Catch ex As Exception
            ' Logs under the literal "PWNET" rather than the current user, then returns -1 so the
            ' caller rolls back.
            Utility.LogRecord(ex, "PWNET")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same open, transaction and commit flow as the string-association overload above, but the
    ''' associations arrive as a set of strings and go to the transactional overload that joins
    ''' them.
    ''' </summary>
    Public Function InserisciDettaglioCampagna(ChiaveCampagna As Integer, TipoElemento As String, CodiceElemento As String, CategoriaElemento As String, ListaElementi As Integer, CodiceProdotto As String, Imballi As Boolean, QuantitaScaglione As Decimal, AzionePrezzo As AzionePerPrezzoDettaglioCampagna, PrezzoUnitario As Decimal, azionesconti As AzionePerPrezzoDettaglioCampagna, Sconto1 As Decimal, Sconto2 As Decimal, Sconto3 As Decimal, Sconto4 As Decimal, Sconto5 As Decimal, Sconto6 As Decimal, Sconto7 As Decimal, Sconto8 As Decimal, Sconto9 As Decimal, AzioneProAge As AzionePerPrezzoDettaglioCampagna, AzioneProCap As AzionePerPrezzoDettaglioCampagna, AzioneProNeg As AzionePerPrezzoDettaglioCampagna, ProvvigioneAgente As Decimal, ProvvigioneCapozona As Decimal, ProvvigioneNegozio As Decimal, HashGadget As Hashtable, Associazioni As System.Collections.Generic.HashSet(Of String)) As Integer
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBTran = DBData.BeginTransaction

            'InserisciDettagliCampagna e get chiavedettaglio
            Dim ChiaveDettaglio = InserisciDettaglioCampagna(DBData, DBTran, ChiaveCampagna, TipoElemento, CodiceElemento, CategoriaElemento, ListaElementi, CodiceProdotto, Imballi, QuantitaScaglione,
                                                             AzionePrezzo, PrezzoUnitario, azionesconti, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9,
                                                             AzioneProAge, AzioneProCap, AzioneProNeg, ProvvigioneAgente, ProvvigioneCapozona, ProvvigioneNegozio, HashGadget, Associazioni)
            If ChiaveDettaglio <= 0 Then Throw New Exception("er_InserisciDettagliCampagna")

            DBTran.Commit()
            DBData.Close()

            Return ChiaveDettaglio
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            ' Logs under "PWNET", as the other non-transactional insert does.
            Utility.LogRecord(ex, "PWNET")
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Transactional counterpart that takes the association set. It repeats the header lookup, tier
    ''' insert and gift loop of the string version, and differs in how Associazioni is built and in
    ''' logging under the current user.
    ''' </summary>
    Public Function InserisciDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveCampagna As Integer, TipoElemento As String, CodiceElemento As String, CategoriaElemento As String, ListaElementi As Integer, CodiceProdotto As String, Imballi As Boolean, QuantitaScaglione As Decimal, AzionePrezzo As AzionePerPrezzoDettaglioCampagna, PrezzoUnitario As Decimal, azionesconti As AzionePerPrezzoDettaglioCampagna, Sconto1 As Decimal, Sconto2 As Decimal, Sconto3 As Decimal, Sconto4 As Decimal, Sconto5 As Decimal, Sconto6 As Decimal, Sconto7 As Decimal, Sconto8 As Decimal, Sconto9 As Decimal, AzioneProAge As AzionePerPrezzoDettaglioCampagna, AzioneProCap As AzionePerPrezzoDettaglioCampagna, AzioneProNeg As AzionePerPrezzoDettaglioCampagna, ProvvigioneAgente As Decimal, ProvvigioneCapozona As Decimal, ProvvigioneNegozio As Decimal, HashGadget As Hashtable, Associazioni As System.Collections.Generic.HashSet(Of String)) As Integer
        Try
            Dim CampagnaPromo As CampagnaPromozionale = RecuperaCampagnaPromozionale(DBdata, DBdataTran, ChiaveCampagna, False)
            If CampagnaPromo.Chiave <= 0 Then
                Throw New Exception("er_RecuperaCampagnaPromozionale")
            End If

            ' inserisco lo scaglione dettaglioCampagna
            Dim TempChiaveDettaglio = InserisciDettaglioCampagna_Dati(DBdata, DBdataTran, ChiaveCampagna, 0, TipoElemento, CodiceElemento, CategoriaElemento, ListaElementi, CodiceProdotto, CampagnaPromo.ValiditaDa, CampagnaPromo.ValiditaA, CampagnaPromo.ValiditaWebDa, CampagnaPromo.ValiditaWebA, Imballi, QuantitaScaglione, AzionePrezzo, PrezzoUnitario, azionesconti, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, AzioneProAge, AzioneProCap, AzioneProNeg, ProvvigioneAgente, ProvvigioneCapozona, ProvvigioneNegozio, CampagnaPromo.Nazione, String.Join(",", Associazioni))
            ' The join in the call above turns the set into the stored comma list: a set holding
            ' "A" and "B" becomes "A,B" in the set's enumeration order, and an empty set becomes
            ' an empty string.
            If TempChiaveDettaglio <= 0 Then Throw New Exception("er_InserisciDettaglioCampagna_Dati")

            For Each GadgetInOmaggio As DictionaryEntry In HashGadget
                Dim NextChiave = InserisciGadgetInOmaggioDettaglioCampagna(DBdata, DBdataTran, ChiaveCampagna, TempChiaveDettaglio, GadgetInOmaggio.Key, GadgetInOmaggio.Value)
                If NextChiave <= 0 Then Throw New Exception("er_InserisciGadgetInOmaggioDettaglioCampagna")
            Next
            Return TempChiaveDettaglio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Gestione inserimento dettaglio campagna
    ''' </summary>
    ''' <param name="DBdata">Connessione aperta sul DB Transaction.</param>
    ''' <param name="DBdataTran">Oggetto Transaction.</param>
    ''' <param name="ChiaveCampagna">Chiave della testata della campagna da cui recuperare i campi "validita"</param>
    ''' <param name="TipoElemento">Tipo entità 'xx' o stringa vuota.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciDettaglioCampagna_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                    ChiaveCampagna As Integer, ChiaveDettaglio As Integer, TipoElemento As String, CodiceElemento As String, CategoriaElemento As String, ListaElementi As Integer, CodiceProdotto As String, ValiditaDa As Integer, ValiditaA As Integer, ValiditaWebDa As Integer, ValiditaWebA As Integer, Imballi As Boolean, QuantitaScaglione As Decimal, AzionePrezzo As AzionePerPrezzoDettaglioCampagna, PrezzoUnitario As Decimal,
                                                    AzioneSconti As AzionePerPrezzoDettaglioCampagna, Sconto1 As Decimal, Sconto2 As Decimal, Sconto3 As Decimal, Sconto4 As Decimal, Sconto5 As Decimal, Sconto6 As Decimal, Sconto7 As Decimal, Sconto8 As Decimal, Sconto9 As Decimal,
                                                    AzioneProAge As AzionePerPrezzoDettaglioCampagna, AzioneProCap As AzionePerPrezzoDettaglioCampagna, AzioneProNeg As AzionePerPrezzoDettaglioCampagna, ProvvigioneAgente As Decimal, ProvvigioneCapozona As Decimal, ProvvigioneNegozio As Decimal, Nazione As Integer, Associazioni As String) As Integer
        Dim sSQL As String
        Dim Chiave As Integer
        Dim NumeroScaglione As Integer
        Try
            ' Keys start at 1 when the table is empty.
            Chiave = 1
            ' The next key is the current maximum plus one, read inside the caller's transaction.
            sSQL = "SELECT MAX(CHIAVE) FROM dt_promo_dett"
            Dim cmdCMax As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Appending "" turns a null or DBNull scalar from an empty table into an empty string,
            ' which leaves Chiave at 1.
            Dim ChiaveMax As String = cmdCMax.ExecuteScalar & ""
            If ChiaveMax.Trim <> "" Then Chiave = Integer.Parse(ChiaveMax) + 1

            ' A ChiaveDettaglio of 0 or less starts a new group at tier 1.
            NumeroScaglione = 1
            ' When adding to an existing group, the tier number continues from the group's
            ' highest, so tiers 1 and 2 already present give 3. A group with no rows still gets 1.
            If ChiaveDettaglio > 0 Then
                sSQL = "SELECT MAX(NUMEROSCAGLIONE) FROM dt_promo_dett"
                sSQL &= " WHERE CHIAVEDETTAGLIO=" & ChiaveDettaglio
                cmdCMax = New OdbcCommand(sSQL, DBdata, DBdataTran)
                Dim cont As String = cmdCMax.ExecuteScalar & ""
                If cont.Trim <> "" Then NumeroScaglione = Integer.Parse(cont) + 1
            End If

            'inserisco i dati
            sSQL = "INSERT INTO dt_promo_dett (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            sSQL &= "CHIAVE,CHIAVECAMPAGNA,CHIAVEDETTAGLIO,TIPOENTITA,CODICEENTITA,CATEGORIAELEMENTO,LISTAELEMENTI,CODICEPRODOTTO,VALIDITADA,VALIDITAA,VALIDITAWEBDA,VALIDITAWEBA,"
            sSQL &= "IMBALLI,NUMEROSCAGLIONE,QUANTITASCAGLIONE,AZIONEPREZZO,PREZZOUNITARIO,AZIONESCONTI,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,"
            sSQL &= "AZIONEPROAGE,AZIONEPROCAP,AZIONEPRONEG,PROVVIGIONEAGENTE,PROVVIGIONECAPOZONA,PROVVIGIONENEGOZIO,NAZIONE,ASSOCIAZIONI)"
            ' INUSE, USERINUSE and PRGINUSE start cleared and STATO is written empty, while PWDATA
            ' takes the database's current timestamp.
            sSQL &= " VALUES(0,'','',"
            sSQL &= "CURRENT_TIMESTAMP,?,?,"
            ' DITTA comes from the logged-in company and goes through Utility.ValidateString like
            ' the other text values.
            sSQL &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.NoSpace) & "','',"
            sSQL &= Chiave & ","
            sSQL &= ChiaveCampagna & ","
            ' The first tier of a group points CHIAVEDETTAGLIO at its own key, which is the value
            ' RecuperaScaglioniDettaglioCampagna later filters on.
            If ChiaveDettaglio > 0 Then
                sSQL &= ChiaveDettaglio & ","
            Else
                sSQL &= Chiave & ","
            End If
            ' Appending "" makes a Nothing argument act as an empty string before validation.
            sSQL &= "'" & Utility.ValidateString(TipoElemento & "", TelnoVan.TelnoVan.MatchType.NoSpace) & "',"
            sSQL &= "'" & Utility.ValidateString(CodiceElemento & "", TelnoVan.TelnoVan.MatchType.NoSpace) & "',"
            sSQL &= "'" & Utility.ValidateString(CategoriaElemento & "", TelnoVan.TelnoVan.MatchType.NoSpace) & "',"
            sSQL &= ListaElementi & ","
            sSQL &= "'" & Utility.ValidateString(CodiceProdotto & "", TelnoVan.TelnoVan.MatchType.NoSpace) & "',"
            sSQL &= ValiditaDa & ","
            sSQL &= ValiditaA & ","
            sSQL &= ValiditaWebDa & ","
            sSQL &= ValiditaWebA & ","
            sSQL &= Utility.Convert_BooleanToInt(Imballi) & ","
            sSQL &= NumeroScaglione & ","
            ' Decimals are rounded to six places, and any comma from culture formatting becomes a
            ' dot so SQL reads a decimal literal. 12.3456789 becomes 12.345679, which prints as
            ' "12,345679" under a comma culture and is sent as 12.345679.
            sSQL &= Round(QuantitaScaglione, 6).ToString.Replace(",", ".") & ","
            ' The enum values are concatenated as their numeric values.
            sSQL &= AzionePrezzo & ","
            sSQL &= Round(PrezzoUnitario, 6).ToString.Replace(",", ".") & ","
            sSQL &= AzioneSconti & ","
            sSQL &= Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            sSQL &= Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            sSQL &= Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            sSQL &= Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            sSQL &= Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            sSQL &= Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            sSQL &= Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            sSQL &= Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            sSQL &= Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            sSQL &= AzioneProAge & ","
            sSQL &= AzioneProCap & ","
            sSQL &= AzioneProNeg & ","
            sSQL &= Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            sSQL &= Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            sSQL &= Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & ","
            ' Nazione comes from the campaign header, and the closing placeholder receives the
            ' associations.
            sSQL &= Nazione & ",?)"

            Dim cmdCommand As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' These three parameters follow the placeholder order in the SQL. Reordering one side
            ' without the other swaps the stored values.
            cmdCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmdCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmdCommand.Parameters.AddWithValue("ASSOCIAZIONI", Associazioni & "")
            ' Exactly one inserted row is expected. Any other count is logged and reported as -1.
            If cmdCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciDettagliCampagna")

            ' Returns the new row's key, which the callers use as the detail key for the gift
            ' rows.
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region

#Region "UPDATE DATI (SINCRONO)"
    ''' <summary>
    ''' Gestione update dettaglio campagna
    ''' </summary>
    ''' <param name="ChiaveDettaglio">Chiave del dettaglioCampagna da cui prendere i dati del riferimento.</param>
    ''' <param name="TipoElemento">Tipo entità 'xx' o stringa vuota.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaDettaglioCampagna(ChiaveDettaglio As Integer, TipoElemento As String, CodiceElemento As String, CategoriaElemento As String, ListaElementi As Integer, CodiceProdotto As String, Imballi As Boolean, Associazioni As Generic.HashSet(Of String)) As Boolean
        ' Opens a connection with its own transaction and commits only when the update reports
        ' success.
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBTran = DBData.BeginTransaction

            ' The association set is joined into one comma-separated string, the same format
            ' written at insert and searched with the comma-wrapped LIKE.
            If Not ModificaDettaglioCampagna(DBData, DBTran, ChiaveDettaglio, TipoElemento, CodiceElemento, CategoriaElemento, ListaElementi, CodiceProdotto, Imballi, String.Join(",", Associazioni)) Then
                Throw New Exception("er_ModificaDettaglioCampagna_" & ChiaveDettaglio)
            End If

            DBTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            ' Logs under "PWNET" and returns False after the rollback.
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Gestione update dettaglio campagna
    ''' </summary>
    ''' <param name="DBdata">Connessione aperta sul DB Transaction.</param>
    ''' <param name="DBdataTran">Oggetto Transaction.</param>
    ''' <param name="ChiaveDettaglio">Chiave del dettaglioCampagna da cui prendere i dati del riferimento.</param>
    ''' <param name="TipoElemento">Tipo entità 'xx' o stringa vuota.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaDettaglioCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveDettaglio As Integer, TipoElemento As String, CodiceElemento As String, CategoriaElemento As String, ListaElementi As Integer, CodiceProdotto As String, Imballi As Boolean, Associazioni As Generic.HashSet(Of String)) As Boolean
        ' Works on the caller's connection and transaction and leaves commit or rollback to the
        ' caller. A False result becomes a logged exception and is returned as False.
        Try
            If Not ModificaDettaglioCampagna(DBdata, DBdataTran, ChiaveDettaglio, TipoElemento, CodiceElemento, CategoriaElemento, ListaElementi, CodiceProdotto, Imballi, String.Join(",", Associazioni)) Then
                Throw New Exception("er_ModificaDettaglioCampagna_" & ChiaveDettaglio)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' String-association variant with the same open, transaction, commit-on-success and rollback
    ''' pattern. It passes the associations through unchanged and logs under the current user.
    ''' </summary>
    Public Function ModificaDettaglioCampagna(ChiaveDettaglio As Integer, TipoElemento As String, CodiceElemento As String, CategoriaElemento As String, ListaElementi As Integer, CodiceProdotto As String, Imballi As Boolean, Associazioni As String) As Boolean
        Dim DBData As New OdbcConnection(Login.DBAziendaString)
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.Open()
            DBTran = DBData.BeginTransaction

            If Not ModificaDettaglioCampagna(DBData, DBTran, ChiaveDettaglio, TipoElemento, CodiceElemento, CategoriaElemento, ListaElementi, CodiceProdotto, Imballi, Associazioni) Then
                Throw New Exception("er_ModificaDettaglioCampagna_" & ChiaveDettaglio)
            End If

            DBTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            ' On failure the transaction is rolled back before logging, so no partial update
            ' remains.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
