' Maintains product variant grids across three tables. an_prod_grgl_head holds each grid's header
' with its column and row counts and variant names. an_prod_grgl_str holds axis values, tagged
' COLONNA or RIGA, with a 0-based ORDINE. an_prod_grgl_val holds one PRESENZA flag per column/row
' cell. Most public operations come in pairs: one overload opens the company database, starts a
' transaction, calls the overload that takes a connection and transaction, then commits or rolls
' back. The inner overloads only run commands inside the caller's transaction, and every method
' logs errors and returns False instead of rethrowing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.WebServiceXML
Imports System.web
Imports System.IO
Imports System.Drawing.Imaging
Imports Siberix.ReportWriter

Imports Ionic.Zip

Partial Public Class FunzioniProdotti

    ''' <summary>
    ''' Adds one value to a grid axis in three ordered steps: insert the value row, update the
    ''' header counts, then create the cells for the new column or row. The new value's ORDINE is
    ''' the updated list length minus one. For example, columns "S,M" plus "L" become "S,M,L", so
    ''' NumeroColonne is 3 and ORDINE is 2.
    ''' </summary>
    Public Function InserisciValoreVarianteAsse(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Asse As FunzioniGriglia.Asse, ByVal CodiceGriglia As String, ByVal ValoreVariante As String) As Boolean
        Try
            ' The grid code is passed for both lookup arguments; a blank Codice on the returned
            ' grid is treated as failure and ends the method with False.
            Dim oGriglia As FunzioniGriglia.Griglia = RecuperaGriglia(DBdata, DBdataTran, CodiceGriglia, CodiceGriglia)
            If (oGriglia.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaGriglia")
            '
            Dim ElencoValoriColonne As String = oGriglia.ElencoValoriColonne
            ' Null lists become empty so the concatenation and the "" tests below behave the same
            ' for a grid with no values yet.
            If ElencoValoriColonne Is Nothing Then ElencoValoriColonne = ""
            '
            Dim ElencoValoriRighe As String = oGriglia.ElencoValoriRighe
            If ElencoValoriRighe Is Nothing Then ElencoValoriRighe = ""
            '
            ' [BEGIN] Aggiorno la variabile elenco valori colonne/righe
            '
            If Asse = FunzioniGriglia.Asse.Colonna Then
                ' A comma is added only between entries, so an empty list becomes just the new
                ' value rather than ",value".
                If ElencoValoriColonne <> "" Then ElencoValoriColonne = ElencoValoriColonne & ","
                ElencoValoriColonne = ElencoValoriColonne & ValoreVariante
            Else
                If ElencoValoriRighe <> "" Then ElencoValoriRighe = ElencoValoriRighe & ","
                ElencoValoriRighe = ElencoValoriRighe & ValoreVariante
            End If
            '
            ' [END] Aggiorno la variabile elenco valori colonne/righe
            '
            ' Calcolo numero colonne/righe
            '
            Dim NumeroColonne As Integer = 0
            Dim NumeroRighe As Integer = 0
            ' Counts come from splitting the updated lists, so the edited axis always has at least
            ' one entry here. A value that itself contains a comma would be counted as several
            ' entries and shift ORDINE accordingly.
            If ElencoValoriColonne <> "" Then NumeroColonne = ElencoValoriColonne.Split(",").Count
            If ElencoValoriRighe <> "" Then NumeroRighe = ElencoValoriRighe.Split(",").Count
            '
            ' [BEGIN] Inserisco il nuovo valore della variante
            '
            Dim StringaSQL As String = "INSERT INTO an_prod_grgl_str (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,"
            StringaSQL = StringaSQL & "DITTA,STATO,CODICEGRIGLIA,TIPO,ORDINE,VALORE) VALUES ("
            StringaSQL = StringaSQL & "0,'','',"
            StringaSQL = StringaSQL & "?,'',"
            StringaSQL = StringaSQL & "?,"
            StringaSQL = StringaSQL & "'',"
            StringaSQL = StringaSQL & "?,"
            ' Only the TIPO literal differs between the two branches; both leave the same two
            ' placeholders for ORDINE and VALORE.
            If Asse = FunzioniGriglia.Asse.Colonna Then
                StringaSQL = StringaSQL & "'COLONNA',?,"
                StringaSQL = StringaSQL & "?)"
            Else
                StringaSQL = StringaSQL & "'RIGA',?,"
                StringaSQL = StringaSQL & "?)"
            End If
            '
            Dim cmdInserisciValore As New System.Data.Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            cmdInserisciValore.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmdInserisciValore.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            cmdInserisciValore.Parameters.AddWithValue("@CODICEGRIGLIA", CodiceGriglia & "")
            If Asse = FunzioniGriglia.Asse.Colonna Then
                ' ORDINE is the count just computed minus one, passed as text. For the first value
                ' on an axis the count is 1, so ORDINE is 0.
                cmdInserisciValore.Parameters.AddWithValue("@ORDINE", CStr(NumeroColonne - 1)) '-1 perchè i valori sono 0-based
            Else
                cmdInserisciValore.Parameters.AddWithValue("@ORDINE", CStr(NumeroRighe - 1)) '-1 perchè i valori sono 0-based
            End If
            cmdInserisciValore.Parameters.AddWithValue("@VALORE", ValoreVariante & "")
            ' Zero affected rows is treated as failure; the exception is caught below and turned
            ' into a False result for the caller, whose transaction is expected to roll back.
            If cmdInserisciValore.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciValoreVarianteAsse")
            '
            ' [END] Inserisco il nuovo valore della variante
            '
            ' Chiamo la funzione di modifica griglia per aggiornare i valori per righe\colonne 
            '
            If Not ModificaGriglia(DBdata, DBdataTran, CodiceGriglia, oGriglia.Descrizione, NumeroColonne, NumeroRighe, oGriglia.VarianteColonne, oGriglia.VarianteRighe) Then Throw New Exception("er_InserisciValoreVarianteAsse_ModificaGriglia")
            '
            ' Aggiungo il valore di default per le nuove righe\colonne
            '
            If Not InserisciValoreVarianteAsse_AggiungiRigaColonnaDefault(DBdata, DBdataTran, Asse, CodiceGriglia, NumeroColonne - 1, NumeroRighe - 1) Then Throw New Exception("er_InserisciValoreVarianteAsse_AggiungiRigaColonnaDefault")
            '
            ' Esco con esito positivo
            '
            InserisciValoreVarianteAsse = True
        Catch ex As Exception
            ' Every failure in the three steps ends here, so a caller sees only False and must
            ' read the log for which step failed.
            Utility.LogRecord(ex, Login.Utente)
            InserisciValoreVarianteAsse = False
        End Try
    End Function

    ''' <summary>
    ''' NumeroColonne and NumeroRighe are last indexes here, not counts, since the caller passes
    ''' count minus one. Adding column c to a grid with 3 rows inserts cells (c,0), (c,1), (c,2),
    ''' each with PRESENZA 'false'. When the other axis is empty its bound is -1 and the loop
    ''' inserts nothing.
    ''' </summary>
    Private Function InserisciValoreVarianteAsse_AggiungiRigaColonnaDefault(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Asse As FunzioniGriglia.Asse, ByVal CodiceGriglia As String, ByVal NumeroColonne As Integer, ByVal NumeroRighe As Integer) As Boolean
        Try
            '
            Dim StringaSQL As String = ""
            Dim cmdInserisciValore As System.Data.Odbc.OdbcCommand
            '
            If Asse = FunzioniGriglia.Asse.Colonna Then
                ' The bound is inclusive, so index NumeroRighe itself gets a cell.
                For i = 0 To NumeroRighe
                    StringaSQL = "INSERT INTO an_prod_grgl_val (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,"
                    StringaSQL = StringaSQL & "DITTA,STATO,CODICEGRIGLIA,COLONNA,RIGA,PRESENZA) VALUES ("
                    ' The indexes are integers joined into the SQL text. Only DITTA and
                    ' CODICEGRIGLIA are bound, in that order, to the two placeholders.
                    StringaSQL = StringaSQL & "0,'','','','',?,'',?," & NumeroColonne & "," & i & ",'false');"
                    cmdInserisciValore = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
                    cmdInserisciValore.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    cmdInserisciValore.Parameters.AddWithValue("@CODICEGRIGLIA", CodiceGriglia & "")
                    ' The first failed insert aborts the loop. Rows already inserted stay pending
                    ' in the caller's transaction until it commits or rolls back.
                    If cmdInserisciValore.ExecuteNonQuery <= 0 Then Throw New Exception("impossibile inserire valore default")
                Next i
            Else
                ' This branch mirrors the column case for a new row: one cell for each existing
                ' column index 0..NumeroColonne, all with RIGA fixed.
                For i = 0 To NumeroColonne
                    StringaSQL = "INSERT INTO an_prod_grgl_val (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,"
                    StringaSQL = StringaSQL & "DITTA,STATO,CODICEGRIGLIA,COLONNA,RIGA,PRESENZA) VALUES ("
                    StringaSQL = StringaSQL & "0,'','','','',?,'',?," & i & "," & NumeroRighe & ",'false');"
                    cmdInserisciValore = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
                    cmdInserisciValore.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    cmdInserisciValore.Parameters.AddWithValue("@CODICEGRIGLIA", CodiceGriglia & "")
                    If cmdInserisciValore.ExecuteNonQuery <= 0 Then Throw New Exception("impossibile inserire valore default")
                Next i
            End If
            '
            InserisciValoreVarianteAsse_AggiungiRigaColonnaDefault = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciValoreVarianteAsse_AggiungiRigaColonnaDefault = False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point that wraps the transactional overload in its own company-database
    ''' connection and transaction.
    ''' </summary>
    Public Function ModificaGriglia(ByVal CodiceGriglia As String, ByVal DescrizioneGriglia As String, ByVal NumeroColonne As Integer, ByVal NumeroRighe As Integer, ByVal VarianteColonne As String, ByVal VarianteRighe As String) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            '*****************************************************
            ' carica connessione e transazione DB Azienda e dati
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            '
            '******************************************************
            '
            If Not ModificaGriglia(DBAzienda, DBAziendaTran, CodiceGriglia, DescrizioneGriglia, NumeroColonne, NumeroRighe, VarianteColonne, VarianteRighe) Then Throw New Exception("er_ModificaGriglia")
            '
            DBAziendaTran.Commit()
            DBAzienda.Close()
            ModificaGriglia = True
        Catch ex As Exception
            ' The transaction is Nothing if Open or BeginTransaction failed, so rollback is
            ' attempted only once a transaction exists.
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ModificaGriglia = False
        Finally
            ' Closes the connection on every failure path; on success it was already closed after
            ' the commit.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the whole header row for the grid code with the current timestamp, user, program,
    ''' description, counts and variant names. The description goes through Utility.ValidateString
    ''' and the counts are embedded as integers. The five placeholders are bound in the order
    ''' PWUTENTE, PWPROGRAMMA, VARIANTECOLONNE, VARIANTERIGHE, CODICE. If no header matches CODICE,
    ''' zero rows are affected and the method returns False.
    ''' </summary>
    Public Function ModificaGriglia(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceGriglia As String, ByVal DescrizioneGriglia As String, ByVal NumeroColonne As Integer, ByVal NumeroRighe As Integer, ByVal VarianteColonne As String, ByVal VarianteRighe As String) As Boolean
        Try
            Dim StringaSQL As String = " UPDATE an_prod_grgl_head"
            StringaSQL = StringaSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSQL = StringaSQL & " PWUTENTE=?,"
            StringaSQL = StringaSQL & " PWPROGRAMMA=?,"
            StringaSQL = StringaSQL & " DESCRIZIONE='" & Utility.ValidateString(DescrizioneGriglia, TelnoVan.TelnoVan.MatchType.Testo) & "',"
            StringaSQL = StringaSQL & " COLONNE=" & NumeroColonne & ","
            StringaSQL = StringaSQL & " RIGHE=" & NumeroRighe & ","
            StringaSQL = StringaSQL & " VARIANTECOLONNE=?,"
            StringaSQL = StringaSQL & " VARIANTERIGHE=?"
            StringaSQL = StringaSQL & " WHERE CODICE=?"
            Dim cmdModificaGriglia As New System.Data.Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            cmdModificaGriglia.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmdModificaGriglia.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmdModificaGriglia.Parameters.AddWithValue("@VARIANTECOLONNE", VarianteColonne & "")
            cmdModificaGriglia.Parameters.AddWithValue("@VARIANTERIGHE", VarianteRighe & "")
            cmdModificaGriglia.Parameters.AddWithValue("@CODICE", CodiceGriglia & "")
            If cmdModificaGriglia.ExecuteNonQuery <= 0 Then Throw New Exception("er_ModificaGriglia")

            ModificaGriglia = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ModificaGriglia = False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point that runs the grid-existence check and a possible grid copy in one
    ''' committed transaction.
    ''' </summary>
    Public Function VerificaEsistenzaGrigliaProdotto(ByVal CodiceProdotto As String) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            '*****************************************************
            ' carica connessione e transazione DB Azienda e dati
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            '
            '******************************************************
            '
            If Not VerificaEsistenzaGrigliaProdotto(DBAzienda, DBAziendaTran, CodiceProdotto) Then Throw New Exception("er_VerificaEsistenzaGrigliaProdotto")
            '
            DBAziendaTran.Commit()
            DBAzienda.Close()
            VerificaEsistenzaGrigliaProdotto = True
        Catch ex As Exception
            ' Rolling back here undoes any partial copy of a default grid made by the inner
            ' overload.
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VerificaEsistenzaGrigliaProdotto = False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Makes sure the product has a grid of its own. The product is loaded, then the grid is looked
    ''' up by the product code and by the product's CodiceGriglia.
    ''' </summary>
    Public Function VerificaEsistenzaGrigliaProdotto(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceProdotto As String) As Boolean
        Try

            Dim oProdotto As Prodotto = PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
            ' A blank product code on the result means the product was not found, which gives
            ' False.
            If (oProdotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
            '
            Dim oGriglia As FunzioniGriglia.Griglia = RecuperaGriglia(DBdata, DBdataTran, oProdotto.Codice, oProdotto.CodiceGriglia)
            ' A blank grid code after the lookup means neither grid could be found, which is
            ' treated as failure.
            If (oGriglia.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaGriglia")
            '
            If oGriglia.Codice = oProdotto.Codice Then
                ' A grid whose code equals the product code is the product's own grid, so nothing
                ' needs creating. This test runs first, so it wins even if the product code equals
                ' its CodiceGriglia.
                VerificaEsistenzaGrigliaProdotto = True
                Exit Function
            End If
            '
            If oGriglia.Codice = oProdotto.CodiceGriglia Then 'griglia di default
                ' The lookup returned the default grid, so a product grid is built from it. If the
                ' returned code matches neither code, the method still returns True without
                ' changes.
                If Not CreazioneGrigliaProdottoDaGrigliaDefault(DBdata, DBdataTran, oProdotto, oGriglia) Then Throw New Exception("er_CreazioneGrigliaProdottoDaGrigliaDefault")
            End If
            '
            VerificaEsistenzaGrigliaProdotto = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VerificaEsistenzaGrigliaProdotto = False
        End Try
    End Function

    ''' <summary>
    ''' Copies a default grid into a new grid keyed by the product code. The header is inserted
    ''' first, then the column values, then the row values, and last the presence flags. With no
    ''' rows yet, each column insert creates no cells because the row bound is -1. Each later row
    ''' insert then adds one cell per existing column; for example, 2 columns and 3 rows produce 6
    ''' cells.
    ''' </summary>
    Private Function CreazioneGrigliaProdottoDaGrigliaDefault(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Prodotto As Prodotto, ByVal Griglia As FunzioniGriglia.Griglia) As Boolean
        Try
            '
            ' Inserisco la griglia per il prodotto
            '
            If Not InserisciGriglia(DBdata, DBdataTran, Prodotto.Codice, "Griglia del prodotto " & Prodotto.Codice, (Griglia.VarianteColonne), (Griglia.VarianteRighe)) Then Throw New Exception("er_InserisciGriglia")
            '
            ' Inserisco i nuovi valori di colonna o riga in base al numero definito nella griglia di default
            '
            Dim ColonneDefault() As String = (Griglia.ElencoValoriColonne & "").Trim.Split(",")
            For Each ColonnaDef As String In ColonneDefault
                If (ColonnaDef & "").Trim <> "" Then
                    If Not InserisciValoreVarianteAsse(DBdata, DBdataTran, FunzioniGriglia.Asse.Colonna, Prodotto.Codice, ColonnaDef) Then Throw New Exception("er_InserisciValoreVarianteAsse")
                End If
            Next
            '
            Dim RigheDefault() As String = (Griglia.ElencoValoriRighe & "").Trim.Split(",")
            For Each RigaDef As String In RigheDefault
                If (RigaDef & "").Trim <> "" Then
                    If Not InserisciValoreVarianteAsse(DBdata, DBdataTran, FunzioniGriglia.Asse.Riga, Prodotto.Codice, RigaDef) Then Throw New Exception("er_InserisciValoreVarianteAsse")
                End If
            Next
            '
            ' Imposto tutti i valori della nuova griglia del prodotto uguali a quella di default
            '
            Dim oGriglia As New FunzioniGriglia(Login)
            ' The values are read from the default grid (Prodotto.CodiceGriglia), not from the new
            ' product grid.
            Dim ValoriGrigliaDefault As System.Collections.Hashtable = oGriglia.RecuperaValoriGriglia(DBdata, DBdataTran, Prodotto.CodiceGriglia)

            Dim ElencoCoordinate As String = ""
            For Each Elemento As Object In ValoriGrigliaDefault
                ' Iterating a Hashtable yields DictionaryEntry items, so the key is read
                ' late-bound. Keys must have the "column-row" form that ImpostaValoriGriglia
                ' splits on "-". Their order does not matter because each coordinate is updated on
                ' its own.
                ElencoCoordinate &= Elemento.key & ","
            Next
            ' The trailing comma is dropped. An empty table gives "", in which case
            ' ImpostaValoriGriglia only resets every cell to false.
            If ElencoCoordinate.EndsWith(",") Then ElencoCoordinate = ElencoCoordinate.Remove(ElencoCoordinate.Length - 1, 1)
            '
            If Not ImpostaValoriGriglia(DBdata, DBdataTran, Prodotto.Codice, ElencoCoordinate) Then Throw New Exception("er_ImpostaValoriGriglia")
            '
            CreazioneGrigliaProdottoDaGrigliaDefault = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CreazioneGrigliaProdottoDaGrigliaDefault = False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point that applies a new cell selection in its own transaction, so the
    ''' reset and the updates commit together.
    ''' </summary>
    Public Function ImpostaValoriGriglia(ByVal CodiceGriglia As String, ByVal ElencoCoordinateSelezionate As String) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            '*****************************************************
            ' carica connessione e transazione DB Azienda e dati
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            '
            '******************************************************
            '
            If Not ImpostaValoriGriglia(DBAzienda, DBAziendaTran, CodiceGriglia, ElencoCoordinateSelezionate) Then Throw New Exception("er_ImpostaValoriGriglia")
            '
            DBAziendaTran.Commit()
            DBAzienda.Close()
            ImpostaValoriGriglia = True
        Catch ex As Exception
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ImpostaValoriGriglia = False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the grid's selection: it first sets every cell to false, then sets true for each
    ''' listed "column-row" coordinate. For example, "0-1,2-0" marks the cells at column 0/row 1 and
    ''' column 2/row 0.
    ''' </summary>
    Public Function ImpostaValoriGriglia(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceGriglia As String, ByVal ElencoCoordinateSelezionate As String) As Boolean
        Try
            '
            Dim StringaSQL As String = "UPDATE an_prod_grgl_val SET PRESENZA='false' where CODICEGRIGLIA=?"
            Dim cmdResetGrid As New System.Data.Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            cmdResetGrid.Parameters.AddWithValue("@CODICEGRIGLIA", CodiceGriglia & "")
            ' The reset's row count is ignored, because a grid with no cells legitimately affects
            ' zero rows.
            Dim ret As Integer = cmdResetGrid.ExecuteNonQuery()
            '
            Dim Coordinata() As String = ElencoCoordinateSelezionate.Split(",")
            For Each c As String In Coordinata
                ' Empty entries are skipped, so an empty list or a stray comma leaves the grid
                ' fully reset.
                If c <> "" Then
                    StringaSQL = "UPDATE an_prod_grgl_val SET PRESENZA='true' where COLONNA=? AND RIGA =? AND  CODICEGRIGLIA=?"
                    cmdResetGrid = New System.Data.Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
                    ' The part before "-" is the column and the part after it is the row. An entry
                    ' without "-" fails on index (1) and the method returns False.
                    cmdResetGrid.Parameters.AddWithValue("@COLONNA", c.Split("-")(0))
                    cmdResetGrid.Parameters.AddWithValue("@RIGA", c.Split("-")(1))
                    cmdResetGrid.Parameters.AddWithValue("@CODICEGRIGLIA", CodiceGriglia & "")
                    ' Each coordinate must match an existing cell. A missing one returns False,
                    ' and the caller's rollback also undoes the reset.
                    If cmdResetGrid.ExecuteNonQuery <= 0 Then Throw New Exception("er_ImpostaValoriGriglia")
                End If
            Next
            '
            ImpostaValoriGriglia = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ImpostaValoriGriglia = False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point that runs the cancellation of unselected grid products inside its own
    ''' transaction.
    ''' </summary>
    Public Function AnnullaArticoliDaGriglia(ByVal CodiceGriglia As String) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            '*****************************************************
            ' carica connessione e transazione DB Azienda e dati
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            '
            '******************************************************
            '
            If Not AnnullaArticoliDaGriglia(DBAzienda, DBAziendaTran, CodiceGriglia) Then Throw New Exception("er_AnnullaValoriGriglia")
            '
            DBAziendaTran.Commit()
            DBAzienda.Close()
            AnnullaArticoliDaGriglia = True
        Catch ex As Exception
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            AnnullaArticoliDaGriglia = False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds products built from unselected cells and cancels each one through AnnullaProdotto. A
    ''' cell's product code is the grid code followed by the row value and then the column value.
    ''' For example, grid "TSH", row "RED" and column "M" give "TSHREDM". The inner JOIN on an_prod
    ''' keeps only codes that exist as products.
    ''' </summary>
    Public Function AnnullaArticoliDaGriglia(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceGriglia As String) As Boolean
        Try
            '
            ' Recupero tutti i codici (griglia + riga + colonna) che non sono selezionati
            '
            Dim StringaSQL As String = " SELECT CONCAT(an_prod_grgl_val.CODICEGRIGLIA, CodRow.VALORE, CodCol.VALORE) AS CODPRODOTTO"
            StringaSQL = StringaSQL & "  FROM an_prod_grgl_val"
            StringaSQL = StringaSQL & " LEFT OUTER JOIN an_prod_grgl_str AS CodCol ON"
            StringaSQL = StringaSQL & "  an_prod_grgl_val.CODICEGRIGLIA = CodCol.CODICEGRIGLIA"
            StringaSQL = StringaSQL & "  AND an_prod_grgl_val.COLONNA = CodCol.ORDINE"
            StringaSQL = StringaSQL & "  AND CodCol.TIPO = 'COLONNA'"
            StringaSQL = StringaSQL & " LEFT OUTER JOIN an_prod_grgl_str AS CodRow ON"
            StringaSQL = StringaSQL & "  an_prod_grgl_val.CODICEGRIGLIA = CodRow.CODICEGRIGLIA"
            StringaSQL = StringaSQL & "  AND an_prod_grgl_val.RIGA = CodRow.ORDINE"
            StringaSQL = StringaSQL & "  AND CodRow.TIPO = 'RIGA'"
            StringaSQL = StringaSQL & " JOIN an_prod on an_prod.codice = CONCAT(an_prod_grgl_val.CODICEGRIGLIA, CodRow.VALORE, CodCol.VALORE)"
            StringaSQL = StringaSQL & " WHERE an_prod_grgl_val.CODICEGRIGLIA=?"
            StringaSQL = StringaSQL & " AND an_prod_grgl_val.PRESENZA = 'false'"
            '
            Dim cmd As System.Data.Odbc.OdbcCommand = Nothing
            ' A Nothing transaction is accepted, in which case the query runs on the connection
            ' alone.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(StringaSQL, DBdata)
            Else
                cmd = New OdbcCommand(StringaSQL, DBdata, DBdataTran)
            End If
            cmd.Parameters.AddWithValue("@CODICEGRIGLIA", CodiceGriglia & "")
            Dim adpt As New System.Data.Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            adpt.Fill(dt)
            '
            For Each dr As DataRow In dt.Rows
                ' Blank codes are skipped. The first product that fails to cancel stops the loop,
                ' and its code is put into the exception message.
                If (dr("CODPRODOTTO") & "").trim <> "" Then
                    ' Annullo l'articolo
                    If Not AnnullaProdotto(dr("CODPRODOTTO"), True, True, True, True, True, True) Then Throw New Exception("er_AnnullaArticoliDaGriglia_" & dr("CODPRODOTTO"))
                End If
            Next
            '
            AnnullaArticoliDaGriglia = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AnnullaArticoliDaGriglia = False
        End Try
    End Function

    ''' <summary>
    ''' Opens both the company and archive databases, each with its own transaction, and runs the
    ''' alignment against both. The company transaction is committed before the archive one, so the
    ''' two commits are separate steps.
    ''' </summary>
    Public Function AllinamentoAnagraficaGrigliaProdotto(ByVal Prodotto As Prodotto, ByVal Griglia As FunzioniGriglia.Griglia, ByVal MultiLinguaDesc As Boolean, ByVal MultiLinguaDescBreve As Boolean, ByVal CodiceDipendeteDaTipoProd As Boolean, ByVal ParametriDaCopiareGriglia As ParametriDaCopiareConGriglia, ByVal AllineaAllegati As Boolean, ByVal AllineaCategorie As Boolean, ByVal AllineaProdCorrelati As Boolean, ByVal AllineaDistinta As Boolean, ByVal AllineaListino As Boolean) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            '*****************************************************
            ' carica connessione e transazione DB Azienda e dati
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            '
            ' carica connessione e transazione DB Archivio e dati
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction
            '******************************************************
            ' Sincronizzo le anagrafiche di ciascun prodotto con quelle della griglia
            If Not AllinamentoAnagraficaGrigliaProdotto(DBAzienda, DBAziendaTran, DBArchivio, DBArchivioTran, Prodotto, Griglia, MultiLinguaDesc, MultiLinguaDescBreve, CodiceDipendeteDaTipoProd, ParametriDaCopiareGriglia, AllineaAllegati, AllineaCategorie, AllineaProdCorrelati, AllineaDistinta, AllineaListino) Then Throw New Exception("er_AllinamentoAnagraficaGrigliaProdotto")
            '
            DBAziendaTran.Commit()
            ' Clearing the reference after commit means that if the archive commit then fails, the
            ' catch block does not try to roll back a company transaction that has already
            ' committed.
            DBAziendaTran = Nothing
            DBArchivioTran.Commit()
            DBAzienda.Close()
            DBArchivio.Close()
            AllinamentoAnagraficaGrigliaProdotto = True
        Catch ex As Exception
            ' Each transaction is rolled back only if it was started and not already committed and
            ' cleared.
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            AllinamentoAnagraficaGrigliaProdotto = False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

End Class
