' Reads and writes production-order defect rows (dt_ordprz_dif) and packaging rows (dt_ordprz_imb)
' over ODBC. When asked, the defect methods also rebuild the totals on the linked detection row
' (dt_ordprz_ril) through AggiornaScartiRilProd, which sums every defect of that detection.
' Overloads that take no connection open their own from Login.DBAziendaString and call the
' overload that takes a connection and transaction. The writing ones begin a transaction and
' commit or roll it back themselves. Read methods fill a DataTable and turn each row into an
' ImballoOrdine with RiempiStrutturaImballoOrdine. Every method catches its exceptions, logs them
' with Utility.LogRecord and returns False or Nothing instead.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniProduzione

    ''' <summary>
    ''' Works inside the caller's connection and transaction and never commits or rolls back, so on
    ''' False the caller must roll back. When IfAggRilevazione is True, the defect's detection
    ''' totals are rebuilt after the update.
    ''' </summary>
    Public Function ModificaDifettosita(ByRef DBdata As OdbcConnection,
                                        ByRef DBdataTran As OdbcTransaction,
                                        ByVal ChiaveDif As Integer,
                                        ByVal NumeroDifettosita As Integer,
                                        ByVal NumeroNonRecuperate As Integer,
                                        ByVal QtaRecuperata As Decimal,
                                        ByVal IfAggRilevazione As Boolean) As Boolean
        Try

            Dim MyDifettosita As Difettosita = Nothing
            If IfAggRilevazione = True Then
                ' The defect is read before the update only to learn its ChiaveRilevazione. A key
                ' of zero or less is treated as not found and aborts before anything is written.
                MyDifettosita = RecuperaDifettosita(DBdata, DBdataTran, ChiaveDif)
                If MyDifettosita.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaDifettosita_" & ChiaveDif)
                End If
            End If

            'AGGIORNO TABELLA SCARTI
            Dim StrUpdate As String = "UPDATE dt_ordprz_dif"
            ' PWDATA comes from the database clock. User and program go in as positional ODBC
            ' parameters, so the ? order here must match the order of AddWithValue below.
            StrUpdate = StrUpdate & " SET PWDATA=CURRENT_TIMESTAMP,"
            StrUpdate = StrUpdate & " PWUTENTE=?,"
            StrUpdate = StrUpdate & " PWPROGRAMMA=?,"
            ' The counts are Integers, so they are concatenated straight into the SQL text as
            ' digits.
            StrUpdate = StrUpdate & " NUMERODIFETTOSITA=" & NumeroDifettosita & ","
            StrUpdate = StrUpdate & " NUMERONONRECUPERATE=" & NumeroNonRecuperate & ","
            ' Rounded to 4 decimals, and any comma is swapped for a dot so a comma-decimal culture
            ' still gives a valid SQL literal. For example, 12.345678 prints as "12,3457" in such
            ' a culture and becomes 12.3457.
            StrUpdate = StrUpdate & " QTARECUPERATA=" & Math.Round(QtaRecuperata, 4).ToString.Replace(",", ".")
            StrUpdate = StrUpdate & " WHERE CHIAVE=" & ChiaveDif
            Dim CMDup As OdbcCommand = New OdbcCommand(StrUpdate, DBdata, DBdataTran)
            ' A null user or program name is stored as an empty string rather than NULL.
            CMDup.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            CMDup.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Dim i As Integer = CMDup.ExecuteNonQuery()
            ' Exactly one row must change. Zero means no defect has that key, and it is reported
            ' as a failure.
            If i <> 1 Then
                Throw New Exception("er_ModificaDifettosita")
            End If

            If IfAggRilevazione = True Then
                ' Runs after the update on the same connection and transaction, so the recomputed
                ' sums are meant to include the new quantities.
                If AggiornaScartiRilProd(DBdata, DBdataTran, MyDifettosita.ChiaveRilevazione) = False Then
                    Throw New Exception("er_AggiornaScartiRilProd_" & MyDifettosita.ChiaveRilevazione)
                End If
            End If

            Return True
        Catch ex As Exception
            ' Only logging happens here. The transaction stays open for the caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point: it owns the connection and transaction and wraps the transactional
    ''' overload, so the delete and the detection total refresh commit together or not at all.
    ''' </summary>
    Public Function EliminaDifettosita(ByVal ChiaveDifettosita As Integer,
                                       ByVal IfAggRilevazione As Boolean) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If EliminaDifettosita(DBdata, DBdataTran, ChiaveDifettosita, IfAggRilevazione) = False Then
                Throw New Exception("er_EliminaDifettosita")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed. In that case there
            ' is nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success the connection is already closed. This closes it on the failure paths.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Transactional delete of a single defect by its key. The caller handles commit or rollback.
    ''' </summary>
    Public Function EliminaDifettosita(ByRef DBdata As OdbcConnection,
                                       ByRef DBdataTran As OdbcTransaction,
                                       ByVal ChiaveDifettosita As Integer,
                                       ByVal IfAggRilevazione As Boolean) As Boolean
        Try
            Dim MyDifettosita As Difettosita = Nothing

            If IfAggRilevazione = True Then
                ' Must happen before the delete, because afterwards the row and its
                ' ChiaveRilevazione can no longer be read.
                MyDifettosita = RecuperaDifettosita(DBdata, DBdataTran, ChiaveDifettosita)
                If MyDifettosita.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaDifettosita_" & ChiaveDifettosita)
                End If
            End If

            'ELIMINO DIFETTI
            Dim Filtro As New StringCollection
            ' The filter is a plain "column=value" text, such as "CHIAVE=15" for key 15.
            Filtro.Add("CHIAVE=" & ChiaveDifettosita)
            ' Anything other than one deleted row counts as failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_dif", Filtro, True) <> 1 Then
                Throw New Exception("er_EliminaDifettosita")
            End If

            If IfAggRilevazione = True Then
                ' Recomputed after the delete, so the removed defect no longer adds to the
                ' detection totals.
                If AggiornaScartiRilProd(DBdata, DBdataTran, MyDifettosita.ChiaveRilevazione) = False Then
                    Throw New Exception("er_AggiornaScartiRilProd_" & MyDifettosita.ChiaveRilevazione)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point that deletes an order's defect rows in its own transaction and rolls
    ''' back on any failure.
    ''' </summary>
    Public Function EliminaDifettositaOrdine(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If EliminaDifettositaOrdine(DBdata, DBdataTran, ChiaveOrdine) = False Then
                Throw New Exception("er_EliminaDifettositaOrdine")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes by order key and does not touch any detection totals. Callers that need them current
    ''' must call AggiornaScartiRilProd themselves.
    ''' </summary>
    Public Function EliminaDifettositaOrdine(ByRef DBdata As OdbcConnection,
                                       ByRef DBdataTran As OdbcTransaction,
                                       ByVal ChiaveOrdine As Integer) As Boolean

        Try
            'ELIMINO Difettosita
            Dim Filtro As New StringCollection
            ' Filters on CHIAVEORDINE, the order key, rather than on the defect's own key.
            Filtro.Add("CHIAVEORDINE=" & ChiaveOrdine)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_dif", Filtro, True) <> 1 Then
                Throw New Exception("er_EliminaDistiteOrdineProduzione")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the three totals on one detection row from scratch by summing all its current
    ''' defects, instead of adjusting them by difference. For example, defects (3, 1.5, 2) and (2,
    ''' 0.5, 1) give TOTALEDIFETTOSITA=5, QTARECUPERATA=2.0 and TOTALENONRECUPERATI=3. With no
    ''' defects, zeros are written.
    ''' </summary>
    Public Function AggiornaScartiRilProd(ByRef DBdata As OdbcConnection,
                                      ByRef DBdataTran As OdbcTransaction,
                                      ByVal ChiaveRil As Integer) As Boolean
        Try
            Dim TotaleDifettosita As Decimal = 0
            Dim TotaleRecuperate As Decimal = 0
            Dim TotaleNonRecuperate As Decimal = 0

            ' If this returns Nothing, the For Each throws a NullReferenceException. It is caught
            ' below and reported as False.
            Dim Difetti As ArrayList = RecuperaDifettositaRilevazione(DBdata, DBdataTran, ChiaveRil)
            ' Each element is cast to Difettosita. Any other type in the list throws and ends in
            ' False.
            For Each obj As Difettosita In Difetti
                TotaleDifettosita = TotaleDifettosita + obj.NumeroDifettosita
                TotaleRecuperate = TotaleRecuperate + obj.QtaRecuperata
                TotaleNonRecuperate = TotaleNonRecuperate + obj.NumeroNonRecuperate
            Next

            Dim strUpdate As String = "UPDATE dt_ordprz_ril"

            strUpdate = strUpdate & " SET PWDATA=CURRENT_TIMESTAMP,"
            strUpdate = strUpdate & " PWUTENTE=?,"
            strUpdate = strUpdate & " PWPROGRAMMA=?,"
            ' Rounded to 6 decimals, with the comma turned into a dot for the SQL literal, as in
            ' ModificaDifettosita.
            strUpdate = strUpdate & " TOTALEDIFETTOSITA=" & Math.Round(TotaleDifettosita, 6).ToString.Replace(",", ".") & ","
            strUpdate = strUpdate & " QTARECUPERATA=" & Math.Round(TotaleRecuperate, 6).ToString.Replace(",", ".") & ","
            strUpdate = strUpdate & " TOTALENONRECUPERATI=" & Math.Round(TotaleNonRecuperate, 6).ToString.Replace(",", ".")
            strUpdate = strUpdate & " WHERE CHIAVE=" & ChiaveRil
            Dim cmdUpdate As New OdbcCommand(strUpdate, DBdata, DBdataTran)
            cmdUpdate.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            cmdUpdate.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Dim i As Integer = cmdUpdate.ExecuteNonQuery()
            ' The detection row must exist and be the only match. Otherwise the caller's
            ' transaction is expected to roll back.
            If i <> 1 Then
                Throw New Exception("er_update_dt_ordiniproduzione_rilevazioneore_" & ChiaveRil)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the row at the enumerator's Current position, so the caller must already have called
    ''' MoveNext and received True. Any conversion failure is logged and returns Nothing, and the
    ''' list builders add that Nothing to their results.
    ''' </summary>
    Private Function RiempiStrutturaImballoOrdine(ByVal RigheDati As IEnumerator(Of DataRow)) As ImballoOrdine
        Try
            Dim MItem As New ImballoOrdine

            MItem.Chiave = RigheDati.Current("CHIAVE")
            MItem.ChiaveImballo = RigheDati.Current("CHIAVEIMBALLO")
            MItem.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            MItem.CodiceGruppoImballi = RigheDati.Current("CODICEGRUPPOIMBALLI")
            MItem.CodiceComponente = RigheDati.Current("CODICECOMPONENTE")
            MItem.Magazzino = RigheDati.Current("MAGAZZINO")
            MItem.UM = RigheDati.Current("UM")
            MItem.QuantitaImballi = RigheDati.Current("QUANTITAIMBALLI")
            MItem.CapacitaImballo = RigheDati.Current("CAPACITAIMBALLO")
            MItem.QuantitaAssegnata = RigheDati.Current("QUANTITAASSEGNATA")

            ' Concatenating "" turns a DBNull into an empty string before Trim. Empty or unknown
            ' codes fall to NonGestito, just like "N".
            Select Case (RigheDati.Current("SCARICOCOMPONENTE") & "").trim
                Case "V"
                    MItem.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento

                Case "S"
                    MItem.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Spedizione

                Case "N"
                    MItem.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito

                Case Else
                    MItem.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.NonGestito
            End Select

            MItem.MultiploArrotondamento = RigheDati.Current("MULTIPLOARROTONDAMENTO")

            ' Same fallback rule for the component type: only "E" and "I" map to something other
            ' than NonGestito.
            Select Case (RigheDati.Current("TIPOCOMPONENTE") & "").trim
                Case "E"
                    MItem.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno

                Case "I"
                    MItem.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Interno

                Case "N"
                    MItem.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito

                Case Else
                    MItem.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.NonGestito
            End Select

            MItem.QuantitaUtilizzata = RigheDati.Current("QUANTITAUTILIZZATA")
            ' SALDATO defaults to False when null or blank. Otherwise Boolean.Parse accepts only
            ' "True" or "False" in any case, so text such as "1" throws and the whole row maps to
            ' Nothing.
            MItem.Saldato = False
            If (RigheDati.Current("SALDATO") & "").trim <> "" Then
                MItem.Saldato = Boolean.Parse(RigheDati.Current("SALDATO"))
            End If
            MItem.DataFabbisogno = RigheDati.Current("DATAFABBISOGNO")
            MItem.LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")

            Return MItem
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' RECUPERA TUTTI GLI ARTICOLI IMBALLO PER UN ORDINE PRODUZIONE
    ''' </summary>
    Public Function RecuperaImballiOrdine(ByVal ChiaveRiga As Integer, Optional ByVal OrderBy As String = "") As ArrayList
        ' Read-only entry point with its own connection and no transaction.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim MyArray As ArrayList = RecuperaImballiOrdine(DBdata, Nothing, ChiaveRiga, OrderBy)
            DBdata.Close()
            Return MyArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaImballiOrdine(ByRef DBdata As OdbcConnection,
                                         ByVal ChiaveRiga As Integer,
                                         Optional ByVal OrderBy As String = "") As ArrayList
        Try
            ' Passes Nothing as the transaction, so the command runs outside any transaction.
            Return RecuperaImballiOrdine(DBdata, Nothing, ChiaveRiga, OrderBy)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' RECUPERA TUTTI GLI ARTICOLI IMBALLO PER UN ORDINE PRODUZIONE
    ''' </summary>
    Public Function RecuperaImballiOrdine(ByRef DBdata As OdbcConnection,
                                          ByRef DBdataTran As OdbcTransaction,
                                          ByVal ChiaveRiga As Integer,
                                          Optional ByVal OrderBy As String = "") As ArrayList
        Try
            Dim MyArray As New ArrayList
            ' ChiaveRiga is an Integer, so it is concatenated directly and filters on
            ' CHIAVEORDINE.
            Dim strSQLstring As String = "SELECT * FROM dt_ordprz_imb WHERE CHIAVEORDINE=" & ChiaveRiga
            strSQLstring = strSQLstring & " ORDER BY "
            If (OrderBy Is Nothing OrElse OrderBy.Trim = "") Then
                strSQLstring = strSQLstring & "CHIAVEIMBALLO,CHIAVE"
            ElseIf System.Text.RegularExpressions.Regex.IsMatch(OrderBy, "^[\w\s,\.]+$") Then
                strSQLstring = strSQLstring & OrderBy
            Else
                strSQLstring = strSQLstring & "CHIAVEIMBALLO,CHIAVE"
            End If
            Dim CMDsql As OdbcCommand = Nothing
            ' With a transaction open on the connection, the command has to be given that
            ' transaction or ADO.NET refuses to run it. That is why there are two constructions.
            If DBdataTran Is Nothing Then
                CMDsql = New OdbcCommand(strSQLstring, DBdata)
            Else
                CMDsql = New OdbcCommand(strSQLstring, DBdata, DBdataTran)
            End If
            Dim Dadapter As New OdbcDataAdapter(CMDsql)
            Dim DSet As New DataTable
            Dadapter.Fill(DSet)
            ' The enumerator itself is handed to the mapper, which reads Current instead of
            ' receiving a DataRow.
            Dim Righe As IEnumerator(Of DataRow) = DSet.Rows.GetEnumerator
            While Righe.MoveNext
                MyArray.Add(RiempiStrutturaImballoOrdine(Righe))
            End While
            Return MyArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' RECUPERA TUTTI GLI ARTICOLI IMBALLO PER UN ORDINE PRODUZIONE
    ''' E GRUPPO IMBALLO NON SERVE RESET ARGOMENTO !!!!
    ''' </summary>
    Public Function RecuperaImballiDaOrdineGruppo(ByVal ChiaveOrdine As Integer, CodiceGruppoImballo As String) As ArrayList
        ' Read-only entry point with its own connection and no transaction.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim MyArray As ArrayList = RecuperaImballiDaOrdineGruppo(DBdata, Nothing, ChiaveOrdine, CodiceGruppoImballo)
            DBdata.Close()
            Return MyArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    Public Function RecuperaImballiDaOrdineGruppo(ByRef DBdata As OdbcConnection,
                                        ByVal ChiaveOrdine As Integer, CodiceGruppoImballo As String) As ArrayList
        Try
            ' Passes Nothing as the transaction, so the command runs outside any transaction.
            Return RecuperaImballiDaOrdineGruppo(DBdata, Nothing, ChiaveOrdine, CodiceGruppoImballo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' RECUPERA TUTTI GLI ARTICOLI IMBALLO PER UN ORDINE PRODUZIONE
    ''' E GRUPPO IMBALLO
    ''' </summary>
    Public Function RecuperaImballiDaOrdineGruppo(ByRef DBdata As OdbcConnection,
                                            ByRef DBdataTran As OdbcTransaction,
                                            ByVal ChiaveOrdine As Integer, CodiceGruppoImballo As String) As ArrayList
        Try
            Dim MyArray As New ArrayList

            ' The group code is a string, so it is bound as a positional parameter instead of
            ' being concatenated. The integer order key is concatenated.
            Dim strSQLstring As String = "Select * FROM dt_ordprz_imb WHERE CHIAVEORDINE=" & ChiaveOrdine & " AND CODICEGRUPPOIMBALLI = ?"
            strSQLstring = strSQLstring & " ORDER BY CHIAVEIMBALLO,CHIAVE"
            Dim CMDsql As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMDsql = New OdbcCommand(strSQLstring, DBdata)
            Else
                CMDsql = New OdbcCommand(strSQLstring, DBdata, DBdataTran)
            End If
            ' A Nothing group code is sent as an empty string, which only matches rows whose code
            ' is stored as empty.
            CMDsql.Parameters.AddWithValue("CODICEGRUPPOIMBALLI", If(CodiceGruppoImballo, ""))
            Dim Dadapter As New OdbcDataAdapter(CMDsql)
            Dim DSet As New DataTable
            Dadapter.Fill(DSet)
            Dim Righe As IEnumerator(Of DataRow) = DSet.Rows.GetEnumerator
            While Righe.MoveNext
                MyArray.Add(RiempiStrutturaImballoOrdine(Righe))
            End While
            Return MyArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' RECUPERA COMPONENTE IMBALLO PER UN ORDINE PRODUZIONE
    ''' GRIUPPO IMBALLO
    ''' </summary>
    Public Function RecuperaComponenteImballoOrdine(ByVal ChiaveImballo As Integer) As ImballoOrdine
        ' Read-only entry point with its own connection and no transaction.
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim MyItem As ImballoOrdine = RecuperaComponenteImballoOrdine(DBdata, Nothing, ChiaveImballo)
            DBdata.Close()
            Return MyItem
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaComponenteImballoOrdine(ByRef DBdata As OdbcConnection,
                                         ByVal ChiaveImballo As Integer) As ImballoOrdine
        Try
            ' Passes Nothing as the transaction, so the command runs outside any transaction.
            Return RecuperaComponenteImballoOrdine(DBdata, Nothing, ChiaveImballo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' RECUPERA COMPONENTE IMBALLO PER UN ORDINE PRODUZIONE E GRUPPO IMBALLO
    ''' </summary>
    Public Function RecuperaComponenteImballoOrdine(ByRef DBdata As OdbcConnection,
                                                    ByRef DBdataTran As OdbcTransaction,
                                                    ByVal ChiaveImballo As Integer) As ImballoOrdine
        Try
            ' Starts as an empty ImballoOrdine, so when no row matches the caller gets an empty
            ' object rather than Nothing.
            Dim MyItem As New ImballoOrdine
            Dim strSQLstring As String = "Select * FROM dt_ordprz_imb WHERE CHIAVE=" & ChiaveImballo
            Dim CMDsql As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMDsql = New OdbcCommand(strSQLstring, DBdata)
            Else
                CMDsql = New OdbcCommand(strSQLstring, DBdata, DBdataTran)
            End If
            Dim Dadapter As New OdbcDataAdapter(CMDsql)
            Dim DSet As New DataTable
            Dadapter.Fill(DSet)
            Dim Righe As IEnumerator(Of DataRow) = DSet.Rows.GetEnumerator
            ' The loop overwrites MyItem on each row, so if more than one row came back, the last
            ' one read is returned.
            While Righe.MoveNext
                MyItem = RiempiStrutturaImballoOrdine(Righe)
            End While
            Return MyItem
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only entry point with its own connection and no transaction.
    ''' </summary>
    Public Function RecuperaListaComponentiImballoOrdine(ByVal ChiaveImballo As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim MyArray As ArrayList = RecuperaListaComponentiImballoOrdine(DBdata, Nothing, ChiaveImballo)
            DBdata.Close()
            Return MyArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaListaComponentiImballoOrdine(ByRef DBdata As OdbcConnection,
                                        ByVal ChiaveImballo As Integer) As ArrayList
        Try
            ' Passes Nothing as the transaction, so the command runs outside any transaction.
            Return RecuperaListaComponentiImballoOrdine(DBdata, Nothing, ChiaveImballo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaComponentiImballoOrdine(ByRef DBdata As OdbcConnection,
                                         ByRef DBdataTran As OdbcTransaction,
                                         ByVal ChiaveImballo As Integer) As ArrayList
        Try
            Dim MyArray As New ArrayList
            ' Filters on CHIAVEIMBALLO, unlike RecuperaComponenteImballoOrdine, which filters on
            ' CHIAVE, so this returns every row sharing that packaging key.
            Dim strSQLstring As String = "SELECT * FROM dt_ordprz_imb WHERE CHIAVEIMBALLO=" & ChiaveImballo
            strSQLstring = strSQLstring & " ORDER BY CHIAVEIMBALLO,CHIAVE"
            Dim CMDsql As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMDsql = New OdbcCommand(strSQLstring, DBdata)
            Else
                CMDsql = New OdbcCommand(strSQLstring, DBdata, DBdataTran)
            End If
            Dim Dadapter As New OdbcDataAdapter(CMDsql)
            Dim DSet As New DataTable
            Dadapter.Fill(DSet)
            Dim Righe As IEnumerator(Of DataRow) = DSet.Rows.GetEnumerator
            While Righe.MoveNext
                ' A row that fails to map adds Nothing to the list rather than being skipped.
                MyArray.Add(RiempiStrutturaImballoOrdine(Righe))
            End While
            Return MyArray
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


End Class
