' Reads open sales delivery-note rows from dt_ddtven_rows and wraps one row edit in a transaction.
' Each reading method builds a SELECT that keeps only rows with an empty or null STATO and a DITTA
' that is empty, null or equal to Login.Azienda, then adds optional filters. It fills a DataTable
' and turns each DataRow into a structure through RiempiStrutturaRigaDDTVendita, attaching notes
' from RecuperaNoteRigaDDT when asked. The overloads chain together: the version without a
' connection opens one, the version without a transaction passes Nothing, and the full version
' runs the query. Failures are logged with Login.Utente and returned as Nothing, or as False for
' the edit.
Partial Public Class FunzioniDDTVendita

#Region "Gestione documenti DDT Vendita"
#Region "dt_ddtven_rows"
    ''' <summary>
    ''' Returns the open rows whose CHIAVE appears in ListaChiavi, ordered by CHIAVE. ListaChiavi
    ''' and FiltroTipoRiga are pasted into IN (...) exactly as given, so the caller supplies the
    ''' text that belongs inside the parentheses, for example "12,15,20".
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaDaChiaviRighe(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Dim res As New ArrayList
            Dim sql As String
            ' The ? placeholders are positional under ODBC, so the order of the AddWithValue calls
            ' below must follow the order of the placeholders in the finished string.
            sql = "SELECT * FROM dt_ddtven_rows WHERE (STATO='' OR STATO IS NULL) AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            If FiltroTipoRiga <> "" Then sql &= " AND TIPORIGA IN (" & FiltroTipoRiga & ")"
            sql &= " AND CHIAVE IN (" & ListaChiavi & ")"
            sql &= " ORDER BY CHIAVE"
            Dim cmd As Odbc.OdbcCommand
            ' When a connection has a pending local transaction, ADO.NET requires each command on
            ' it to carry that transaction. Passing DBdataTran through also lets these reads see
            ' uncommitted changes made by the caller.
            If Not DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            Else
                cmd = New Odbc.OdbcCommand(sql, DBdata)
            End If
            ' The name @DITTA is ignored by ODBC binding. A null Login.Azienda is sent as an empty
            ' string, so the DITTA=? test then matches only rows whose DITTA is also empty.
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            For Each riga As DataRow In dt.Rows
                Dim note As ArrayList = Nothing
                ' Notes cost one extra query per row, run on the same connection and transaction.
                ' When RecuperaNote is False, Nothing is passed to RiempiStrutturaRigaDDTVendita.
                If RecuperaNote = True Then note = RecuperaNoteRigaDDT(DBdata, DBdataTran, riga("CHIAVE"), ModalitaRestituzioneNote)
                res.Add(RiempiStrutturaRigaDDTVendita(riga, note))
            Next
            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals failure, while a query that matches no rows still returns an empty
            ' ArrayList, so callers can tell the two apart.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' associato a AMM_Cli
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaNonEvaseCompletamente(ByVal ClieFatt As String, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal DataConsegna As Integer = 0, Optional ByVal DataDocDa As Integer = 0, Optional ByVal DataDocA As Integer = 0) As ArrayList
        ' Opens a private connection from Login.DBAziendaString for a single read. The Finally
        ' block closes it on every path, including when the inner overload throws.
        Dim DBaccess As New Odbc.OdbcConnection
        Try
            DBaccess.ConnectionString = Login.DBAziendaString
            DBaccess.Open()
            Dim res As ArrayList = RecuperaRigheDDTVenditaNonEvaseCompletamente(DBaccess, ClieFatt, CausaleVendita, ModalitaPagamento, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, DataConsegna, DataDocDa, DataDocA)
            DBaccess.Close()
            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBaccess.State <> ConnectionState.Closed Then DBaccess.Close()
        End Try
    End Function

    ''' <summary>
    ''' associato a AMM_Cli
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaNonEvaseCompletamente(ByRef DBdata As Odbc.OdbcConnection, ByVal ClieFatt As String, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal DataConsegna As Integer = 0, Optional ByVal DataDocDa As Integer = 0, Optional ByVal DataDocA As Integer = 0) As ArrayList
        Try
            ' Runs the query with no transaction, so it sees only committed data.
            Return RecuperaRigheDDTVenditaNonEvaseCompletamente(DBdata, Nothing, ClieFatt, CausaleVendita, ModalitaPagamento, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, DataConsegna, DataDocDa, DataDocA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows of one billing customer that are not yet fully invoiced. By the remarks
    ''' further down, N means not advanced and P means partial, so rows marked C (closed) are left
    ''' out.
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaNonEvaseCompletamente(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ClieFatt As String, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal DataConsegna As Integer = 0, Optional ByVal DataDocDa As Integer = 0, Optional ByVal DataDocA As Integer = 0) As ArrayList
        Try
            Dim res As New ArrayList
            Dim Cmie As New FunzioniCommenti(Login)
            Dim sql As String

            sql = "SELECT * FROM dt_ddtven_rows WHERE (STATO='' OR STATO IS NULL) AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"

            If FiltroTipoRiga <> "" Then sql &= " AND TIPORIGA IN (" & FiltroTipoRiga & ")"
            ' Dates arrive as integers and are compared as numbers. A value of 0 or less adds no
            ' condition, and the same holds for DataDocDa and DataDocA.
            If DataConsegna > 0 Then
                sql &= " AND DATACONSEGNARICHIESTA<=" & DataConsegna
            End If
            ' This second placeholder is always present, and its value is bound second, after
            ' DITTA. A null ClieFatt is sent as an empty string, so only rows with an empty
            ' customer code match.
            sql &= " AND CLIENTEFATTURAZIONE=?"
            sql &= " AND (AVANZAMENTOFATTURAZIONE='N' OR AVANZAMENTOFATTURAZIONE='P')"

            ' The causale is escaped with Utility.ValidateString and written inline instead of
            ' being bound. This keeps the placeholder count at two, which matches the two
            ' parameters added below.
            If CausaleVendita <> "" Then sql &= " AND CAUSALE='" & Utility.ValidateString(CausaleVendita, TelnoVan.TelnoVan.MatchType.Compara) & "'"
            ' A correlated subquery reads MODALITAPAGAMENTO from the header linked by CHIAVEDDT.
            ' If a row has no header, the subquery yields NULL and the comparison fails, so that
            ' row is excluded.
            If ModalitaPagamento <> "" Then sql &= " AND (SELECT MODALITAPAGAMENTO FROM dt_ddtven_head WHERE dt_ddtven_head.CHIAVE=dt_ddtven_rows.CHIAVEDDT)='" & Utility.ValidateString(ModalitaPagamento, TelnoVan.TelnoVan.MatchType.Compara) & "'"

            ' The two date bounds are inclusive and independent. Setting only DataDocDa gives an
            ' open-ended range from that date on.
            If DataDocDa > 0 Then sql &= " AND DATADDT>=" & DataDocDa
            If DataDocA > 0 Then sql &= " AND DATADDT<=" & DataDocA

            ' Rows come back by ORDINAMENTO, and ties are broken by PROMOZIONE and then
            ' DISTINTABASE, both descending.
            sql &= " ORDER BY ORDINAMENTO,PROMOZIONE DESC ,DISTINTABASE DESC "
            Dim cmd As Odbc.OdbcCommand
            If Not DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            Else
                cmd = New Odbc.OdbcCommand(sql, DBdata)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            cmd.Parameters.AddWithValue("@CLIENTEFATTURAZIONE", If(ClieFatt, ""))

            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            For Each riga As DataRow In dt.Rows
                Dim note As ArrayList = Nothing
                If RecuperaNote = True Then note = RecuperaNoteRigaDDT(DBdata, DBdataTran, riga("CHIAVE"), ModalitaRecuperaNote)
                res.Add(RiempiStrutturaRigaDDTVendita(riga, note))
            Next
            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' associato a AMM_Cli
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaNonEvaseCompletamenteDaKDDt(ByVal KDdt As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                                       Optional ByVal FiltroTipoRiga As String = "", Optional ByVal DataConsegna As Integer = 0, Optional ByVal DataDocDa As Integer = 0, Optional ByVal DataDocA As Integer = 0, Optional ByVal FiltroCausale As String = "") As ArrayList
        Dim DBaccess As New Odbc.OdbcConnection
        Try
            DBaccess.ConnectionString = Login.DBAziendaString
            DBaccess.Open()
            Dim res As ArrayList = RecuperaRigheDDTVenditaNonEvaseCompletamenteDaKDDt(DBaccess, Nothing, KDdt, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, DataConsegna, DataDocDa, DataDocA, FiltroCausale)
            DBaccess.Close()
            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBaccess.State <> ConnectionState.Closed Then DBaccess.Close()
        End Try
    End Function

    ''' <summary>
    ''' associato a AMM_Cli
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaNonEvaseCompletamenteDaKDDt(ByRef DBdata As Odbc.OdbcConnection, ByVal KDdt As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal DataConsegna As Integer = 0, Optional ByVal DataDocDa As Integer = 0, Optional ByVal DataDocA As Integer = 0, Optional ByVal FiltroCausale As String = "") As ArrayList
        Try
            Return RecuperaRigheDDTVenditaNonEvaseCompletamenteDaKDDt(DBdata, Nothing, KDdt, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, DataConsegna, DataDocDa, DataDocA, FiltroCausale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same selection as the customer version, but limited to the rows of one delivery note
    ''' identified by KDdt, with no customer or payment filter and an optional causale filter.
    ''' </summary>
    Public Function RecuperaRigheDDTVenditaNonEvaseCompletamenteDaKDDt(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KDdt As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal DataConsegna As Integer = 0, Optional ByVal DataDocDa As Integer = 0, Optional ByVal DataDocA As Integer = 0, Optional ByVal FiltroCausale As String = "") As ArrayList
        Try
            Dim res As New ArrayList
            Dim Cmie As New FunzioniCommenti(Login)
            Dim sql As String

            sql = "SELECT * FROM dt_ddtven_rows WHERE (STATO='' OR STATO IS NULL) AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' KDdt is an Integer, so concatenating it can only produce a number. A key that does
            ' not exist simply returns an empty list.
            sql &= " AND CHIAVEDDT=" & KDdt
            sql &= " AND (AVANZAMENTOFATTURAZIONE='N' OR AVANZAMENTOFATTURAZIONE='P')"

            If FiltroTipoRiga <> "" Then sql &= " AND TIPORIGA IN (" & FiltroTipoRiga & ")"
            If DataConsegna > 0 Then sql &= " AND DATACONSEGNARICHIESTA<=" & DataConsegna
            ' The CAUSALE placeholder and its parameter are added under the same test, so the
            ' number of placeholders and bound values always agree. The value is bound second,
            ' after DITTA.
            If FiltroCausale <> "" Then sql &= " AND CAUSALE=?"
            If DataDocDa > 0 Then sql &= " AND DATADDT>=" & DataDocDa
            If DataDocA > 0 Then sql &= " AND DATADDT<=" & DataDocA
            sql &= " ORDER BY ORDINAMENTO,PROMOZIONE DESC ,DISTINTABASE DESC "
            Dim cmd As Odbc.OdbcCommand
            If Not DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            Else
                cmd = New Odbc.OdbcCommand(sql, DBdata)
            End If
            cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' The causale is bound here as written, unlike the customer version, which escapes it
            ' and places it inline.
            If FiltroCausale <> "" Then cmd.Parameters.AddWithValue("@CAUSALE", FiltroCausale)

            Dim da As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            For Each riga As DataRow In dt.Rows
                Dim note As ArrayList = Nothing
                If RecuperaNote = True Then note = RecuperaNoteRigaDDT(DBdata, DBdataTran, riga("CHIAVE"), ModalitaRecuperaNote)
                res.Add(RiempiStrutturaRigaDDTVendita(riga, note))
            Next
            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <remarks></remarks>
    ''' Avanzamento
    ''' P = parziale
    ''' N = non avanzato
    '''C= chiusa
    Public Function ModificaRigaDDTVendita(ByVal ChiaveRiga As Integer, ByVal CodiceProdotto As String, ByVal DescrizioneProdotto As String, ByVal Magazzino As String,
                                              ByVal UM As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal,
                                              ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal,
                                              ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal CodiceIva As String,
                                              ByVal DataConsegna As Integer, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal,
                                              ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal RiferimentiCliente As String, ByVal DataRiferimentiCliente As Integer,
                                                   ByVal Omaggio As Boolean, ByVal MemorizzaDistintaElos As Boolean, ByVal ComportamentoKitElos As Boolean, ByVal AggiornaTestata As Boolean, ByVal RicalcolaAutoPesiColli As Boolean, ByVal Promozione As Integer, ByVal aggFlagStampato As Boolean, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal Commessa As String) As Boolean
        ' DBdata carries the transaction that the write runs in, and DBaccess is a second,
        ' non-transactional connection to the same database. Both are handed to the worker
        ' overload, which decides what runs on each.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBaccess As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction is started before the worker runs, so all of its changes on DBdata
            ' either commit together or roll back together.
            DBdataTran = DBdata.BeginTransaction()
            DBaccess.ConnectionString = Login.DBAziendaString
            DBaccess.Open()
            If ModificaRigaDDTVendita(DBaccess, DBdata, DBdataTran, ChiaveRiga, CodiceProdotto, DescrizioneProdotto, Magazzino, UM, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, CodiceIva, DataConsegna, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, RiferimentiCliente, DataRiferimentiCliente,
                                      Omaggio, MemorizzaDistintaElos, ComportamentoKitElos, AggiornaTestata, RicalcolaAutoPesiColli, Promozione, aggFlagStampato, UMVendita, QuantitaVendita, PrezzoVendita, Commessa) = False Then
                ' A False result from the worker is turned into an exception so that the Catch
                ' block rolls back and logs, instead of committing a partial change.
                Throw New Exception("er_ModificaRigaFatturaVendita")
            End If
            ' The commit happens only after the worker has reported success. The connections are
            ' then closed, and the Finally block finds them already closed.
            DBdataTran.Commit()
            DBdata.Close()
            DBaccess.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if opening DBdata or BeginTransaction failed, and in
            ' that case there is nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Both connections are closed on every exit path, including a failure while opening
            ' DBaccess after the transaction had already started.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBaccess.State <> ConnectionState.Closed Then DBaccess.Close()
        End Try
    End Function
#End Region
#End Region
End Class
