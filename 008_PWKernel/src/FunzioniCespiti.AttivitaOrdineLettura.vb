' Reads and updates fixed-asset data in the company database over ODBC. It records an asset's
' disposal fields, loads one accounting category by code, and lists the order activity rows linked
' to a practice. Each operation comes in up to three overloads. One opens its own connection from
' Login.DBAziendaString and closes it in Finally. One takes a connection and passes Nothing as the
' transaction. The last takes a connection and an optional transaction and does the actual work.
' Private Riempi helpers turn the current row of an enumerator over a filled DataTable into a
' structure. Errors are logged with Utility.LogRecord and returned as False or Nothing instead of
' being rethrown.
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniCespiti

#Region "Strutture"
#Region "Campi Pers"

#End Region

#End Region

#Region "Metodi"

#Region "Cespiti"

    ''' <summary>
    ''' Self-contained version that owns both the connection and a transaction. It commits only when
    ''' the worker overload reports success; otherwise it rolls back and returns False.
    ''' </summary>
    Public Function ModificaDatiAlienazioneCespite(CodiceProdotto As String, Alienato As Boolean, DataAlienazione As Integer, ImportoAlienazione As Decimal, RifAlienazione As String, UsaDitta As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            ' The worker overload reports failure by returning False instead of throwing. Throwing
            ' here sends control into Catch so that the rollback runs.
            If ModificaDatiAlienazioneCespite(DBdata, DBdataTran, CodiceProdotto, Alienato, DataAlienazione, ImportoAlienazione, RifAlienazione, UsaDitta) = False Then
                Throw New Exception("er_ModificaDatiAlienazioneCespite_" & CodiceProdotto)
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so there is no
            ' transaction to roll back in that case.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            ' On the success path the connection is already closed. The state check keeps this
            ' Finally block from closing it a second time and still closes it after any failure.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Updates the disposal columns of one an_prod_cesp row and stamps the PWDATA, PWUTENTE and
    ''' PWPROGRAMMA audit columns. It runs inside DBdataTran when one is given. It neither commits
    ''' nor rolls back, so the caller owns that decision.
    ''' </summary>
    Public Function ModificaDatiAlienazioneCespite(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, CodiceProdotto As String, Alienato As Boolean, DataAlienazione As Integer, ImportoAlienazione As Decimal, RifAlienazione As String, UsaDitta As Boolean) As Boolean
        Try
            ' ODBC placeholders are positional. Parameters must be added in the same order as the
            ' question marks: PWUTENTE, PWPROGRAMMA, RIFALIENAZIONE, CODICEPRODOTTO, then DITTA
            ' when filtering.
            Dim sql As String = "UPDATE an_prod_cesp SET"
            sql &= " PWDATA=CURRENT_TIMESTAMP,"
            sql &= " PWUTENTE=?,"
            sql &= " PWPROGRAMMA=?,"
            ' The flag, the integer date and the amount are written into the SQL text as literals
            ' rather than as parameters. Only the text values go through placeholders.
            sql &= " ALIENATO=" & Utility.Convert_BooleanToInt(Alienato) & ","
            sql &= " DATAALIENAZIONE=" & DataAlienazione & ","
            ' Rounds to six decimals and turns a comma decimal separator into a dot, so the
            ' literal stays valid SQL under a culture such as Italian. For example, 12.3456789
            ' formats as "12,345679" and is written as 12.345679.
            sql &= " IMPORTOALIENAZIONE=" & Math.Round(ImportoAlienazione, 6).ToString().Replace(",", ".") & ","
            sql &= " RIFALIENAZIONE=?"
            sql &= " WHERE CODICEPRODOTTO=?"
            ' The company filter also matches rows whose DITTA is null or empty. A row shared
            ' across companies is therefore updated whatever Login.Azienda holds.
            If UsaDitta = True Then
                sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If
            Dim DBcommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcommand = New Odbc.OdbcCommand(sql, DBdata)
            Else
                DBcommand = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            End If
            ' Null values are sent as empty strings so that every placeholder receives a value.
            DBcommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            DBcommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            DBcommand.Parameters.AddWithValue("RIFALIENAZIONE", If(RifAlienazione, ""))
            DBcommand.Parameters.AddWithValue("CODICEPRODOTTO", If(CodiceProdotto, ""))
            If UsaDitta = True Then
                DBcommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If
            ' Zero affected rows (unknown code or different company) counts as failure, and so
            ' does more than one row. Catch then logs and returns False. With a caller's
            ' transaction, undoing a multi-row change is left to that caller.
            If DBcommand.ExecuteNonQuery <> 1 Then
                Throw New Exception
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region "Categorie Contabili"
    ''' <summary>
    ''' Copies the enumerator's current DataRow into a CategContabileCespite, so the caller must
    ''' already have called MoveNext. A column that cannot convert to its field's type is logged and
    ''' yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaCategContabileCespite(RigheDati As IEnumerator) As CategContabileCespite
        Try
            Dim Risultato As New CategContabileCespite With {
                .Codice = RigheDati.Current("CODICE"),
                .Descrizione = RigheDati.Current("DESCRIZIONE"),
                .PercentualeAmmortamento = RigheDati.Current("PERCENTUALEAMMORTAMENTO"),
                .PercAmmoPrimoAnno = RigheDati.Current("PERCAMMOPRIMOANNO"),
                .CodContoConta = RigheDati.Current("CODCONTOCONTA"),
                .CodContoContaAmmo = RigheDati.Current("CODCONTOCONTAAMM")
            }
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and reads without a transaction. The connection is closed on both
    ''' the success path and the error path.
    ''' </summary>
    Public Function PrelevaCategContabileCespite(Codice As String, UsaDitta As Boolean) As CategContabileCespite
        Dim DBdata As New Odbc.OdbcConnection
        Try
            ' apro il db aziendale
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As CategContabileCespite
            Risultato = PrelevaCategContabileCespite(DBdata, Nothing, Codice, UsaDitta)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers that hold an open connection but no transaction.
    ''' </summary>
    Public Function PrelevaCategContabileCespite(ByRef DBdata As Odbc.OdbcConnection, Codice As String, UsaDitta As Boolean) As CategContabileCespite
        Try
            Return PrelevaCategContabileCespite(DBdata, Nothing, Codice, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the accounting category in an_ces_catco that has the given code, optionally restricted
    ''' to the current company or to rows that have no company.
    ''' </summary>
    Public Function PrelevaCategContabileCespite(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Codice As String, UsaDitta As Boolean) As CategContabileCespite
        Try
            Dim sql As String = "SELECT * FROM an_ces_catco WHERE  "

            ' The DITTA placeholder comes before the CODICE placeholder in the text. For that
            ' reason DITTA is also added first to Parameters below.
            If UsaDitta = True Then
                sql &= " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND "
            End If
            sql &= " CODICE=?"

            Dim DBcommand As Odbc.OdbcCommand = Nothing
            If DBdata Is Nothing Then
                DBcommand = New Odbc.OdbcCommand(sql, DBdata)
            Else
                DBcommand = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            End If
            If UsaDitta = True Then
                DBcommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If
            ' The code is passed through Utility.ValidateString with STRING_DB_CODETYPE before
            ' binding. A Nothing result is sent as an empty string.
            DBcommand.Parameters.AddWithValue("CODICE", If(Utility.ValidateString(Codice, MatchType.STRING_DB_CODETYPE), ""))
            Dim DBadapter As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(DBcommand)
            Dim DBtable As DataTable = New DataTable
            DBadapter.Fill(DBtable)
            Dim RigheDati As IEnumerator = DBtable.Rows.GetEnumerator()
            Dim DatiRiga As CategContabileCespite = Nothing

            ' If several rows match, for example one with an empty DITTA and one with the company,
            ' the loop keeps the last row read. With no match the method returns Nothing.
            While (RigheDati.MoveNext())
                ' leggo i dati della riga
                DatiRiga = RiempiStrutturaCategContabileCespite(RigheDati)
            End While

            Return DatiRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "AttivitaPratiche"
    ''' <summary>
    ''' Copies the current row into an AttivitaOrdine. ANALIZZATO becomes True only when it equals
    ''' 1; any other value gives False. A failed conversion is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAttivitaOrdine(RigheDati As IEnumerator) As AttivitaOrdine
        Try
            Dim Risultato As New AttivitaOrdine With {
                .Chiave = RigheDati.Current("CHIAVE"),
                .TipoCosto = RigheDati.Current("TIPOCOSTO"),
                .Cespite = RigheDati.Current("CESPITE"),
                .ChiavePratica = RigheDati.Current("CHIAVEPRATICA"),
                .ChiaveAttivitaPratica = RigheDati.Current("CHIAVEATTIVITAPRATICA"),
                .NumeroPratica = RigheDati.Current("NUMEROPRATICA"),
                .DataPratica = RigheDati.Current("DATAPRATICA"),
                .OggettoPratica = RigheDati.Current("OGGETTOPRATICA"),
                .TipoCostoPratica = RigheDati.Current("TIPOCOSTOPRATICA"),
                .ChiaveOrdine = RigheDati.Current("CHIAVEORDINE"),
                .ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE"),
                .NumeroOrdine = RigheDati.Current("NUMEROORDINE"),
                .DataOrdine = RigheDati.Current("DATAORDINE"),
                .Fornitore = RigheDati.Current("FORNITORE"),
                .Valore = RigheDati.Current("VALORE"),
                .Valuta = RigheDati.Current("VALUTA"),
                .Cambio = RigheDati.Current("CAMBIO"),
                .ValoreInValuta = RigheDati.Current("VALOREINVALUTA"),
                .UM = RigheDati.Current("UM"),
                .Quantita = RigheDati.Current("QUANTITA")
            }
            If RigheDati.Current("ANALIZZATO") = 1 Then
                Risultato.Analizzato = True
            Else
                Risultato.Analizzato = False
            End If
            Risultato.Manuale = RigheDati.Current("MANUALE")
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and delegates to the transactional overload with Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function RecuperaListaAttivitaOrdine(ChiavePratica As Integer, ChiaveAttivita As Integer, UsaDitta As Boolean) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            ' apro il db aziendale
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As ArrayList
            Risultato = RecuperaListaAttivitaOrdine(DBdata, Nothing, ChiavePratica, ChiaveAttivita, UsaDitta)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function RecuperaListaAttivitaOrdine(ByRef DBdata As Odbc.OdbcConnection, ChiavePratica As Integer, ChiaveAttivita As Integer, UsaDitta As Boolean) As ArrayList
        Try
            Return RecuperaListaAttivitaOrdine(DBdata, Nothing, ChiavePratica, ChiaveAttivita, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists an_prod_cesp_ord rows for a practice. The integer keys are written straight into the
    ''' SQL text.
    ''' </summary>
    Public Function RecuperaListaAttivitaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiavePratica As Integer, ChiaveAttivita As Integer, UsaDitta As Boolean) As ArrayList
        Try
            Dim sql As String = "SELECT * FROM  an_prod_cesp_ord WHERE CHIAVEPRATICA=" & ChiavePratica
            ' A ChiaveAttivita of zero or less means every activity of the practice. For example,
            ' (10, 0) gives WHERE CHIAVEPRATICA=10, while (10, 3) also adds AND
            ' CHIAVEATTIVITAPRATICA=3.
            If ChiaveAttivita > 0 Then
                sql &= " AND CHIAVEATTIVITAPRATICA=" & ChiaveAttivita
            End If
            If UsaDitta = True Then
                sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If

            Dim DBcommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcommand = New Odbc.OdbcCommand(sql, DBdata)
            Else
                DBcommand = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            End If
            If UsaDitta = True Then
                DBcommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If
            Dim DBadapter As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(DBcommand)
            Dim DBtable As DataTable = New DataTable
            DBadapter.Fill(DBtable)
            Dim RigheDati As IEnumerator = DBtable.Rows.GetEnumerator()
            Dim DatiRiga As AttivitaOrdine = Nothing
            Dim AttivitaPratiche As New ArrayList

            ' RiempiStrutturaAttivitaOrdine returns Nothing for a row it cannot map, and that
            ' Nothing is still added. The list can therefore contain Nothing entries.
            While (RigheDati.MoveNext())
                ' leggo i dati della riga
                DatiRiga = RiempiStrutturaAttivitaOrdine(RigheDati)
                ' aggiungo la struttura letta ad un ArrayList
                AttivitaPratiche.Add(DatiRiga)
            End While

            ' No matching rows gives an empty list, while Nothing is returned only after a logged
            ' error. Callers can tell these two cases apart.
            Return AttivitaPratiche
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ' specifica DITTA !!!!
    Public Function RecuperaListaAttivitaOrdineConDitta(ChiavePratica As Integer, ChiaveAttivita As Integer, DittaDaUsare As String) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            ' apro il db aziendale
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As ArrayList
            Risultato = RecuperaListaAttivitaOrdineConDitta(DBdata, Nothing, ChiavePratica, ChiaveAttivita, DittaDaUsare)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function RecuperaListaAttivitaOrdineConDitta(ByRef DBdata As Odbc.OdbcConnection, ChiavePratica As Integer, ChiaveAttivita As Integer, DittaDaUsare As String) As ArrayList
        Try
            Return RecuperaListaAttivitaOrdineConDitta(DBdata, Nothing, ChiavePratica, ChiaveAttivita, DittaDaUsare)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same query and mapping as RecuperaListaAttivitaOrdine. Whether the company filter applies
    ''' depends on DittaDaUsare, not on a flag.
    ''' </summary>
    Public Function RecuperaListaAttivitaOrdineConDitta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiavePratica As Integer, ChiaveAttivita As Integer, DittaDaUsare As String) As ArrayList
        Try
            Dim sql As String = "SELECT * FROM  an_prod_cesp_ord WHERE CHIAVEPRATICA=" & ChiavePratica
            If ChiaveAttivita > 0 Then
                sql &= " AND CHIAVEATTIVITAPRATICA=" & ChiaveAttivita
            End If
            ' FiltraDitta is True only when DittaDaUsare contains non-blank characters. Nothing,
            ' "" or "  " switch the filter off entirely, so rows of every company are returned.
            Dim FiltraDitta As Boolean = (DittaDaUsare Is Nothing OrElse DittaDaUsare.Trim = "") = False
            If FiltraDitta Then
                sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If

            Dim DBcommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcommand = New Odbc.OdbcCommand(sql, DBdata)
            Else
                DBcommand = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            End If
            If FiltraDitta Then
                ' The value is bound as given. Trim is used only for the blank test, so " A1" is
                ' compared untrimmed against DITTA.
                DBcommand.Parameters.AddWithValue("DITTA", DittaDaUsare)
            End If
            Dim DBadapter As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(DBcommand)
            Dim DBtable As DataTable = New DataTable
            DBadapter.Fill(DBtable)
            Dim RigheDati As IEnumerator = DBtable.Rows.GetEnumerator()
            Dim DatiRiga As AttivitaOrdine = Nothing
            Dim AttivitaPratiche As New ArrayList

            While (RigheDati.MoveNext())
                ' leggo i dati della riga
                DatiRiga = RiempiStrutturaAttivitaOrdine(RigheDati)
                ' aggiungo la struttura letta ad un ArrayList
                AttivitaPratiche.Add(DatiRiga)
            End While

            Return AttivitaPratiche
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and lists a practice's order activities of a single cost type.
    ''' </summary>
    Public Function RecuperaListaAttivitaOrdineDaTipoCosto(ChiavePratica As Integer, TipoCosto As TipoCosto, UsaDitta As Boolean) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            ' apro il db aziendale
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As ArrayList
            Risultato = RecuperaListaAttivitaOrdineDaTipoCosto(DBdata, Nothing, ChiavePratica, TipoCosto, UsaDitta)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function RecuperaListaAttivitaOrdineDaTipoCosto(ByRef DBdata As Odbc.OdbcConnection, ChiavePratica As Integer, TipoCosto As TipoCosto, UsaDitta As Boolean) As ArrayList
        Try
            Return RecuperaListaAttivitaOrdineDaTipoCosto(DBdata, Nothing, ChiavePratica, TipoCosto, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists a practice's an_prod_cesp_ord rows, narrowed to one TIPOCOSTO code chosen from the
    ''' TipoCosto enum.
    ''' </summary>
    Public Function RecuperaListaAttivitaOrdineDaTipoCosto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiavePratica As Integer, TipoCosto As TipoCosto, UsaDitta As Boolean) As ArrayList
        Try
            Dim sql As String = "SELECT * FROM  an_prod_cesp_ord WHERE CHIAVEPRATICA=" & ChiavePratica
            ' There is only one placeholder, so adding the DITTA condition before the TIPOCOSTO
            ' condition does not affect parameter order.
            If UsaDitta = True Then
                sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If
            ' Maps each enum member to the string code stored in TIPOCOSTO, for example Acquisto
            ' to '2'. An enum value outside these five cases adds no condition, so every cost type
            ' is returned.
            Select Case TipoCosto
                Case FunzioniCespiti.TipoCosto.CostoIniziale
                    sql &= " AND TIPOCOSTO='0'"
                Case FunzioniCespiti.TipoCosto.CostoGenerico
                    sql &= " AND TIPOCOSTO='1'"
                Case FunzioniCespiti.TipoCosto.Acquisto
                    sql &= " AND TIPOCOSTO='2'"
                Case FunzioniCespiti.TipoCosto.ContoLavoro
                    sql &= " AND TIPOCOSTO='3'"
                Case FunzioniCespiti.TipoCosto.Vendita
                    sql &= " AND TIPOCOSTO='4'"

            End Select
            Dim DBcommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcommand = New Odbc.OdbcCommand(sql, DBdata)
            Else
                DBcommand = New Odbc.OdbcCommand(sql, DBdata, DBdataTran)
            End If
            If UsaDitta = True Then
                DBcommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If
            Dim DBadapter As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(DBcommand)
            Dim DBtable As DataTable = New DataTable
            DBadapter.Fill(DBtable)
            Dim RigheDati As IEnumerator = DBtable.Rows.GetEnumerator()
            Dim DatiRiga As AttivitaOrdine = Nothing
            Dim AttivitaPratiche As New ArrayList

            While (RigheDati.MoveNext())
                ' leggo i dati della riga
                DatiRiga = RiempiStrutturaAttivitaOrdine(RigheDati)
                ' aggiungo la struttura letta ad un ArrayList
                AttivitaPratiche.Add(DatiRiga)
            End While

            Return AttivitaPratiche
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and fetches one order activity by key, passing Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function RecuperaAttivitaOrdine(ChiaveAttivita As Integer, UsaDitta As Boolean) As AttivitaOrdine
        Dim DBdata As New Odbc.OdbcConnection
        Try
            ' apro il db aziendale
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As AttivitaOrdine
            Risultato = RecuperaAttivitaOrdine(DBdata, Nothing, ChiaveAttivita, UsaDitta)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload that forwards the caller's connection with Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaAttivitaOrdine(ByRef DBdata As Odbc.OdbcConnection, ChiaveAttivita As Integer, UsaDitta As Boolean) As AttivitaOrdine
        Try
            Return RecuperaAttivitaOrdine(DBdata, Nothing, ChiaveAttivita, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#End Region

#End Region

End Class
