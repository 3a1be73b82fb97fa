' Reads and writes product data in two tables: an_prod_pagg holds field/value pairs per product
' and company, and an_prod_ref holds product references matched by product code, element code and
' validity range. Most operations come in pairs. An overload without a connection opens one from
' Login.DBAziendaString (and, for writes, a transaction), delegates to the overload taking DBdata
' and DBdataTran, then commits or rolls back. The ByRef write overloads never commit, so several
' calls can share one caller's transaction. Every method catches its own exceptions, logs them
' with Utility.LogRecord and reports failure as False, Nothing or an empty string instead of
' throwing.
Imports System.Data.Odbc

Imports TelnoVan.Extensions

Partial Public Class FunzioniProdotti


#Region "Parametri Aggiuntivi Prodotti"

    ''' <summary>
    ''' Inserisce un parametro aggiuntivo associato ad un prodotto
    ''' </summary>
    ''' <param name="DBdata">riferimento a connessione dati aperta esternamente</param>
    ''' <param name="DBdataTran">riferimento a transazione gia aperta</param>
    ''' <param name="CodiceProdotto">codice prodotto</param>
    ''' <param name="Campo">campo</param>
    ''' <param name="Valore">valore</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciParametriAggiuntivi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal Campo As String, ByVal Valore As String) As Boolean


        ' Runs inside the caller's connection and transaction and never commits; a failure is
        ' logged here and reported as False, so the caller decides whether to roll back.
        Try

            Dim StringaSql As String
            ' INUSE, USERINUSE and PRGINUSE are written as 0 and empty strings, and STATO as an
            ' empty string; an empty STATO is what RiallineaParaAggiuntiviProdDaGriglia selects,
            ' so a new row can be copied at once.
            StringaSql = "INSERT INTO an_prod_pagg (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEPRODOTTO,CAMPO,VALORE)"
            StringaSql &= " VALUES(0,'','',"
            ' PWDATA takes the database's CURRENT_TIMESTAMP; the two ? placeholders fill PWUTENTE
            ' and PWPROGRAMMA and are bound below by position.
            StringaSql &= "CURRENT_TIMESTAMP,?,?,"
            ' Company, product code, field and value are embedded as quoted literals after passing
            ' through Utility.ValidateString with PLAIN_TEXT; the empty literal in between fills
            ' STATO.
            StringaSql &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.PLAIN_TEXT) & "',"
            StringaSql &= "'',"
            StringaSql &= "'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.PLAIN_TEXT) & "',"
            StringaSql &= "'" & Utility.ValidateString(Campo, TelnoVan.TelnoVan.MatchType.PLAIN_TEXT) & "',"
            StringaSql &= "'" & Utility.ValidateString(Valore, TelnoVan.TelnoVan.MatchType.PLAIN_TEXT) & "')"

            Dim DBCmd As New OdbcCommand(StringaSql, DBdata, DBdataTran)
            ' ODBC binds ? markers by position, not by name, so these two AddWithValue calls must
            ' stay in the same order as the placeholders; appending "" turns a Nothing login value
            ' into an empty string.
            DBCmd.Parameters.AddWithValue("@utente", Login.Utente & "")
            DBCmd.Parameters.AddWithValue("@programma", Login.ApplicazioneDelTab & "")

            ' Zero affected rows counts as a failure: the thrown exception goes to the local
            ' Catch, is logged, and the method returns False.
            If DBCmd.ExecuteNonQuery() <= 0 Then Throw New Exception("er_inserisciparametroaggiuntivo")

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Elimina i parametri aggiuntivi associati ad un prodotto
    ''' </summary>
    ''' <param name="CodiceProdotto">codice prodotto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaParametriAggiuntivi(ByVal CodiceProdotto As String) As Boolean

        ' Opens its own connection and transaction so the deletion commits on its own; use the
        ' ByRef overload when the delete must join a larger transaction.
        Dim DBdata As New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The inner overload logs its own error and returns False; throwing here routes
            ' control to the Catch so the transaction is rolled back, so one failure produces two
            ' log entries.
            If Not EliminaParametriAggiuntivi(DBdata, DBdataTran, CodiceProdotto) Then Throw New Exception("er_AnnullaParametriAggiuntivi")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            ' DBdataTran stays Nothing if Open or BeginTransaction failed, so the rollback is
            ' skipped in that case.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' On the success path the connection was already closed after Commit, and the State
            ' check avoids closing it twice.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Elimina i parametri aggiuntivi associati ad un prodotto
    ''' </summary>
    ''' <param name="DBdata">riferimento a connessione dati aperta esternamente</param>
    ''' <param name="DBdataTran">riferimento a transazione gia aperta</param>
    ''' <param name="CodiceProdotto">codice prodotto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaParametriAggiuntivi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As Boolean



        Try

            ' Each StringCollection entry is one condition handed to Utility.DeleteRecord; the
            ' rows matched are those of the current company and this product, whatever their
            ' STATO.
            Dim WhereCollection As New Collections.Specialized.StringCollection()

            WhereCollection.Add("DITTA='" & Utility.ValidateString(Login.Azienda & "", TelnoVan.TelnoVan.MatchType.PLAIN_TEXT) & "'")
            WhereCollection.Add("CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto & "", TelnoVan.TelnoVan.MatchType.PLAIN_TEXT) & "'")

            ' Only a negative result is treated as failure, so a product with no extra parameters
            ' (zero rows deleted) still returns True.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_pagg", WhereCollection, True) < 0 Then Throw New Exception("er_eliminaparametriaggiuntivi")

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Annulla i parametri aggiuntivi associati ad un prodotto
    ''' </summary>
    ''' <param name="CodiceProdotto">codice prodotto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AnnullaParametriAggiuntivi(ByVal CodiceProdotto As String) As Boolean

        ' Follows the same open, begin, delegate and commit sequence as the delete wrapper, with a
        ' rollback if the flagging fails.
        Dim DBdata As New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' A False from the inner overload becomes an exception so the Catch rolls back
            ' whatever was already updated.
            If Not AnnullaParametriAggiuntivi(DBdata, DBdataTran, CodiceProdotto) Then Throw New Exception("er_AnnullaParametriAggiuntivi")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Annulla i parametri aggiuntivi associati ad un prodotto
    ''' </summary>
    ''' <param name="DBdata">riferimento a connessione dati aperta esternamente</param>
    ''' <param name="DBdataTran">riferimento a transazione gia aperta</param>
    ''' <param name="CodiceProdotto">codice prodotto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AnnullaParametriAggiuntivi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As Boolean



        Try

            ' Selects the same rows as the deletion: current company and this product.
            Dim WhereCollection As New Collections.Specialized.StringCollection()

            WhereCollection.Add("DITTA='" & Utility.ValidateString(Login.Azienda & "", TelnoVan.TelnoVan.MatchType.PLAIN_TEXT) & "'")
            WhereCollection.Add("CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto & "", TelnoVan.TelnoVan.MatchType.PLAIN_TEXT) & "'")

            ' Instead of removing rows, writes "A" into STATO; the realignment select only reads
            ' rows with an empty STATO, so flagged rows stop being copied until restored.
            If Utility.SetFlag(DBdata, DBdataTran, "an_prod_pagg", "A", "STATO", WhereCollection) < 0 Then Throw New Exception("er_annullaparametroaggiuntivo")

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Ripristina i parametri aggiuntivi associati ad un prodotto
    ''' </summary>
    ''' <param name="CodiceProdotto">codice prodotto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RipristinaParametriAggiuntivi(ByVal CodiceProdotto As String) As Boolean

        Dim DBdata As New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' A False from the inner overload becomes an exception so the Catch rolls back
            ' whatever was already updated.
            If Not RipristinaParametriAggiuntivi(DBdata, DBdataTran, CodiceProdotto) Then Throw New Exception("er_RipristinaParametriAggiuntivi")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function

    ''' <summary>
    ''' Ripristina i parametri aggiuntivi associati ad un prodotto
    ''' </summary>
    ''' <param name="DBdata">riferimento a connessione dati aperta esternamente</param>
    ''' <param name="DBdataTran">riferimento a transazione gia aperta</param>
    ''' <param name="CodiceProdotto">codice prodotto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RipristinaParametriAggiuntivi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String)



        Try

            Dim WhereCollection As New Collections.Specialized.StringCollection()

            WhereCollection.Add("DITTA='" & Utility.ValidateString(Login.Azienda & "", TelnoVan.TelnoVan.MatchType.PLAIN_TEXT) & "'")
            WhereCollection.Add("CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto & "", TelnoVan.TelnoVan.MatchType.PLAIN_TEXT) & "'")

            ' Writes an empty STATO back, the value the realignment select looks for, so restored
            ' rows become copyable again; only a negative result counts as failure.
            If Utility.SetFlag(DBdata, DBdataTran, "an_prod_pagg", "", "STATO", WhereCollection) < 0 Then Throw New Exception("er_annullaparametroaggiuntivo")

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function


    ''' <summary>
    ''' Allinea parametri aggiuntivi prodotto in griglia
    ''' </summary>
    ''' <param name="CodiceProdotto">Codice Prodotto da allineare</param>
    ''' <returns></returns>
    ''' <remarks>aggiorna i parametri aggiuntivi prodotto associati ad uno specifico prodotto prelevando dalla griglia del prodotto gli altri prodotti associati e ricopiando</remarks>
    Public Function RiallineaParaAggiuntiviProdDaGriglia(ByVal CodiceProdotto As String) As Boolean

        ' All deletes and inserts across the grid run in this one transaction, so a failure on any
        ' product rolls back the whole realignment.
        Dim DBdata As New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not RiallineaParaAggiuntiviProdDaGriglia(DBdata, DBdataTran, CodiceProdotto) Then Throw New Exception("er_RiallineaParaAggiuntiviProdDaGriglia")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try

    End Function


    ''' <summary>
    ''' Allinea parametri aggiuntivi prodotto in griglia
    ''' </summary>
    ''' <param name="CodiceProdotto">Codice Prodotto da allineare</param>
    ''' <param name="DBdata">Riferimento a DBData aperto nella funzione chiamante</param>
    ''' <param name="DBdataTran">Riferimento a Transazione aperta nella funzione chiamante</param>
    ''' <returns></returns>
    ''' <remarks>aggiorna i parametri aggiuntivi prodotto associati ad uno specifico prodotto prelevando dalla griglia del prodotto gli altri prodotti associati e ricopiando</remarks>
    Public Function RiallineaParaAggiuntiviProdDaGriglia(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String) As Boolean

        Try

            Dim datiProdotto As Prodotto = PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)

            ' A Codice different from the requested one is taken as not found and ends in False.
            If datiProdotto.Codice <> CodiceProdotto Then Throw New Exception("er_PrelevaProdotto")

            ' If() maps a Nothing CodiceGriglia to ""; a product without a grid code has nothing
            ' to align and returns True without touching any row.
            If (If(datiProdotto.CodiceGriglia, "").Trim <> "") Then

                ' The products returned for the two part codes form the target list; the source
                ' product itself may be among them and is skipped later.
                Dim listaAltriProdotti = Me.RecuperaListaProdottiDaCodiceParte(DBdata, DBdataTran, datiProdotto.CodiceParte1, datiProdotto.CodiceParte2)

                If Not RiallineaParaAggiuntiviProdDaGriglia(DBdata, DBdataTran, CodiceProdotto, listaAltriProdotti) Then Throw New Exception("er_RiallineaParaAggiuntiviProdDaGriglia")

            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function


    ''' <summary>
    ''' Allinea parametri aggiuntivi prodotto in griglia
    ''' </summary>
    ''' <param name="CodiceProdotto">Codice Prodotto da allineare</param>
    ''' <param name="DBdata">Riferimento a DBData aperto nella funzione chiamante</param>
    ''' <param name="DBdataTran">Riferimento a Transazione aperta nella funzione chiamante</param>
    ''' <param name="ListaProdottiDaGriglia">Elenco dei Prodotti dalla Griglia</param>
    ''' <returns></returns>
    ''' <remarks>aggiorna i parametri aggiuntivi prodotto associati ad uno specifico prodotto prelevando dalla griglia del prodotto gli altri prodotti associati e ricopiando</remarks>
    Public Function RiallineaParaAggiuntiviProdDaGriglia(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal ListaProdottiDaGriglia As ArrayList) As Boolean


        ' Copies the source product's active extra parameters onto every other product in
        ' ListaProdottiDaGriglia, within the caller's transaction.
        Try

            Dim StringaSql As String
            ' Reads the source rows once, before any deletion, so every target gets the same
            ' snapshot; STATO='' restricts the copy to rows that are not flagged.
            StringaSql = "SELECT * FROM an_prod_pagg WHERE DITTA=? AND STATO='' AND CODICEPRODOTTO=?"
            Dim DBCmd As New OdbcCommand(StringaSql, DBdata, DBdataTran)
            DBCmd.Parameters.AddWithValue("@ditta", Login.Azienda & "")
            DBCmd.Parameters.AddWithValue("@codiceprodotto", CodiceProdotto & "")
            Dim DBDa As New OdbcDataAdapter(DBCmd)
            Dim tabellaCopiaOriginale As New DataTable
            DBDa.Fill(tabellaCopiaOriginale)

            ' Example: source P1 has two active rows and the list holds P1, P2 and P3. P1 is
            ' skipped, while P2 and P3 each lose all their rows and then receive two inserts,
            ' ending with exactly P1's active set.
            For Each prodottoDaGriglia As FunzioniProdotti.Prodotto In ListaProdottiDaGriglia

                ' Skipping the source leaves its own rows, including flagged ones, untouched.
                If prodottoDaGriglia.Codice <> CodiceProdotto Then

                    ' The delete ignores STATO, so a target's flagged rows are removed too and
                    ' only the copied active rows remain.
                    If Not Me.EliminaParametriAggiuntivi(DBdata, DBdataTran, prodottoDaGriglia.Codice) Then Throw New Exception("er_EliminaParametriAggiuntivi")

                    For Each row In tabellaCopiaOriginale.Rows

                        ' The DataRow values are Objects passed to String parameters and converted
                        ' implicitly; each insert stamps the target with the current user and
                        ' program, not the source's.
                        If Not Me.InserisciParametriAggiuntivi(DBdata, DBdataTran, prodottoDaGriglia.Codice, row("CAMPO"), row("VALORE")) Then Throw New Exception("er_InserisciParametriAggiuntivi")

                    Next

                End If

            Next

            ' Earlier deletes and inserts are not undone here; if a later step fails, the caller's
            ' rollback undoes them.
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

#End Region

#Region "Referenze Prodotto"

    ''' <summary>
    ''' Riempie la struttura dell'al referenza prodotto
    ''' </summary>
    ''' <param name="DBRead">datareader posizionato sul record</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaReferenzaProdotto(ByRef DBRead As IDataReader) As ReferenzaProdotto

        ' Copies the current reader row into a new ReferenzaProdotto, so the caller must already
        ' have called Read; any cast or parse failure is logged and yields Nothing, which the
        ' callers return as is.
        Try

            Dim Struttura As New ReferenzaProdotto

            Struttura.Ditta = DBRead.Item("DITTA")
            Struttura.Stato = DBRead.Item("STATO")
            Struttura.Chiave = DBRead.Item("CHIAVE")
            Struttura.CodiceProdotto = DBRead.Item("CODICEPRODOTTO")
            Struttura.CodiceElemeto = DBRead.Item("CODICEELEMENTO")
            Struttura.CodiceReferenzaProdotto = DBRead.Item("CODICEREFERENZAPRODOTTO")
            Struttura.UMElemento = DBRead.Item("UMREFERENZA")
            Struttura.RapportoUM = DBRead.Item("RAPPORTOUM")
            Struttura.DescrizioneReferenzaProdotto = DBRead.Item("DESCRIZIONEREFERENZAPRODOTTO")
            Struttura.LottoMinimo = DBRead.Item("LOTTOMINIMO")

            ' UTILIZZAMULTIPLILOTTOMIN may be NULL or blank; concatenating "" turns DBNull into an
            ' empty string, and in that case the flag stays False.
            Struttura.UtilizzaMultipliLottoMin = False

            If (DBRead.Item("UTILIZZAMULTIPLILOTTOMIN") & "").Trim <> "" Then

                ' Boolean.Parse accepts only "True" or "False" (any case, surrounding spaces
                ' allowed); any other text throws, and the whole structure comes back as Nothing.
                Struttura.UtilizzaMultipliLottoMin = Boolean.Parse(DBRead.Item("UTILIZZAMULTIPLILOTTOMIN"))

            End If

            Struttura.TariffaDoganale = DBRead.Item("TARIFFADOGANALE")
            Struttura.Etichette = DBRead.Item("ETICHETTE")
            Struttura.ValiditaDa = DBRead.Item("VALIDITADA")
            Struttura.ValiditaA = DBRead.Item("VALIDITAA")
            Struttura.TipoReferenza = DBRead.Item("TIPOREFERENZA")
            Struttura.DescrizioneAggiuntiva = DBRead.Item("DESCRIZIONEAGGIUNTIVA")

            Return Struttura

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Recupera i dati dell'al referenza prodotto
    ''' </summary>
    ''' <param name="Chiave">chiave della referenza</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaReferenza(ByVal Chiave As Integer) As ReferenzaProdotto

        Dim DBdata As New OdbcConnection()

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            ' Passing Nothing as the transaction makes the inner overload build its command
            ' without one.
            Dim Struttura As ReferenzaProdotto = RecuperaReferenza(DBdata, Nothing, Chiave)

            DBdata.Close()

            Return Struttura

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Recupera i dati dell'al referenza prodotto
    ''' </summary>
    ''' <param name="DBdata">riferimento a connessione dati aperta esternamente</param>
    ''' <param name="Chiave">chiave della referenza</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaReferenza(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ReferenzaProdotto

        Try

            ' Serves callers that hold a connection but no transaction.
            Return RecuperaReferenza(DBdata, Nothing, Chiave)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Recupera i dati dell'al referenza prodotto
    ''' </summary>
    ''' <param name="DBdata">>riferimento a connessione dati aperta esternamente</param>
    ''' <param name="DBdataTran">>riferimento a transazione gia aperta</param>
    ''' <param name="Chiave">chiave della referenza</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaReferenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As ReferenzaProdotto

        ' Returns an empty ReferenzaProdotto, not Nothing, when no row has this CHIAVE; Nothing
        ' means an error was logged.
        Try

            Dim Struttura As New ReferenzaProdotto

            Dim StringaSql As String
            StringaSql = "SELECT * FROM an_prod_ref WHERE CHIAVE=" & Chiave

            Dim DBCmd As OdbcCommand = Nothing

            ' The command gets the transaction only when one was supplied, so the same body serves
            ' every overload that passes Nothing.
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(StringaSql, DBdata)
            Else
                DBCmd = New OdbcCommand(StringaSql, DBdata, DBdataTran)
            End If

            Dim DBDa As New OdbcDataAdapter(DBCmd)
            Dim DBData_table As New DataTable
            ' The rows are buffered in a DataTable and read through CreateDataReader, so
            ' RiempiStrutturaReferenzaProdotto works on an IDataReader without an open database
            ' reader.
            DBDa.Fill(DBData_table)

            Dim DBRead As IDataReader = DBData_table.CreateDataReader
            ' Each row overwrites Struttura, so if more than one row matched, the last one read is
            ' returned.
            While DBRead.Read

                Struttura = RiempiStrutturaReferenzaProdotto(DBRead)

            End While
            DBRead.Close()

            Return Struttura

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Recupera i dati dell'al referenza prodotto
    ''' </summary>
    ''' <param name="CodiceProdotto">codice prodotto</param>
    ''' <param name="CodiceElemento">codice elemento</param>
    ''' <param name="ValiditaAl">data della validita</param>
    ''' <returns>ReferenzaProdotto</returns>
    ''' <remarks></remarks>
    Public Function RecuperaReferenza(ByVal CodiceProdotto As String, ByVal CodiceElemento As String, ByVal ValiditaAl As Integer) As ReferenzaProdotto

        Dim DBdata As New OdbcConnection()


        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Struttura As ReferenzaProdotto

            Struttura = RecuperaReferenza(DBdata, Nothing, CodiceProdotto, CodiceElemento, ValiditaAl)

            DBdata.Close()

            Return Struttura

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Recupera i dati dell'al referenza prodotto
    ''' </summary>
    ''' <param name="DBdata">riferimento a connessione dati aperta esternamente</param>
    ''' <param name="CodiceProdotto">codice prodotto</param>
    ''' <param name="CodiceElemento">codice elemento</param>
    ''' <param name="ValiditaAl">data della validita</param>
    ''' <returns>ReferenzaProdotto</returns>
    ''' <remarks></remarks>
    Public Function RecuperaReferenza(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal CodiceElemento As String, ByVal ValiditaAl As Integer) As ReferenzaProdotto

        Try

            Return RecuperaReferenza(DBdata, Nothing, CodiceProdotto, CodiceElemento, ValiditaAl)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Recupera i dati dell'al referenza prodotto
    ''' </summary>
    ''' <param name="DBdata">riferimento a connessione dati aperta esternamente</param>
    ''' <param name="DBdataTran">riferimento a transazione gia aperta</param>
    ''' <param name="CodiceProdotto">codice prodotto</param>
    ''' <param name="CodiceElemento">codice elemento</param>
    ''' <param name="ValiditaAl">data della validita</param>
    ''' <returns>ReferenzaProdotto</returns>
    ''' <remarks></remarks>
    Public Function RecuperaReferenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceElemento As String, ByVal ValiditaAl As Integer) As ReferenzaProdotto


        ' Looks up the reference for a product and element valid at ValiditaAl, and falls back to
        ' the product's generic reference (empty CODICEELEMENTO) when none exists for the element.
        Try

            Dim Struttura As New ReferenzaProdotto

            Dim StringaSql As String
            StringaSql = "SELECT * FROM an_prod_ref"
            ' DITTA accepts NULL, empty or the current company, so rows without a company match
            ' for every company; the ? is bound to Login.Azienda below.
            StringaSql &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            StringaSql &= " AND CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.PLAIN_TEXT) & "'"
            StringaSql &= " AND CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.PLAIN_TEXT) & "'"
            ' Both bounds are inclusive. With ValiditaAl = 150, a row valid from 100 to 200
            ' matches, one from 151 to 300 does not, and one ending at exactly 150 still does.
            StringaSql &= " AND VALIDITADA<=" & ValiditaAl
            StringaSql &= " AND VALIDITAA>=" & ValiditaAl

            Dim DBCmd As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(StringaSql, DBdata)
            Else
                DBCmd = New OdbcCommand(StringaSql, DBdata, DBdataTran)
            End If
            DBCmd.Parameters.AddWithValue("@ditta", Login.Azienda & "")

            Dim DBDa As New OdbcDataAdapter(DBCmd)
            Dim DBData_table As New DataTable
            DBDa.Fill(DBData_table)

            ' The second query runs only when the element-specific one found nothing, so an
            ' element row always takes precedence over the generic one.
            If DBData_table.Rows.Count > 0 Then

                Dim DBRead As IDataReader = DBData_table.CreateDataReader
                ' Exit While keeps the first row only; with no ORDER BY, the database decides
                ' which of several matches comes first.
                While DBRead.Read

                    Struttura = RiempiStrutturaReferenzaProdotto(DBRead)
                    Exit While

                End While
                DBRead.Close()

            Else


                ' Uses the same filter with CODICEELEMENTO='' to select the product's generic
                ' reference.
                StringaSql = "SELECT * FROM an_prod_ref"
                StringaSql &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                StringaSql &= " AND CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.PLAIN_TEXT) & "'"
                StringaSql &= " AND CODICEELEMENTO=''"
                StringaSql &= " AND VALIDITADA<=" & ValiditaAl
                StringaSql &= " AND VALIDITAA>=" & ValiditaAl

                ' The new command needs its own parameter; the one added to the first command does
                ' not carry over.
                If DBdataTran Is Nothing Then
                    DBCmd = New OdbcCommand(StringaSql, DBdata)
                Else
                    DBCmd = New OdbcCommand(StringaSql, DBdata, DBdataTran)
                End If
                DBCmd.Parameters.AddWithValue("@ditta", Login.Azienda & "")

                DBDa = New OdbcDataAdapter(DBCmd)
                DBData_table = New DataTable
                DBDa.Fill(DBData_table)

                Dim DBRead As IDataReader = DBData_table.CreateDataReader
                While DBRead.Read

                    Struttura = RiempiStrutturaReferenzaProdotto(DBRead)
                    Exit While

                End While
                DBRead.Close()

            End If


            ' If neither query matched, Struttura is still the empty instance created at the
            ' start.
            Return Struttura

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Opens a connection, delegates and returns the reference code; the Finally closes the
    ''' connection after the return value has been computed.
    ''' </summary>
    Public Function RecuperaPenultimaReferenza(ByVal CodiceProdotto As String, ByVal CodiceElemento As String) As String

        Dim dbData As New OdbcConnection

        Try

            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            Return RecuperaPenultimaReferenza(dbData, CodiceProdotto, CodiceElemento)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        Finally

            If dbData.State <> ConnectionState.Closed Then dbData.Close()

        End Try


    End Function


    ''' <summary>
    ''' Returns the CODICEREFERENZAPRODOTTO of the active (STATO='') reference with the
    ''' second-highest VALIDITAA for this product and element, or an empty string when there is
    ''' none.
    ''' </summary>
    Public Function RecuperaPenultimaReferenza(ByRef DBData As OdbcConnection, ByVal CodiceProdotto As String, ByVal CodiceElemento As String) As String

        Try

            ' The trailing space after DESC separates the paging clause appended below.
            Dim StrSQL As String = "SELECT * FROM an_prod_ref WHERE CODICEPRODOTTO ='" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.PLAIN_TEXT) & "' AND STATO = '' AND CODICEELEMENTO = '" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.PLAIN_TEXT) & "' ORDER BY VALIDITAA DESC "

            ' Both branches skip one row and take the next. For rows ending at 300, 200 and 100,
            ' the one ending at 200 is returned. For any other DBType nothing is appended, so all
            ' matches come back and a value is returned only when exactly one row exists.
            Select Case Login.DBType
                Case TelnoVan.TelnoVan.DBType.MySQL
                    StrSQL &= "LIMIT 1 OFFSET 1"
                Case TelnoVan.TelnoVan.DBType.MSSQL
                    StrSQL &= "OFFSET 1 ROW FETCH NEXT 1 ROW ONLY"
            End Select

            Dim DBCmd As New OdbcCommand(StrSQL, DBData)

            Dim DBAdapter As New OdbcDataAdapter(DBCmd)

            Dim DBTable As New DataTable

            DBAdapter.Fill(DBTable)

            Dim dtRowEnum As IEnumerator(Of DataRow) = DBTable.Rows.GetEnumerator

            ' With paging, a single row means at least two references exist; zero rows (one
            ' reference or none) falls through to the empty string.
            If DBTable.Rows.Count = 1 Then

                dtRowEnum.MoveNext()

                ' The Object value is converted implicitly to the String return type.
                Return dtRowEnum.Current.Item("CODICEREFERENZAPRODOTTO")


            End If


            Return ""

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return ""

        End Try


    End Function

    ''' <summary>
    ''' Recupera i dati dell'al referenza prodotto
    ''' </summary>
    ''' <param name="CodiceProdotto">codice prodotto</param>
    ''' <param name="CodiceElemento">codice elemento</param>
    ''' <param name="ValiditaDa">data della validita</param>
    ''' <param name="ValiditaAl">data della validita</param>
    ''' <returns>ReferenzaProdotto</returns>
    ''' <remarks></remarks>
    Public Function RecuperaReferenza(ByVal CodiceProdotto As String, ByVal CodiceElemento As String, ByVal ValiditaDa As Integer, ByVal ValiditaAl As Integer) As ReferenzaProdotto

        ' Opens its own connection and delegates with both validity bounds and no transaction.
        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Struttura As ReferenzaProdotto
            Struttura = RecuperaReferenza(DBdata, Nothing, CodiceProdotto, CodiceElemento, ValiditaDa, ValiditaAl)

            DBdata.Close()

            Return Struttura

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    'Recupera referenza prodotto
    Public Function RecuperaReferenza(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal CodiceElemento As String, ByVal ValiditaDa As Integer, ByVal ValiditaAl As Integer) As ReferenzaProdotto


        Try

            ' Passes Nothing as the transaction, as the other overloads without one do.
            Return RecuperaReferenza(DBdata, Nothing, CodiceProdotto, CodiceElemento, ValiditaDa, ValiditaAl)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

#End Region
End Class
