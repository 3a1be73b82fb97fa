' Completes receiving-list rows by inserting one checked pick for each row's unfinished quantity,
' linked to a placeholder lot when the product needs lot tracking. It also finds the list tied to
' a transport DDT key, sets the ESPORTATAMODULA flag on a list, and loads rows from
' dt_maga_list_rows into RigaListaMovimentazione objects. Overloads that take no connection open
' their own from Login.DBAziendaString and pass a null transaction to the overload that does the
' work. The ListaMovimentazione completion flow instead runs the whole list in one transaction
' that it commits or rolls back. Errors are logged with Utility.LogRecord and returned as False or
' Nothing instead of being rethrown, so callers must check the result.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Namespace Global.PWKernel

    Partial Public Class FunzioniMagazzino

#Region "Ricevimento"

#Region "Completamento automatico"

        '****************************************************************************************
        'Funzione che completa i prelievi di una lista di ricevimento già controllata
        'Verrà creato un lotto fittizio da inserire sotto forma di prelievo controllato in CQ
        'e poi verrà immesso a magazzino (senza lavoro)
        '****************************************************************************************
        Public Function CompletaPrelieviRigaListaMovimentazioneConLottoFittizio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjRiga As RigaListaMovimentazione, OrigineRiga As OrigineRiga) As Boolean

            ' Separate connection, outside the caller's transaction, used only to read product
            ' data; lot, list and pick operations go through DBdata/DBdataTran so they commit or
            ' roll back together with the caller.
            Dim MyOldDBData As OdbcConnection = New OdbcConnection

            Try

                'Creazione oggetti da utilizzare
                Dim objFunzioniCQ As New FunzioniControlloQualita(Login)
                Dim objFunzioniProdotti As New FunzioniProdotti(Login)

                'Setup del DBData standard
                MyOldDBData.ConnectionString = Login.DBAziendaString
                ' The Finally block closes this connection on every exit path, including the early
                ' Return True when nothing is left to complete.
                MyOldDBData.Open()

                'Calcolo della quantità residua della riga di ingresso
                Dim QuantitaResidua As Decimal = ObjRiga.Quantita - ObjRiga.QuantitaCompletata

                'Verifica se la riga è stata completamente lavorata
                If QuantitaResidua <= 0 Then Return True

                'Recupero parametri da prodotto
                Dim MyProdotto As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(MyOldDBData, ObjRiga.CodiceProdotto, False, False)
                ' Reached only with a positive residual: e.g. Quantita 10 and QuantitaCompletata 4
                ' leave 6 to pick, while 10 and 10 already returned True. An empty product code
                ' means the product was not found, and the row fails.
                If Trim(MyProdotto.Codice) = "" Then Throw New Exception("er_PrelevaProdotto_" & MyProdotto.Codice)

                'Recupero i parametri di controllo qualità da prodotto
                Dim MyConfigurazioneControllo As FunzioniProdotti.ParametriControlloQualita = objFunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(MyOldDBData, MyProdotto.Codice)

                ' Row-level locations take priority; an empty value is replaced below by the list
                ' configuration default.
                Dim UbicazioneOrigine As String = Trim(ObjRiga.UbicazioneOrigine)
                Dim UbicazioneDestinazione As String = Trim(ObjRiga.UbicazioneDestinazione)

                'Recupero della lista
                Dim currentLista As ListaMovimentazione = RecuperaListaMovimentazione(DBdata, DBdataTran, ObjRiga.ChiaveLista)
                ' Read inside the caller's transaction, so a list inserted earlier in the same
                ' transaction is visible; a key of zero or less means it was not found.
                If currentLista.Chiave <= 0 Then Throw New Exception("er_RecuperaListaMovimentazione_" & ObjRiga.ChiaveLista)

                'Recupero della configurazione della lista
                Dim MyConfigurazione As ListaMagazzinoDefault = RecuperaConfigurazioneListaDefault(currentLista.CodiceConfigurazione)
                ' Without a configuration no fallback locations or weight rule can be resolved, so
                ' the row fails before anything is written.
                If Trim(MyConfigurazione.Codice) = "" Then Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & currentLista.CodiceConfigurazione)
                If Trim(UbicazioneOrigine) = "" Then UbicazioneOrigine = MyConfigurazione.UbicazioneOrigine
                If Trim(UbicazioneDestinazione) = "" Then UbicazioneDestinazione = MyConfigurazione.UbicazioneDestinazione

                'Se devo definire il peso lo ricavo dal prodotto
                Dim PesoLavorato As Decimal = 0
                ' Weight covers the whole residual: e.g. product weight 2.5 and residual 6 give
                ' 15; when the configuration does not use weight, 0 is passed to the pick.
                If (MyConfigurazione.UtilizzaPeso) Then
                    PesoLavorato = MyProdotto.Peso * QuantitaResidua
                End If

                ' Filled only when the lot branch below runs; its Chiave is what links the pick to
                ' the placeholder lot.
                Dim objTestataLotto As FunzioniControlloQualita.TestataLotto
                Dim ChiaveNuovoLotto As Integer
                Dim ChiavePrelievo As Integer

                'Se il prodotto gestisce la tracciabilità devo gestire il lotto
                If (MyConfigurazioneControllo.Tracciabilita OrElse (MyConfigurazioneControllo.controllaIngresso AndAlso MyConfigurazione.TipoLista = TipoListaMovimentazione.ControlloRicezione)) Then

                    ' A lot is required when the product is traceable, or when it has entry checks
                    ' and the list is a ControlloRicezione list. The existing placeholder lot for
                    ' the product, with empty external codes, is reused so repeated rows and calls
                    ' share one lot.
                    objTestataLotto = objFunzioniCQ.RecuperaTestataLottoDaLottoEsterno(DBdata, DBdataTran, ObjRiga.CodiceProdotto, FunzioniControlloQualita.TipoLotto.Fittizio, "", "")

                    'Vedo se esiste già un lotto fittizio su cui inserire i prelievi
                    If objTestataLotto.Chiave <= 0 Then

                        'Se non esiste creo un nuovo lotto fittizio
                        ChiaveNuovoLotto = objFunzioniCQ.InserisciTestataLotto(DBdata, DBdataTran, FunzioniControlloQualita.TipoLotto.Fittizio, "", "", ObjRiga.CodiceProdotto, "", Now.ToString("yyyyMMdd"), 0, 0, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Nessuno, 0, 0, "")
                        ' The new placeholder lot is stamped with today's date as yyyyMMdd text
                        ' and has no origin reference; a key of zero or less means the insert
                        ' failed.
                        If ChiaveNuovoLotto <= 0 Then Throw New Exception("er_InserisciTestataLotto_Fittizio_" & MyProdotto.Codice)

                        ' The header is read back after insertion so the same object shape is used
                        ' whether the lot was found or created.
                        objTestataLotto = objFunzioniCQ.RecuperaTestataLotto(DBdata, DBdataTran, ChiaveNuovoLotto)
                        If (objTestataLotto.Chiave <= 0) Then Throw New Exception("er_RecuperaTestataLotto_Nuovo_Fittizio_" & MyProdotto.Codice)
                    End If
                End If

                ' One pick covers the whole residual, flagged as checked. It uses the row's
                ' warehouses, the resolved locations, the product's weight unit and the weight
                ' computed above. The arguments are positional and must match
                ' InserisciPrelievoListaMovimentazione's parameter order exactly.
                ChiavePrelievo = InserisciPrelievoListaMovimentazione(DBdata, DBdataTran, ObjRiga.ChiaveLista, ObjRiga.Chiave, Now.ToString("yyyyMMdd"), QuantitaResidua, True, objTestataLotto.Chiave, 0, ObjRiga.MagazzinoOrigine, ObjRiga.MagazzinoDestinazione, UbicazioneOrigine, UbicazioneDestinazione, True, OrigineRiga, 0, MyProdotto.UnitaMisuraPeso, PesoLavorato, 0, 0, "", False, 0, "", "")

                ' A non-positive key means the pick was not inserted; throwing here makes the
                ' caller see False.
                If (ChiavePrelievo <= 0) Then Throw New Exception("er_InserisciPrelievoListaMovimentazione_" & ObjRiga.Chiave)

                ' Only the side connection is closed; the caller's connection and transaction stay
                ' open and under its control.
                MyOldDBData.Close()
                Return True

            Catch ex As Exception
                ' No rollback here: the list-level overload turns this False into an exception so
                ' the owning transaction is rolled back.
                Utility.LogRecord(ex, Login.Utente)
                Return False
            Finally
                If (MyOldDBData.State <> ConnectionState.Closed) Then MyOldDBData.Close()
            End Try

        End Function
        ''' <summary>
        ''' Transaction owner for a whole list. It opens a connection and begins a transaction, then
        ''' delegates to the overload below. It commits only if every row succeeded, so a failure
        ''' leaves no partial lots or picks behind.
        ''' </summary>
        Public Function CompletaPrelieviListaMovimentazioneConLottoFittizio(ChiaveListaMov As Integer, OrigineRiga As OrigineRiga) As Boolean

            Dim MyOldDBData As OdbcConnection = New OdbcConnection
            Dim MyOldDBDataTran As OdbcTransaction = Nothing

            Try

                'Setup del DBData standard
                MyOldDBData.ConnectionString = Login.DBAziendaString
                MyOldDBData.Open()

                'Apro una transazione
                MyOldDBDataTran = MyOldDBData.BeginTransaction()

                ' A False from the worker is converted into an exception so the Catch below
                ' performs the rollback.
                If Not CompletaPrelieviListaMovimentazioneConLottoFittizio(MyOldDBData, MyOldDBDataTran, ChiaveListaMov, OrigineRiga) Then
                    Throw New Exception("er_CompletaPrelieviListaMovimentazioneConLottoFittizio_" & ChiaveListaMov)
                End If

                'Committo le modifiche
                MyOldDBDataTran.Commit()

                MyOldDBData.Close()
                Return True

            Catch ex As Exception
                ' The transaction exists only if BeginTransaction succeeded; if opening the
                ' connection failed there is nothing to roll back.
                If (MyOldDBDataTran IsNot Nothing) Then MyOldDBDataTran.Rollback()
                Utility.LogRecord(ex, Login.Utente)
                Return False
            Finally
                If (MyOldDBData.State <> ConnectionState.Closed) Then MyOldDBData.Close()
            End Try

        End Function
        ''' <summary>
        ''' Runs inside a transaction supplied by the caller. It loads only rows with a remaining
        ''' quantity, ordered by CHIAVE, and completes them one at a time. It stops at the first
        ''' failing row without rolling back, leaving that decision to the transaction owner.
        ''' </summary>
        Public Function CompletaPrelieviListaMovimentazioneConLottoFittizio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveListaMov As Integer, OrigineRiga As OrigineRiga) As Boolean

            Try

                'Recupero di tutte le righe della lista da completare
                Dim MyListaRigheLista As ArrayList = RecuperaRigheListaMovimentazione(DBdata, DBdataTran, ChiaveListaMov, True, "CHIAVE", Nothing)
                ' Nothing means the read failed; an empty list is not an error and simply yields
                ' True because the loop does nothing.
                If MyListaRigheLista Is Nothing Then Throw New Exception("er_RecuperaRigheAllestimentoVendita_" & ChiaveListaMov)

                For Each oRiga As RigaListaMovimentazione In MyListaRigheLista
                    'Pr ognuna va creato il prelievo al pieno del peso
                    If Not CompletaPrelieviRigaListaMovimentazioneConLottoFittizio(DBdata, DBdataTran, oRiga, OrigineRiga) Then
                        ' Aborts the whole list on the first row failure; earlier rows' writes
                        ' remain in the caller's uncommitted transaction.
                        Throw New Exception("er_CompletaPrelieviRigaListaMovimentazioneConLottoFittizio_" & oRiga.Chiave)
                    End If
                Next

                Return True

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return False
            End Try

        End Function

#End Region

#End Region

#Region "Ddt"

        ''' <summary>
        ''' Own-connection entry point; it returns Nothing on any error and uses no transaction.
        ''' </summary>
        Public Function RecuperaListaDaDDTTrasporto(ChiaveDDT As String) As ListaMovimentazione

            Dim MyOldDBData As OdbcConnection = New OdbcConnection
            Try

                MyOldDBData.ConnectionString = Login.DBAziendaString
                MyOldDBData.Open()

                Dim RetVal As ListaMovimentazione
                RetVal = RecuperaListaDaDDTTrasporto(MyOldDBData, Nothing, ChiaveDDT)

                MyOldDBData.Close()
                Return RetVal

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Uses the caller's open connection without a transaction.
        ''' </summary>
        Public Function RecuperaListaDaDDTTrasporto(ByRef DBdata As OdbcConnection, ChiaveDDT As String) As ListaMovimentazione

            Try

                Return RecuperaListaDaDDTTrasporto(DBdata, Nothing, ChiaveDDT)

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try

        End Function
        ''' <summary>
        ''' Looks for an active list for the current company whose origin key equals the DDT key. It
        ''' filters by fixed TIPO and TIPOCHIAVIORIGINE values.
        ''' </summary>
        Public Function RecuperaListaDaDDTTrasporto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveDDT As String) As ListaMovimentazione

            ' Starts as an empty object, so a DDT with no matching list returns this empty
            ' instance rather than Nothing; Nothing is returned only on error.
            Dim RetVal As New ListaMovimentazione

            Try

                Dim strSQL As String = "SELECT * FROM dt_maga_list WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                ' The constants are concatenated as literals; only the company and DDT key are
                ' bound as parameters.
                strSQL = strSQL & " AND TIPO=" & 4 & " AND CHIAVIORIGINE=? AND TIPOCHIAVIORIGINE = " & 8 & ";"

                Dim ObjOdbcCommand As OdbcCommand = Nothing
                If DBdataTran Is Nothing Then ObjOdbcCommand = New OdbcCommand(strSQL, DBdata) Else ObjOdbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
                ' ODBC binds "?" placeholders by position, so these two AddWithValue calls must
                ' stay in the same order as the placeholders; a null value is sent as an empty
                ' string.
                ObjOdbcCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
                ObjOdbcCommand.Parameters.AddWithValue("CHIAVIORIGINE", If(ChiaveDDT, ""))

                Dim da As OdbcDataAdapter = New OdbcDataAdapter(ObjOdbcCommand)
                Dim dt As DataTable = New DataTable

                da.Fill(dt)
                Dim objEnumerator As IEnumerator = dt.Rows.GetEnumerator
                ' If several lists match, each row overwrites RetVal and the last one read is
                ' returned.
                While objEnumerator.MoveNext
                    RetVal = RiempiStrutturaListaMovimentazione(objEnumerator)
                End While

                Return RetVal

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try

        End Function

#End Region

#Region "Modula"

        ''' <summary>
        ''' Own-connection entry point for setting or clearing the ESPORTATAMODULA flag on a list.
        ''' </summary>
        Public Function SettaEsportatoModula(ChiaveLista As Integer, NuovoStato As Boolean) As Boolean

            Dim MyOldDBData As OdbcConnection = New OdbcConnection
            Try

                MyOldDBData.ConnectionString = Login.DBAziendaString
                MyOldDBData.Open()

                Dim RetVal As Boolean
                RetVal = SettaEsportatoModula(MyOldDBData, Nothing, ChiaveLista, NuovoStato)

                MyOldDBData.Close()
                Return RetVal

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return False
            End Try

        End Function
        ''' <summary>
        ''' Uses the caller's connection without a transaction.
        ''' </summary>
        Public Function SettaEsportatoModula(ByRef DBdata As OdbcConnection, ChiaveLista As Integer, NuovoStato As Boolean) As Boolean

            Try

                Return SettaEsportatoModula(DBdata, Nothing, ChiaveLista, NuovoStato)

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return False
            End Try

        End Function
        ''' <summary>
        ''' Updates the flag on the dt_maga_list record with the given CHIAVE, inside the optional
        ''' transaction.
        ''' </summary>
        Public Function SettaEsportatoModula(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveLista As Integer, NuovoStato As Boolean) As Boolean

            Try

                Dim ListaCondizioni As Specialized.StringCollection = New Specialized.StringCollection
                ListaCondizioni.Add("CHIAVE=" & ChiaveLista)
                ' Any result from SetFlag other than 1 is treated as failure; the key is an
                ' Integer, so concatenating it into the condition cannot alter the SQL text.
                If Utility.SetFlag(DBdata, DBdataTran, "dt_maga_list", NuovoStato, "ESPORTATAMODULA", ListaCondizioni) <> 1 Then Throw New Exception("er_SettaEsportatoModula_" & ChiaveLista)

                Return True

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return False
            End Try
        End Function

#End Region

#Region "Righe"

        ''' <summary>
        ''' Converts the enumerator's current DataRow into a RigaListaMovimentazione. The caller
        ''' must already have called MoveNext. Each column is converted with CInt, CStr, CDec or
        ''' CType, so a DBNull or mismatched value throws; the error is logged and Nothing is
        ''' returned for that row.
        ''' </summary>
        Private Function RiempiStrutturaRigaListaMovimentazione(RigheDati As IEnumerator(Of DataRow)) As RigaListaMovimentazione

            Try

                Return New RigaListaMovimentazione With {
                    .Chiave = CInt(RigheDati.Current("CHIAVE")),
                    .ChiaveLista = CInt(RigheDati.Current("CHIAVELISTA")),
                    .Data = CStr(RigheDati.Current("DATA")),
                    .MagazzinoOrigine = CStr(RigheDati.Current("MAGAZZINOORIGINE")),
                    .MagazzinoDestinazione = CStr(RigheDati.Current("MAGAZZINODESTINAZIONE")),
                    .CodiceProdotto = CStr(RigheDati.Current("CODICEPRODOTTO")),
                    .UM = CStr(RigheDati.Current("UM")),
                    .Quantita = CDec(RigheDati.Current("QUANTITA")),
                    .QuantitaCompletata = CDec(RigheDati.Current("QUANTITACOMPLETATA")),
                    .TipoLista = CType(RigheDati.Current("TIPO"), TipoListaMovimentazione),
                    .ChiaveOrigine = CInt(RigheDati.Current("CHIAVEORIGINE")),
                    .ListaChiaviRigheOrigine = CStr(RigheDati.Current("LISTACHIAVIRIGHEORIGINE")),
                    .ChiaveTestataLotto = CInt(RigheDati.Current("CHIAVETESTATALOTTO")),
                    .ChiaveLotto = CInt(RigheDati.Current("CHIAVELOTTO")),
                    .StatoLista = CType(RigheDati.Current("STATOLISTA"), StatoListaMovimentazione),
                    .DataCreazione = CInt(RigheDati.Current("DATACREAZIONE")),
                    .UbicazioneOrigine = CStr(RigheDati.Current("UBICAZIONEORIGINE")),
                    .UbicazioneDestinazione = CStr(RigheDati.Current("UBICAZIONEDESTINAZIONE")),
                    .TipoListaChiaviOrigine = CType(RigheDati.Current("TIPOLISTACHIAVIORIGINE"), TipoListaChiaviOrigine)
                }

            Catch ex As Exception
                ' A failed conversion produces Nothing, which list-building callers add to their
                ' results as is.
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Own-connection entry point that reads one row by key; the Finally block closes the
        ''' connection even on error.
        ''' </summary>
        Public Function RecuperaRigaListaMovimentazione(Chiave As Integer) As RigaListaMovimentazione

            Dim MyOldDBData As OdbcConnection = New OdbcConnection
            Try

                MyOldDBData.ConnectionString = Login.DBAziendaString
                MyOldDBData.Open()

                Dim RetVal As RigaListaMovimentazione
                RetVal = RecuperaRigaListaMovimentazione(MyOldDBData, Nothing, Chiave)

                MyOldDBData.Close()
                Return RetVal

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If (MyOldDBData.State <> ConnectionState.Closed) Then MyOldDBData.Close()
            End Try

        End Function
        ''' <summary>
        ''' Uses the caller's connection without a transaction.
        ''' </summary>
        Public Function RecuperaRigaListaMovimentazione(ByRef DBdata As OdbcConnection, Chiave As Integer) As RigaListaMovimentazione

            Try

                Return RecuperaRigaListaMovimentazione(DBdata, Nothing, Chiave)

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try

        End Function
        ''' <summary>
        ''' Returns the first row with the given CHIAVE, or Nothing both when no row exists and when
        ''' the read fails, so callers cannot tell the two apart.
        ''' </summary>
        Public Function RecuperaRigaListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As RigaListaMovimentazione

            Try

                ' The key is an Integer, so concatenating it into the query cannot inject SQL.
                Dim strSQL As String = "SELECT * FROM dt_maga_list_rows WHERE CHIAVE=" & Chiave
                Dim objEnumerator As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL, Nothing)
                If objEnumerator Is Nothing Then Throw New Exception("er_GetIEnumerator " & strSQL)

                Dim RetVal As RigaListaMovimentazione = Nothing
                ' MoveNext must come before the fill because the mapper reads Current.
                If objEnumerator.MoveNext Then RetVal = RiempiStrutturaRigaListaMovimentazione(objEnumerator)

                Return RetVal

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Own-connection entry point for finding a list's row by product code.
        ''' </summary>
        Public Function RecuperaRigaListaMovimentazioneDaChiaveListaProdotto(ChiaveLista As Integer, Prodotto As String) As RigaListaMovimentazione

            Dim MyOldDBData As OdbcConnection = New OdbcConnection
            Try

                MyOldDBData.ConnectionString = Login.DBAziendaString
                MyOldDBData.Open()

                Dim RetVal As RigaListaMovimentazione
                RetVal = RecuperaRigaListaMovimentazioneDaChiaveListaProdotto(MyOldDBData, Nothing, ChiaveLista, Prodotto)

                MyOldDBData.Close()
                Return RetVal

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If (MyOldDBData.State <> ConnectionState.Closed) Then MyOldDBData.Close()
            End Try

        End Function
        ''' <summary>
        ''' Uses the caller's connection without a transaction.
        ''' </summary>
        Public Function RecuperaRigaListaMovimentazioneDaChiaveListaProdotto(ByRef DBdata As OdbcConnection, ChiaveLista As Integer, Prodotto As String) As RigaListaMovimentazione

            Try

                Return RecuperaRigaListaMovimentazioneDaChiaveListaProdotto(DBdata, Nothing, ChiaveLista, Prodotto)

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try

        End Function
        ''' <summary>
        ''' Returns the first row of the list with the given product code. It does not filter on
        ''' STATO or DITTA, and with no ORDER BY, the choice among duplicate product rows depends on
        ''' the database's return order.
        ''' </summary>
        Public Function RecuperaRigaListaMovimentazioneDaChiaveListaProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveLista As Integer, Prodotto As String) As RigaListaMovimentazione

            Try

                ' Single quotes in the product code are doubled so the value stays inside the SQL
                ' string literal; e.g. A'B becomes 'A''B'.
                Dim strSQL As String = "SELECT * FROM dt_maga_list_rows WHERE CHIAVELISTA=" & ChiaveLista & " AND CODICEPRODOTTO = '" & Replace(Prodotto, "'", "''") & "'"
                Dim objEnumerator As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL, Nothing)
                If objEnumerator Is Nothing Then Throw New Exception("er_GetIEnumerator " & strSQL)

                Dim RetVal As RigaListaMovimentazione = Nothing
                ' Nothing is returned when the product is not on the list.
                If objEnumerator.MoveNext Then RetVal = RiempiStrutturaRigaListaMovimentazione(objEnumerator)

                Return RetVal

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Own-connection entry point; the optional ordering and extra conditions are passed
        ''' through unchanged.
        ''' </summary>
        Public Function RecuperaRigheListaMovimentazione(ChiaveLista As Integer, SoloConResiduo As Boolean, Optional OrderBy As String = "CHIAVE", Optional WhereConditions As Specialized.StringCollection = Nothing) As ArrayList

            Dim MyOldDBData As OdbcConnection = New OdbcConnection
            Try

                MyOldDBData.ConnectionString = Login.DBAziendaString
                MyOldDBData.Open()

                Dim RetVal As ArrayList
                RetVal = RecuperaRigheListaMovimentazione(MyOldDBData, Nothing, ChiaveLista, SoloConResiduo, OrderBy, WhereConditions)

                MyOldDBData.Close()
                Return RetVal

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If (MyOldDBData.State <> ConnectionState.Closed) Then MyOldDBData.Close()
            End Try

        End Function
        ''' <summary>
        ''' Uses the caller's connection without a transaction.
        ''' </summary>
        Public Function RecuperaRigheListaMovimentazione(ByRef DBdata As OdbcConnection, ChiaveLista As Integer, SoloConResiduo As Boolean, Optional OrderBy As String = "CHIAVE", Optional WhereConditions As Specialized.StringCollection = Nothing) As ArrayList

            Try

                Return RecuperaRigheListaMovimentazione(DBdata, Nothing, ChiaveLista, SoloConResiduo, OrderBy, WhereConditions)

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try

        End Function
        ''' <summary>
        ''' Builds one query from active rows of the current company and the given list. It
        ''' optionally keeps only rows with QUANTITA greater than QUANTITACOMPLETATA, then ANDs each
        ''' extra condition verbatim and appends OrderBy verbatim. For example, conditions
        ''' {"CODICEPRODOTTO='A'"} with OrderBy "CHIAVE" end in "AND CODICEPRODOTTO='A' ORDER BY
        ''' CHIAVE".
        ''' </summary>
        Public Function RecuperaRigheListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveLista As Integer, SoloConResiduo As Boolean, Optional OrderBy As String = "CHIAVE", Optional WhereConditions As Specialized.StringCollection = Nothing) As ArrayList

            Try

                ' Login.Azienda is concatenated directly into the text, unlike the parameterized
                ' DDT query.
                Dim strSQL As String = "SELECT * FROM dt_maga_list_rows WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVELISTA=" & ChiaveLista
                If SoloConResiduo Then strSQL &= " AND QUANTITA>QUANTITACOMPLETATA"

                Dim objEnumerator As IEnumerator(Of DataRow)
                Dim RetVal As ArrayList

                If WhereConditions IsNot Nothing Then
                    For Each Condizione As String In WhereConditions
                        ' Conditions are raw SQL fragments joined with AND, so each must be a
                        ' complete, valid expression on dt_maga_list_rows.
                        strSQL = strSQL & " AND " & Condizione
                    Next
                End If

                ' OrderBy is required to be non-empty; an empty string would leave a bare ORDER BY
                ' and the query would fail, returning Nothing.
                strSQL = strSQL & " ORDER BY " & OrderBy

                objEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL, Nothing)
                If objEnumerator Is Nothing Then Throw New Exception("er_GetIEnumerator " & strSQL)

                ' Created only after a successful read, so an empty ArrayList means no matching
                ' rows while Nothing means an error.
                RetVal = New ArrayList
                While objEnumerator.MoveNext
                    RetVal.Add(RiempiStrutturaRigaListaMovimentazione(objEnumerator))
                End While

                Return RetVal

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Own-connection entry point for rows of open lists across all lists; it delegates to the
        ''' connection-and-transaction overload with a null transaction and closes the connection in
        ''' Finally.
        ''' </summary>
        Public Function RecuperaRigheListeMovimentazioneAperte(SoloConResiduo As Boolean, Optional OrderBy As String = "CHIAVE", Optional WhereConditions As Specialized.StringCollection = Nothing) As ArrayList

            Dim MyOldDBData As OdbcConnection = New OdbcConnection
            Try

                MyOldDBData.ConnectionString = Login.DBAziendaString
                MyOldDBData.Open()

                Dim RetVal As ArrayList
                RetVal = RecuperaRigheListeMovimentazioneAperte(MyOldDBData, Nothing, SoloConResiduo, OrderBy, WhereConditions)

                MyOldDBData.Close()
                Return RetVal

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If (MyOldDBData.State <> ConnectionState.Closed) Then MyOldDBData.Close()
            End Try

        End Function

#End Region

    End Class

End Namespace
