' Reads invoice cost records from the an_prod_cesp_cost table and deletes an order activity
' together with its links and costs. Each read comes in three overloads: one opens its own
' connection from Login.DBAziendaString, one takes an open connection and passes no transaction,
' and one takes a connection plus an optional transaction and runs the query. Every query result
' row is turned into a CostoFattura by RiempiStrutturaCostoFattura and collected into an
' ArrayList. When UsaDitta is set, queries keep rows whose DITTA is empty, null or equal to
' Login.Azienda. Errors are logged through Utility.LogRecord with the current user and become
' Nothing or False rather than exceptions.
Imports System.Data.Odbc
Imports System.Web

Partial Public Class FunzioniCespiti

#Region "Attività Ordine Prodotto"
    '############################################################################
    ' Attività Preventivate dalla linea produttiva
    ' Cancellazione Attività Preventivata
#End Region

#Region "Costi"

    ''' <summary>
    ''' Removes an order activity in a fixed sequence: read the activity, drop its link, delete its
    ''' invoice costs, delete the activity row, then re-check the state of its pratica. The method
    ''' never commits or rolls back, so the caller owns the transaction and decides what to do with
    ''' deletions already executed when False comes back.
    ''' </summary>
    Public Function EliminaAttivitaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean
        Try
            ' Leggo i dati dell'attività ordine
            Dim appAttivitaOrdine As AttivitaOrdine = RecuperaAttivitaOrdine(DBdata, DBdataTran, Chiave, UsaDitta)
            ' An activity key of zero or less counts as not found; the key goes into the exception
            ' text so the log shows which record was missing.
            If appAttivitaOrdine.Chiave <= 0 Then
                Throw New Exception("Er_RecuperaAttivitaOrdine_" & Chiave)
            End If

            ' Cancellazione associazione pratica ordine
            Dim appFunzioniLegami As New FunzioniLegami(Me.Login)
            ' The link is removed by the activity's pratica-activity key on the dt_legamipass
            ' table with equality matching. The returned count is not checked, so finding no link
            ' does not stop the deletion.
            Dim lRes As Integer = appFunzioniLegami.EliminaLegame(DBdata, DBdataTran, "dt_legamipass", appAttivitaOrdine.ChiaveAttivitaPratica, "ATPR", FunzioniLegami.TipiLegami.Entrambi, "", "", FunzioniLegami.FiltroLegame.Uguaglianza, False)

            ' Cancellazioni di tutti gli apputi legati alle fatture
            If Not EliminaCostiFatturaDaChiaveAttivita(DBdata, DBdataTran, appAttivitaOrdine.ChiavePratica, appAttivitaOrdine.ChiaveAttivitaPratica, UsaDitta, ListaParametriCespiti) Then
                Throw New Exception("Er_EliminaCostiFatturaDaChiaveAttivita")
            End If


            ' cancello l'attività accantonamento ordine
            Dim ListaWhere As New Specialized.StringCollection
            ' The key is concatenated into the condition text. The company condition below is
            ' added as a second entry of the same collection that is handed to DeleteRecord.
            ListaWhere.Add("CHIAVE=" & Chiave)
            If UsaDitta Then
                ListaWhere.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & Me.Login.Azienda & "') ")
            End If

            ' Any return value other than 1 is treated as failure, so both zero matches and
            ' several matches abort the operation.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_prod_cesp_ord", ListaWhere, True) <> 1 Then
                Throw New Exception("er_DeleteRecord_an_prod_cesp_ord")
            End If


            ' The pratica is read after the deletions, so the state check below sees the data
            ' without this activity and its costs.
            Dim appPratica As Pratica = RecuperaPratica(DBdata, DBdataTran, appAttivitaOrdine.ChiavePratica, UsaDitta)
            If appPratica.Chiave <= 0 Then
                Throw New Exception("Er_RecuperaPratica_" & appAttivitaOrdine.ChiavePratica)
            End If

            ' Controllo se il precedente elemento era attivato e nel caso lo rimuovo
            Dim nRes As Integer = ControllaStatoPratica(DBdata, DBdataTran, appPratica, UsaDitta)
            ' A result of zero or less from ControllaStatoPratica is treated as failure; any
            ' positive value lets the method return True.
            If nRes <= 0 Then
                Throw New Exception("Er_ModificaStatoPratica")
            End If

            Return True

        Catch ex As Exception
            ' Every failure in the steps above ends here. The method returns False without undoing
            ' earlier deletions; that is left to the caller through the transaction.
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the row under the enumerator's current position into a new CostoFattura. The enumerator
    ''' must already have been advanced with MoveNext. Current is read late-bound as a data row
    ''' indexed by column name, so every listed column must exist in the result set.
    ''' </summary>
    Private Function RiempiStrutturaCostoFattura(ByVal RigheDati As IEnumerator) As CostoFattura
        Try
            Dim appCostoFattura As New CostoFattura
            With appCostoFattura
                ' Values are assigned without DBNull checks. A null column that the property type
                ' cannot accept raises an exception, which the catch below turns into Nothing.
                .Chiave = RigheDati.Current("CHIAVE")
                .ChiaveRaggruppamento = RigheDati.Current("CHIAVERAGGRUPPAMENTO")

                ' The stored number is converted to the TipoCosto enum. VB does not validate this
                ' conversion, so a value with no matching member is kept as is.
                .TipoCosto = CType(RigheDati.Current("TIPOCOSTO"), TipoCosto)


                .Cespite = RigheDati.Current("CESPITE")

                .ChiavePratica = RigheDati.Current("CHIAVEPRATICA")

                .ChiaveAttivitaPratica = RigheDati.Current("CHIAVEATTIVITAPRATICA")
                .NumeroPratica = RigheDati.Current("NUMEROPRATICA")
                .DataPratica = RigheDati.Current("DATAPRATICA")
                .OggettoPratica = RigheDati.Current("OGGETTOPRATICA")
                .TipoCostoPratica = RigheDati.Current("TIPOCOSTOPRATICA")

                .ChiaveFattura = RigheDati.Current("CHIAVEFATTURA")
                .ChiaveRigaFattura = RigheDati.Current("CHIAVERIGAFATTURA")
                .NumeroFattura = RigheDati.Current("NUMEROFATTURA")
                .DataFattura = RigheDati.Current("DATAFATTURA")

                .Fornitore = RigheDati.Current("FORNITORE")

                .Valore = RigheDati.Current("VALORE")
                .Valuta = RigheDati.Current("VALUTA")
                .Cambio = RigheDati.Current("CAMBIO")
                .ValoreInValuta = RigheDati.Current("VALOREINVALUTA")

                .UM = RigheDati.Current("UM")
                .Quantita = RigheDati.Current("QUANTITA")

                .Analizzato = RigheDati.Current("ANALIZZATO")

                ' Same enum conversion as TipoCosto: an unknown stored value passes through
                ' unchecked.
                .Manuale = CType(RigheDati.Current("MANUALE"), Manuale)

                .DataCompetenza = RigheDati.Current("DATACOMPETENZA")

                .CostoAggiuntivo = RigheDati.Current("COSTOAGGIUNTIVO")

                .Nota = RigheDati.Current("NOTA")

                .Capitalizzato = RigheDati.Current("CAPITALIZZATO")

                .Chiusura = RigheDati.Current("CHIUSURA")

                .KRegCont = RigheDati.Current("KREGCONT")

            End With

            Return appCostoFattura

        Catch ex As Exception
            ' On failure the method returns Nothing. The list-building loops add that Nothing to
            ' their lists without checking, so callers may find null entries.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens a dedicated connection and runs the query with no transaction. Close is called on the
    ''' normal path, and the Finally block closes the connection again if an exception left it open.
    ''' </summary>
    Public Function RecuperaListaCostiFatture(ByVal UsaDitta As Boolean, Optional ByVal ChiavePratica As Integer = 0, Optional ByVal ChiaveAttivita As Integer = 0) As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing

            Dim result As System.Collections.ArrayList = RecuperaListaCostiFatture(DBdata, DBdataTran, UsaDitta, ChiavePratica, ChiaveAttivita)

            DBdata.Close()
            Return (result)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection as given, without opening or closing it, and passes a Nothing
    ''' transaction to the full overload.
    ''' </summary>
    Public Function RecuperaListaCostiFatture(ByRef DBdata As OdbcConnection, ByVal UsaDitta As Boolean, Optional ByVal ChiavePratica As Integer = 0, Optional ByVal ChiaveAttivita As Integer = 0) As System.Collections.ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim result As System.Collections.ArrayList = RecuperaListaCostiFatture(DBdata, DBdataTran, UsaDitta, ChiavePratica, ChiaveAttivita)

            Return (result)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing

        End Try
    End Function


    ''' <summary>
    ''' Restituisce la lista dei costi non stornati inseriti nell'archivio coi quali possono formarsi le varie capitalizzazioni
    ''' </summary>
    ''' <param name="DBdata">Database da interrogare</param>
    ''' <param name="DBdataTran">Eventuale transazione</param>
    ''' <param name="UsaDitta">Indica se usare la ditta</param>
    ''' <param name="ChiavePratica">Chiave pratica (facoltativo)</param>
    ''' <param name="ChiaveAttivita">Chiave attività pratica (facoltativo)</param>
    ''' <returns>ArrayList di costi</returns>
    ''' <remarks>Esclusi quelli pagati ma non ancora contabilizzati</remarks>
    Public Function RecuperaListaCostiFatture(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal UsaDitta As Boolean, Optional ByVal ChiavePratica As Integer = 0, Optional ByVal ChiaveAttivita As Integer = 0) As System.Collections.ArrayList
        ' Returns costs whose STATO is empty or null. Each key filter is added only when it is
        ' greater than zero, so the default of 0 means no filter. For example, ChiavePratica=12
        ' with ChiaveAttivita=0 appends only " AND CHIAVEPRATICA=12".
        Try
            Dim where As String = "SELECT * FROM  an_prod_cesp_cost " &
                                  "WHERE (STATO IS NULL OR STATO='') "
            If UsaDitta Then
                where = where & " AND (DITTA='' OR DITTA IS NULL OR DITTA=?)"
            End If
            If ChiavePratica > 0 Then
                where = where & " AND CHIAVEPRATICA=" & ChiavePratica
            End If
            If ChiaveAttivita > 0 Then
                where = where & " AND CHIAVEATTIVITAPRATICA=" & ChiaveAttivita
            End If

            ' When a transaction is supplied, the command must be attached to it. ADO.NET rejects
            ' a command run on a connection with a pending local transaction unless the command
            ' carries that transaction.
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(where, DBdata)
            Else
                Comando = New OdbcCommand(where, DBdata, DBdataTran)
            End If
            If UsaDitta Then
                ' ODBC binds "?" markers by position, not by name. DITTA is the only marker in
                ' this query, so it is the only parameter. The null-coalescing If turns a missing
                ' Azienda into an empty string instead of Nothing.
                Comando.Parameters.AddWithValue("DITTA", If(Me.Login.Azienda, ""))
            End If
            Dim MyDA As OdbcDataAdapter = New OdbcDataAdapter(Comando)
            Dim MyDT As DataTable = New DataTable
            MyDA.Fill(MyDT)

            Dim rowsEnum As IEnumerator = MyDT.Rows.GetEnumerator()

            Dim appVoce As New CostoFattura
            Dim Lista As New System.Collections.ArrayList

            ' Each row becomes one list entry in the order the database returns them. No ORDER BY
            ' is given here, so that order is not fixed. An empty table yields an empty list, not
            ' Nothing.
            While rowsEnum.MoveNext
                appVoce = RiempiStrutturaCostoFattura(rowsEnum)
                Lista.Add(appVoce)
            End While

            Return (Lista)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for the product-code lookup, with the same close-in-Try and
    ''' close-in-Finally handling as the other self-connecting overloads.
    ''' </summary>
    Public Function RecuperaListaCostiFattureDaCodiceProdotto(ByVal Cespite As String, ByVal UsaDitta As Boolean) As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing

            Dim result As System.Collections.ArrayList = RecuperaListaCostiFattureDaCodiceProdotto(DBdata, DBdataTran, Cespite, UsaDitta)

            DBdata.Close()
            Return (result)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection and passes no transaction to the full overload.
    ''' </summary>
    Public Function RecuperaListaCostiFattureDaCodiceProdotto(ByRef DBdata As OdbcConnection, ByVal Cespite As String, ByVal UsaDitta As Boolean) As System.Collections.ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim result As System.Collections.ArrayList = RecuperaListaCostiFattureDaCodiceProdotto(DBdata, DBdataTran, Cespite, UsaDitta)

            Return (result)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Restituisce la lista dei costi inseriti nell'archivio relativi ad un codice prodotto. Si chiama ad ogni acquisizione di movimenti di magazzino e movimenti di altri archivi (es giruove)
    ''' </summary>
    ''' <param name="DBdata">Database da interrogare</param>
    ''' <param name="DBdataTran">Eventuale transazione</param>
    ''' <param name="UsaDitta">Indica se usare la ditta</param>
    ''' <returns>ArrayList di costi</returns>
    ''' <remarks>Tiene conto anche degli stornati</remarks>
    Public Function RecuperaListaCostiFattureDaCodiceProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Cespite As String, ByVal UsaDitta As Boolean) As System.Collections.ArrayList
        ' Selects every cost for a Cespite with no STATO filter, so voided rows are included as
        ' well. Rows are sorted by DATACOMPETENZA when it is non-zero and by DATAFATTURA
        ' otherwise. For example, a row with DATACOMPETENZA 0 sorts by its invoice date, while a
        ' row with a competence date sorts by that date.
        Try
            Dim where As String = "SELECT * FROM  an_prod_cesp_cost WHERE "
            If UsaDitta Then
                ' The company condition is written before CESPITE, so the DITTA parameter must be
                ' added before the CESPITE parameter to match the positional markers.
                where = where & " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND "
            End If
            where = where & " CESPITE=? "

            where = where & "ORDER BY (CASE WHEN DATACOMPETENZA<>0 THEN DATACOMPETENZA ELSE DATAFATTURA END) ASC"


            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(where, DBdata)
            Else
                Comando = New OdbcCommand(where, DBdata, DBdataTran)
            End If
            If UsaDitta Then
                Comando.Parameters.AddWithValue("DITTA", If(Me.Login.Azienda, ""))
            End If
            ' A Nothing Cespite is sent as an empty string, so it matches rows with an empty
            ' CESPITE rather than null ones.
            Comando.Parameters.AddWithValue("CESPITE", If(Cespite, ""))
            Dim MyDA As OdbcDataAdapter = New OdbcDataAdapter(Comando)
            Dim MyDT As DataTable = New DataTable
            MyDA.Fill(MyDT)

            Dim rowsEnum As IEnumerator = MyDT.Rows.GetEnumerator()

            Dim appVoce As New CostoFattura
            Dim Lista As New System.Collections.ArrayList

            While rowsEnum.MoveNext
                appVoce = RiempiStrutturaCostoFattura(rowsEnum)
                Lista.Add(appVoce)
            End While

            Return (Lista)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for the invoice-row lookup and releases it in the same way as the
    ''' other self-connecting overloads.
    ''' </summary>
    Public Function RecuperaListaCostiFatturaDaChiaveFattura(ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As String, ByVal UsaDitta As Boolean) As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing

            Dim result As System.Collections.ArrayList = RecuperaListaCostiFatturaDaChiaveFattura(DBdata, DBdataTran, ChiaveFattura, ChiaveRigaFattura, UsaDitta)

            DBdata.Close()
            Return (result)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection and passes no transaction to the full overload.
    ''' </summary>
    Public Function RecuperaListaCostiFatturaDaChiaveFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As String, ByVal UsaDitta As Boolean) As System.Collections.ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim result As System.Collections.ArrayList = RecuperaListaCostiFatturaDaChiaveFattura(DBdata, DBdataTran, ChiaveFattura, ChiaveRigaFattura, UsaDitta)

            Return (result)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Recupera la lista dei costi imputati ad una riga fattura
    ''' </summary>
    ''' <param name="DBdata">Database da interrogare</param>
    ''' <param name="DBdataTran">Eventuale transazione</param>
    ''' <param name="ChiaveFattura">Chiave della fattura</param>
    ''' <param name="ChiaveRigaFattura">Chiave del rigo della fattura</param>
    ''' <param name="UsaDitta">Indica se usare la ditta</param>
    ''' <remarks>Si estraggono anche quelli creati dagli stornamenti</remarks>
    Public Function RecuperaListaCostiFatturaDaChiaveFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As String, ByVal UsaDitta As Boolean) As System.Collections.ArrayList
        ' Unlike the other list queries, this one also accepts STATO='S', so rows created by
        ' reversals are returned alongside active ones.
        Try
            Dim where As String = "SELECT * FROM an_prod_cesp_cost " &
                                  "WHERE (STATO='' OR STATO IS NULL OR STATO='S') "
            If UsaDitta Then
                where = where & " AND (DITTA='' OR DITTA IS NULL OR DITTA=?)"
            End If
            ' In VB, Nothing compares equal to "", so a null row key also skips this filter. With
            ' an empty row key and ChiaveFattura at zero or below, every row for the company is
            ' returned.
            If ChiaveRigaFattura <> "" Then
                where = where & " AND CHIAVERIGAFATTURA=?"
            End If
            If ChiaveFattura > 0 Then
                ' The invoice key is inlined rather than bound. This keeps CHIAVERIGAFATTURA as
                ' the only possible second "?", after DITTA.
                where = where & " AND CHIAVEFATTURA=" & ChiaveFattura
            End If
            where = where & " ORDER BY CHIAVE"

            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(where, DBdata)
            Else
                Comando = New OdbcCommand(where, DBdata, DBdataTran)
            End If
            If UsaDitta Then
                Comando.Parameters.AddWithValue("DITTA", If(Me.Login.Azienda, ""))
            End If
            ' Parameters are added in the same order as their markers appear in the text: DITTA
            ' first, then the row key.
            If ChiaveRigaFattura <> "" Then
                Comando.Parameters.AddWithValue("CHIAVERIGAFATTURA", ChiaveRigaFattura)
            End If
            Dim MyDA As OdbcDataAdapter = New OdbcDataAdapter(Comando)
            Dim MyDT As DataTable = New DataTable
            MyDA.Fill(MyDT)

            Dim rowsEnum As IEnumerator = MyDT.Rows.GetEnumerator()

            Dim appVoce As New CostoFattura
            Dim Lista As New System.Collections.ArrayList

            While rowsEnum.MoveNext
                appVoce = RiempiStrutturaCostoFattura(rowsEnum)
                Lista.Add(appVoce)
            End While

            Return (Lista)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for the grouping-key lookup and releases it in the same way as the
    ''' other self-connecting overloads.
    ''' </summary>
    Public Function RecuperaListaCostiFatturaDaChiaveRaggruppamento(ByVal ChiaveRaggruppamento As Integer, ByVal UsaDitta As Boolean) As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing

            Dim result As System.Collections.ArrayList = RecuperaListaCostiFatturaDaChiaveRaggruppamento(DBdata, DBdataTran, ChiaveRaggruppamento, UsaDitta)

            DBdata.Close()
            Return (result)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection and passes no transaction to the full overload.
    ''' </summary>
    Public Function RecuperaListaCostiFatturaDaChiaveRaggruppamento(ByRef DBdata As OdbcConnection, ByVal ChiaveRaggruppamento As Integer, ByVal UsaDitta As Boolean) As System.Collections.ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim result As System.Collections.ArrayList = RecuperaListaCostiFatturaDaChiaveRaggruppamento(DBdata, DBdataTran, ChiaveRaggruppamento, UsaDitta)

            Return (result)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Returns active costs (STATO empty or null) sharing one grouping key, ordered by CHIAVE.
    ''' </summary>
    Public Function RecuperaListaCostiFatturaDaChiaveRaggruppamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRaggruppamento As Integer, ByVal UsaDitta As Boolean) As System.Collections.ArrayList
        Try
            Dim where As String = "SELECT * FROM an_prod_cesp_cost WHERE (STATO='' OR STATO IS NULL) "
            If UsaDitta Then
                where = where & " AND (DITTA='' OR DITTA IS NULL OR DITTA=?)"
            End If
            ' The grouping filter is always applied, even for zero or negative keys. A key of 0
            ' therefore matches only rows stored with 0, not all rows.
            where = where & " AND CHIAVERAGGRUPPAMENTO=" & ChiaveRaggruppamento
            where = where & " ORDER BY CHIAVE"

            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(where, DBdata)
            Else
                Comando = New OdbcCommand(where, DBdata, DBdataTran)
            End If
            If UsaDitta Then
                Comando.Parameters.AddWithValue("DITTA", If(Me.Login.Azienda, ""))
            End If
            Dim MyDA As OdbcDataAdapter = New OdbcDataAdapter(Comando)
            Dim MyDT As DataTable = New DataTable
            MyDA.Fill(MyDT)

            Dim rowsEnum As IEnumerator = MyDT.Rows.GetEnumerator()

            Dim appVoce As New CostoFattura
            Dim Lista As New System.Collections.ArrayList

            While rowsEnum.MoveNext
                appVoce = RiempiStrutturaCostoFattura(rowsEnum)
                Lista.Add(appVoce)
            End While

            Return (Lista)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing

        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection for the KRegCont lookup and releases it in the same way as the
    ''' other self-connecting overloads.
    ''' </summary>
    Public Function RecuperaListaCostiFatturaDaKRegCont(ByVal KRegCont As Integer, ByVal UsaDitta As Boolean) As System.Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing

            Dim result As System.Collections.ArrayList = RecuperaListaCostiFatturaDaKRegCont(DBdata, DBdataTran, KRegCont, UsaDitta)

            DBdata.Close()
            Return (result)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection and passes no transaction to the full overload.
    ''' </summary>
    Public Function RecuperaListaCostiFatturaDaKRegCont(ByRef DBdata As OdbcConnection, ByVal KRegCont As Integer, ByVal UsaDitta As Boolean) As System.Collections.ArrayList
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Dim result As System.Collections.ArrayList = RecuperaListaCostiFatturaDaKRegCont(DBdata, DBdataTran, KRegCont, UsaDitta)

            Return (result)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Returns active costs (STATO empty or null) with the given KRegCont, ordered by CHIAVE.
    ''' </summary>
    Public Function RecuperaListaCostiFatturaDaKRegCont(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer, ByVal UsaDitta As Boolean) As System.Collections.ArrayList
        Try
            Dim where As String = "SELECT * FROM an_prod_cesp_cost WHERE (STATO='' OR STATO IS NULL) "
            If UsaDitta Then
                where = where & " AND (DITTA='' OR DITTA IS NULL OR DITTA=?)"
            End If
            ' As with the grouping key, this filter is always applied, so 0 selects only rows
            ' whose KREGCONT is 0.
            where = where & " AND KREGCONT=" & KRegCont
            where = where & " ORDER BY CHIAVE"

            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(where, DBdata)
            Else
                Comando = New OdbcCommand(where, DBdata, DBdataTran)
            End If
            If UsaDitta Then
                Comando.Parameters.AddWithValue("DITTA", If(Me.Login.Azienda, ""))
            End If
            Dim MyDA As OdbcDataAdapter = New OdbcDataAdapter(Comando)
            Dim MyDT As DataTable = New DataTable
            MyDA.Fill(MyDT)

            Dim rowsEnum As IEnumerator = MyDT.Rows.GetEnumerator()

            Dim Lista As New System.Collections.ArrayList

            While rowsEnum.MoveNext
                ' Mapped rows go straight into the list. A row that fails mapping is still added,
                ' as Nothing.
                Lista.Add(RiempiStrutturaCostoFattura(rowsEnum))
            End While
            Return (Lista)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Reads a single cost by its key over a dedicated connection, delegating to the overload that
    ''' takes a connection and transaction. Any failure yields Nothing.
    ''' </summary>
    Public Function RecuperaCostoFattura(ByVal ChiaveCostoFattura As Integer, ByVal UsaDitta As Boolean) As CostoFattura
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing

            Dim result As CostoFattura = RecuperaCostoFattura(DBdata, DBdataTran, ChiaveCostoFattura, UsaDitta)

            DBdata.Close()
            Return (result)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

#End Region


End Class
