' Maintains the production-line records in an_prz_linee and reads their weekly loads. Writes
' include a full update, marking a line cancelled or restored through the STATO flag, and pushing
' a line's settings onto every supply record linked to it. Most operations have two forms. A
' public wrapper opens its own connection from Login.DBAziendaString, starts a transaction,
' commits on success and rolls back on failure. An inner form runs on the caller's connection and
' transaction and never commits. Every method logs its exception through Utility.LogRecord and
' reports failure as False or Nothing rather than throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Collections.Specialized

Partial Public Class FunzioniAnagrafiche

    ''' <summary>
    ''' Analisi OK, testata in Debug il 09/06/2014
    ''' </summary>
    Public Function ModificaLineaProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal GiorniFissiProduzione As Integer, ByVal LottoStandard As Decimal, ByVal TempoProdLottoStandard As Decimal, ByVal GiorniAnticipo As Integer, ByVal GeneraProposteOrdinePariFabbisogno As Boolean, ByVal GeneraProposteOrdineQuantitaFissa As Boolean, ByVal GeneraProposteOrdineConMinimoQuantita As Boolean, ByVal LottoMinimo As Decimal, ByVal GeneraProposteOrdineCoperturePeriodo As Boolean, ByVal PeriodoDiCopertura As Integer, ByVal TipoLinea As FunzioniAnagrafiche.TipoLinea, ByVal Fornitore As String, ByVal UtilizzaSoloMultipliLottoMinimo As Boolean, ByVal TempiConsegna As Decimal, ByVal LineaAutomatica As Boolean, ByVal Reparto As String, ByVal ConfermaAutomaticaOrdini As Boolean, ByVal ProdottoFinito As Boolean, ByVal AutoProgramma As Boolean, ByVal MonteOreSett As Decimal, ByVal PezziConf As Integer, ByVal PezziPallet As Integer, ByVal OperazioneLinea As TipoOperazione, ByVal MagaPrelOperazione As String, ByVal FaseOperazione As String, ByVal NonAggiornareCommessa As Boolean, ByVal PrelieviAutomaticiProduzione As Boolean, ByVal MantieniLotto As Boolean, ByVal EliminaOrdineDaVendita As Boolean) As Boolean
        ' Runs on the caller's transaction and neither commits nor rolls back, so a False result
        ' leaves the decision to undo the work with the caller. The failure is turned into an
        ' exception only so that it is logged with the line code in the message.
        Try
            'Compio modifica linea produzione
            If Not ModificaLineaProduzione_Dati(DBdata, DBdataTran, Codice, Descrizione, GiorniFissiProduzione, LottoStandard, TempoProdLottoStandard, GiorniAnticipo, GeneraProposteOrdinePariFabbisogno, GeneraProposteOrdineQuantitaFissa, GeneraProposteOrdineConMinimoQuantita, LottoMinimo, GeneraProposteOrdineCoperturePeriodo, PeriodoDiCopertura, TipoLinea, Fornitore, UtilizzaSoloMultipliLottoMinimo, TempiConsegna, LineaAutomatica, Reparto, ConfermaAutomaticaOrdini, ProdottoFinito, AutoProgramma, MonteOreSett, PezziConf, PezziPallet, OperazioneLinea, MagaPrelOperazione, FaseOperazione, NonAggiornareCommessa, PrelieviAutomaticiProduzione, MantieniLotto, EliminaOrdineDaVendita) Then
                Throw New Exception("er_ModificaLineaProduzione_Dati_" & Codice)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Analisi OK, testata in Debug il 09/06/2014
    ''' </summary>
    Private Function ModificaLineaProduzione_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal GiorniFissiProduzione As Integer, ByVal LottoStandard As Decimal, ByVal TempoProdLottoStandard As Decimal, ByVal GiorniAnticipo As Integer, ByVal GeneraProposteOrdinePariFabbisogno As Boolean, ByVal GeneraProposteOrdineQuantitaFissa As Boolean, ByVal GeneraProposteOrdineConMinimoQuantita As Boolean, ByVal LottoMinimo As Decimal, ByVal GeneraProposteOrdineCoperturePeriodo As Boolean, ByVal PeriodoDiCopertura As Integer, ByVal TipoLinea As FunzioniAnagrafiche.TipoLinea, ByVal Fornitore As String, ByVal UtilizzaSoloMultipliLottoMinimo As Boolean, ByVal TempiConsegna As Decimal, ByVal LineaAutomatica As Boolean, ByVal Reparto As String, ByVal ConfermaAutomaticaOrdini As Boolean, ByVal ProdottoFinito As Boolean, ByVal AutoProgramma As Boolean, ByVal MonteOreSett As Decimal, ByVal PezziConf As Integer, ByVal PezziPallet As Integer, ByVal OperazioneLinea As TipoOperazione, ByVal MagaPrelOperazione As String, ByVal FaseOperazione As String, ByVal NonAggiornareCommessa As Boolean, ByVal PrelieviAutomaticiProduzione As Boolean, ByVal MantieniLotto As Boolean, ByVal EliminaOrdineDaVendita As Boolean) As Boolean
        ' Declared outside the Try so the Catch block can log the SQL text that was built before
        ' the failure.
        Dim strSQL As String = ""
        Dim Cmd As OdbcCommand

        Try

            strSQL = "UPDATE an_prz_linee"
            strSQL = strSQL & " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            strSQL = strSQL & " PWPROGRAMMA=?,"
            strSQL = strSQL & " DESCRIZIONE=?,"
            ' Integer values are concatenated straight into the statement. Text values go through
            ' the ? markers bound below.
            strSQL = strSQL & " GIORNIFISSIPRODUZIONE=" & GiorniFissiProduzione & ","
            ' Decimals are rounded to 8 places and any comma is replaced with a dot. Under a
            ' culture with a decimal comma, 12,5 is written as 12.5 so the SQL parses as a number.
            strSQL = strSQL & " LOTTOSTANDARD=" & Math.Round(LottoStandard, 8).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " TEMPOPRODLOTTOSTANDARD=" & Math.Round(TempoProdLottoStandard, 8).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " GIORNIANTICIPO=" & GiorniAnticipo & ","
            ' These flags are stored as the quoted lowercase text 'true' or 'false'. Other flags
            ' further down are written unquoted through Utility.Convert_BooleanToInt, so each
            ' column must keep the form it already uses.
            strSQL = strSQL & " GENERAPROPORDPARIFABISOGNO='" & GeneraProposteOrdinePariFabbisogno.ToString.ToLower & "',"
            strSQL = strSQL & " GENERAPROPORDQUANTITAFISSA='" & GeneraProposteOrdineQuantitaFissa.ToString.ToLower & "',"
            strSQL = strSQL & " GENERAPROPORDCONMINIMOQUANTITA='" & GeneraProposteOrdineConMinimoQuantita.ToString.ToLower & "',"
            strSQL = strSQL & " LOTTOMINIMO=" & Math.Round(LottoMinimo, 8).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " GENERAPROPORDCOPERTURAPERIODO='" & GeneraProposteOrdineCoperturePeriodo.ToString.ToLower & "',"
            strSQL = strSQL & " PERIODODICOPERTURA='" & PeriodoDiCopertura & "',"
            ' There is no Case Else, so a TipoLinea value other than these three emits no
            ' TIPOLINEA assignment and the stored type stays unchanged.
            Select Case TipoLinea
                Case FunzioniAnagrafiche.TipoLinea.Acquisto
                    strSQL = strSQL & " TIPOLINEA='A',"
                Case FunzioniAnagrafiche.TipoLinea.ProduzioneInterna
                    strSQL = strSQL & " TIPOLINEA='P',"
                Case FunzioniAnagrafiche.TipoLinea.ProduzioneEsterna
                    strSQL = strSQL & " TIPOLINEA='T',"
            End Select
            strSQL = strSQL & " FORNITORE=?,"
            strSQL = strSQL & " UTILIZZASOLOMULTIPLILOTTO='" & UtilizzaSoloMultipliLottoMinimo.ToString.ToLower & "',"
            strSQL = strSQL & " TEMPICONSEGNA=" & Math.Round(TempiConsegna, 8).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " LINEAAUTOMATICA='" & LineaAutomatica.ToString.ToLower & "',"
            strSQL = strSQL & " REPARTO=?,"
            strSQL = strSQL & " CONFERMAAUTOMATICAORDINI='" & ConfermaAutomaticaOrdini.ToString.ToLower & "',"
            strSQL = strSQL & " PRODFINITO=" & Utility.Convert_BooleanToInt(ProdottoFinito) & ","
            strSQL = strSQL & " AUTOPROGRAMMA=" & Utility.Convert_BooleanToInt(AutoProgramma) & ","
            ' This value is rounded to 6 places, away from zero at the midpoint, so 1.0000005
            ' becomes 1.000001, unlike the 8-place default rounding used above.
            strSQL = strSQL & " MONTEORESETT = " & Math.Round(MonteOreSett, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " PEZZICONF = " & PezziConf & ","
            strSQL = strSQL & " PEZZIPALLET = " & PezziPallet & ","
            ' The enum is concatenated as its numeric value.
            strSQL = strSQL & " OPERAZIONELINEA = " & OperazioneLinea & ","
            strSQL = strSQL & " MAGAOPERAZIONE = ?,"
            strSQL = strSQL & " FASEOPERAZIONE = ?,"
            strSQL = strSQL & " NONAGGIORNARECOMMESSA = " & Utility.Convert_BooleanToInt(NonAggiornareCommessa) & ","
            strSQL = strSQL & " PRELIEVIAUTOMATICIPRODUZIONE = " & Utility.Convert_BooleanToInt(PrelieviAutomaticiProduzione) & ","
            strSQL = strSQL & " MANTIENILOTTO = " & Utility.Convert_BooleanToInt(MantieniLotto) & ","
            strSQL = strSQL & " ELIMINAORDINEDAVENDITA = " & Utility.Convert_BooleanToInt(EliminaOrdineDaVendita)
            strSQL = strSQL & " WHERE CODICE=?"
            ' Binding the command to the caller's transaction keeps this update inside the same
            ' unit of work as the caller's other statements.
            Cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' ODBC binds ? markers by position, not by name. These AddWithValue calls must follow
            ' the order of the markers in the SQL: PWUTENTE, PWPROGRAMMA, DESCRIZIONE, FORNITORE,
            ' REPARTO, MAGAOPERAZIONE, FASEOPERAZIONE, CODICE. Appending an empty string turns
            ' Nothing into an empty string.
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Cmd.Parameters.AddWithValue("@DESCRIZIONE", Descrizione & "")
            Cmd.Parameters.AddWithValue("@FORNITORE", Fornitore & "")
            Cmd.Parameters.AddWithValue("@REPARTO", Reparto & "")
            Cmd.Parameters.AddWithValue("@MAGAOPERAZIONE", MagaPrelOperazione & "")
            Cmd.Parameters.AddWithValue("@FASEOPERAZIONE", FaseOperazione & "")
            Cmd.Parameters.AddWithValue("@CODICE", Codice & "")
            ' Exactly one row must change. An unknown code (0 rows) or a duplicated code (more
            ' than 1 row) is treated as a failure.
            If Not Cmd.ExecuteNonQuery = 1 Then
                Throw New Exception("er_ModificaLineaProduzione_Dati")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The statement text is logged at SQL level next to the exception, so a failing update
            ' can be reproduced.
            Utility.LogRecord("io", strSQL, TelnoVan.TelnoVan.LogLevel.SQL, "PWNET")
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Self-contained cancellation: the work is committed only when the inner overload succeeds.
    ''' </summary>
    Public Function AnnullaLineaProduzione(ByVal Codice As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not AnnullaLineaProduzione(DBdata, DBdataTran, Codice) Then
                Throw New Exception("er_AnnullaLineaProduzione")
            End If
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' DBdataTran stays Nothing if Open or BeginTransaction failed, so a rollback is only
            ' attempted once a transaction exists.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' Covers the failure path, where the Close after Commit was never reached.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Marks the line cancelled by writing 'A' into its STATO column through Utility.SetFlag,
    ''' inside the caller's transaction.
    ''' </summary>
    Public Function AnnullaLineaProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean

        Try

            Dim WhereStatement As StringCollection
            WhereStatement = New StringCollection
            ' The code is checked by Utility.ValidateString and then embedded, quoted, into the
            ' WHERE text that SetFlag receives.
            WhereStatement.Add("CODICE='" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.TextOrNull) & "'")
            ' Only a negative return counts as failure here, so zero affected rows is accepted.
            If Utility.SetFlag(DBdata, DBdataTran, "an_prz_linee", "A", "STATO", WhereStatement) < 0 Then
                Throw New Exception("er_AnnullaLineaProduzione")
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Same connection and transaction handling as AnnullaLineaProduzione, applied to restoring a
    ''' cancelled line.
    ''' </summary>
    Public Function RipristinaLineaProduzione(ByVal Codice As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not RipristinaLineaProduzione(DBdata, DBdataTran, Codice) Then
                Throw New Exception("er_RipristinaLineaProduzione")
            End If
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restores a line by writing an empty value into STATO. The wrapper above calls this inside
    ''' its own transaction.
    ''' </summary>
    Public Function RipristinaLineaProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean

        Try

            Dim WhereStatement As StringCollection
            WhereStatement = New StringCollection
            WhereStatement.Add("CODICE='" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.TextOrNull) & "'")
            ' Unlike cancellation, restoring requires SetFlag to return exactly 1, so an unknown
            ' code fails here.
            If Not (Utility.SetFlag(DBdata, DBdataTran, "an_prz_linee", "", "STATO", WhereStatement) = 1) Then
                Throw New Exception("er_RipristinaLineaProduzione")
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Opens a short-lived connection without a transaction and checks whether the code is unused.
    ''' </summary>
    Public Function ControllaCodiceUnivocoLineaProduzione(ByVal Codice As String) As Boolean
        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim rc As Boolean
            Dim DbTran As OdbcTransaction = Nothing
            ' A Nothing transaction makes the three-argument overload build a command with no
            ' transaction.
            rc = ControllaCodiceUnivocoLineaProduzione(DBdata, DbTran, Codice)
            DBdata.Close()
            Return rc

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience form for a caller that has an open connection but no transaction.
    ''' </summary>
    Public Function ControllaCodiceUnivocoLineaProduzione(ByRef DBdata As OdbcConnection, ByVal Codice As String) As Boolean
        Try

            Dim rc As Boolean
            rc = ControllaCodiceUnivocoLineaProduzione(DBdata, Nothing, Codice)
            Return rc

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Returns True when no row in an_prz_linee has this code, so a new line may use it. It returns
    ''' False when the code exists and also when the query fails.
    ''' </summary>
    Public Function ControllaCodiceUnivocoLineaProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try

            Dim strSQL As String
            Dim Cmd As OdbcCommand = Nothing

            strSQL = "SELECT COUNT(*) FROM an_prz_linee WHERE CODICE=?"
            ' A command can only be given a transaction when one exists, so the two constructors
            ' are chosen explicitly.
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(strSQL, DBdata)
            Else
                Cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Cmd.Parameters.AddWithValue("@CODICE", Codice & "")
            ' COUNT(*) comes back as an Object and is compared numerically. Any count of 1 or more
            ' means the code is taken.
            If Cmd.ExecuteScalar > 0 Then Return False

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Wraps the realignment in one transaction, so an error on any supply record rolls back all
    ''' the records already updated.
    ''' </summary>
    Public Function RiallineaApprovvigionamenti(ByVal CodiceLinea As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not RiallineaApprovvigionamenti(DBdata, DBdataTran, CodiceLinea) Then
                Throw New Exception("er_RiallineaApprovvigionamenti")
            End If
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Copies the line's current settings onto every an_prod_app row linked to the line, one
    ''' ModificaApprovigionamento call per row. All calls share the caller's transaction.
    ''' </summary>
    Public Function RiallineaApprovvigionamenti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceLinea As String) As Boolean
        Try
            Dim fProdotti As New FunzioniProdotti(Login)
            Dim Linea As LineaProduzione = RecuperaLineaProduzione(DBdata, DBdataTran, CodiceLinea)
            ' An empty Codice on the returned structure is taken to mean the line could not be
            ' read.
            If (Linea.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaLineaProduzione")
            End If

            Dim strSQL As String
            Dim Cmd As OdbcCommand
            Dim DsProdApp As DataTable
            Dim DaProdApp As OdbcDataAdapter
            Dim MyRowProdApp As DataRow

            ' The rows are read completely into a DataTable before the loop, so no data reader is
            ' open on the connection while the updates run.
            strSQL = "SELECT * FROM an_prod_app WHERE LINEAPRODUZIONE=?"
            Cmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@LINEAPRODUZIONE", Linea.Codice & "")
            DaProdApp = New OdbcDataAdapter(Cmd)
            DsProdApp = New DataTable
            DaProdApp.Fill(DsProdApp)
            For Each MyRowProdApp In DsProdApp.Rows
                ' Supplier, PREDEFINITO, CONFERMATO, CHIAVE and the two MAGAIMPEGNO columns are
                ' kept from each supply row. Every other argument passed below comes from the
                ' line.
                Dim CodiceFornitore As String = MyRowProdApp("CODICEFORNITORE") & ""
                Dim Predefinito As Boolean = False
                ' A null or blank PREDEFINITO means False. Any other text must parse as a Boolean;
                ' otherwise Boolean.Parse throws, the loop stops and the method returns False.
                If (MyRowProdApp("PREDEFINITO") & "").trim <> "" Then Predefinito = Boolean.Parse(MyRowProdApp("PREDEFINITO") & "")
                Dim Confermato As Boolean = False
                If (MyRowProdApp("CONFERMATO") & "").trim <> "" Then Confermato = Boolean.Parse(MyRowProdApp("CONFERMATO") & "")
                If Not fProdotti.ModificaApprovigionamento(DBdata, DBdataTran, MyRowProdApp("CHIAVE"), CodiceFornitore, Predefinito, Linea.TempiConsegna, Linea.GiorniAnticipo, _
                                                           Linea.LottoMinimo, Linea.UtilizzaSoloMultipliLotto, Linea.Codice, Linea.GiorniFissiProduzione, Linea.LottoStandard, Linea.TempoProdLottoStandard, _
                                                           Linea.GeneraProposteOrdinePariFabbisogno, Linea.GeneraProposteOrdineQuantitaFissa, Linea.GeneraProposteOrdineConMinimoQuantita, Linea.GeneraProposteOrdineCoperturePeriodo, _
                                                           Linea.PeriodoDiCopertura, Linea.LineaAutomatica, Confermato, Linea.PezziConf, Linea.PezziPallet, MyRowProdApp("MAGAIMPEGNO"), MyRowProdApp("MAGAIMPEGNOCOMP")) Then
                    ' The first failing row ends the loop. Rows already updated stay changed only
                    ' until the caller rolls the transaction back.
                    Throw New Exception("er_ModificaApprovigionamento")
                End If
            Next
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Maps one row of the weekly load view onto a CaricoLinea. On a mapping error it logs and
    ''' returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaCaricoLinea(ByVal DBRead As IDataReader) As CaricoLinea
        Try

            Dim Dato As New CaricoLinea
            Dato.Codice = DBRead("CODICE")
            ' A TIPOLINEA code other than A, P or T leaves TipoLinea at the structure's default
            ' value.
            Select Case DBRead("TIPOLINEA")
                Case "A"
                    Dato.TipoLinea = TipoLinea.Acquisto
                Case "P"
                    Dato.TipoLinea = TipoLinea.ProduzioneInterna
                Case "T"
                    Dato.TipoLinea = TipoLinea.ProduzioneEsterna
            End Select
            Dato.CapacitaDisponibile = DBRead("CAPACITADISPONIBILE")
            Dato.CapacitaPrevista = DBRead("CAPACITAPREVISTA")
            Dato.CapacitaAttuale = DBRead("CAPACITAATTUALE")
            Return Dato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Opens a short-lived connection and delegates with no transaction. It returns Nothing on
    ''' error, distinct from an empty table when no rows match.
    ''' </summary>
    Public Function RecuperaCarichiLinee(ByVal TipoLinee As TipoLinea) As Hashtable
        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim rc As Hashtable
            Dim DBDataTran As OdbcTransaction = Nothing
            rc = RecuperaCarichiLinee(DBdata, DBDataTran, TipoLinee)
            DBdata.Close()
            Return rc

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience form for a caller that has an open connection but no transaction.
    ''' </summary>
    Public Function RecuperaCarichiLinee(ByRef DBData As OdbcConnection, ByVal TipoLinee As TipoLinea) As Hashtable
        Try

            Return RecuperaCarichiLinee(DBData, Nothing, TipoLinee)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Analisi OK. Solo report, non modifica i dati.
    ''' </summary>
    Public Function RecuperaCarichiLinee(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipoLinee As TipoLinea) As Hashtable
        Try

            ' Keeps rows with no company or the logged-in company (Login.Azienda, bound below),
            ' and only rows whose STATO is null or empty.
            Dim strSQL As String = "SELECT * FROM dt_prz_linee_carichi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            ' A TipoLinee value outside these three cases adds no TIPOLINEA filter, so every line
            ' type is returned.
            Select Case TipoLinee
                Case TipoLinea.Acquisto
                    strSQL = strSQL & " AND TIPOLINEA = 'A'"
                Case TipoLinea.ProduzioneInterna
                    strSQL = strSQL & " AND TIPOLINEA = 'P'"
                Case TipoLinea.ProduzioneEsterna
                    strSQL = strSQL & " AND TIPOLINEA = 'T'"
            End Select

            Dim Cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(strSQL, DBData)
            Else
                Cmd = New OdbcCommand(strSQL, DBData, DBDataTran)
            End If
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' The Using block disposes the reader when the Return inside it runs.
            Using DBRead As OdbcDataReader = Cmd.ExecuteReader

            Dim Dato As New CaricoLinea
            ' The result is nested by key: CODICE maps to a Hashtable of ANNO, which maps to a
            ' Hashtable of SETTIMANA, which holds the CaricoLinea. The inner tables are reached
            ' through Object values, so these lookups are resolved by late binding at run time.
            Dim rc As New Hashtable
            While DBRead.Read
                If Not rc.ContainsKey(DBRead("CODICE")) Then rc.Add(DBRead("CODICE"), New Hashtable)
                If Not rc(DBRead("CODICE")).ContainsKey(DBRead("ANNO")) Then rc(DBRead("CODICE")).Add(DBRead("ANNO"), New Hashtable)
                ' Only the first row for a given code, year and week is stored, and later rows
                ' with the same three keys are skipped. For example, rows for line L1 in weeks 5,
                ' 6 and 5 of one year give one year table holding two weeks.
                If Not rc(DBRead("CODICE"))(DBRead("ANNO")).ContainsKey(DBRead("SETTIMANA")) Then Dato = RiempiStrutturaCaricoLinea(DBRead) : rc(DBRead("CODICE"))(DBRead("ANNO"))(DBRead("SETTIMANA")) = Dato
            End While
            Return rc
            End Using

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Single-line counterpart of RecuperaCarichiLinee. It opens its own connection, delegates with
    ''' a Nothing transaction, and returns Nothing on any error.
    ''' </summary>
    Public Function RecuperaCarichiLinea(ByVal Codice As String, ByVal TipoLinee As TipoLinea) As Hashtable
        Dim DBdata As New OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim rc As Hashtable
            Dim DBDataTran As OdbcTransaction = Nothing
            rc = RecuperaCarichiLinea(DBdata, DBDataTran, Codice, TipoLinee)
            DBdata.Close()
            Return rc

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
