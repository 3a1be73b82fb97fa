' Updates single rows of dt_fatfor_rows for supplier invoices and computes the withholding,
' Enasarco and cassa amounts of an invoice from its rows. Most operations come in pairs. A public
' overload without a connection opens its own ODBC connection and transaction from
' Login.DBAziendaString, calls the overload that takes a connection and transaction, and commits
' only when that overload returns True. The inner overloads log their exceptions and return False
' instead of throwing, so the outer one throws to reach its rollback. The withholding and Enasarco
' codes written on rows by the Imposta methods are what CalcValoreRitenuta and CalcValoreEnasarco
' later read to pick a definition and sum amounts. Each UPDATE also stamps PWDATA, PWUTENTE and
' PWPROGRAMMA from the database clock and from Login.
Option Strict Off
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureFornitore
    'Variabile di trasporto DB
    '-----------------------------------------------------------------------------------
    'FUNZIONE: Modifica le informazioni delle riga fattura fornitore
    'INPUT
    '-----------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------
    Private Function ModificaRigaFatturaFornitore_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer _
                                                       , ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal Prodotto As String, ByVal Quantita As Double _
                                                       , ByVal Valuta As String, ByVal Cambio As Decimal, ByVal Prezzo As Double, ByVal PrezzoInValutaFattura As Double _
                                                       , ByVal CodiceIva As String, ByVal VaTot As Decimal, ByVal VaTotVa As Decimal, ByVal DescProdotto As String _
                                                       , ByVal Omaggio As Boolean, ByVal ContoStandard As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String _
                                                       , ByVal Magazzino As String, ByVal DataCompetenzaRiga As Integer) As Boolean
        ' Overwrites every editable column of the row with key ChiaveRiga, using the caller's
        ' connection and transaction. On failure it logs and returns False without rolling back,
        ' so the caller must check the result and end the transaction itself.
        Try
            ' Sconto and Omaggio rows always store quantity 1, whatever was passed in, because
            ' Quantita is written to QUANTITA below.
            If TipoRiga = TipoRigaCicloAttivo.Sconto Or TipoRiga = TipoRigaCicloAttivo.Omaggio Then Quantita = 1

            Dim StringaSql As String = ""
            StringaSql = "UPDATE dt_fatfor_rows"
            StringaSql = StringaSql & " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSql = StringaSql & " PWUTENTE=?,"
            StringaSql = StringaSql & " PWPROGRAMMA=?,"
            StringaSql = StringaSql & " PRODOTTO=?,"
            ' Numbers go into the SQL text as literals. They are rounded to 6 decimals and any
            ' comma from the current culture's decimal separator is turned into a dot, so a
            ' quantity of 1234,5 formatted under an Italian culture is written as 1234.5.
            StringaSql = StringaSql & " QUANTITA=" & (Math.Round(Quantita, 6)).ToString.Replace(",", ".") & ","
            StringaSql = StringaSql & " VALUTA=?,"
            StringaSql = StringaSql & " CAMBIO=" & (Math.Round(Cambio, 6)).ToString.Replace(",", ".") & ","
            StringaSql = StringaSql & " PREZZO=" & (Math.Round(Prezzo, 6)).ToString.Replace(",", ".") & ","
            StringaSql = StringaSql & " PREZZOINVALUTAFATTURA=" & (Math.Round(PrezzoInValutaFattura, 6)).ToString.Replace(",", ".") & ","
            StringaSql = StringaSql & " CODICEIVA=?,"
            StringaSql = StringaSql & " VATOT=" & (Math.Round(VaTot, 6)).ToString.Replace(",", ".") & ","
            StringaSql = StringaSql & " VATOTVA=" & (Math.Round(VaTotVa, 6)).ToString.Replace(",", ".") & ","
            StringaSql = StringaSql & " DESCPRODOTTO=?,"
            ' Omaggio is written as the integer returned by Utility.Convert_BooleanToInt, not as a
            ' bound parameter.
            StringaSql = StringaSql & " OMAGGIO=" & Utility.Convert_BooleanToInt(Omaggio) & ","
            StringaSql = StringaSql & " CENTRODICOSTO=?,"
            StringaSql = StringaSql & " VOCEDICOSTO=?,"
            StringaSql = StringaSql & " CONTOSTANDARD=?,"
            StringaSql = StringaSql & " MAGAZZINO=?,"
            StringaSql = StringaSql & " DATACOMPETENZARIGA=" & DataCompetenzaRiga
            StringaSql = StringaSql & " WHERE CHIAVE=" & ChiaveRiga
            ' ODBC binds "?" placeholders by position and ignores parameter names. The
            ' AddWithValue calls below must therefore follow the placeholder order PWUTENTE,
            ' PWPROGRAMMA, PRODOTTO, VALUTA, CODICEIVA, DESCPRODOTTO, CENTRODICOSTO, VOCEDICOSTO,
            ' CONTOSTANDARD, MAGAZZINO; inserting a new column means inserting its parameter at
            ' the same position.
            Dim CmdPrenotazione As OdbcCommand = New OdbcCommand(StringaSql, DBdata, DBdataTran)
            ' Concatenating "" turns a Nothing string into an empty string, so no parameter is
            ' sent as null.
            CmdPrenotazione.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CmdPrenotazione.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CmdPrenotazione.Parameters.AddWithValue("PRODOTTO", Prodotto & "")
            CmdPrenotazione.Parameters.AddWithValue("VALUTA", Valuta & "")
            CmdPrenotazione.Parameters.AddWithValue("CODICEIVA", CodiceIva & "")
            CmdPrenotazione.Parameters.AddWithValue("DESCPRODOTTO", DescProdotto & "")
            CmdPrenotazione.Parameters.AddWithValue("CENTRODICOSTO", CentroDiCosto & "")
            CmdPrenotazione.Parameters.AddWithValue("VOCEDICOSTO", VoceDiCosto & "")
            CmdPrenotazione.Parameters.AddWithValue("CONTOSTANDARD", ContoStandard & "")
            CmdPrenotazione.Parameters.AddWithValue("MAGAZZINO", Magazzino & "")
            ' Exactly one row must change. A key that matches no row, or more than one, throws
            ' here and the catch turns it into a logged False.
            If CmdPrenotazione.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaFatturaFornitore_Dati")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '-----------------------------------------------------------
    'Aggiorna i pesi e la tariffa doganale
    'Function: ModificaPesiTariffaDogRigaFatturaForn
    '-----------------------------------------------------------
    Public Function ModificaPesiTariffaDogRigaFatturaForn(ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, ByVal Peso As Decimal, ByVal TariffaDoganale As String, ByVal madeIn As String, ByVal ORiPrefEu As FunzioniProdotti.OriginePreferenziale) As Boolean
        ' The transaction variable stays Nothing until BeginTransaction succeeds, so if Open fails
        ' the catch skips Rollback and only logs.
        Dim DbLocal As New OdbcConnection
        Dim DbLocalTran As OdbcTransaction = Nothing
        Try
            DbLocal.ConnectionString = Login.DBAziendaString
            DbLocal.Open()
            DbLocalTran = DbLocal.BeginTransaction
            ' The inner overload swallows its own errors and returns False. Throwing here is what
            ' routes a failure to the rollback instead of the commit.
            If Not ModificaPesiTariffaDogRigaFatturaForn(DbLocal, DbLocalTran, ChiaveFattura, ChiaveRigaFattura, Peso, TariffaDoganale, madeIn, ORiPrefEu) Then Throw New Exception("er_ModificaPesiTariffaDogRigaFatturaForn_" & ChiaveRigaFattura)
            DbLocalTran.Commit()
            DbLocal.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DbLocalTran IsNot Nothing Then DbLocalTran.Rollback()
            Return False
        Finally
            ' The connection is closed on every path, including when Rollback itself throws from
            ' the catch.
            If DbLocal.State <> ConnectionState.Closed Then DbLocal.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes weight, customs tariff, MADEIN and ORIPREFEU on one row, then refreshes the header of
    ''' invoice ChiaveFattura in the same transaction, so row and header commit or roll back
    ''' together. ChiaveFattura is used only for the header call and is not checked against the
    ''' invoice the row belongs to.
    ''' </summary>
    Public Function ModificaPesiTariffaDogRigaFatturaForn(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As Integer, ByVal Peso As Decimal, ByVal TariffaDoganale As String, ByVal madeIn As String, ByVal ORiPrefEu As FunzioniProdotti.OriginePreferenziale) As Boolean
        Try
            Dim StringaSql As String = "UPDATE dt_fatfor_rows "
            StringaSql = StringaSql & " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSql = StringaSql & " PWUTENTE=?,"
            StringaSql = StringaSql & " PWPROGRAMMA=?,"
            ' Weight follows the same literal rule as the other numbers: rounded to 6 decimals,
            ' with a comma decimal separator replaced by a dot.
            StringaSql = StringaSql & " PESO=" & (Math.Round(Peso, 6)).ToString.Replace(",", ".") & ","
            StringaSql = StringaSql & " TARIFFADOGANALE=?,"
            StringaSql = StringaSql & " MADEIN=?,"
            StringaSql = StringaSql & " ORIPREFEU=" & ORiPrefEu
            StringaSql = StringaSql & " WHERE CHIAVE=" & ChiaveRigaFattura

            ' The positional placeholders here are PWUTENTE, PWPROGRAMMA, TARIFFADOGANALE, MADEIN,
            ' and the parameters are added in that order.
            Dim CmdSql As New OdbcCommand(StringaSql, DBdata, DBdataTran)
            CmdSql.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CmdSql.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CmdSql.Parameters.AddWithValue("TARIFFADOGANALE", TariffaDoganale & "")
            CmdSql.Parameters.AddWithValue("MADEIN", madeIn & "")
            ' A row count other than 1 stops before the header refresh, so the header is never
            ' recalculated for a row that was not updated.
            If CmdSql.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaPesiTariffaDogRigaFatturaForn_" & ChiaveRigaFattura)

            'AggiornaTestata
            If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura, True, "modificapesicolli", True, False, False, False) Then Throw New Exception("er_AggiornaTestataFatturaFornitore_" & ChiaveFattura)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '-----------------------------------------------------------------------------------
    'FUNZIONE: Modifica le informazioni contabili fisse di una riga fattura fornitore
    'INPUT
    '-----------------------------------------------------------------------------------
    Public Function ModificaRigaFatturaFornitoreDatiCoge(ByVal ChiaveRiga As Integer, ByVal ContoStandard As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String _
                                              , ByVal DataCompetenza As Integer, ByVal AggiornaTestata As Boolean) As Boolean
        ' Runs the transactional overload in its own connection and transaction. It commits only
        ' when that overload returns True, and rolls back after logging otherwise.
        Dim DbLocal As New OdbcConnection
        Dim DbLocalTran As OdbcTransaction = Nothing
        Try
            DbLocal.ConnectionString = Login.DBAziendaString
            DbLocal.Open()
            DbLocalTran = DbLocal.BeginTransaction
            If Not ModificaRigaFatturaFornitoreDatiCoge(DbLocal, DbLocalTran, ChiaveRiga, ContoStandard, CentroDiCosto, VoceDiCosto, DataCompetenza, AggiornaTestata) Then Throw New Exception("er_ModificaRigaFatturaVenditaDatiCoge")
            DbLocalTran.Commit()
            DbLocal.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DbLocalTran IsNot Nothing Then DbLocalTran.Rollback()
            Return False
        Finally
            If DbLocal.State <> ConnectionState.Closed Then DbLocal.Close()
        End Try
    End Function
    ''' <summary>
    ''' Changes only ContoStandard, CentroDiCosto, VoceDiCosto and DATACOMPETENZARIGA of one row.
    ''' When AggiornaTestata is True it then refreshes the invoice header, telling it which
    ''' accounting fields actually changed.
    ''' </summary>
    Public Function ModificaRigaFatturaFornitoreDatiCoge(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ContoStandard As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String _
                                              , ByVal DataCompetenza As Integer, ByVal AggiornaTestata As Boolean) As Boolean
        Try
            ' The row is read before the UPDATE so that its old accounting values are still
            ' available for the comparison after the update. Reading it afterwards would make
            ' every comparison equal and the header flags would never be set.
            Dim ObjRigaFattura As RigaFattura = RecuperaRigaFatturaFornitore(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A returned row with key zero or below is treated as not found and aborts before
            ' anything is written.
            If ObjRigaFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaFornitore_" & ChiaveRiga)

            Dim StringaSql As String = ""
            StringaSql = "UPDATE dt_fatfor_rows"
            StringaSql = StringaSql & " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSql = StringaSql & " PWUTENTE=?,"
            StringaSql = StringaSql & " PWPROGRAMMA=?,"
            StringaSql = StringaSql & " CONTOSTANDARD=?,"
            StringaSql = StringaSql & " CENTRODICOSTO=?,"
            StringaSql = StringaSql & " VOCEDICOSTO=?,"
            StringaSql = StringaSql & " DATACOMPETENZARIGA=" & DataCompetenza
            StringaSql = StringaSql & " WHERE CHIAVE=" & ChiaveRiga
            Dim CmdPrenotazione As OdbcCommand = New OdbcCommand(StringaSql, DBdata, DBdataTran)
            CmdPrenotazione.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CmdPrenotazione.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CmdPrenotazione.Parameters.AddWithValue("CONTOSTANDARD", ContoStandard & "")
            CmdPrenotazione.Parameters.AddWithValue("CENTRODICOSTO", CentroDiCosto & "")
            CmdPrenotazione.Parameters.AddWithValue("VOCEDICOSTO", VoceDiCosto & "")
            If CmdPrenotazione.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaFatturaFornitoreDatiCoge_Dati")

            'Aggiorna testata corrispondente
            If AggiornaTestata Then
                Dim AggiornaVociDiCosto As Boolean = False
                Dim AggiornaContoECentroDiCosto As Boolean = False
                'Conto standard
                If ContoStandard = ObjRigaFattura.ContoStandard Then Else AggiornaVociDiCosto = True
                ' AggiornaContoECentroDiCosto is set when any of the three fields differs. For
                ' example, changing only CentroDiCosto from A to B leaves AggiornaVociDiCosto
                ' False and sets this flag True. A change to DataCompetenza alone sets neither
                ' flag, yet the header is still refreshed with both flags False.
                If ContoStandard = ObjRigaFattura.ContoStandard And CentroDiCosto = ObjRigaFattura.CentroDiCosto And VoceDiCosto = ObjRigaFattura.VoceDiCosto Then Else AggiornaContoECentroDiCosto = True
                ' The header key comes from the row read before the update, so callers pass only
                ' the row key.
                If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, ObjRigaFattura.ChiaveFattura, False, "modificariga", True, False, AggiornaVociDiCosto, AggiornaContoECentroDiCosto) Then Throw New Exception("er_AggiornaTestataFatturaFornitore")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    '--------------------------------------------------------------------------------
    'FUNZIONE: ImpostaRitenutaSuRigaFatt
    'PERMETTE: Aggiorna riga fatt con ritenuta
    '--------------------------------------------------------------------------------
    Public Function ImpostaRitenutaSuRigaFatt(ByVal ChiaveRiga As Integer, ByVal UtilizzaRitenuta As Boolean) As Boolean
        ' Wraps the transactional overload in its own connection and transaction. It rolls back
        ' before logging when the inner call returns False or throws.
        Dim DbLocal As New OdbcConnection
        Dim DbLocalTran As OdbcTransaction = Nothing
        Try
            DbLocal.ConnectionString = Login.DBAziendaString
            DbLocal.Open()
            DbLocalTran = DbLocal.BeginTransaction
            If Not ImpostaRitenutaSuRigaFatt(DbLocal, DbLocalTran, ChiaveRiga, UtilizzaRitenuta) Then Throw New Exception("er_ImpostaRitenutaSuRigaFatt")
            DbLocalTran.Commit()
            DbLocal.Close()
            Return True
        Catch ex As Exception
            If DbLocalTran IsNot Nothing Then DbLocalTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DbLocal.State <> ConnectionState.Closed Then DbLocal.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the row by key and delegates to the overload that takes a RigaFattura. A loaded key of
    ''' zero or below means the row does not exist.
    ''' </summary>
    Public Function ImpostaRitenutaSuRigaFatt(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal UtilizzaRitenuta As Boolean) As Boolean
        Try
            Dim ObjRigaFattura As RigaFattura = RecuperaRigaFatturaFornitore(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If ObjRigaFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaFornitore")

            If Not ImpostaRitenutaSuRigaFatt(DBdata, DBdataTran, ObjRigaFattura, UtilizzaRitenuta) Then Throw New Exception("er_ImpostaRitenutaSuRigaFatt")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets CODRITENUTA on the row. When UtilizzaRitenuta is True it copies the withholding code
    ''' from the financial parameters of the row's CodiceElemento; when False it writes an empty
    ''' string, which clears the code. The parameters are fetched in both cases.
    ''' </summary>
    Public Function ImpostaRitenutaSuRigaFatt(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjRigaFattura As RigaFattura, ByVal UtilizzaRitenuta As Boolean) As Boolean
        Try
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)
            Dim CodiceRitenuta As String = ""
            Dim ObjElementiParametriFinanziari As FunzioniElementi.ParametriFinanziari = ObjFunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBdata, DBdataTran, ObjRigaFattura.CodiceElemento)
            ' The code is trimmed, and a Nothing code becomes an empty string. An element without
            ' a code therefore also clears the row.
            If UtilizzaRitenuta Then CodiceRitenuta = (ObjElementiParametriFinanziari.CodRitenuta & "").Trim

            Dim StringaSql As String = "UPDATE dt_fatfor_rows"
            StringaSql = StringaSql & " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSql = StringaSql & " PWUTENTE=?,"
            StringaSql = StringaSql & " PWPROGRAMMA=?,"
            ' CODRITENUTA is the last SET item, so it carries no trailing comma before WHERE.
            StringaSql = StringaSql & " CODRITENUTA=?"
            StringaSql = StringaSql & " WHERE CHIAVE=" & ObjRigaFattura.Chiave
            Dim CmdSql As New OdbcCommand(StringaSql, DBdata, DBdataTran)
            CmdSql.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CmdSql.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CmdSql.Parameters.AddWithValue("CODRITENUTA", CodiceRitenuta & "")
            If CmdSql.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaFatturaFornitore_Dati")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    '--------------------------------------------------------------------------------
    'FUNZIONE: CalcValoreRitenuta
    'PERMETTE: Restituisce le ritenuta
    '--------------------------------------------------------------------------------
    Private Function CalcValoreRitenuta(ByRef objFatFor As TestataFatturaFornitore, ByVal RigheFatturaFornitore As ArrayList) As Boolean
        ' Computes the invoice's withholding total and stores it in objFatFor.TotRitenuta. It
        ' reads through a connection of its own, not a caller's transaction, and returns False on
        ' error, leaving TotRitenuta unchanged.
        Dim MyDb As New OdbcConnection
        Try
            Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)

            MyDb.ConnectionString = Login.DBAziendaString
            MyDb.Open()

            Dim ValoreRitenuta As Decimal = 0
            Dim CodiceRitenuta As String = ""
            Dim trovato As Boolean = False
            'Sommatoria
            For Each ObjRigaFatt As RigaFattura In RigheFatturaFornitore
                ' Nota rows contribute neither a code nor an amount.
                If ObjRigaFatt.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nota Then Continue For
                ' The first non-empty code among non-Nota rows, in list order, selects the single
                ' withholding definition for the whole invoice. Later rows with a different code
                ' still add their amounts, but their own codes are never looked up.
                If trovato = False Then
                    'Primo percentuale valido
                    If (ObjRigaFatt.CodRitenuta & "").Trim <> "" Then
                        CodiceRitenuta = (ObjRigaFatt.CodRitenuta & "").Trim
                        trovato = True
                    End If
                End If
                ' Each qualifying row's VaTot is rounded to 2 decimals, away from zero, before it
                ' is added; for example, 10.005 becomes 10.01.
                If (ObjRigaFatt.CodRitenuta & "").Trim <> "" Then ValoreRitenuta = ValoreRitenuta + Math.Round(ObjRigaFatt.VaTot, 2, MidpointRounding.AwayFromZero)
            Next
            ' An empty code here means no row carried one. The sum is then necessarily 0, because
            ' only rows with a code are added.
            If (CodiceRitenuta & "").Trim <> "" Then
                Dim ObjRitenuta As FunzioniAnagrafiche.RitenutaAcconto = ObjFunzioniAnagrafiche.RecuperaRitenutaAccontoDaCodice(MyDb, (CodiceRitenuta & "").Trim)
                ' A code with no matching definition, detected by an empty Codice, aborts the
                ' calculation and makes the method return False.
                If (ObjRitenuta.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaRitenutaAccontoDaCodice_" & (CodiceRitenuta & "").Trim)

                ' Worked example: rows of 100.005 and 50 sum to 150.01. A PercentualeImponibile of
                ' 50 gives 75.005, and a Percentuale of 20 then gives 15.001, stored unrounded. A
                ' PercentualeImponibile of 0 means the whole sum is the base.
                If ObjRitenuta.PercentualeImponibile <> 0 Then ValoreRitenuta = ValoreRitenuta * ObjRitenuta.PercentualeImponibile / 100
                ValoreRitenuta = ValoreRitenuta * ObjRitenuta.Percentuale / 100
                objFatFor.TotRitenuta = ValoreRitenuta
            Else
                ' No code was found, so the total written here is 0.
                objFatFor.TotRitenuta = ValoreRitenuta
            End If
            MyDb.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If MyDb.State <> ConnectionState.Closed Then MyDb.Close()
        End Try
    End Function

    '--------------------------------------------------------------------------------
    'FUNZIONE: ImpostaEnasarcoSuRigaFatt
    'PERMETTE: Aggiorna riga fatt con enasarco
    '--------------------------------------------------------------------------------
    Public Function ImpostaEnasarcoSuRigaFatt(ByVal ChiaveRiga As Integer, ByVal UtilizzaEnasarco As Boolean) As Boolean
        ' Wraps the transactional overload in its own connection and transaction. It commits only
        ' on True and rolls back after logging otherwise.
        Dim DbLocal As New OdbcConnection
        Dim DbLocalTran As OdbcTransaction = Nothing
        Try
            DbLocal.ConnectionString = Login.DBAziendaString
            DbLocal.Open()
            DbLocalTran = DbLocal.BeginTransaction
            If Not ImpostaEnasarcoSuRigaFatt(DbLocal, DbLocalTran, ChiaveRiga, UtilizzaEnasarco) Then Throw New Exception("er_ImpostaEnasarcoSuRigaFatt_" & ChiaveRiga)
            DbLocalTran.Commit()
            DbLocal.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DbLocalTran IsNot Nothing Then DbLocalTran.Rollback()
            Return False
        Finally
            If DbLocal.State <> ConnectionState.Closed Then DbLocal.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the row by key and delegates to the RigaFattura overload. A loaded key of zero or
    ''' below means the row was not found.
    ''' </summary>
    Public Function ImpostaEnasarcoSuRigaFatt(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal UtilizzaEnasarco As Boolean) As Boolean
        Try
            Dim ObjRigaFattura As RigaFattura = RecuperaRigaFatturaFornitore(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If ObjRigaFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaFornitore")
            If Not ImpostaEnasarcoSuRigaFatt(DBdata, DBdataTran, ObjRigaFattura, UtilizzaEnasarco) Then Throw New Exception("er_ImpostaEnasarcoSuRigaFatt_" & ObjRigaFattura.Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets CODENASARCO on the row. It uses the element's Enasarco code when UtilizzaEnasarco is
    ''' True and an empty string otherwise, which clears the code so that CalcValoreEnasarco skips
    ''' the row.
    ''' </summary>
    Public Function ImpostaEnasarcoSuRigaFatt(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjRigaFattura As RigaFattura, ByVal UtilizzaEnasarco As Boolean) As Boolean
        Try
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)
            Dim CodiceEnasarco As String = ""
            Dim ObjElementiParametriFinanziari As FunzioniElementi.ParametriFinanziari = ObjFunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBdata, DBdataTran, ObjRigaFattura.CodiceElemento)
            ' Trimming and concatenating "" mean that an element without a code also clears the
            ' row.
            If UtilizzaEnasarco Then CodiceEnasarco = (ObjElementiParametriFinanziari.CodEnasarco & "").Trim

            Dim StringaSql As String = "UPDATE dt_fatfor_rows"
            StringaSql = StringaSql & " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSql = StringaSql & " PWUTENTE=?,"
            StringaSql = StringaSql & " PWPROGRAMMA=?,"
            StringaSql = StringaSql & " CODENASARCO=?"
            StringaSql = StringaSql & " WHERE CHIAVE=" & ObjRigaFattura.Chiave
            Dim CmdSql As New OdbcCommand(StringaSql, DBdata, DBdataTran)
            CmdSql.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CmdSql.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CmdSql.Parameters.AddWithValue("CODENASARCO", CodiceEnasarco & "")
            ' Exactly one row must be updated; any other count fails the call.
            If CmdSql.ExecuteNonQuery <> 1 Then Throw New Exception("er_ImpostaEnasarcoSuRigaFatt_" & ObjRigaFattura.Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    '--------------------------------------------------------------------------------
    'FUNZIONE: CalcValoreEnasarco
    'PERMETTE: Restituisce il valore enasarco
    '--------------------------------------------------------------------------------
    Private Function CalcValoreEnasarco(ByRef objFatFor As TestataFatturaFornitore, ByVal RigheFatturaFornitore As ArrayList) As Boolean
        ' Computes TotEnasarco the same way CalcValoreRitenuta computes the withholding. The first
        ' non-empty code among non-Nota rows picks the definition, and every row that has a code
        ' adds its rounded VaTot. There is no taxable-share step, only a single percentage.
        Dim MyDb As New OdbcConnection
        Try
            Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)

            MyDb.ConnectionString = Login.DBAziendaString
            MyDb.Open()

            Dim ValoreEnasarco As Decimal = 0
            Dim CodiceEnasarco As String = ""
            Dim trovato As Boolean = False
            'Sommatoria
            For Each ObjRigaFatt As RigaFattura In RigheFatturaFornitore
                If ObjRigaFatt.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nota Then Continue For
                If trovato = False Then
                    'Primo percentuale valido
                    If (ObjRigaFatt.CodEnasarco & "").Trim <> "" Then
                        CodiceEnasarco = (ObjRigaFatt.CodEnasarco & "").Trim
                        trovato = True
                    End If
                End If
                ' Rounding is per row, to 2 decimals away from zero, before summing.
                If (ObjRigaFatt.CodEnasarco & "").Trim <> "" Then ValoreEnasarco = ValoreEnasarco + Math.Round(ObjRigaFatt.VaTot, 2, MidpointRounding.AwayFromZero)

            Next
            If (CodiceEnasarco & "").Trim <> "" Then
                Dim ObjEnasarco As FunzioniAnagrafiche.Enasarco = ObjFunzioniAnagrafiche.RecuperaEnasarcoDaCodice(MyDb, (CodiceEnasarco & "").Trim)
                ' An unknown code makes the method return False and leaves TotEnasarco as it was.
                If (ObjEnasarco.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaEnasarcoDaCodice_" & (CodiceEnasarco & "").Trim)

                ' Worked example: coded rows of 120 and 80 sum to 200, and a Percentuale of 8.5
                ' gives 17.
                ValoreEnasarco = ValoreEnasarco * ObjEnasarco.Percentuale / 100
                objFatFor.TotEnasarco = ValoreEnasarco
            Else
                objFatFor.TotEnasarco = ValoreEnasarco
            End If
            MyDb.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If MyDb.State <> ConnectionState.Closed Then MyDb.Close()
        End Try
    End Function
    '-----------------------------------------------------------------------
    'FUNZIONE CALCOLA VALORE CASSA (PIE CHART, FATTURE, ....)
    '-----------------------------------------------------------------------
    Public Function CalcValoreCassa(ByVal CodCassa As String, ByVal RigheFatturaFornitore As ArrayList) As Decimal
        ' Looks up the cassa definition by its trimmed code on a connection of its own and
        ' delegates to the overload below. The Finally block closes the connection after the
        ' delegated result is returned. On any error the method returns Nothing, which as a
        ' Decimal is 0, so a failure reaches the caller only through the log.
        Dim MyDb As New OdbcConnection
        Try
            MyDb.ConnectionString = Login.DBAziendaString
            MyDb.Open()

            Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ObjCassa As FunzioniAnagrafiche.Cassa = ObjFunzioniAnagrafiche.RecuperaCassaDaCodice(MyDb, (CodCassa & "").Trim)
            ' An unknown code, detected by an empty Codice, throws, and the method returns 0.
            If (ObjCassa.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCassaDaCodice_" & (CodCassa & "").Trim)

            Return CalcValoreCassa(ObjCassa, RigheFatturaFornitore)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If MyDb.State <> ConnectionState.Closed Then MyDb.Close()
        End Try
    End Function
    ''' <summary>
    ''' Applies the cassa percentage to every non-Nota row, whether or not the row has a withholding
    ''' or Enasarco code, and does not touch the database. Example: rows of 100 and 200.004 (rounded
    ''' to 200.00) plus a Nota row give 300, and a Percentuale of 4 gives 12.
    ''' </summary>
    Public Function CalcValoreCassa(ByVal ObjCassa As FunzioniAnagrafiche.Cassa, ByVal RigheFatturaFornitore As ArrayList) As Decimal
        Try
            Dim CostoCassa As Decimal = 0

            'Sommatoria
            For Each ObjRigaFatt As RigaFattura In RigheFatturaFornitore
                If ObjRigaFatt.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nota Then Continue For
                ' Each VaTot is rounded to 2 decimals, away from zero, before it is added,
                ' matching the other totals in this class.
                CostoCassa = CostoCassa + Math.Round(ObjRigaFatt.VaTot, 2, MidpointRounding.AwayFromZero)
            Next
            CostoCassa = CostoCassa * ObjCassa.Percentuale / 100

            Return CostoCassa

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any error, including an ArrayList element that is not a RigaFattura, is logged and
            ' yields 0.
            Return Nothing
        End Try
    End Function
    '--------------------------------------------------------------------------------
    'FUNZIONE: ImpostaTotEsenzione
    'PERMETTE: Aggiorna fattura con il totale esenzione
    '--------------------------------------------------------------------------------
    Private Function ImpostaTotEsenzione(ByVal ObjFatFor As TestataFatturaFornitore, ByVal vaTotEsenzione As Decimal) As Boolean
        ' Writes the exemption total for ObjFatFor through the transactional overload of the same
        ' name, inside a connection and transaction of its own. It commits only when that call
        ' returns True and rolls back after logging otherwise.
        Dim DbLocal As New OdbcConnection
        Dim DbLocalTran As OdbcTransaction = Nothing
        Try
            DbLocal.ConnectionString = Login.DBAziendaString
            DbLocal.Open()
            DbLocalTran = DbLocal.BeginTransaction

            ' The error text carries the invoice key, so the logged entry identifies which header
            ' failed.
            If Not ImpostaTotEsenzione(DbLocal, DbLocalTran, ObjFatFor, vaTotEsenzione) Then Throw New Exception("er_ImpostaTotEsenzione_KFatt_" & ObjFatFor.Chiave)

            DbLocalTran.Commit()
            DbLocal.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DbLocalTran IsNot Nothing Then DbLocalTran.Rollback()
            Return False
        Finally
            If DbLocal.State <> ConnectionState.Closed Then DbLocal.Close()
        End Try
    End Function
End Class
