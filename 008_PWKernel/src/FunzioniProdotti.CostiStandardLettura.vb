' Reads and writes standard-cost rows for products, and reads monthly unit costs from st_costunit,
' all over ODBC. Each read comes in three overloads. One opens its own connection, one takes the
' caller's connection, and the fullest takes connection and transaction and does the work.
' Standard-cost queries are built as SQL text and read through Utility.GetIEnumerator, and their
' rows are mapped into a CostoStandard by RiempiStrutturaCostoStandard. Outside the unit-cost
' path, failures are logged and returned as False or as a default CostoStandard, so callers tell a
' found record from a missing one by whether Prodotto is blank.
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniProdotti

#Region " 5.21 "

    ''' <summary>
    ''' Maps the row at the enumerator's current position into a CostoStandard, so call it only
    ''' after MoveNext has returned True. Every column goes through CInt, CStr, CDec or CBool. A
    ''' DBNull or unconvertible value in any one of them throws, and the whole row is lost rather
    ''' than partly filled.
    ''' </summary>
    Private Function RiempiStrutturaCostoStandard(ByVal RigheDati As IEnumerator(Of DataRow)) As CostoStandard
        Try
            ' The three status columns are read as integers and cast to their enums. CType does
            ' not check the range, so a stored number with no named member comes through
            ' unchanged.
            Return New CostoStandard() With {
                .ValiditaDa = CInt(RigheDati.Current("VALIDITADA")),
                .ValiditaA = CInt(RigheDati.Current("VALIDITAA")),
                .LineaPrz = CStr(RigheDati.Current("LINEAPRZ")),
                .Prodotto = CStr(RigheDati.Current("PRODOTTO")),
                .Magazzino = CStr(RigheDati.Current("MAGAZZINO")),
                .CPManodopera = CDec(RigheDati.Current("CPMANODOPERA")),
                .CPMateriale = CDec(RigheDati.Current("CPMATERIALE")),
                .CPMacchina = CDec(RigheDati.Current("CPMACCHINA")),
                .CPLavEsterna = CDec(RigheDati.Current("CPLAVESTERNA")),
                .CPIndiretto = CDec(RigheDati.Current("CPINDIRETTO")),
                .CPAltri = CDec(RigheDati.Current("CPALTRI")),
                .CPDirezionali = CDec(RigheDati.Current("CPDIREZIONALI")),
                .CPAgg1 = CDec(RigheDati.Current("CPAGG1")),
                .CPAgg2 = CDec(RigheDati.Current("CPAGG2")),
                .CPAgg3 = CDec(RigheDati.Current("CPAGG3")),
                .CDManodopera = CDec(RigheDati.Current("CDMANODOPERA")),
                .CDMateriale = CDec(RigheDati.Current("CDMATERIALE")),
                .CDMacchina = CDec(RigheDati.Current("CDMACCHINA")),
                .CDLavEsterna = CDec(RigheDati.Current("CDLAVESTERNA")),
                .CDIndiretto = CDec(RigheDati.Current("CDINDIRETTO")),
                .CDAltri = CDec(RigheDati.Current("CDALTRI")),
                .CDDirezionali = CDec(RigheDati.Current("CDDIREZIONALI")),
                .CDAgg1 = CDec(RigheDati.Current("CDAGG1")),
                .CDAgg2 = CDec(RigheDati.Current("CDAGG2")),
                .CDAgg3 = CDec(RigheDati.Current("CDAGG3")),
                .CPManodoperaM = CBool(RigheDati.Current("CPMANODOPERAM")),
                .CPMaterialeM = CBool(RigheDati.Current("CPMATERIALEM")),
                .CPMacchinaM = CBool(RigheDati.Current("CPMACCHINAM")),
                .CPLavEsternaM = CBool(RigheDati.Current("CPLAVESTERNAM")),
                .Confermato = CBool(RigheDati.Current("CONFERMATO")),
                .ErrConfermato = CType(CInt(RigheDati.Current("ERRCONFERMATO")), ErroreConferma),
                .MaterialeDaConf = CType(CInt(RigheDati.Current("MATERIALEDACONF")), StatoConfermaCosti),
                .LavEsternaDaConf = CType(CInt(RigheDati.Current("LAVESTERNADACONF")), StatoConfermaCosti)
        }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A failed row comes back as a default CostoStandard. Callers that test Prodotto for
            ' blank cannot tell it apart from a missing row.
            Return New CostoStandard()
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection for a single read, with no transaction. Any failure, including opening
    ''' the connection, is logged and gives a default CostoStandard.
    ''' </summary>
    Public Function RecuperaCostoStandard(ByVal tableName As String, ByVal CodiceProdotto As String, ByVal Validita As Integer, ByVal Magazzino As String, ByVal LineaPrz As String) As CostoStandard
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Costo As CostoStandard = RecuperaCostoStandard(DBdata, Nothing, tableName, CodiceProdotto, Validita, Magazzino, LineaPrz)
            DBdata.Close()
            Return Costo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New CostoStandard()
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaCostoStandard(ByRef DBdata As OdbcConnection, ByVal tableName As String, ByVal CodiceProdotto As String, ByVal Validita As Integer, ByVal Magazzino As String, ByVal LineaPrz As String) As CostoStandard
        Try
            Return RecuperaCostoStandard(DBdata, Nothing, tableName, CodiceProdotto, Validita, Magazzino, LineaPrz)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New CostoStandard()
        End Try
    End Function


    Public Function RecuperaCostoStandard(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal tableName As String, ByVal CodiceProdotto As String, ByVal Validita As Integer, ByVal Magazzino As String, ByVal LineaPrz As String) As CostoStandard
        Try
            Dim sqlstring As String = "SELECT * FROM " & tableName
            ' Rows whose DITTA is null or empty match every company, alongside the logged-in
            ' company's own rows. Only rows with a null or empty STATO are read.
            sqlstring &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            ' Validita must fall inside the row's range, with both bounds included. Example:
            ' 20240315 matches a row running from 20240101 to 20241231, and also one whose start
            ' and end are both 20240315.
            sqlstring &= " AND PRODOTTO='" & Utility.ValidateString(If(CodiceProdotto, ""), TelnoVan.TelnoVan.MatchType.STRING_EQUALS) & "' AND (VALIDITADA<=" & Validita & " AND VALIDITAA>=" & Validita & ")"
            ' A blank or Nothing Magazzino drops the warehouse filter, so rows from any warehouse
            ' can match.
            If If(Magazzino, "").Trim <> "" Then sqlstring &= " AND MAGAZZINO='" & Utility.ValidateString(If(Magazzino, "").Trim, TelnoVan.TelnoVan.MatchType.STRING_EQUALS) & "'"
            ' The price-line filter is always applied. A blank or Nothing LineaPrz matches only
            ' rows whose LINEAPRZ is the empty string.
            sqlstring &= " AND LINEAPRZ='" & Utility.ValidateString(If(LineaPrz, "").Trim, TelnoVan.TelnoVan.MatchType.STRING_EQUALS) & "'"
            Dim rec As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sqlstring)
            ' The SQL text goes into the exception message, so the log shows the exact query that
            ' could not be run.
            If rec Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sqlstring)
            'riempio standard record
            Dim record As New CostoStandard
            ' The query has no ORDER BY. When several rows match, each overwrites the previous one
            ' and the last row enumerated is returned, so the winner depends on the database. With
            ' no match, the empty record created above is returned.
            While rec.MoveNext
                record = RiempiStrutturaCostoStandard(rec)
            End While
            Return record
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New CostoStandard()
        End Try
    End Function


    ''' <summary>
    ''' Own-connection wrapper for the latest-cost lookup. Errors are logged and give a default
    ''' CostoStandard.
    ''' </summary>
    Public Function RecuperaLastCostoStandard(ByVal tableName As String, ByVal CodiceProdotto As String, ByVal Magazzino As String, ByVal validita As Integer, ByVal LineaPrz As String, ByVal CercaSuAltriMaga As Boolean) As CostoStandard
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Costo As CostoStandard = RecuperaLastCostoStandard(DBdata, Nothing, tableName, CodiceProdotto, Magazzino, validita, LineaPrz, CercaSuAltriMaga)
            DBdata.Close()
            Return Costo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New CostoStandard()
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaLastCostoStandard(ByRef DBdata As OdbcConnection, ByVal tableName As String, ByVal CodiceProdotto As String, ByVal Magazzino As String, ByVal validita As Integer, ByVal LineaPrz As String, ByVal CercaSuAltriMaga As Boolean) As CostoStandard
        Try
            Return RecuperaLastCostoStandard(DBdata, Nothing, tableName, CodiceProdotto, Magazzino, validita, LineaPrz, CercaSuAltriMaga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New CostoStandard()
        End Try
    End Function

    Public Function RecuperaLastCostoStandard(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal tableName As String, ByVal CodiceProdotto As String, ByVal Magazzino As String, ByVal validita As Integer, ByVal LineaPrz As String, ByVal CercaSuAltriMaga As Boolean) As CostoStandard
        Try
            ' Only the start of the range is checked here (VALIDITADA<=validita), so a range that
            ' has already ended still qualifies. Rows are sorted by end date and then start date,
            ' both descending. Example: for 20240315, the ranges 2022 and 2023 both qualify and
            ' the 2023 one is chosen.
            Dim sqlstring As String = "SELECT * FROM " & tableName
            sqlstring &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            sqlstring &= " AND PRODOTTO='" & Utility.ValidateString(If(CodiceProdotto, ""), TelnoVan.TelnoVan.MatchType.STRING_EQUALS) & "'"
            ' The warehouse filter depends on Nothing, not on blank. An empty string still adds
            ' MAGAZZINO='' and matches only rows with an empty warehouse. Nothing matches every
            ' warehouse, and the last fallback below relies on that.
            If Magazzino IsNot Nothing Then sqlstring &= " AND MAGAZZINO='" & Utility.ValidateString(If(Magazzino, "").Trim, TelnoVan.TelnoVan.MatchType.STRING_EQUALS) & "'"
            sqlstring &= " AND LINEAPRZ='" & Utility.ValidateString(If(LineaPrz, "").Trim, TelnoVan.TelnoVan.MatchType.STRING_EQUALS) & "'"
            sqlstring &= " AND VALIDITADA<=" & validita
            sqlstring &= " ORDER BY VALIDITAA DESC,VALIDITADA DESC"
            Dim rec As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sqlstring)
            If rec Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sqlstring)
            'riempio standard record
            Dim record As New CostoStandard
            ' Only the first row of the ordered result is read.
            If rec.MoveNext Then
                record = RiempiStrutturaCostoStandard(rec)
            End If
            ' When nothing was found, at most one fallback runs, as a recursive call with LineaPrz
            ' cleared. If both warehouse and line were given, the same warehouse is retried
            ' without the line. Otherwise, with CercaSuAltriMaga set, a warehouse other than "01"
            ' is retried on "01", and "01" is retried with no warehouse filter. Example: "05",
            ' line "L1", flag True, no rows anywhere: ("05","L1") → ("05","") → ("01","") →
            ' (Nothing,""), four queries. The last call passes False and Nothing, so no branch
            ' fires again. With the flag False, only the line fallback can run.
            If If(Magazzino, "").Trim <> "" AndAlso If(LineaPrz, "").Trim <> "" AndAlso If(record.Prodotto, "").Trim = "" Then
                record = RecuperaLastCostoStandard(DBdata, DBdataTran, tableName, CodiceProdotto, If(Magazzino, "").Trim, validita, "", CercaSuAltriMaga)
            ElseIf CercaSuAltriMaga AndAlso If(Magazzino, "").Trim <> "" AndAlso If(Magazzino, "").Trim <> "01" AndAlso If(record.Prodotto, "").Trim = "" Then
                'cerco articolo su magazzino principale
                record = RecuperaLastCostoStandard(DBdata, DBdataTran, tableName, CodiceProdotto, "01", validita, "", True)
            ElseIf CercaSuAltriMaga AndAlso If(Magazzino, "").Trim <> "" AndAlso If(record.Prodotto, "").Trim = "" Then
                'cerco anche senza filtro su magazzino
                record = RecuperaLastCostoStandard(DBdata, DBdataTran, tableName, CodiceProdotto, Nothing, validita, "", False)
            End If
            Return record
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New CostoStandard()
        End Try
    End Function

    ''' <summary>
    ''' Own-connection wrapper for the unit-cost lookup. Unlike the other wrappers it does not log.
    ''' Any error is rethrown as a new exception that keeps only the message.
    ''' </summary>
    Public Function RecuperaLastCostoUnitario(ByVal CodiceProdotto As String, ByVal Magazzino As String, ByVal validita As Integer) As Decimal
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Valore As Decimal = RecuperaLastCostoUnitario(DBdata, Nothing, CodiceProdotto, Magazzino, validita)
            DBdata.Close()
            Return Valore
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' There is no Try here, so errors from the full overload reach the caller unchanged.
    ''' </summary>
    Public Function RecuperaLastCostoUnitario(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal Magazzino As String, ByVal validita As Integer) As Decimal
        Return RecuperaLastCostoUnitario(DBdata, Nothing, CodiceProdotto, Magazzino, validita)
    End Function

    Public Function RecuperaLastCostoUnitario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal Magazzino As String, ByVal validita As Integer) As Decimal
        ' validita must have at least six digits, or Substring throws. Digits five and six go into
        ' Anno, and the first four go into the ANNO filter. For 20240315, Anno is 3 and rows with
        ' ANNO<=2024 are read, newest first.
        Dim Anno As Integer = CInt(validita.ToString().Substring(4, 2))
        Dim sqlstring As String = "SELECT * FROM st_costunit"
        sqlstring &= " WHERE PRODOTTO='" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.STRING_EQUALS) & "'"
        sqlstring &= " AND MAGAZZINO='" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.STRING_EQUALS) & "'"
        sqlstring &= " AND ANNO<=" & validita.ToString().Substring(0, 4)
        sqlstring &= " ORDER BY ANNO DESC"
        ' Unlike the standard-cost reads, the rows are loaded here into a DataTable directly
        ' rather than through Utility.GetIEnumerator.
        Dim cmd As New OdbcCommand(sqlstring, DBdata, DBdataTran)
        Dim adapter As New OdbcDataAdapter(cmd)
        Dim table As New DataTable
        adapter.Fill(table)
        Dim recData As IEnumerator(Of DataRow) = CType(table.Rows.GetEnumerator, IEnumerator(Of DataRow))
        ' In the newest row, the columns are checked from VALORE03 down to VALORE01, and the first
        ' non-zero value is returned. If all are zero, Anno becomes 12, so every older row is
        ' scanned from VALORE12 down to VALORE01. If no row holds a non-zero value, 0 is returned.
        While recData.MoveNext
            For i As Integer = Anno To 1 Step -1
                Dim value As Object = recData.Current("VALORE" & i.ToString("00"))
                If value <> 0 Then
                    Return CDec(value)
                End If
            Next
            Anno = 12
        End While
        Return CDec(0)
    End Function

    ''' <summary>
    ''' Inserisce CostoStandard.
    ''' </summary>
    ''' <param name="tableName">st_coststprod oppure st_coststprodw .</param>
    ''' <param name="validitaDa">da quando è valido questo costo (yyyyMMdd).</param>
    ''' <param name="validitaA">a quando è valido questo costo (yyyyMMdd).</param>
    ''' <param name="lineaPrz">linea da cui viene il costo.</param>
    ''' <param name="codeProdotto">codice articolo.</param>
    ''' <param name="Magazzino">magazzino.</param>
    ''' <returns>True = Ok.</returns>
    Public Function InserisciCostiStandard(ByVal tableName As String, ByVal validitaDa As Integer, ByVal validitaA As Integer, ByVal lineaPrz As String, ByVal codeProdotto As String, ByVal Magazzino As String, _
                                           ByVal CPManodopera As Decimal, ByVal CPMateriale As Decimal, ByVal CPMacchina As Decimal, ByVal CPLavEsterna As Decimal, ByVal CPIndiretto As Decimal, ByVal CPAltri As Decimal, ByVal CPDirezionali As Decimal, ByVal CPAgg1 As Decimal, ByVal CPAgg2 As Decimal, ByVal CPAgg3 As Decimal, _
                                           ByVal CDManodopera As Decimal, ByVal CDMateriale As Decimal, ByVal CDMacchina As Decimal, ByVal CDLavEsterna As Decimal, ByVal CDIndiretto As Decimal, ByVal CDAltri As Decimal, ByVal CDDirezionali As Decimal, ByVal CDAgg1 As Decimal, ByVal CDAgg2 As Decimal, ByVal CDAgg3 As Decimal, _
                                           ByVal CPManodoperaManuale As Boolean, ByVal CPMaterialeManuale As Boolean, ByVal CPMacchinaManuale As Boolean, ByVal CPLavEsternaManuale As Boolean, ByVal Confermato As Boolean, ByVal ErrConfermato As ErroreConferma, Optional ByVal MaterialeDaConf As StatoConfermaCosti = StatoConfermaCosti.NON_CONFERMATO, Optional ByVal LavEsternaDaConf As StatoConfermaCosti = StatoConfermaCosti.NON_CONFERMATO) As Boolean
        ' Runs the insert in its own transaction. It commits when the overload returns True. It
        ' rolls back when the overload returns False or anything throws, and in either failure
        ' case it logs and returns False.
        Dim DBdata As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTrans = DBdata.BeginTransaction
            If Not InserisciCostiStandard(DBdata, DBTrans, tableName, validitaDa, validitaA, lineaPrz, codeProdotto, Magazzino, CPManodopera, CPMateriale, CPMacchina, CPLavEsterna, CPIndiretto, CPAltri, CPDirezionali, CPAgg1, CPAgg2, CPAgg3, CDManodopera, CDMateriale, CDMacchina, CDLavEsterna, CDIndiretto, CDAltri, CDDirezionali, CDAgg1, CDAgg2, CDAgg3, CPManodoperaManuale, CPMaterialeManuale, CPMacchinaManuale, CPLavEsternaManuale, Confermato, ErrConfermato, MaterialeDaConf, LavEsternaDaConf) Then Throw New Exception("Er_InserisciCostiStandard_" & codeProdotto)
            DBTrans.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserisce CostoStandard.
    ''' </summary>
    ''' <param name="tableName">st_coststprod oppure st_coststprodw .</param>
    ''' <param name="validitaDa">da quando è valido questo costo (yyyyMMdd).</param>
    ''' <param name="validitaA">a quando è valido questo costo (yyyyMMdd).</param>
    ''' <param name="lineaPrz">linea da cui viene il costo.</param>
    ''' <param name="codeProdotto">codice articolo.</param>
    ''' <param name="Magazzino">magazzino.</param>
    ''' <returns>True = Ok.</returns>
    Public Function InserisciCostiStandard(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal tableName As String, ByVal validitaDa As Integer, ByVal validitaA As Integer, ByVal lineaPrz As String, ByVal codeProdotto As String, ByVal Magazzino As String, _
                                           ByVal CPManodopera As Decimal, ByVal CPMateriale As Decimal, ByVal CPMacchina As Decimal, ByVal CPLavEsterna As Decimal, ByVal CPIndiretto As Decimal, ByVal CPAltri As Decimal, ByVal CPDirezionali As Decimal, ByVal CPAgg1 As Decimal, ByVal CPAgg2 As Decimal, ByVal CPAgg3 As Decimal, _
                                           ByVal CDManodopera As Decimal, ByVal CDMateriale As Decimal, ByVal CDMacchina As Decimal, ByVal CDLavEsterna As Decimal, ByVal CDIndiretto As Decimal, ByVal CDAltri As Decimal, ByVal CDDirezionali As Decimal, ByVal CDAgg1 As Decimal, ByVal CDAgg2 As Decimal, ByVal CDAgg3 As Decimal, _
                                           ByVal CPManodoperaManuale As Boolean, ByVal CPMaterialeManuale As Boolean, ByVal CPMacchinaManuale As Boolean, ByVal CPLavEsternaManuale As Boolean, ByVal Confermato As Boolean, ByVal ErrConfermato As ErroreConferma, Optional ByVal MaterialeDaConf As StatoConfermaCosti = StatoConfermaCosti.NON_CONFERMATO, Optional ByVal LavEsternaDaConf As StatoConfermaCosti = StatoConfermaCosti.NON_CONFERMATO) As Boolean
        Try
            ' The bookkeeping columns get fixed values: INUSE is 0, the user and program fields
            ' are empty, PWDATA is the database's CURRENT_TIMESTAMP, STATO is empty and DITTA is
            ' the logged-in company. An empty STATO and the company's DITTA are what both read
            ' queries filter on, so a new row is visible to them.
            Dim sqlstring As String = "INSERT INTO " & tableName & " (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWDATA,PWPROGRAMMA,DITTA,STATO,"
            sqlstring &= "VALIDITADA,VALIDITAA,LINEAPRZ,PRODOTTO,MAGAZZINO,"
            sqlstring &= "CPMANODOPERA,CPMATERIALE,CPMACCHINA,CPLAVESTERNA,CPINDIRETTO,CPALTRI,CPDIREZIONALI,CPAGG1,CPAGG2,CPAGG3,"
            sqlstring &= "CDMANODOPERA,CDMATERIALE,CDMACCHINA,CDLAVESTERNA,CDINDIRETTO,CDALTRI,CDDIREZIONALI,CDAGG1,CDAGG2,CDAGG3,"
            sqlstring &= "CPMANODOPERAM,CPMATERIALEM,CPMACCHINAM,CPLAVESTERNAM,CONFERMATO,ERRCONFERMATO,MATERIALEDACONF,LAVESTERNADACONF)"
            sqlstring &= " VALUES(0,'','','',CURRENT_TIMESTAMP,'','" & Login.Azienda & "','',"
            sqlstring &= validitaDa & ","
            sqlstring &= validitaA & ","
            sqlstring &= "'" & Utility.ValidateString(If(lineaPrz, ""), TelnoVan.TelnoVan.MatchType.STRING_EQUALS) & "',"
            sqlstring &= "'" & Utility.ValidateString(If(codeProdotto, ""), TelnoVan.TelnoVan.MatchType.STRING_EQUALS) & "',"
            sqlstring &= "'" & Utility.ValidateString(If(Magazzino, ""), TelnoVan.TelnoVan.MatchType.STRING_EQUALS) & "',"
            ' Each cost is rounded to six decimals with Math.Round's default round-half-to-even.
            ' For example, 1.2345675 becomes 1.234568 and 1.2345665 becomes 1.234566. ToString
            ' uses the current culture, so replacing a comma with a dot keeps the SQL literal
            ' numeric where commas separate decimals, for example 12,5 becomes 12.5.
            sqlstring &= Math.Round(CPManodopera, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CPMateriale, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CPMacchina, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CPLavEsterna, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CPIndiretto, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CPAltri, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CPDirezionali, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CPAgg1, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CPAgg2, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CPAgg3, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CDManodopera, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CDMateriale, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CDMacchina, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CDLavEsterna, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CDIndiretto, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CDAltri, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CDDirezionali, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CDAgg1, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CDAgg2, 6).ToString.Replace(",", ".") & ","
            sqlstring &= Math.Round(CDAgg3, 6).ToString.Replace(",", ".") & ","
            ' The flags are passed through Utility.Convert_BooleanToInt before going into the SQL
            ' text, and RiempiStrutturaCostoStandard reads these columns back with CBool.
            sqlstring &= Utility.Convert_BooleanToInt(CPManodoperaManuale) & ","
            sqlstring &= Utility.Convert_BooleanToInt(CPMaterialeManuale) & ","
            sqlstring &= Utility.Convert_BooleanToInt(CPMacchinaManuale) & ","
            sqlstring &= Utility.Convert_BooleanToInt(CPLavEsternaManuale) & ","
            sqlstring &= Utility.Convert_BooleanToInt(Confermato) & ","
            ' Enums are stored as their integer values, the same numbers
            ' RiempiStrutturaCostoStandard casts back to ErroreConferma and StatoConfermaCosti.
            ' Both StatoConfermaCosti arguments default to NON_CONFERMATO when omitted.
            sqlstring &= CInt(ErrConfermato) & ","
            sqlstring &= CInt(MaterialeDaConf) & ","
            sqlstring &= CInt(LavEsternaDaConf)
            sqlstring &= ")"
            Dim cmd As OdbcCommand = Nothing
            ' With no transaction, the command runs on the connection alone. The own-connection
            ' wrapper always supplies a transaction.
            If DBdataTran Is Nothing Then cmd = New OdbcCommand(sqlstring, DBdata) Else cmd = New OdbcCommand(sqlstring, DBdata, DBdataTran)
            ' Anything other than exactly one inserted row counts as failure. The product code in
            ' the message identifies the row in the log.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_INSERT_st_coststprod__" & codeProdotto)
            'okkk
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes a standard-cost row inside its own transaction by delegating to the overload that
    ''' takes connection and transaction. The Old warehouse, validity range and price line are
    ''' passed along next to the new values. Commit, rollback, logging and the False result follow
    ''' the same pattern as InserisciCostiStandard.
    ''' </summary>
    Public Function ModificaCostiStandard(ByVal tableName As String, ByVal Prodotto As String, ByVal OldMagazzino As String, ByVal Magazzino As String, ByVal OldValiditaDa As Integer, ByVal OldValiditaA As Integer, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal OLdLineaPrz As String, ByVal LineaPrz As String, _
                                          ByVal CPManodopera As Decimal, ByVal CPMateriale As Decimal, ByVal CPMacchina As Decimal, ByVal CPLavEsterna As Decimal, ByVal CPIndiretto As Decimal, ByVal CPAltri As Decimal, ByVal CPDirezionali As Decimal, ByVal CPAgg1 As Decimal, ByVal CPAgg2 As Decimal, ByVal CPAgg3 As Decimal, _
                                          ByVal CDManodopera As Decimal, ByVal CDMateriale As Decimal, ByVal CDMacchina As Decimal, ByVal CDLavEsterna As Decimal, ByVal CDIndiretto As Decimal, ByVal CDAltri As Decimal, ByVal CDDirezionali As Decimal, ByVal CDAgg1 As Decimal, ByVal CDAgg2 As Decimal, ByVal CDAgg3 As Decimal, _
                                          ByVal CPManodoperaManuale As Boolean, ByVal CPMaterialeManuale As Boolean, ByVal CPMacchinaManuale As Boolean, ByVal CPLavEsternaManuale As Boolean, ByVal Confermato As Boolean, ByVal ErrConfermato As ErroreConferma) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTrans = DBdata.BeginTransaction

            If Not ModificaCostiStandard(DBdata, DBTrans, tableName, Prodotto, OldMagazzino, Magazzino, OldValiditaDa, OldValiditaA, ValiditaDa, ValiditaA, OLdLineaPrz, LineaPrz, CPManodopera, CPMateriale, CPMacchina, CPLavEsterna, CPIndiretto, CPAltri, CPDirezionali, CPAgg1, CPAgg2, CPAgg3, CDManodopera, CDMateriale, CDMacchina, CDLavEsterna, CDIndiretto, CDAltri, CDDirezionali, CDAgg1, CDAgg2, CDAgg3, CPManodoperaManuale, CPMaterialeManuale, CPMacchinaManuale, CPLavEsternaManuale, Confermato, ErrConfermato) Then Throw New Exception("Er_ModificaCostiStandard_" & Prodotto)
            DBTrans.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region

End Class
