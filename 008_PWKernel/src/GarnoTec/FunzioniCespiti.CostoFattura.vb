' Reads, inserts and updates invoice-cost rows of the table an_prod_cesp_cost over ODBC. Each
' operation comes in layers: an outer overload opens its own connection from Login.DBAziendaString
' (and a transaction for writes), a middle overload passes no transaction, and the innermost
' builds the SQL and runs it on the connection and transaction it is handed. Lookups fill a
' DataTable and turn rows into a CostoFattura through RiempiStrutturaCostoFattura. Inserting also
' checks the closed year, reads back the new key and, for capitalized costs of a known asset,
' recalculates depreciation in the same transaction. Errors are logged with Login.Utente and
' become Nothing, -1 or False instead of being rethrown.
Imports PWKernel
Imports System.Data.Odbc

Imports TelnoVan.TelnoVan
Imports TelnoVan.FunzioniDB

Imports System.Web

Namespace Global.PWKernel
Partial Public Class FunzioniCespiti

    ''' <summary>
    ''' Looks up one cost by its primary key CHIAVE on a caller-owned connection, outside any
    ''' transaction.
    ''' </summary>
    Public Function RecuperaCostoFattura(ByRef DBdata As OdbcConnection, ByVal ChiaveCostoFattura As Integer, ByVal UsaDitta As Boolean) As CostoFattura

        Try
            ' Nothing for the transaction makes the worker build a plain command on DBdata.
            RecuperaCostoFattura = RecuperaCostoFattura(DBdata, Nothing, ChiaveCostoFattura, UsaDitta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCostoFattura = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Worker for the key lookup. It returns Nothing when no row matches or on any error, so
    ''' callers cannot tell "not found" from "failed" by the result alone.
    ''' </summary>
    Public Function RecuperaCostoFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCostoFattura As Integer, ByVal UsaDitta As Boolean) As CostoFattura

        Try
            ' The key is an Integer, so concatenating it cannot break the statement text.
            Dim SQLString As String = "SELECT * FROM an_prod_cesp_cost WHERE CHIAVE=" & ChiaveCostoFattura
            If UsaDitta Then
                ' Rows with NULL or empty DITTA are shared by every company and are returned
                ' alongside the current company's rows.
                SQLString = SQLString & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If

            Dim SQLCommand As OdbcCommand = Nothing
            ' A command on a connection that has an open transaction must be enlisted in it, so
            ' the transaction is passed whenever the caller supplies one.
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" markers by position, not by name, so the "@DITTA" name has no effect.
            ' If(...,"") keeps a Nothing company from being bound as a null value.
            If UsaDitta Then SQLCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim SQLDataAdapter As New OdbcDataAdapter(SQLCommand)
            Dim DTable As New DataTable
            SQLDataAdapter.Fill(DTable)

            Dim rowsFattureClienti As IEnumerator = DTable.Rows.GetEnumerator()
            RecuperaCostoFattura = Nothing
            ' Each pass overwrites the result, so if several rows match, the last one read is
            ' returned.
            While rowsFattureClienti.MoveNext()
                RecuperaCostoFattura = RiempiStrutturaCostoFattura(rowsFattureClienti)
            End While

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCostoFattura = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Convenience entry that opens and closes its own connection around the connection-based
    ''' overload. It returns Nothing on any failure.
    ''' </summary>
    Public Function RecuperaCostoFatturaDaChiaveFattura(ByVal TipoCosto As TipoCosto, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As String) As CostoFattura
        Dim DbDati As New OdbcConnection

        Try
            DbDati.ConnectionString = Login.DBAziendaString
            DbDati.Open()

            Dim strutturaCostoFattura As CostoFattura = RecuperaCostoFatturaDaChiaveFattura(DbDati, TipoCosto.CostoIniziale, TipoCosto, ChiaveFattura, ChiaveRigaFattura)

            DbDati.Close()

            Return strutturaCostoFattura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs on both paths, so an exception thrown after Open still leaves the connection
            ' closed.
            If (DbDati.State <> ConnectionState.Closed) Then DbDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as the transactional worker below, with no transaction.
    ''' </summary>
    Public Function RecuperaCostoFatturaDaChiaveFattura(ByRef DBdata As OdbcConnection, ByVal TipoCosto As TipoCosto, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As String, ByVal UsaDitta As Boolean) As CostoFattura

        Try
            RecuperaCostoFatturaDaChiaveFattura = RecuperaCostoFatturaDaChiaveFattura(DBdata, Nothing, TipoCosto, ChiaveFattura, ChiaveRigaFattura, UsaDitta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCostoFatturaDaChiaveFattura = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds a cost by cost type, invoice and invoice line. ChiaveFattura &lt;= 0 drops the invoice
    ''' filter, and an empty ChiaveRigaFattura drops the line filter.
    ''' </summary>
    Public Function RecuperaCostoFatturaDaChiaveFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoCosto As TipoCosto, ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As String, ByVal UsaDitta As Boolean) As CostoFattura

        Try
            Dim SQLString As String = "SELECT * FROM an_prod_cesp_cost WHERE"
            ' The enum is written as its integer inside quotes, e.g. a value of 2 gives
            ' TIPOCOSTO='2'. Inserts write the column the same way.
            SQLString = SQLString & " TIPOCOSTO='" & CInt(TipoCosto) & "'"
            If ChiaveFattura > 0 Then
                SQLString = SQLString & " AND CHIAVEFATTURA=" & ChiaveFattura
            End If
            If UsaDitta Then
                SQLString = SQLString & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If
            If ChiaveRigaFattura <> "" Then
                ' CHIAVERIGAFATTURA can hold a comma-separated list of line keys. The four tests
                ' match the key as the whole value, the last item, the first item or a middle
                ' item. For "12": "12", "5,12", "12,7" and "5,12,7" all match, while "112" does
                ' not.
                SQLString = SQLString & " AND (CHIAVERIGAFATTURA=? OR CHIAVERIGAFATTURA LIKE ? OR CHIAVERIGAFATTURA LIKE ? OR CHIAVERIGAFATTURA LIKE ?)"
            End If

            Dim SQLCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' Parameters must be added in the same order as the "?" markers appear in the SQL:
            ' DITTA first, then the four line patterns.
            If UsaDitta Then SQLCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            If ChiaveRigaFattura <> "" Then
                SQLCommand.Parameters.AddWithValue("@RIGA1", ChiaveRigaFattura)
                ' The pattern strings are built here rather than in the SQL, so the key is always
                ' bound as a parameter.
                SQLCommand.Parameters.AddWithValue("@RIGA2", "%," & ChiaveRigaFattura)
                SQLCommand.Parameters.AddWithValue("@RIGA3", ChiaveRigaFattura & ",%")
                SQLCommand.Parameters.AddWithValue("@RIGA4", "%," & ChiaveRigaFattura & ",%")
            End If
            Dim SQLDataAdapter As New OdbcDataAdapter(SQLCommand)
            Dim DTable As New DataTable
            SQLDataAdapter.Fill(DTable)

            Dim rowsFattureClienti As IEnumerator = DTable.Rows.GetEnumerator()
            RecuperaCostoFatturaDaChiaveFattura = Nothing
            ' As with the key lookup, only the last matching row is returned.
            While rowsFattureClienti.MoveNext()
                RecuperaCostoFatturaDaChiaveFattura = RiempiStrutturaCostoFattura(rowsFattureClienti)
            End While

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCostoFatturaDaChiaveFattura = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Searches for an existing live cost with the same file, file activity, invoice and asset,
    ''' using a connection it opens and closes itself.
    ''' </summary>
    Public Function RecuperaCostoFatturaSimile(ByVal ChiavePratica As Integer, ByVal ChiaveAttivitaPratica As Integer, ByVal ChiaveFattura As Integer, ByVal Cespite As String, ByVal UsaDitta As Boolean) As CostoFattura
        Dim DbDati As New OdbcConnection

        Try
            DbDati.ConnectionString = Login.DBAziendaString
            DbDati.Open()

            Dim strutturaCostoFattura As CostoFattura = RecuperaCostoFatturaSimile(DbDati, ChiavePratica, ChiaveAttivitaPratica, ChiaveFattura, Cespite, UsaDitta)

            DbDati.Close()

            Return strutturaCostoFattura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DbDati.State <> ConnectionState.Closed) Then DbDati.Close()
        End Try
    End Function

    Public Function RecuperaCostoFatturaSimile(ByRef DBdata As OdbcConnection, ByVal ChiavePratica As Integer, ByVal ChiaveAttivitaPratica As Integer, ByVal ChiaveFattura As Integer, ByVal Cespite As String, ByVal UsaDitta As Boolean) As CostoFattura

        Try
            RecuperaCostoFatturaSimile = RecuperaCostoFatturaSimile(DBdata, Nothing, ChiavePratica, ChiaveAttivitaPratica, ChiaveFattura, Cespite, UsaDitta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCostoFatturaSimile = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Worker for the similarity search. All five filters are combined with AND, so a row must
    ''' match every one of them.
    ''' </summary>
    Public Function RecuperaCostoFatturaSimile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePratica As Integer, ByVal ChiaveAttivitaPratica As Integer, ByVal ChiaveFattura As Integer, ByVal Cespite As String, ByVal UsaDitta As Boolean) As CostoFattura

        Try
            Dim SQLString As String = "SELECT * FROM an_prod_cesp_cost WHERE "
            If UsaDitta Then
                ' The company test goes before the fixed filters so that its "?" comes first,
                ' ahead of CESPITE's "?". This matches the order in which the parameters are added
                ' below.
                SQLString = SQLString & " (DITTA IS NULL OR DITTA='' OR DITTA=?) AND "
            End If
            SQLString = SQLString & " (STATO IS NULL OR STATO='')" ' Only alive

            SQLString = SQLString & " AND CHIAVEPRATICA=" & ChiavePratica & " AND CHIAVEATTIVITAPRATICA=" & ChiaveAttivitaPratica
            SQLString = SQLString & " AND CHIAVEFATTURA=" & ChiaveFattura & " AND CESPITE=?"

            Dim SQLCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New OdbcCommand(SQLString, DBdata)
            Else
                SQLCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            If UsaDitta Then SQLCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' Binding "" for a Nothing asset means only rows whose CESPITE is an empty string can
            ' match, never NULL.
            SQLCommand.Parameters.AddWithValue("@CESPITE", If(Cespite, ""))
            Dim SQLDataAdapter As New OdbcDataAdapter(SQLCommand)
            Dim DTable As New DataTable
            SQLDataAdapter.Fill(DTable)

            Dim rowsFattureClienti As IEnumerator = DTable.Rows.GetEnumerator()
            RecuperaCostoFatturaSimile = Nothing
            While rowsFattureClienti.MoveNext()
                RecuperaCostoFatturaSimile = RiempiStrutturaCostoFattura(rowsFattureClienti)
            End While

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCostoFatturaSimile = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Self-contained insert: it opens a connection and a transaction, calls the transactional
    ''' overload and commits only if a positive key came back. It returns the new key, or -1 after a
    ''' rollback.
    ''' </summary>
    Public Function InserisciCostoFattura(ByVal TipoCosto As TipoCosto, ByVal Cespite As String, ByVal ChiavePratica As Integer, ByVal ChiaveAttivitaPratica As Integer, ByVal NumeroPratica As String, ByVal DataPratica As Integer, ByVal OggettoPratica As String, ByVal TipoCostoPratica As String,
                                         ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As String, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal Fornitore As String,
                                         ByVal Valore As Decimal, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreInValuta As Decimal, ByVal UM As String, ByVal Quantita As Decimal,
                                         ByVal Analizzato As Boolean, ByVal Manuale As Manuale, ByVal DataCompetenza As Integer, ByVal CostoAggiuntivo As Boolean, ByVal nota As String, ByVal Capitalizzato As Boolean, ByVal UsaDitta As Boolean, ByVal KRegCont As Integer, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Integer
        Dim DbDati As New OdbcConnection
        Dim DbTran As OdbcTransaction = Nothing

        Try
            DbDati.ConnectionString = Login.DBAziendaString
            DbDati.Open()
            DbTran = DbDati.BeginTransaction()

            Dim k As Integer = InserisciCostoFattura(DbDati, DbTran, TipoCosto, Cespite, ChiavePratica, ChiaveAttivitaPratica, NumeroPratica, DataPratica, OggettoPratica, TipoCostoPratica, ChiaveFattura, ChiaveRigaFattura, NumeroFattura, DataFattura, Fornitore, Valore, Valuta, Cambio, ValoreInValuta, UM, Quantita, Analizzato, Manuale, DataCompetenza, CostoAggiuntivo, nota, Capitalizzato, UsaDitta, KRegCont, ListaParametriCespiti)
            ' The inner overload catches its own errors and returns -1 instead of throwing, so the
            ' result must be checked here to trigger the rollback in the Catch.
            If k <= 0 Then Throw New Exception("Er_Insert")

            DbTran.Commit()
            DbDati.Close()

            Return k
        Catch ex As Exception
            ' DbTran stays Nothing if Open or BeginTransaction failed, and then there is nothing
            ' to roll back.
            If Not DbTran Is Nothing Then DbTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If (DbDati.State <> ConnectionState.Closed) Then DbDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Transactional insert. It works inside the caller's transaction and returns the new CHIAVE,
    ''' or -1 on any error without rolling back. When the caller supplies a transaction, rolling it
    ''' back is the caller's job, because the depreciation recalculation may already have written
    ''' rows.
    ''' </summary>
    Public Function InserisciCostoFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoCosto As TipoCosto, ByVal Cespite As String, ByVal ChiavePratica As Integer, ByVal ChiaveAttivitaPratica As Integer, ByVal NumeroPratica As String, ByVal DataPratica As Integer, ByVal OggettoPratica As String, ByVal TipoCostoPratica As String,
                                         ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As String, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal Fornitore As String,
                                         ByVal Valore As Decimal, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreInValuta As Decimal, ByVal UM As String, ByVal Quantita As Decimal,
                                         ByVal Analizzato As Boolean, ByVal Manuale As Manuale, ByVal DataCompetenza As Integer, ByVal CostoAggiuntivo As Boolean, ByVal Nota As String, ByVal Capitalizzato As Boolean, ByVal UsaDitta As Boolean, ByVal KRegCont As Integer, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Integer

        Try

            ' Ricerco l'anno in modo da verificare che non sia gia chiuso
            Dim AnnoCostoFattura As Integer = 0

            ' Dates are Integers in yyyymmdd form, so the first four digits are the year, e.g.
            ' 20230415 gives 2023. The competence date is preferred, and the invoice date is the
            ' fallback.
            If Utility.IsDate(CStr(DataCompetenza)) Then
                AnnoCostoFattura = Integer.Parse(DataCompetenza.ToString.Substring(0, 4))
            ElseIf Utility.IsDate(CStr(DataFattura)) Then
                AnnoCostoFattura = Integer.Parse(DataFattura.ToString.Substring(0, 4))
            Else
                Throw New Exception("er_NessunaDataValida_CostoFattura_InsertNew")
            End If

            Dim AnnoChiusuraCosto As Integer = 0
            ' With the parameter missing or empty the closing year stays 0, so any valid year
            ' passes the check below.
            If Login.ParametriAziendali.ContainsKey("ANNOCHIUSURACESPITI") _
                AndAlso Login.ParametriAziendali("ANNOCHIUSURACESPITI") <> "" Then
                AnnoChiusuraCosto = CInt(Login.ParametriAziendali("ANNOCHIUSURACESPITI"))
            End If

            ' Se l'anno non e' successivo a quello di chiusura, va in errore
            If Not AnnoCostoFattura > AnnoChiusuraCosto Then Throw New Exception("NuovoCostoFattura : CHIUSURA=true. non è possibile modificare il costo")

            ' Values collected here fill the "?" markers in the order they are added, so each Add
            ' must follow its marker in the SQL text.
            Dim ParametriSQL As New List(Of String)
            Dim DtSql As String = "INSERT INTO an_prod_cesp_cost (" &
                                    "INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO," &
                                    "TIPOCOSTO,CESPITE,CHIAVEPRATICA,CHIAVEATTIVITAPRATICA,NUMEROPRATICA,DATAPRATICA,OGGETTOPRATICA,TIPOCOSTOPRATICA," &
                                    "CHIAVEFATTURA,CHIAVERIGAFATTURA,NUMEROFATTURA,DATAFATTURA,FORNITORE," &
                                    "VALORE,VALUTA,CAMBIO,VALOREINVALUTA,UM,QUANTITA,ANALIZZATO,MANUALE,DATACOMPETENZA," &
                                    "COSTOAGGIUNTIVO,NOTA,CAPITALIZZATO,CHIUSURA,CHIAVERAGGRUPPAMENTO,KREGCONT)"
            ' The row starts with no lock (INUSE=0, empty user and program), a server timestamp,
            ' and STATO '' below. The empty STATO makes the new row visible to
            ' RecuperaCostoFatturaSimile.
            DtSql += " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            ParametriSQL.Add(Login.Utente)
            ParametriSQL.Add(Login.ApplicazioneDelTab)
            DtSql += "?,"
            ParametriSQL.Add(If(UsaDitta, Login.Azienda, ""))
            DtSql += "'',"
            DtSql += "'" & CInt(TipoCosto) & "',"
            DtSql += "?,"
            ParametriSQL.Add(Cespite)
            DtSql += ChiavePratica & ","
            DtSql += ChiaveAttivitaPratica & ","
            ' These two text fields are embedded as literals after ValidateString with
            ' MatchType.SQL, instead of being bound as parameters.
            DtSql += "'" & Utility.ValidateString(NumeroPratica, MatchType.SQL) & "',"
            DtSql += DataPratica & ","
            DtSql += "'" & Utility.ValidateString(OggettoPratica, MatchType.SQL) & "',"
            DtSql += "?,"
            ParametriSQL.Add(TipoCostoPratica)
            DtSql += ChiaveFattura & ","
            DtSql += "?,"
            ParametriSQL.Add(ChiaveRigaFattura)
            DtSql += "?,"
            ParametriSQL.Add(NumeroFattura)
            DtSql += DataFattura & ","
            DtSql += "?,"
            ParametriSQL.Add(Fornitore)
            ' The value is rounded to 6 decimals and any comma becomes a dot, so the literal is
            ' valid SQL under a comma-decimal culture. For example, 12.3456789 formats as
            ' "12,345679" and is written as 12.345679.
            DtSql += Math.Round(Valore, 6).ToString.Replace(",", ".") & ","
            DtSql += "?,"
            ParametriSQL.Add(Valuta)
            DtSql += Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            DtSql += Math.Round(ValoreInValuta, 6).ToString.Replace(",", ".") & ","
            DtSql += "?,"
            ParametriSQL.Add(UM)
            DtSql += Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            DtSql += Utility.Convert_BooleanToInt(Analizzato) & ","
            DtSql += CInt(Manuale) & ","
            ' A negative DataCompetenza (e.g. -1) stores the invoice date as the competence date.
            If DataCompetenza > -1 Then
                DtSql += DataCompetenza & ","
            Else
                DtSql += DataFattura & ","
            End If
            DtSql += Utility.Convert_BooleanToInt(CostoAggiuntivo) & ","
            DtSql += "'" & Utility.ValidateString(If(Nota, ""), MatchType.SQL) & "',"
            DtSql += Utility.Convert_BooleanToInt(Capitalizzato) & ","
            ' CHIUSURA and CHIAVERAGGRUPPAMENTO always start at 0.
            DtSql += "0,0," & KRegCont & ")"

            Dim DtCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DtCmd = New OdbcCommand(DtSql, DBdata)
            Else
                DtCmd = New OdbcCommand(DtSql, DBdata, DBdataTran)
            End If
            For Each ParametroSQL As String In ParametriSQL
                ' Names are generated as @P0, @P1… from the running count. Binding is positional,
                ' so only the order matters. Nothing values are bound as "".
                DtCmd.Parameters.AddWithValue("@P" & DtCmd.Parameters.Count, If(ParametroSQL, ""))
            Next
            ' Exactly one inserted row is expected. Any other count throws, which leads to -1.
            If DtCmd.ExecuteNonQuery <> 1 Then Throw New Exception()

            'ottengo il chiave assegnata al nuovo record appena inserito.
            DtSql = "SELECT MAX(CHIAVE) FROM an_prod_cesp_cost "
            ' Limited to rows carrying the values just written, so rows of other users are not taken.
            DtSql = DtSql & " WHERE PWUTENTE=? AND TIPOCOSTO='" & CInt(TipoCosto) & "' AND CESPITE=?"
            ' The read-back query uses the same connection and transaction as the insert, so it
            ' can see the row that has not yet been committed.
            DtSql = DtSql & " AND CHIAVEPRATICA=" & ChiavePratica & " AND CHIAVEATTIVITAPRATICA=" & ChiaveAttivitaPratica & " AND CHIAVEFATTURA=" & ChiaveFattura
            If UsaDitta Then
                DtSql = DtSql & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If
            If DBdataTran Is Nothing Then
                DtCmd = New OdbcCommand(DtSql, DBdata)
            Else
                DtCmd = New OdbcCommand(DtSql, DBdata, DBdataTran)
            End If
            ' The order PWUTENTE, CESPITE, then DITTA matches the order of the "?" markers above.
            DtCmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DtCmd.Parameters.AddWithValue("@CESPITE", If(Cespite, ""))
            If UsaDitta Then DtCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim ChiaveCosto As Integer = CInt(DtCmd.ExecuteScalar())

            ' The asset follow-up runs only when an asset code is given and ControllaIfCespite
            ' accepts it. Otherwise the key is returned right after the insert.
            If Cespite <> "" Then
                If ControllaIfCespite(DBdata, DBdataTran, Cespite) Then
                    ' The asset's capitalized flag is refreshed from its costs. A failure here
                    ' aborts the whole insert.
                    If Not AggiornaCapitalizzatoCespite(DBdata, DBdataTran, Cespite, UsaDitta) Then Throw New Exception("er_AggiornaCapitalizzatocespite_" & Cespite)

                    ' Sale costs and non-capitalized costs leave depreciation unchanged.
                    If TipoCosto <> TipoCosto.Vendita Then
                        If Capitalizzato Then ' Se il costo è capitalizzato
                            Dim CespitePadre As String = ""
                            Dim CespiteFiglio As String = ""
                            Dim DistBase As New FunzioniDistintaBase(Login)
                            ' If the asset has a parent in the bill of materials, the first parent
                            ' returned gets the recalculation, with this asset as the child.
                            ' Otherwise the asset acts as both parent and child.
                            Dim myCespitePadre As ArrayList = DistBase.RecuperaPadri(DBdata, DBdataTran, Cespite, 0)
                            If myCespitePadre.Count > 0 Then
                                Dim Padre As FunzioniDistintaBase.DistintaBase = CType(myCespitePadre(0), FunzioniDistintaBase.DistintaBase)
                                CespitePadre = Padre.Padre
                                CespiteFiglio = Cespite
                            Else
                                CespitePadre = Cespite
                                CespiteFiglio = Cespite
                            End If

                            Dim CespitePadreStruct As FunzioniCespiti.Cespite = PrelevaCespite(DBdata, DBdataTran, CespitePadre, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                            ' An empty product code on the parent record skips the recalculation
                            ' without raising an error.
                            If CespitePadreStruct.CodiceProdotto <> "" Then
                                Dim PercentualeAmmortamento As Decimal = 0
                                Dim PercentualeAmmortamentoPrimoAnno As Decimal = 0
                                RecuperaPercentualeAmmortamentoDaCespite(DBdata, DBdataTran, CespitePadreStruct, CespitePadre, UsaDitta, PercentualeAmmortamento, PercentualeAmmortamentoPrimoAnno)

                                ' Both percentages are returned through ByRef arguments. A
                                ' negative value is how a lookup failure is signalled.
                                If PercentualeAmmortamento < 0 Then Throw New Exception("er_RecuperaPercentualeAmmortamentoDaCespite_" & CespitePadre)
                                If PercentualeAmmortamentoPrimoAnno < 0 Then Throw New Exception("er_RecuperaPercentualeAmmortamentoPrimoAnnoDaCespite_" & CespitePadre)

                                ' Solo dall'anno corrente in poi
                                If Not RicalcolaAmmortamentiCespite_DaCostoFattura(DBdata, DBdataTran, CespitePadre, CespiteFiglio, PercentualeAmmortamento, PercentualeAmmortamentoPrimoAnno, Date.Now.Year, ChiaveCosto, UsaDitta, ListaParametriCespiti, 0) Then Throw New Exception("er_RicalcolaAmmortamentiCespite_DaCostoFattura_" & ChiaveCosto)
                            End If
                        End If
                    End If
                End If
            End If

            Return ChiaveCosto

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Self-contained update: it opens a connection and a transaction, runs the transactional
    ''' ModificaCostoFattura overload, and commits only if it returns True. Otherwise it rolls back
    ''' and returns False.
    ''' </summary>
    Public Function ModificaCostoFattura(ByVal Chiave As Integer, ByVal TipoCosto As TipoCosto, ByVal Cespite As String,
                                         ByVal ChiavePratica As Integer, ByVal ChiaveAttivitaPratica As Integer, ByVal NumeroPratica As String, ByVal DataPratica As Integer, ByVal OggettoPratica As String, ByVal TipoCostoPratica As String,
                                         ByVal ChiaveFattura As Integer, ByVal ChiaveRigaFattura As String, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal Fornitore As String,
                                         ByVal Valore As Decimal, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreInValuta As Decimal, ByVal UM As String, ByVal Quantita As Decimal,
                                         ByVal Analizzato As Boolean, ByVal Manuale As Manuale, ByVal DataCompetenza As Integer, ByVal CostoAggiuntivo As Boolean, ByVal Nota As String, ByVal Capitalizzato As Boolean, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean
        Dim DbDati As New OdbcConnection
        Dim DbTran As OdbcTransaction = Nothing

        Try
            DbDati.ConnectionString = Login.DBAziendaString
            DbDati.Open()
            DbTran = DbDati.BeginTransaction()

            ' A False result is turned into an exception so the rollback and logging in the Catch
            ' run.
            If Not ModificaCostoFattura(DbDati, DbTran, Chiave, TipoCosto, Cespite, ChiavePratica, ChiaveAttivitaPratica, NumeroPratica, DataPratica, OggettoPratica, TipoCostoPratica, ChiaveFattura, ChiaveRigaFattura, NumeroFattura, DataFattura, Fornitore, Valore, Valuta, Cambio, ValoreInValuta, UM, Quantita, Analizzato, Manuale, DataCompetenza, CostoAggiuntivo, Nota, Capitalizzato, UsaDitta, ListaParametriCespiti) Then Throw New Exception("er_ModificaCostoFattura_" & Chiave)

            DbTran.Commit()
            DbDati.Close()

            Return True
        Catch ex As Exception
            If Not DbTran Is Nothing Then DbTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' This closes the connection even when Commit or Rollback throws.
            If (DbDati.State <> ConnectionState.Closed) Then DbDati.Close()
        End Try
    End Function

End Class
End Namespace
