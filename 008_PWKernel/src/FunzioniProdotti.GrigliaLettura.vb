' Reads product grids from the company database (header, column and row axis values, cell presence
' flags, per-cell article status), axis variant definitions and grid copy parameters, and decides
' whether a product family card opens for viewing or editing by checking and taking the family
' record lock. Most operations come as overloads: one opens its own connection from
' Login.DBAziendaString, with a transaction for writes and locking; one takes an open connection
' without a transaction; the full one takes a connection and an optional transaction and does the
' work. Every method catches its errors, logs them through Utility.LogRecord, and returns Nothing
' or False instead of throwing, so callers must check results. When a product has no grid of its
' own, the grid and cell-value reads fall back to the generic grid named by CodiceGriglia through
' FunzioniGriglia.
Imports System.IO
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports PWKernel.Statistiche
Imports Siberix.ReportWriter
Imports PWPasswordManager

Partial Public Class FunzioniProdotti


    ''' <summary>
    ''' Runs the lock decision inside its own transaction, so a lock taken or released by the full
    ''' overload is committed here. The full overload catches its own errors and returns Nothing, so
    ''' the commit still runs after a failure inside it. Only an error raised in this method causes
    ''' a rollback.
    ''' </summary>
    Public Function ImpostaModalitaSchedaProdottoDaFamiglia(ByVal CodiceFamiglia As String, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' RecordLock is passed ByRef, so the caller receives the lock state read by the full
            ' overload.
            Dim Result = ImpostaModalitaSchedaProdottoDaFamiglia(DBdata, DBdataTran, CodiceFamiglia, RecordLock, ModalitaDaImpostare)
            DBdataTran.Commit()
            DBdata.Close()
            Return Result
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' A ConnectionState of 0 means Closed. This check closes the connection on the error
            ' path, where the Close in the Try block was skipped.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Chooses the card mode from the lock on the an_prod_fam row of the family and from the
    ''' requested mode ("visualizza" or "modifica", compared without case). Locked by another
    ''' session gives view. Locked by this session gives edit, unless view was asked and the unlock
    ''' succeeds. Not locked gives edit only when edit was asked and the lock is taken. Every other
    ''' case gives view. An explicit Nothing for ModalitaDaImpostare fails on ToLower, and the catch
    ''' returns Nothing.
    ''' </summary>
    Public Function ImpostaModalitaSchedaProdottoDaFamiglia(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceFamiglia As String, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Try
            Dim resModalita As New ModalitaScheda
            Dim Condizioni As New Specialized.StringCollection
            ' The family code is embedded in the condition text with single quotes doubled, so a
            ' code such as O'K becomes CODICE='O''K'. A Nothing code becomes an empty literal.
            Condizioni.Add("CODICE='" & If(CodiceFamiglia, "").Replace("'", "''") & "'")
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, Condizioni, "an_prod_fam", True)
            If RecordLock.isLock Then
                ' The lock belongs to this session, so it was left behind by this session and is
                ' not held by another user.
                If RecordLock.UserCode = Login.SessionID Then 'cè un probabile errore di gestione della transazione
                    'il record è lockato  ed è lockato da me è un errore anomalo dovuto ad un probabile un errore di gestione della transazione del chiamante
                    If (ModalitaDaImpostare.ToLower = "visualizza") Then
                        ' The leftover lock is released by session before view mode is returned.
                        ' If the release fails, the record stays locked by this session and edit
                        ' mode is returned instead.
                        If SbloccaRecordFamiglia(DBdata, DBdataTran, False, "SessionID") = True Then
                            resModalita = ModalitaScheda.Visualizza
                        Else
                            resModalita = ModalitaScheda.Modifica
                        End If
                    Else
                        resModalita = ModalitaScheda.Modifica
                    End If
                Else
                    'il record è bloccato da un'altro programma o utente diverso
                    resModalita = ModalitaScheda.Visualizza
                End If
            Else
                ' The record is locked only when edit is asked for explicitly. The empty default
                ' and any other value lead to view mode without taking a lock.
                If (ModalitaDaImpostare.ToLower = "modifica") Then
                    'eseguo il Lock sul record
                    If BloccaRecordFamiglia(DBdata, DBdataTran, CodiceFamiglia) = True Then
                        resModalita = ModalitaScheda.Modifica
                    Else
                        resModalita = ModalitaScheda.Visualizza
                    End If
                Else
                    resModalita = ModalitaScheda.Visualizza
                End If
            End If
            ' The lock rows changed here belong to the caller's transaction, so they persist only
            ' if that transaction commits.
            Return resModalita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Data una file della griglia, ne legge i dati relativi alle colonne e alla testata
    ''' </summary>
    Public Function RecuperaGriglia(ByVal CodiceProdotto As String, ByVal CodiceGriglia As String) As FunzioniGriglia.Griglia
        ' Read-only, so no transaction is opened. The full overload is called with a Nothing
        ' transaction.
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Dim Result = RecuperaGriglia(DBdata, DBdataTran, CodiceProdotto, CodiceGriglia)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates on the caller's open connection with no transaction, so commands run outside any
    ''' transaction the caller may hold.
    ''' </summary>
    Public Function RecuperaGriglia(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceProdotto As String, ByVal CodiceGriglia As String) As FunzioniGriglia.Griglia
        Try
            Return RecuperaGriglia(DBdata, Nothing, CodiceProdotto, CodiceGriglia)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Data una file della griglia, ne legge i dati relativi alle colonne e alla testata. 
    ''' Se nn trova la definizione di una griglia specifica per il prodotto, restituisce la griglia di default
    ''' </summary>
    Public Function RecuperaGriglia(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceGriglia As String) As FunzioniGriglia.Griglia
        ' Looks up the header by product code in an_prod_grgl_head and takes only the first row.
        ' If the header carries a code, it builds the column and row value lists from
        ' an_prod_grgl_str. Otherwise it falls back to the generic grid definition.
        Try
            Dim result As FunzioniGriglia.Griglia = Nothing
            'By.TESTA
            Dim Sql As String = "SELECT * FROM an_prod_grgl_head WHERE CODICE=?"
            Dim DbCmd As Odbc.OdbcCommand = Nothing
            ' Commands are enlisted in the transaction only when one is given. This same pattern
            ' is repeated before every query in the file that accepts a transaction.
            If DBdataTran Is Nothing Then
                DbCmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                DbCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            DbCmd.Parameters.AddWithValue("@CODICE", If(CodiceProdotto, ""))
            Dim DbAdapter As New Odbc.OdbcDataAdapter(DbCmd)
            Dim Tabella As New DataTable
            DbAdapter.Fill(Tabella)
            Dim row As DataRow
            ' Only the first matching header row is copied. Exit For makes any further rows
            ' irrelevant.
            For Each row In Tabella.Rows
                result.Codice = row("CODICE")
                result.Descrizione = row("DESCRIZIONE")
                result.Colonne = row("COLONNE")
                result.Righe = row("RIGHE")
                result.VarianteColonne = row("VARIANTECOLONNE")
                result.VarianteRighe = row("VARIANTERIGHE")
                Exit For
            Next
            ' In Visual Basic, a Nothing string compares equal to "", so when no header row was
            ' found the code takes the fallback branch.
            If result.Codice <> "" Then
                'By.STRUTTURA
                'Sono pronto la struttura della riga, devo generare le colonne
                'Legge tutta la struttura della griglia SOLO COLONNE
                Sql = "SELECT * FROM an_prod_grgl_str WHERE CODICEGRIGLIA=? AND TIPO='COLONNA' ORDER BY ORDINE"
                If DBdataTran Is Nothing Then
                    DbCmd = New Odbc.OdbcCommand(Sql, DBdata)
                Else
                    DbCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
                End If
                DbCmd.Parameters.AddWithValue("@CODICEGRIGLIA", If(CodiceProdotto, ""))
                DbAdapter = New Odbc.OdbcDataAdapter(DbCmd)
                Tabella = New DataTable
                DbAdapter.Fill(Tabella)
                Dim ValoreColonne As String = ""
                For Each row In Tabella.Rows
                    ' Values are joined in ORDINE order with a comma after each one. For example,
                    ' rows S, M, L produce "S,M,L," before the final comma is trimmed.
                    ValoreColonne &= row("VALORE") & ","
                Next
                ' Trims only the single final comma, so S, M, L yields "S,M,L". When there are no
                ' rows, the list stays empty.
                If ValoreColonne.EndsWith(",") Then ValoreColonne = ValoreColonne.Substring(0, ValoreColonne.Length - 1)
                result.ElencoValoriColonne = ValoreColonne
                'Legge tutta la struttura della griglia SOLO RIGHE
                Sql = "SELECT * FROM an_prod_grgl_str WHERE CODICEGRIGLIA=? AND TIPO='RIGA' ORDER BY ORDINE"
                If DBdataTran Is Nothing Then
                    DbCmd = New Odbc.OdbcCommand(Sql, DBdata)
                Else
                    DbCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
                End If
                DbCmd.Parameters.AddWithValue("@CODICEGRIGLIA", If(CodiceProdotto, ""))
                DbAdapter = New Odbc.OdbcDataAdapter(DbCmd)
                Tabella = New DataTable
                DbAdapter.Fill(Tabella)
                Dim ValoreRighe As String = ""
                For Each row In Tabella.Rows
                    ValoreRighe &= row("VALORE") & ","
                Next
                ' This removes only the last comma, so an empty last value survives, as in the
                ' column list.
                If ValoreRighe.EndsWith(",") Then ValoreRighe = ValoreRighe.Substring(0, ValoreRighe.Length - 1)
                result.ElencoValoriRighe = ValoreRighe

            Else
                'Se il CodiceGriglia è valorizzato recupera la griglia specifica
                If Not CodiceGriglia Is Nothing AndAlso CodiceGriglia.Trim() <> "" Then
                    Dim FunzioniGriglia As New FunzioniGriglia(Login)
                    result = FunzioniGriglia.RecuperaGriglia(DBdata, DBdataTran, CodiceGriglia)
                    ' A generic grid without a code is treated as not found. The exception is
                    ' caught below, so the caller receives Nothing.
                    If result.Codice Is Nothing OrElse result.Codice.Trim() = "" Then
                        Throw New Exception("er_RecuperaGriglia")
                    End If
                End If
            End If
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Data una file della griglia, ne legge i valori
    ''' </summary>
    Public Function RecuperaValoriGriglia(ByVal CodiceProdotto As String, ByVal CodiceGriglia As String) As Hashtable
        ' Read-only wrapper. It opens its own connection, calls the full overload without a
        ' transaction, and closes the connection on every path.
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Dim Result = RecuperaValoriGriglia(DBdata, DBdataTran, CodiceProdotto, CodiceGriglia)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates on the caller's connection with no transaction.
    ''' </summary>
    Public Function RecuperaValoriGriglia(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceProdotto As String, ByVal CodiceGriglia As String) As Hashtable
        Try
            Return RecuperaValoriGriglia(DBdata, Nothing, CodiceProdotto, CodiceGriglia)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Data una file della griglia, ne legge i dati relativi alle colonne e alla testata
    ''' </summary>
    Public Function RecuperaValoriGriglia(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceGriglia As String) As Hashtable
        ' Returns a Hashtable keyed "COLONNA-RIGA" with the PRESENZA flag parsed as a Boolean. For
        ' example, column 3 and row 2 set to "True" become key "3-2" with value True. If the
        ' product has no cell rows and a grid code is given, the values of the generic grid are
        ' returned instead.
        Try
            Dim result As New Hashtable

            ' Cells are selected with the product code as CODICEGRIGLIA, so product-specific cell
            ' values are keyed by the product.
            Dim Sql As String = "SELECT * FROM an_prod_grgl_val WHERE CODICEGRIGLIA=?"
            Dim DbCmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                DbCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            DbCmd.Parameters.AddWithValue("@CODICEGRIGLIA", If(CodiceProdotto, ""))
            Dim DbAdapter As New Odbc.OdbcDataAdapter(DbCmd)
            Dim Tabella As New DataTable
            DbAdapter.Fill(Tabella)
            Dim row As DataRow
            Dim riga As String = ""
            For Each row In Tabella.Rows
                ' Hashtable.Add throws on a repeated column-row pair, and Boolean.Parse throws on
                ' text that is not a Boolean. Either way the catch logs the error and returns
                ' Nothing for the whole grid.
                result.Add(row("COLONNA") & "-" & row("RIGA"), Boolean.Parse(row("PRESENZA")))
            Next
            ' The fallback triggers only on zero product cells. A product with even one stored
            ' cell never receives the generic values.
            If result.Count = 0 AndAlso Not CodiceGriglia Is Nothing AndAlso CodiceGriglia.Trim() <> "" Then
                Dim FunzioniGriglia As New FunzioniGriglia(Login)
                result = FunzioniGriglia.RecuperaValoriGriglia(DBdata, DBdataTran, CodiceGriglia)
            End If


            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read-only wrapper. It opens its own connection, calls the full overload without a
    ''' transaction, and closes the connection on every path.
    ''' </summary>
    Public Function RecuperaValoriStatoArticoliGriglia(ByVal CodiceProdotto As String, ByVal CodiceGriglia As String) As Hashtable
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Dim Result = RecuperaValoriStatoArticoliGriglia(DBdata, DBdataTran, CodiceProdotto, CodiceGriglia)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates on the caller's connection with no transaction.
    ''' </summary>
    Public Function RecuperaValoriStatoArticoliGriglia(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceProdotto As String, ByVal CodiceGriglia As String) As Hashtable
        Try
            Return RecuperaValoriStatoArticoliGriglia(DBdata, Nothing, CodiceProdotto, CodiceGriglia)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Per ogni cella di una Famiglia ritorna lo stato dell'articolo corrispondente (Attivo, Completo, In sviluppo)
    ''' </summary>
    Public Function RecuperaValoriStatoArticoliGriglia(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal CodiceGriglia As String) As Hashtable
        ' For each cell of the product grid, finds the article built from that cell and returns
        ' its STATO keyed "COLONNA-RIGA". Unlike the other value reads, this method has no
        ' fallback to the generic grid, and CodiceGriglia is not used.
        Try
            Dim result As New Hashtable
            Dim Sql As String = " SELECT "
            Sql += " an_prod_grgl_val.CODICEGRIGLIA,"
            Sql += " an_prod_grgl_val.COLONNA,"
            Sql += " an_prod_grgl_val.RIGA,"
            Sql += " CodCol.VALORE AS valorecol,"
            Sql += " CodRow.VALORE AS valorerow,"
            Sql += " Prodotto.STATO"
            Sql += " FROM an_prod_grgl_val"
            ' COLONNA and RIGA in an_prod_grgl_val hold the ORDINE of the axis entries. These
            ' joins turn them into the axis values, with separate aliases for the column side and
            ' the row side.
            Sql += " LEFT OUTER JOIN an_prod_grgl_str  AS CodCol ON"
            Sql += "  an_prod_grgl_val.CODICEGRIGLIA = CodCol.CODICEGRIGLIA"
            Sql += "  AND an_prod_grgl_val.COLONNA = CodCol.ORDINE"
            Sql += "  AND CodCol.TIPO = 'COLONNA'"
            Sql += " LEFT OUTER JOIN an_prod_grgl_str  AS CodRow ON"
            Sql += "  an_prod_grgl_val.CODICEGRIGLIA = CodRow.CODICEGRIGLIA"
            Sql += "  AND an_prod_grgl_val.RIGA = CodRow.ORDINE"
            Sql += "  AND CodRow.TIPO = 'RIGA'"
            Sql += " LEFT OUTER JOIN an_prod  as Prodotto ON"
            ' The article code is the grid code followed by the row value and then the column
            ' value. For example, grid AB, row 01 and column X give AB01X. Because the joins are
            ' outer joins, a cell with no matching article still appears, with a null STATO.
            Sql += "  Prodotto.CODICE = CONCAT(an_prod_grgl_val.CODICEGRIGLIA, CodRow.VALORE, CodCol.VALORE)"
            Sql += " WHERE an_prod_grgl_val.CODICEGRIGLIA=?"
            Sql += " ORDER BY COLONNA, RIGA"

            Dim DbCmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                DbCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            DbCmd.Parameters.AddWithValue("@CODICEGRIGLIA", If(CodiceProdotto, ""))
            Dim DbAdapter As New Odbc.OdbcDataAdapter(DbCmd)
            Dim Tabella As New DataTable
            DbAdapter.Fill(Tabella)
            Dim row As DataRow
            Dim riga As String = ""
            For Each row In Tabella.Rows
                ' The stored value is the raw STATO field, which can be DBNull for cells with no
                ' article. A repeated column-row pair makes Add throw, and the method then returns
                ' Nothing.
                result.Add(row("COLONNA") & "-" & row("RIGA"), row("STATO"))
            Next

            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Recupera le definizioni della variante asse passata in input, relative all'azienda corrente
    ''' </summary>
    ''' <param name="Codice">codice che identifica la variante asse</param>
    Public Function RecuperaVarianteAsse(ByVal Codice As String) As FunzioniGriglia.VarianteAsse
        ' Read-only wrapper. It opens its own connection, calls the full overload without a
        ' transaction, and closes the connection on every path.
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Dim Result = RecuperaVarianteAsse(DBdata, DBdataTran, Codice)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates on the caller's connection with no transaction.
    ''' </summary>
    Public Function RecuperaVarianteAsse(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String) As FunzioniGriglia.VarianteAsse
        Try
            Return RecuperaVarianteAsse(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le definizioni della variante asse passata in input, relative all'azienda corrente
    ''' </summary>
    ''' <param name="DBdata">connessione al database delle personalizzazioni</param>
    ''' <param name="Codice">codice che identifica la variante asse</param>
    Public Function RecuperaVarianteAsse(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String) As FunzioniGriglia.VarianteAsse
        ' Reads the first an_griglia_var row for the code. The returned Codice is the input value,
        ' not the stored one. When no row matches, resVariante is returned without any of its
        ' fields set by this method.
        Try
            Dim resVariante As FunzioniGriglia.VarianteAsse
            Dim Sql As String = "SELECT * FROM an_griglia_var WHERE CODICE=?"
            Dim DbCmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                DbCmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            DbCmd.Parameters.AddWithValue("@CODICE", If(Codice, ""))
            Dim DbAdapter As New Odbc.OdbcDataAdapter(DbCmd)
            Dim Tabella As New DataTable
            DbAdapter.Fill(Tabella)
            Dim row As DataRow
            For Each row In Tabella.Rows
                resVariante.Codice = Codice
                resVariante.Descrizione = row("DESCRIZIONE")
                resVariante.Tabella = row("TABELLACOLLEGATA")
                Exit For
            Next
            Return resVariante
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and calls the two-argument overload, which in turn runs the query
    ''' with no transaction.
    ''' </summary>
    Public Function RecuperaParametriCopiaDaGriglia(ByVal CodiceGriglia As String) As Dictionary(Of String, String)
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Result = RecuperaParametriCopiaDaGriglia(DBdata, CodiceGriglia)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaParametriCopiaDaGriglia(ByRef DBData As Odbc.OdbcConnection, ByVal CodiceGriglia As String) As Dictionary(Of String, String)
        Try
            Return RecuperaParametriCopiaDaGriglia(DBData, Nothing, CodiceGriglia)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a PARAMETRO-to-COPIA map for the logged-in company and the given grid, using a data
    ''' reader instead of a DataTable. The question marks are filled in the order the parameters are
    ''' added, first DITTA and then CODICEGRIGLIA, because ODBC placeholders are positional.
    ''' </summary>
    Public Function RecuperaParametriCopiaDaGriglia(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceGriglia As String) As Dictionary(Of String, String)
        Try
            Dim res As New Dictionary(Of String, String)
            Dim Sql As String = "SELECT PARAMETRO,COPIA FROM an_code_grgl_copy"
            Sql += " WHERE STATO='' "
            Sql &= " AND DITTA=?"
            Sql &= " AND CODICEGRIGLIA=?;"
            Dim DbCmd As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DbCmd = New Odbc.OdbcCommand(Sql, DBData)
            Else
                DbCmd = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            End If
            DbCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            DbCmd.Parameters.AddWithValue("@CODICEGRIGLIA", If(CodiceGriglia, ""))
            Dim DBReader As Odbc.OdbcDataReader = DbCmd.ExecuteReader()
            Do While DBReader.Read()
                ' Rows with an empty or null PARAMETRO are skipped. For a repeated parameter only
                ' the first row read is kept, so with no ORDER BY the kept COPIA depends on the
                ' order in which rows are returned.
                If DBReader("PARAMETRO") & "" <> "" AndAlso Not res.ContainsKey(DBReader("PARAMETRO")) Then
                    ' Appending "" turns DBNull into an empty string, so a null COPIA is stored as
                    ' "".
                    res.Add(DBReader("PARAMETRO") & "", DBReader("COPIA") & "")
                End If
            Loop
            DBReader.Close()
            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Inserisce una riga nella tabella dei prodotti per l'azienda con la quale si è loggiati
    ''' </summary>
    Public Function InserisciGriglia(ByVal Codice As String, ByVal Descrizione As String, ByVal VarianteColonne As String, ByVal VarianteRighe As String) As Boolean
        ' Turns a False result from the full overload into an exception so that the same catch
        ' block rolls back the transaction and returns False.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not InserisciGriglia(DBdata, DBdataTran, Codice, Descrizione, VarianteColonne, VarianteRighe) Then
                Throw New Exception("impossibile inserire riga")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts a header row for the logged-in user and company, with COLONNE and RIGHE set to 0 and
    ''' the lock fields INUSE, USERINUSE and PRGINUSE left free. The command always uses the
    ''' caller's transaction, which must belong to DBdata. Failures are logged and reported as False
    ''' rather than thrown.
    ''' </summary>
    Public Function InserisciGriglia(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal VarianteColonne As String, ByVal VarianteRighe As String) As Boolean
        Try
            Dim Sql As String = "INSERT INTO an_prod_grgl_head(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,"
            Sql += "STATO,CODICE,DESCRIZIONE,COLONNE,RIGHE,VARIANTECOLONNE,VARIANTERIGHE) VALUES"
            Sql += "(0,'','',?,'',?,"
            Sql += "'',?,?,0,0,?,?)"
            Dim DbCmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            DbCmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DbCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' Code and description go through Utility.ValidateString for Unicode text. A Nothing
            ' result from it is stored as an empty string.
            DbCmd.Parameters.AddWithValue("@CODICE", If(Utility.ValidateString(Codice, MatchType.UnicodeString), ""))
            DbCmd.Parameters.AddWithValue("@DESCRIZIONE", If(Utility.ValidateString(Descrizione, MatchType.UnicodeString), ""))
            DbCmd.Parameters.AddWithValue("@VARIANTECOLONNE", If(VarianteColonne, ""))
            DbCmd.Parameters.AddWithValue("@VARIANTERIGHE", If(VarianteRighe, ""))
            ' An insert that affects no row is treated as a failure and ends in the catch, so the
            ' method returns False.
            If DbCmd.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_InserisciGriglia")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Se non esiste un valore di variante asse, inserisce una nuova riga
    ''' </summary>
    Public Function InserisciValoreVarianteAsse(ByVal Asse As FunzioniGriglia.Asse, ByVal CodiceGriglia As String, ByVal ValoreVariante As String) As Boolean
        ' Runs the axis-value insert in its own transaction. A False result is raised as an
        ' exception so that the transaction is rolled back, the error is logged and False is
        ' returned.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not InserisciValoreVarianteAsse(DBdata, DBdataTran, Asse, CodiceGriglia, ValoreVariante) Then
                Throw New Exception("er_InserisciValoreVarianteAsse")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the error path, where the Close in the Try block was
            ' skipped.
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

End Class
