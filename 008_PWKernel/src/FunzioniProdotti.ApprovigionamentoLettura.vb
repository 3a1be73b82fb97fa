' Reads product supply records and edits grid layouts over ODBC. EliminaAsse removes one row or
' column from a grid on the caller's connection and transaction, closes the numbering gap in the
' value and structure tables, and lowers the count in the grid header. The
' RecuperaApprovigionamentoProdotto overloads form a chain: the ones without a connection open one
' from Login.DBAziendaString, the ones with only a connection pass a Nothing transaction, and the
' full overload runs the query and maps each row through RiempiStrutturaApprovigionamentoProdotto.
' Errors are logged with Login.Utente and returned as False or Nothing rather than thrown to the
' caller.
Imports System.Data.Odbc
Imports TelnoVan
Imports PWKernel.FunzioniMessaggi
Imports PWKernel.FunzioniAnagrafichePF
Imports PWKernel.FunzioniParagoni
Imports PWKernel.FunzioniValorizzazioneTabelleVarianti
Imports PWKernel.FunzioniClienti
Imports PWKernel.FunzioniListini
Imports PWKernel.FunzioniGriglia
Imports PWKernel.FunzioniMagazzino
Imports PWFileManager.FunzioniFile
Imports System.Web.HttpUtility
Imports PWKernel.FunzioniProgrammaFrame
Imports System.IO
Imports System.Net.Mail
Imports PWKernel.FunzioniLead
Imports OfficeOpenXml

Partial Public Class FunzioniProdotti

    ''' <summary>
    ''' Runs five statements in order on DBdata and DBdataTran: delete the values at the position,
    ''' shift later values back by one, delete the structure entry at that position, shift later
    ''' entries back, and decrement the header count. Example: removing column 3 of a five-column
    ''' grid deletes the column 3 cells, renumbers columns 4 and 5 to 3 and 4, and sets COLONNE from
    ''' 5 to 4. Returns True only if no statement threw. Nothing is rolled back here, so on False
    ''' any rollback of DBdataTran is up to the caller.
    ''' </summary>
    Public Function EliminaAsse(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceGriglia As String, ByVal Asse As Asse, ByVal PosizioneVariante As Integer) As Boolean
        Try
            Dim strComando As String = ""
            If Asse = Asse.Colonna Then
                ' PosizioneVariante is an Integer and is concatenated into the text. Only the grid
                ' code is bound through the ? placeholder.
                strComando = "DELETE FROM an_prod_grgl_val where CODICEGRIGLIA=? AND COLONNA=" & PosizioneVariante
            ElseIf Asse = Asse.Riga Then
                strComando = "DELETE FROM an_prod_grgl_val where CODICEGRIGLIA=? AND RIGA=" & PosizioneVariante
            End If
            Dim DbCmd As New OdbcCommand(strComando, DBdata, DBdataTran)
            ' ODBC binds parameters by position, not by name, so this one parameter fills the
            ' single ?. Appending "" turns a Nothing code into an empty string.
            DbCmd.Parameters.AddWithValue("CODICEGRIGLIA", CodiceGriglia & "")
            Dim intRes As Integer = DbCmd.ExecuteNonQuery()

            ' The shift must run after the delete. If it ran first, the cells at position+1 would
            ' move onto the position and be deleted along with it.
            If Asse = Asse.Colonna Then
                strComando = "UPDATE an_prod_grgl_val SET COLONNA = COLONNA - 1 where CODICEGRIGLIA=? AND COLONNA >" & PosizioneVariante
            ElseIf Asse = Asse.Riga Then
                strComando = "UPDATE an_prod_grgl_val SET RIGA = RIGA - 1 where CODICEGRIGLIA=? AND RIGA >" & PosizioneVariante
            End If
            DbCmd = New OdbcCommand(strComando, DBdata, DBdataTran)
            DbCmd.Parameters.AddWithValue("CODICEGRIGLIA", CodiceGriglia & "")
            intRes = DbCmd.ExecuteNonQuery()

            ' The same delete-then-shift is repeated on an_prod_grgl_str, where ORDINE is the
            ' position and TIPO selects the axis.
            If Asse = Asse.Colonna Then
                strComando = "DELETE FROM an_prod_grgl_str where CODICEGRIGLIA=? AND TIPO='COLONNA' AND ORDINE=" & PosizioneVariante
            ElseIf Asse = Asse.Riga Then
                strComando = "DELETE FROM an_prod_grgl_str where CODICEGRIGLIA=? AND TIPO='RIGA' AND ORDINE=" & PosizioneVariante
            End If
            DbCmd = New OdbcCommand(strComando, DBdata, DBdataTran)
            DbCmd.Parameters.AddWithValue("CODICEGRIGLIA", CodiceGriglia & "")
            intRes = DbCmd.ExecuteNonQuery()

            If Asse = Asse.Colonna Then
                strComando = "UPDATE an_prod_grgl_str SET ORDINE = ORDINE - 1 where CODICEGRIGLIA=? AND TIPO='COLONNA' AND ORDINE >" & PosizioneVariante
            ElseIf Asse = Asse.Riga Then
                strComando = "UPDATE an_prod_grgl_str SET ORDINE = ORDINE - 1 where CODICEGRIGLIA=? AND TIPO='RIGA' AND ORDINE >" & PosizioneVariante
            End If
            DbCmd = New OdbcCommand(strComando, DBdata, DBdataTran)
            DbCmd.Parameters.AddWithValue("CODICEGRIGLIA", CodiceGriglia & "")
            intRes = DbCmd.ExecuteNonQuery()

            ' The header count drops by exactly one no matter how many rows the earlier statements
            ' touched, so PosizioneVariante should be an existing position on that axis.
            If Asse = Asse.Colonna Then
                strComando = "UPDATE an_prod_grgl_head SET COLONNE = COLONNE - 1 where CODICE=?"
            ElseIf Asse = Asse.Riga Then
                strComando = "UPDATE an_prod_grgl_head SET RIGHE = RIGHE - 1 where CODICE=?"
            End If
            DbCmd = New OdbcCommand(strComando, DBdata, DBdataTran)
            DbCmd.Parameters.AddWithValue("CODICE", CodiceGriglia & "")
            intRes = DbCmd.ExecuteNonQuery()

            EliminaAsse = True

        Catch ex As Exception
            ' When a later statement fails, the earlier statements of this call stay applied
            ' within DBdataTran.
            Utility.LogRecord(ex, Login.Utente)
            EliminaAsse = False
        End Try
    End Function

    ''' <summary>
    ''' Maps the DataRow the enumerator currently points at, so the caller must already have called
    ''' MoveNext. Returns Nothing if any field conversion throws, for example Boolean.Parse on a
    ''' flag stored as "1".
    ''' </summary>
    Private Function RiempiStrutturaApprovigionamentoProdotto(ByVal RigheDati As IEnumerator) As ApprovigionamentoProdotto
        Try
            Dim rowProdApp As ApprovigionamentoProdotto = Nothing
            rowProdApp.Chiave = RigheDati.Current("CHIAVE")
            rowProdApp.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            ' Acquisto is the default, so a code other than A, P or T is read as Acquisto.
            rowProdApp.TipoApprovigionamento = TipologiaApprovigionamentoProdotto.Acquisto
            ' Appending "" turns a DBNull column into an empty string before Trim, so a null code
            ' falls to the Acquisto default.
            Select Case (RigheDati.Current("TIPOAPPROVIGIONAMENTO") & "").trim
                Case "A"
                    rowProdApp.TipoApprovigionamento = TipologiaApprovigionamentoProdotto.Acquisto
                Case "P"
                    rowProdApp.TipoApprovigionamento = TipologiaApprovigionamentoProdotto.ProduzioneInterna
                Case "T"
                    rowProdApp.TipoApprovigionamento = TipologiaApprovigionamentoProdotto.ProduzioneEsterna
            End Select
            rowProdApp.CodiceFornitore = RigheDati.Current("CODICEFORNITORE")
            ' Flags are stored as text and parsed with Boolean.Parse, which accepts "True" or
            ' "False" in any case. A null or blank column gives False instead of a parse error.
            If (RigheDati.Current("PREDEFINITO") & "").trim <> "" Then
                rowProdApp.Predefinito = Boolean.Parse(RigheDati.Current("PREDEFINITO"))
            Else
                rowProdApp.Predefinito = False
            End If
            ' Non-flag columns are assigned straight from the row, with no handling for blank or
            ' null values.
            rowProdApp.TempiDiConsegna = RigheDati.Current("TEMPIDICONSEGNA")
            rowProdApp.GiorniAnticipoOrdine = RigheDati.Current("GIORNIANTICIPOORDINE")
            rowProdApp.LottoMinimo = RigheDati.Current("LOTTOMINIMO")
            ' Set before the check so that a blank column leaves it False, the same result the
            ' If/Else pattern gives for the other flags.
            rowProdApp.UtilizzaMultipliLottoMin = False
            If (RigheDati.Current("UTILIZZAMULTIPLILOTTOMIN") & "").trim <> "" Then
                rowProdApp.UtilizzaMultipliLottoMin = Boolean.Parse(RigheDati.Current("UTILIZZAMULTIPLILOTTOMIN"))
            End If
            rowProdApp.LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")
            rowProdApp.GiorniFissiProduzione = RigheDati.Current("GIORNIFISSIPRODUZIONE")
            rowProdApp.LottoStandard = RigheDati.Current("LOTTOSTANDARD")
            rowProdApp.TempoProdLottoStandard = RigheDati.Current("TEMPOPRODLOTTOSTANDARD")
            If (RigheDati.Current("GENERAPROPORDPARIFABISOGNO") & "").trim <> "" Then
                rowProdApp.GeneraProposteOrdinePariFabbisogno = Boolean.Parse(RigheDati.Current("GENERAPROPORDPARIFABISOGNO"))
            Else
                rowProdApp.GeneraProposteOrdinePariFabbisogno = False
            End If
            If (RigheDati.Current("GENERAPROPORDQUANTITAFISSA") & "").trim <> "" Then
                rowProdApp.GeneraProposteOrdineQuantitaFissa = Boolean.Parse(RigheDati.Current("GENERAPROPORDQUANTITAFISSA"))
            Else
                rowProdApp.GeneraProposteOrdineQuantitaFissa = False
            End If
            If (RigheDati.Current("GENERAPROPORDCONMINIMOQUANTITA") & "").trim <> "" Then
                rowProdApp.GeneraProposteOrdineConMinimoQuantita = Boolean.Parse(RigheDati.Current("GENERAPROPORDCONMINIMOQUANTITA"))
            Else
                rowProdApp.GeneraProposteOrdineConMinimoQuantita = False
            End If
            If (RigheDati.Current("GENERAPROPORDCOPERTURAPERIODO") & "").trim <> "" Then
                rowProdApp.GeneraProposteOrdineCoperturePeriodo = Boolean.Parse(RigheDati.Current("GENERAPROPORDCOPERTURAPERIODO"))
            Else
                rowProdApp.GeneraProposteOrdineCoperturePeriodo = False
            End If
            rowProdApp.PeriodoDiCopertura = RigheDati.Current("PERIODODICOPERTURA")
            If (RigheDati.Current("LINEAAUTOMATICA") & "").trim <> "" Then
                rowProdApp.LineaAutomatica = Boolean.Parse(RigheDati.Current("LINEAAUTOMATICA"))
            Else
                rowProdApp.LineaAutomatica = False
            End If
            If (RigheDati.Current("CONFERMATO") & "").trim <> "" Then
                rowProdApp.Confermato = Boolean.Parse(RigheDati.Current("CONFERMATO"))
            Else
                rowProdApp.Confermato = False
            End If
            rowProdApp.PezziConf = RigheDati.Current("PEZZICONF")
            rowProdApp.PezziPallet = RigheDati.Current("PEZZIPALLET")
            rowProdApp.MagazzinoImpegno = RigheDati.Current("MAGAIMPEGNO")
            rowProdApp.MagazzinoImpegnoComponenti = RigheDati.Current("MAGAIMPEGNOCOMP")
            Return rowProdApp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates with no transaction. The Finally closes the
    ''' connection even when Open or the query throws.
    ''' </summary>
    Public Function RecuperaApprovigionamentoProdotto(ByVal Chiave As Integer) As ApprovigionamentoProdotto
        Dim myConn As OdbcConnection = New OdbcConnection()
        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            RecuperaApprovigionamentoProdotto = RecuperaApprovigionamentoProdotto(myConn, Nothing, Chiave)
            myConn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaApprovigionamentoProdotto = Nothing
        Finally
            If myConn.State <> ConnectionState.Closed Then myConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection and have no transaction. The connection is
    ''' left open.
    ''' </summary>
    Public Function RecuperaApprovigionamentoProdotto(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ApprovigionamentoProdotto
        Try
            RecuperaApprovigionamentoProdotto = RecuperaApprovigionamentoProdotto(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaApprovigionamentoProdotto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the record by its CHIAVE key. If no row matches, the loop never runs and the result
    ''' is the value rowProd was initialised with. If several rows match, each is mapped and the
    ''' last one is returned.
    ''' </summary>
    Public Function RecuperaApprovigionamentoProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As ApprovigionamentoProdotto
        Try
            Dim DtAnagrafica As DataTable
            Dim DaAnagrafica As OdbcDataAdapter
            Dim DbCmd As OdbcCommand

            Dim rowProd As ApprovigionamentoProdotto = Nothing

            ' Chiave is an Integer, so it is concatenated directly into the SQL.
            Dim strSQL As String = "SELECT * FROM an_prod_app WHERE CHIAVE=" & Chiave

            DbCmd = Nothing
            ' The transaction is attached only when one is given, so the read can take part in the
            ' caller's open transaction.
            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSQL, DBdata)
            Else
                DbCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            DaAnagrafica = New OdbcDataAdapter(DbCmd)
            DtAnagrafica = New DataTable
            DaAnagrafica.Fill(DtAnagrafica)

            ' Riempio la struttura
            Dim RigheDati As IEnumerator = DtAnagrafica.Rows.GetEnumerator
            ' Each row overwrites rowProd. A row that fails to map yields Nothing from the mapper,
            ' and that replaces any earlier result.
            While RigheDati.MoveNext
                rowProd = RiempiStrutturaApprovigionamentoProdotto(RigheDati)
            End While
            RecuperaApprovigionamentoProdotto = rowProd
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaApprovigionamentoProdotto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same connection handling as the key-based wrapper, here for the lookup by product,
    ''' supply type and supplier.
    ''' </summary>
    Public Function RecuperaApprovigionamentoProdotto(ByVal Prodotto As String, ByVal TipoApprovvigionamento As TipologiaApprovigionamentoProdotto, ByVal Fornitore As String) As ApprovigionamentoProdotto
        Dim myConn As OdbcConnection = New OdbcConnection()
        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            RecuperaApprovigionamentoProdotto = RecuperaApprovigionamentoProdotto(myConn, Nothing, Prodotto, TipoApprovvigionamento, Fornitore)
            myConn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaApprovigionamentoProdotto = Nothing
        Finally
            If myConn.State <> ConnectionState.Closed Then myConn.Close()
        End Try
    End Function

    Public Function RecuperaApprovigionamentoProdotto(ByRef DBdata As OdbcConnection, ByVal Prodotto As String, ByVal TipoApprovvigionamento As TipologiaApprovigionamentoProdotto, ByVal Fornitore As String) As ApprovigionamentoProdotto
        Try
            RecuperaApprovigionamentoProdotto = RecuperaApprovigionamentoProdotto(DBdata, Nothing, Prodotto, TipoApprovvigionamento, Fornitore)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaApprovigionamentoProdotto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up by product code, supply type and supplier code together. As in the key lookup, the
    ''' last matching row wins and no match leaves the initial value.
    ''' </summary>
    Public Function RecuperaApprovigionamentoProdotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Prodotto As String, ByVal TipoApprovvigionamento As TipologiaApprovigionamentoProdotto, ByVal Fornitore As String) As ApprovigionamentoProdotto
        Try
            Dim DtAnagrafica As DataTable
            Dim DaAnagrafica As OdbcDataAdapter
            Dim DbCmd As OdbcCommand

            Dim rowProd As ApprovigionamentoProdotto = Nothing

            Dim strSQL As String = "SELECT * FROM an_prod_app"
            ' Product and supplier codes go through Utility.ValidateString and are placed inside
            ' quotes. A Nothing value becomes an empty string first.
            strSQL = strSQL & " WHERE CODICEPRODOTTO='" & Utility.ValidateString(Prodotto & "", TelnoVan.TelnoVan.MatchType.NormalStringLike) & "'"
            ' The enum maps back to the one-letter codes the mapper reads: Acquisto to A,
            ' ProduzioneInterna to P and ProduzioneEsterna to T. Any other value adds no type
            ' filter.
            Select Case TipoApprovvigionamento
                Case TipologiaApprovigionamentoProdotto.Acquisto
                    strSQL = strSQL & " AND TIPOAPPROVIGIONAMENTO='A'"
                Case TipologiaApprovigionamentoProdotto.ProduzioneInterna
                    strSQL = strSQL & " AND TIPOAPPROVIGIONAMENTO='P'"
                Case TipologiaApprovigionamentoProdotto.ProduzioneEsterna
                    strSQL = strSQL & " AND TIPOAPPROVIGIONAMENTO='T'"
            End Select
            ' The supplier filter is always added, so rows of the production types must also match
            ' on CODICEFORNITORE.
            strSQL = strSQL & " AND CODICEFORNITORE='" & Utility.ValidateString(Fornitore & "", TelnoVan.TelnoVan.MatchType.NormalStringLike) & "'"

            DbCmd = Nothing
            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSQL, DBdata)
            Else
                DbCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            DaAnagrafica = New OdbcDataAdapter(DbCmd)
            DtAnagrafica = New DataTable
            DaAnagrafica.Fill(DtAnagrafica)

            ' Riempio la struttura
            Dim RigheDati As IEnumerator = DtAnagrafica.Rows.GetEnumerator
            While RigheDati.MoveNext
                rowProd = RiempiStrutturaApprovigionamentoProdotto(RigheDati)
            End While
            RecuperaApprovigionamentoProdotto = rowProd
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaApprovigionamentoProdotto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection from Login.DBAziendaString and delegates to the overload that takes a
    ''' transaction, passing Nothing along with the production line code. The Finally closes the
    ''' connection on every path.
    ''' </summary>
    Public Function RecuperaApprovigionamentoProdottoDaTipoRiferimenti(ByVal Prodotto As String, ByVal TipoApprovvigionamento As TipologiaApprovigionamentoProdotto, ByVal CodiceFornitore As String, ByVal CodiceLineaPrz As String) As ApprovigionamentoProdotto
        Dim myConn As OdbcConnection = New OdbcConnection()
        Try
            myConn.ConnectionString = Login.DBAziendaString
            myConn.Open()
            RecuperaApprovigionamentoProdottoDaTipoRiferimenti = RecuperaApprovigionamentoProdottoDaTipoRiferimenti(myConn, Nothing, Prodotto, TipoApprovvigionamento, CodiceFornitore, CodiceLineaPrz)
            myConn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaApprovigionamentoProdottoDaTipoRiferimenti = Nothing
        Finally
            If myConn.State <> ConnectionState.Closed Then myConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction and leaves it open. Errors are logged
    ''' and give Nothing.
    ''' </summary>
    Public Function RecuperaApprovigionamentoProdottoDaTipoRiferimenti(ByRef DBdata As OdbcConnection, ByVal Prodotto As String, ByVal TipoApprovvigionamento As TipologiaApprovigionamentoProdotto, ByVal CodiceFornitore As String, ByVal CodiceLineaPrz As String) As ApprovigionamentoProdotto
        Try
            RecuperaApprovigionamentoProdottoDaTipoRiferimenti = RecuperaApprovigionamentoProdottoDaTipoRiferimenti(DBdata, Nothing, Prodotto, TipoApprovvigionamento, CodiceFornitore, CodiceLineaPrz)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaApprovigionamentoProdottoDaTipoRiferimenti = Nothing
        End Try
    End Function

End Class
