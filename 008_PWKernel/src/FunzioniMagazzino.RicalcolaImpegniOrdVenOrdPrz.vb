' Rebuilds the committed-stock columns of dt_maga_gia from the open order rows that create them:
' customer orders, split into regular and programme commitments, and production orders. Each
' recalculation first zeroes the target column for the company, optionally narrowed to one product
' and/or warehouse. It then runs an aggregate query that totals the residual quantities per
' product and warehouse and passes each total to AggiornaGiacenzaProdotto. Every statement uses
' "?" placeholders whose values are collected in a list, in the same order the placeholders appear
' in the text, and CreaComandoConParametri binds them. Both public functions run on the caller's
' connection and transaction, never commit, and turn any exception into a logged False result.
Imports TelnoVan.TelnoVan
Imports System.Math
Imports PWKernel.Riclassificazione
Imports Siberix.ReportWriter
Imports TelnoVan

Partial Public Class FunzioniMagazzino
#Region "RicalcolaProgrGiacenze_ImpegniMaga_OrdVen"
    ''' <summary>
    ''' Runs two passes. The first handles customer-order rows whose causale is not a
    ''' sales-programme causale and fills QUANTITAIMPEGNATAPERORDINECLIENTE. The second handles rows
    ''' with a programme causale and fills QTAIMPEGNATAPERPROGORDCLIE. Empty or Nothing filters mean
    ''' all products or all warehouses.
    ''' </summary>
    Public Function RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal FiltraProdotto As String, ByVal FiltraMagazzino As String) As Boolean
        Try
            Dim FunzAnagrafiche As New FunzioniAnagrafiche(Login)
            ' The comma-separated list of causali of the ProgrammaVendite type decides which pass
            ' an order row belongs to. It is split later by AggiungiParametriLista.
            Dim CausaliVenProgComm As String = FunzAnagrafiche.RecuperaCausaliVenditaDaTipo(DBData, DBDataTran, FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite)
            Dim Parametri As New List(Of String)
            ' The column is reset before recomputing because the loops below only touch
            ' product/warehouse pairs returned by the query. Without the reset, stock with no
            ' remaining open orders would keep its old commitment. The <>0 condition skips rows
            ' that are already zero.
            Dim Sql As String = "UPDATE dt_maga_gia SET QUANTITAIMPEGNATAPERORDINECLIENTE=0"
            Sql += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=" & AggiungiParametro(Parametri, Login.Azienda) & ")"
            If If(FiltraProdotto, "").Trim <> "" Then Sql += " AND PRODOTTO=" & AggiungiParametro(Parametri, FiltraProdotto)
            If If(FiltraMagazzino, "").Trim <> "" Then Sql += " AND MAGAZZINO=" & AggiungiParametro(Parametri, FiltraMagazzino)
            Sql += " AND QUANTITAIMPEGNATAPERORDINECLIENTE<>0"
            Dim ComandoSql As Odbc.OdbcCommand = CreaComandoConParametri(Sql, DBData, DBDataTran, Parametri)
            ' ExecuteNonQuery returns the number of affected rows, so matching no rows (0) is
            ' accepted. Only a negative result raises an error.
            If ComandoSql.ExecuteNonQuery < 0 Then Throw New Exception("er_QUANTITAIMPEGNATAPERORDINECLIENTE_0")

            Parametri = New List(Of String)
            Sql = "UPDATE dt_maga_gia SET QTAIMPEGNATAPERPROGORDCLIE=0"
            Sql += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=" & AggiungiParametro(Parametri, Login.Azienda) & ")"
            If If(FiltraProdotto, "").Trim <> "" Then Sql += " AND PRODOTTO=" & AggiungiParametro(Parametri, FiltraProdotto)
            If If(FiltraMagazzino, "").Trim <> "" Then Sql += " AND MAGAZZINO=" & AggiungiParametro(Parametri, FiltraMagazzino)
            Sql += " AND QTAIMPEGNATAPERPROGORDCLIE<>0"
            ComandoSql = CreaComandoConParametri(Sql, DBData, DBDataTran, Parametri)
            If ComandoSql.ExecuteNonQuery < 0 Then Throw New Exception("er_QTAIMPEGNATAPERPROGORDCLIE_0")

            ' Each statement gets a fresh parameter list, because positional binding requires
            ' exactly one value per "?" in that statement's text.
            Parametri = New List(Of String)
            Sql = "SELECT CODICEPRODOTTO,MAGAZZINO,SUM(QTAIMPEGNO) AS QTAIMPEGNO FROM"
            Sql += " ("
            ' The residual is ordered minus delivered quantity per article and row warehouse. For
            ' example, QUANTITA 10 with QUANTITABOLLETTAZIONE 4 commits 6.
            Sql += " SELECT CODICEARTICOLO AS CODICEPRODOTTO,MAGAZZINORIGA AS MAGAZZINO,COALESCE(SUM(QUANTITA-QUANTITABOLLETTAZIONE), 0) AS QTAIMPEGNO"
            Sql += " FROM vl_ordven WHERE (DITTA IS NULL OR DITTA='' OR DITTA=" & AggiungiParametro(Parametri, Login.Azienda) & ")"
            Sql += " AND TIPORIGA=1"
            ' Rows that are fully delivered, marked 'C' in AVANZAMENTOBOLLETTAZIONE, or flagged as
            ' settled add nothing, so only positive residuals reach the sum.
            Sql += " AND QUANTITABOLLETTAZIONE<QUANTITA AND AVANZAMENTOBOLLETTAZIONE<>'C' AND SALDATO<>'true'"
            Sql += " AND CODICEARTICOLO NOT IN (SELECT CODICE FROM an_prod WHERE LIVELLOPROD = 4)"
            Sql += " AND APPROVATO<>0"
            ' Programme causali are excluded here because the second pass counts them. When the
            ' list is empty, no causale filter is added and every causale counts in this pass.
            If CausaliVenProgComm.Trim <> "" Then Sql += " AND CAUSALE NOT IN(" & AggiungiParametriLista(Parametri, CausaliVenProgComm) & ")"
            ' Without a product filter, rows with an empty article code are dropped, so no stock
            ' row is updated for a blank product. The warehouse condition on the next line works
            ' the same way.
            If If(FiltraProdotto, "").Trim <> "" Then Sql += " AND CODICEARTICOLO=" & AggiungiParametro(Parametri, FiltraProdotto) Else Sql += " AND CODICEARTICOLO<>''"
            If If(FiltraMagazzino, "").Trim <> "" Then Sql += " AND MAGAZZINORIGA=" & AggiungiParametro(Parametri, FiltraMagazzino) Else Sql += " AND MAGAZZINORIGA<>''"
            Sql += " GROUP BY CODICEARTICOLO,MAGAZZINORIGA"
            Sql += " UNION ALL"
            ' The second branch adds packaging components tied to the order rows. Their residual
            ' is QUANTITAIMBALLI minus QUANTITAUTILIZZATA, counted only when SCARICOCOMPONENTE is
            ' 'S' or 'V'.
            Sql += " SELECT CODICECOMPONENTE AS CODICEPRODOTTO,MAGAZZINO AS MAGAZZINO,COALESCE(SUM(QUANTITAIMBALLI-QUANTITAUTILIZZATA), 0) AS QTAIMPEGNO"
            Sql += " FROM vl_ordven_rows_imb  WHERE (DITTA IS NULL OR DITTA='' OR DITTA=" & AggiungiParametro(Parametri, Login.Azienda) & ")"
            Sql += " AND QUANTITAUTILIZZATA<QUANTITAIMBALLI AND SALDATO<>'true'"
            Sql += " AND CODICECOMPONENTE NOT IN (SELECT CODICE FROM an_prod WHERE LIVELLOPROD = 4)"
            Sql += " AND APPROVATO<>0"
            If CausaliVenProgComm.Trim <> "" Then Sql += " AND CAUSALE NOT IN(" & AggiungiParametriLista(Parametri, CausaliVenProgComm) & ")"
            If If(FiltraProdotto, "").Trim <> "" Then Sql += " AND CODICECOMPONENTE=" & AggiungiParametro(Parametri, FiltraProdotto) Else Sql += " AND CODICECOMPONENTE<>''"
            If If(FiltraMagazzino, "").Trim <> "" Then Sql += " AND MAGAZZINO=" & AggiungiParametro(Parametri, FiltraMagazzino) Else Sql += " AND MAGAZZINO<>''"
            Sql += " AND (SCARICOCOMPONENTE='S' OR SCARICOCOMPONENTE='V')"
            Sql += " GROUP BY CODICECOMPONENTE,MAGAZZINO"
            ' The outer query sums both branches per product and warehouse. UNION ALL keeps both
            ' contributions when the same code appears as an article and as a component. For
            ' example, 6 from order rows plus 2 from packaging gives 8.
            Sql += " )as tabx"
            Sql += " WHERE CODICEPRODOTTO<>''"
            ' The outer filters repeat the inner ones, so their values are appended again after
            ' all the inner parameters, matching where their placeholders fall in the text.
            If If(FiltraProdotto, "").Trim <> "" Then Sql += " AND CODICEPRODOTTO=" & AggiungiParametro(Parametri, FiltraProdotto)
            If If(FiltraMagazzino, "").Trim <> "" Then Sql += " AND MAGAZZINO=" & AggiungiParametro(Parametri, FiltraMagazzino)
            Sql += " GROUP BY CODICEPRODOTTO,MAGAZZINO"
            Sql += " ORDER BY CODICEPRODOTTO,MAGAZZINO"
            ComandoSql = CreaComandoConParametri(Sql, DBData, DBDataTran, Parametri)
            Dim AdapterProgDaFare As New Odbc.OdbcDataAdapter(ComandoSql)
            Dim TabellaProgDaFare As New DataTable
            AdapterProgDaFare.Fill(TabellaProgDaFare)
            For Each riga As DataRow In TabellaProgDaFare.Rows
                ' Each total is written as the order-client commitment, stamped with today's date
                ' as yyyyMMdd. A False result throws, which jumps to the Catch, and updates
                ' already made stay in the open transaction.
                If Not AggiornaGiacenzaProdotto(DBData, DBDataTran, riga.Item("MAGAZZINO"), riga.Item("CODICEPRODOTTO"), riga.Item("QTAIMPEGNO"), TipologiaGiacenza.ImpegnataPerOrdineCliente, False, DateTime.Now.ToString("yyyyMMdd")) Then
                    Throw New Exception("er_QUANTITAIMPEGNATAPERORDINECLIENTE " & riga.Item("CODICEPRODOTTO") & " " & riga.Item("MAGAZZINO"))
                End If
            Next

            ' The programme pass measures the residual against AVANQTACONFPRG instead of the
            ' delivered quantity. Otherwise it applies the same row exclusions as the first pass.
            Parametri = New List(Of String)
            Sql = "SELECT CODICEPRODOTTO,MAGAZZINO,SUM(QTAIMPEGNO)AS QTAIMPEGNO FROM"
            Sql += " ("
            Sql += " SELECT CODICEARTICOLO AS CODICEPRODOTTO,MAGAZZINORIGA AS MAGAZZINO,COALESCE(SUM(QUANTITA-AVANQTACONFPRG), 0) AS QTAIMPEGNO"
            Sql += " FROM vl_ordven WHERE (DITTA IS NULL OR DITTA='' OR DITTA=" & AggiungiParametro(Parametri, Login.Azienda) & ")"
            Sql += " AND TIPORIGA=1"
            Sql += " AND AVANQTACONFPRG<QUANTITA AND AVANZAMENTOBOLLETTAZIONE<>'C' AND SALDATO<>'true'"
            Sql += " AND CODICEARTICOLO NOT IN (SELECT CODICE FROM an_prod WHERE LIVELLOPROD = 4)"
            Sql += " AND APPROVATO<>0"
            If If(FiltraProdotto, "").Trim <> "" Then Sql += " AND CODICEARTICOLO=" & AggiungiParametro(Parametri, FiltraProdotto) Else Sql += " AND CODICEARTICOLO<>''"
            If If(FiltraMagazzino, "").Trim <> "" Then Sql += " AND MAGAZZINORIGA=" & AggiungiParametro(Parametri, FiltraMagazzino) Else Sql += " AND MAGAZZINORIGA<>''"
            ' This is the complement of the first pass: only programme causali are counted. When
            ' the list is empty, only rows whose causale is empty are counted, and such rows are
            ' also included in the first pass.
            If CausaliVenProgComm.Trim <> "" Then Sql += " AND CAUSALE IN(" & AggiungiParametriLista(Parametri, CausaliVenProgComm) & ")" Else Sql += " AND CAUSALE=''"
            Sql += " GROUP BY CODICEARTICOLO,MAGAZZINORIGA"
            Sql += " UNION ALL"
            Sql += " SELECT CODICECOMPONENTE AS CODICEPRODOTTO,MAGAZZINO AS MAGAZZINO,COALESCE(SUM(QUANTITAIMBALLI-QUANTITAUTILIZZATA), 0) AS QTAIMPEGNO"
            Sql += " FROM vl_ordven_rows_imb  WHERE (DITTA IS NULL OR DITTA='' OR DITTA=" & AggiungiParametro(Parametri, Login.Azienda) & ")"
            Sql += " AND QUANTITAUTILIZZATA<QUANTITAIMBALLI AND SALDATO<>'true'"
            Sql += " AND CODICECOMPONENTE NOT IN (SELECT CODICE FROM an_prod WHERE LIVELLOPROD = 4)"
            Sql += " AND APPROVATO<>0"
            If If(FiltraProdotto, "").Trim <> "" Then Sql += " AND CODICECOMPONENTE=" & AggiungiParametro(Parametri, FiltraProdotto) Else Sql += " AND CODICECOMPONENTE<>''"
            If If(FiltraMagazzino, "").Trim <> "" Then Sql += " AND MAGAZZINO=" & AggiungiParametro(Parametri, FiltraMagazzino) Else Sql += " AND MAGAZZINO<>''"
            Sql += " AND (SCARICOCOMPONENTE='S' OR SCARICOCOMPONENTE='V')"
            ' This causale condition comes after the product and warehouse conditions in the text,
            ' so its values are appended after theirs to keep positional binding aligned.
            If CausaliVenProgComm.Trim <> "" Then Sql += " AND CAUSALE IN(" & AggiungiParametriLista(Parametri, CausaliVenProgComm) & ")" Else Sql += " AND CAUSALE=''"
            Sql += " GROUP BY CODICECOMPONENTE,MAGAZZINO"
            Sql += " )as tabx"
            Sql += " WHERE CODICEPRODOTTO<>''"
            If If(FiltraProdotto, "").Trim <> "" Then Sql += " AND CODICEPRODOTTO=" & AggiungiParametro(Parametri, FiltraProdotto)
            If If(FiltraMagazzino, "").Trim <> "" Then Sql += " AND MAGAZZINO=" & AggiungiParametro(Parametri, FiltraMagazzino)
            Sql += " GROUP BY CODICEPRODOTTO,MAGAZZINO"
            Sql += " ORDER BY CODICEPRODOTTO,MAGAZZINO"
            ComandoSql = CreaComandoConParametri(Sql, DBData, DBDataTran, Parametri)
            AdapterProgDaFare = New Odbc.OdbcDataAdapter(ComandoSql)
            TabellaProgDaFare = New DataTable
            AdapterProgDaFare.Fill(TabellaProgDaFare)
            For Each riga As DataRow In TabellaProgDaFare.Rows
                ' Totals go to the programme commitment type. The error message on failure carries
                ' the same prefix as the first pass.
                If Not AggiornaGiacenzaProdotto(DBData, DBDataTran, riga.Item("MAGAZZINO"), riga.Item("CODICEPRODOTTO"), riga.Item("QTAIMPEGNO"), TipologiaGiacenza.ImpegnataPerProgOrdClie, False, DateTime.Now.ToString("yyyyMMdd")) Then
                    Throw New Exception("er_QUANTITAIMPEGNATAPERORDINECLIENTE " & riga.Item("CODICEPRODOTTO") & " " & riga.Item("MAGAZZINO"))
                End If
            Next
            Return True
        Catch ex As Exception
            ' Both recalculations log under the same tag. The exception goes to the console and is
            ' not rethrown, so callers must check the Boolean.
            Utility.LogRecord(ex, "RicalcolaImpegniMagazzino")
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function
#End Region
#Region "RicalcolaProgrGiacenze_ImpegniMaga_OrdPrz"
    ''' <summary>
    ''' Recalculates the production commitment from production-order bill-of-material lines plus
    ''' packaging with SCARICOCOMPONENTE 'V'. It follows the same reset, aggregate and update
    ''' sequence as the customer-order function.
    ''' </summary>
    Public Function RicalcolaProgrGiacenze_ImpegniMaga_OrdPrz(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal FiltraProdotto As String, ByVal FiltraMagazzino As String) As Boolean
        Try
            Dim Parametri As New List(Of String)
            Dim Sql As String = "UPDATE dt_maga_gia SET QUANTITAIMPEGNATAPERPRODUZIONE=0"
            ' This reset matches only rows whose DITTA equals the company, whereas the query below
            ' also reads source rows with a null or empty DITTA. Stock rows without a company keep
            ' their previous value here.
            Sql += " WHERE DITTA=" & AggiungiParametro(Parametri, Login.Azienda)
            If If(FiltraProdotto, "").Trim <> "" Then Sql += " AND PRODOTTO=" & AggiungiParametro(Parametri, FiltraProdotto)
            If If(FiltraMagazzino, "").Trim <> "" Then Sql += " AND MAGAZZINO=" & AggiungiParametro(Parametri, FiltraMagazzino)
            Sql += " AND QUANTITAIMPEGNATAPERPRODUZIONE<>0"
            Dim ComandoSql As Odbc.OdbcCommand = CreaComandoConParametri(Sql, DBData, DBDataTran, Parametri)
            If ComandoSql.ExecuteNonQuery < 0 Then Throw New Exception("er_QUANTITAIMPEGNATAPERPRODUZIONE_0")
            Parametri = New List(Of String)
            Sql = "SELECT CODICEPRODOTTO,MAGAZZINO,SUM(QTAIMPEGNO)AS QTAIMPEGNO FROM"
            Sql += " ("
            ' The residual is required minus already picked quantity per bill-of-material line.
            ' For example, QUANTITA 12 with QUANTITAPRELEVATA 5 commits 7. Lines flagged
            ' SALDARIGADISTINTA 'true' are skipped.
            Sql += " SELECT CODICEPRODOTTO,MAGAZZINO,COALESCE(SUM(QUANTITA-QUANTITAPRELEVATA), 0) AS QTAIMPEGNO"
            Sql += " FROM dt_ordprz_dis WHERE QUANTITAPRELEVATA<QUANTITA AND SALDARIGADISTINTA<>'true'"
            Sql += " AND (DITTA IS NULL OR DITTA='' OR DITTA=" & AggiungiParametro(Parametri, Login.Azienda) & ")"
            Sql += " AND CODICEPRODOTTO NOT IN (SELECT CODICE FROM an_prod WHERE LIVELLOPROD = 4)"
            If If(FiltraProdotto, "").Trim <> "" Then Sql += " AND CODICEPRODOTTO=" & AggiungiParametro(Parametri, FiltraProdotto) Else Sql += " AND CODICEPRODOTTO<>''"
            If If(FiltraMagazzino, "").Trim <> "" Then Sql += " AND MAGAZZINO=" & AggiungiParametro(Parametri, FiltraMagazzino) Else Sql += " AND MAGAZZINO<>''"
            Sql += " GROUP BY CODICEPRODOTTO,MAGAZZINO"
            Sql += " UNION ALL"
            Sql += " SELECT CODICECOMPONENTE AS CODICEPRODOTTO,MAGAZZINO AS MAGAZZINO,COALESCE(SUM(QUANTITAIMBALLI-QUANTITAUTILIZZATA),0) AS QTAIMPEGNO"
            Sql += " FROM dt_ordprz_imb WHERE  QUANTITAUTILIZZATA<QUANTITAIMBALLI AND SALDATO<>'true'"
            Sql += " AND (DITTA IS NULL OR DITTA='' OR DITTA=" & AggiungiParametro(Parametri, Login.Azienda) & ")"
            Sql += " AND CODICECOMPONENTE NOT IN (SELECT CODICE FROM an_prod WHERE LIVELLOPROD = 4)"
            If If(FiltraProdotto, "").Trim <> "" Then Sql += " AND CODICECOMPONENTE=" & AggiungiParametro(Parametri, FiltraProdotto) Else Sql += " AND CODICECOMPONENTE<>''"
            If If(FiltraMagazzino, "").Trim <> "" Then Sql += " AND MAGAZZINO=" & AggiungiParametro(Parametri, FiltraMagazzino) Else Sql += " AND MAGAZZINO<>''"
            ' Only 'V' components count here, while customer-order packaging also accepts 'S'.
            Sql += " AND SCARICOCOMPONENTE='V'"
            Sql += " GROUP BY CODICECOMPONENTE,MAGAZZINO"
            Sql += " )as tabx"
            Sql += " WHERE CODICEPRODOTTO<>''"
            If If(FiltraProdotto, "").Trim <> "" Then Sql += " AND CODICEPRODOTTO=" & AggiungiParametro(Parametri, FiltraProdotto)
            If If(FiltraMagazzino, "").Trim <> "" Then Sql += " AND MAGAZZINO=" & AggiungiParametro(Parametri, FiltraMagazzino)
            Sql += " GROUP BY CODICEPRODOTTO,MAGAZZINO"
            Sql += " ORDER BY CODICEPRODOTTO,MAGAZZINO"
            ComandoSql = CreaComandoConParametri(Sql, DBData, DBDataTran, Parametri)
            Dim AdapterProgDaFare As New Odbc.OdbcDataAdapter(ComandoSql)
            Dim TabellaProgDaFare As New DataTable
            AdapterProgDaFare.Fill(TabellaProgDaFare)
            For Each riga As DataRow In TabellaProgDaFare.Rows
                ' Each product/warehouse total is written as the production commitment. Any failed
                ' update aborts the loop through the Catch.
                If Not AggiornaGiacenzaProdotto(DBData, DBDataTran, riga.Item("MAGAZZINO"), riga.Item("CODICEPRODOTTO"), riga.Item("QTAIMPEGNO"), TipologiaGiacenza.ImpegnataPerProduzione, False, DateTime.Now.ToString("yyyyMMdd")) Then
                    Throw New Exception("er_QUANTITAIMPEGNATAPERPRODUZIONE " & riga.Item("CODICEPRODOTTO") & " " & riga.Item("MAGAZZINO"))
                End If
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "RicalcolaImpegniMagazzino")
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function
#End Region
#Region "Parametri SQL"
    ''' <summary>
    ''' Records the value and returns a single placeholder. ODBC binds "?" by position, so callers
    ''' must call this in the same order the placeholder is placed in the SQL text.
    ''' </summary>
    Private Shared Function AggiungiParametro(ByVal Parametri As List(Of String), ByVal Valore As String) As String
        Parametri.Add(Valore)
        Return "?"
    End Function

    ''' <summary>
    ''' Turns a comma-separated string into one placeholder per item. For example, "A,B" appends A
    ''' and B and returns "?,?". Items are not trimmed, and an empty string yields one empty value,
    ''' so callers check for blank input first.
    ''' </summary>
    Private Shared Function AggiungiParametriLista(ByVal Parametri As List(Of String), ByVal Valori As String) As String
        Dim Segnaposti As New List(Of String)
        For Each Valore As String In Valori.Split(","c)
            Parametri.Add(Valore)
            Segnaposti.Add("?")
        Next
        Return String.Join(",", Segnaposti)
    End Function

    ''' <summary>
    ''' Builds the command on the shared connection and transaction, binding the collected values in
    ''' list order.
    ''' </summary>
    Private Shared Function CreaComandoConParametri(ByVal Sql As String, ByVal DBData As Odbc.OdbcConnection, ByVal DBDataTran As Odbc.OdbcTransaction, ByVal Parametri As List(Of String)) As Odbc.OdbcCommand
        Dim ComandoSql As New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
        For Each Valore As String In Parametri
            ' The parameter name is ignored by ODBC positional binding. A Nothing value, such as
            ' an unset company, is bound as an empty string instead of a null.
            ComandoSql.Parameters.AddWithValue("?", If(Valore, ""))
        Next
        Return ComandoSql
    End Function
#End Region
End Class
