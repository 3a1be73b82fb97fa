' Reads and writes product subgroups (an_prod_stgr), macro-subgroups (an_prod_macstgr) and groups
' (an_prod_grup) over ODBC. Every lookup and update is limited to rows whose DITTA is NULL, '' or
' Login.Azienda. Most operations come in layers: an overload without a connection opens one from
' Login.DBAziendaString (writers also begin a transaction), then delegates to an overload that
' takes the caller's connection and transaction, so several calls can share one transaction. Reads
' go through GetIEnumeratorParametri, and a Riempi method turns the current row into a structure.
' Writers stamp PWDATA with CURRENT_TIMESTAMP and PWUTENTE/PWPROGRAMMA from Login, and pass text
' through Utility.ValidateString. Failures are logged and reported as False or Nothing rather than
' thrown.
Partial Public Class FunzioniProdotti
    'Variabili di Login

    Private Function GetIEnumeratorParametri(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Query As String, ByVal ParamArray Valori() As Object) As IEnumerator(Of DataRow)
        Dim Comando As New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
        For Each Valore As Object In Valori
            Comando.Parameters.AddWithValue("?", Valore)
        Next
        Dim Tabella As New DataTable()
        Using Adattatore As New Odbc.OdbcDataAdapter(Comando)
            Adattatore.Fill(Tabella)
        End Using
        ' The rows are copied into a list, and the enumerator returned starts before the first
        ' row, so callers must call MoveNext before reading Current.
        Dim Righe As New List(Of DataRow)
        For Each Riga As DataRow In Tabella.Rows
            Righe.Add(Riga)
        Next
        Return DirectCast(Righe, IEnumerable(Of DataRow)).GetEnumerator()
    End Function

#Region "Funzioni/Stutture per la gestione dei SottoGruppi"

    ''' <summary>
    ''' Inserts one subgroup row in the caller's transaction and returns True only when exactly one
    ''' row was written. On any error it logs and returns False without rolling back, leaving commit
    ''' or rollback to whoever owns DBdataTran.
    ''' </summary>
    Public Function InserisciSottoGruppo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                      ByVal Codice As String, ByVal Descrizione As String,
                                      ByVal EscludiListaMov As Boolean, ByVal CategRae As String, ByVal TipologiaImballaggio As String, ByVal UtilizzaRAE As UtilizzaRae, ByVal TariffaDoganale As String,
                                      ByVal UsaDitta As Boolean, ByVal CodMacroSottoGruppo As String,
                                      ByVal CodONU As String) As Boolean
        Dim InsertProdotto As String = ""

        Try
            InsertProdotto = "INSERT INTO an_prod_stgr (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            InsertProdotto += "CODICE,DESCRIZIONE,ESCLUDILISTAMOV,UTILIZZARAE,CATEGRAE,TIPOLOGIAIMBALLAGGIO,TARIFFADOGANALE,USAASDR,CATEGADR,MACROSTGR,CODONU)"
            ' INUSE, USERINUSE and PRGINUSE start as 0, '' and ''. The two placeholders are
            ' PWUTENTE and PWPROGRAMMA, bound from Login.Utente and Login.ApplicazioneDelTab.
            InsertProdotto &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            ' With UsaDitta the row is tied to Login.Azienda through a placeholder; otherwise
            ' DITTA is written as '', so the row matches the DITTA='' branch of the lookup filters
            ' in this class for any company.
            If UsaDitta Then
                InsertProdotto &= "?,"
            Else
                InsertProdotto &= "'',"
            End If
            InsertProdotto &= "'',"
            InsertProdotto &= "?,"
            InsertProdotto &= "?,"
            ' EscludiListaMov and UtilizzaRAE are written into the SQL text as literals rather
            ' than bound, so they add no placeholder and need no matching parameter.
            InsertProdotto &= Utility.Convert_BooleanToInt(EscludiListaMov) & ","
            InsertProdotto &= UtilizzaRAE & ","
            InsertProdotto &= "?,"
            InsertProdotto &= "?,"
            InsertProdotto &= "?,"
            ' USAASDR is fixed at -1 and CATEGADR at ''; neither column has a method argument.
            InsertProdotto &= -1 & ",'',"
            InsertProdotto &= "?,"
            InsertProdotto &= "?)"

            Dim ComandoInsert As New Odbc.OdbcCommand(InsertProdotto, DBdata, DBdataTran)
            ' Binding order must mirror the placeholders: PWUTENTE, PWPROGRAMMA, optional DITTA,
            ' CODICE, DESCRIZIONE, CATEGRAE, TIPOLOGIAIMBALLAGGIO, TARIFFADOGANALE, MACROSTGR,
            ' CODONU. That is ten values with UsaDitta and nine without.
            ComandoInsert.Parameters.AddWithValue("?", Login.Utente)
            ComandoInsert.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            ' This condition must stay identical to the one that added the DITTA placeholder, or
            ' every later value shifts one column.
            If UsaDitta Then ComandoInsert.Parameters.AddWithValue("?", Login.Azienda)
            ' Arguments that are Nothing are replaced by "" before going through ValidateString.
            ComandoInsert.Parameters.AddWithValue("?", Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoInsert.Parameters.AddWithValue("?", Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoInsert.Parameters.AddWithValue("?", Utility.ValidateString(If(CategRae, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoInsert.Parameters.AddWithValue("?", Utility.ValidateString(If(TipologiaImballaggio, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoInsert.Parameters.AddWithValue("?", Utility.ValidateString(If(TariffaDoganale, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoInsert.Parameters.AddWithValue("?", Utility.ValidateString(If(CodMacroSottoGruppo, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoInsert.Parameters.AddWithValue("?", Utility.ValidateString(If(CodONU, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))

            ' Any count other than one, including zero, becomes an exception, so the single Catch
            ' logs it and the method returns False.
            If Not ComandoInsert.ExecuteNonQuery = 1 Then Throw New Exception("er_InserisciSottoGruppo")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString, runs the transactional overload inside
    ''' a new transaction and commits only if it returned True. The overload reports failure as
    ''' False instead of throwing, so the False is raised as an exception here to reach the rollback
    ''' in the Catch. The Finally closes the connection on every path.
    ''' </summary>
    Public Function ModificaSottoGruppo(ByVal Codice As String, ByVal Descrizione As String,
                                       ByVal EscludiListaMov As Boolean, ByVal CategRae As String, ByVal TipologiaImballaggio As String, ByVal UtilizzaRAE As UtilizzaRae, ByVal TariffaDoganale As String,
                                       ByVal CodMacroSottoGruppo As String, ByVal CodONU As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaSottoGruppo(DBData, DBDataTran, Codice, Descrizione, EscludiListaMov, CategRae, TipologiaImballaggio, UtilizzaRAE, TariffaDoganale, CodMacroSottoGruppo, CodONU) Then Throw New Exception("er_ModificaSottoGruppo")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State = ConnectionState.Open Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates the descriptive fields of an existing subgroup inside the caller's transaction;
    ''' CODICE, DITTA, STATO and the INUSE columns are left unchanged. It succeeds when at least one
    ''' row matched, so a code present both as a shared row and as a company row has both rows
    ''' rewritten with the same values.
    ''' </summary>
    Public Function ModificaSottoGruppo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                        ByVal Codice As String, ByVal Descrizione As String,
                                        ByVal EscludiListaMov As Boolean, ByVal CategRae As String, ByVal TipologiaImballaggio As String, ByVal UtilizzaRAE As UtilizzaRae, ByVal TariffaDoganale As String,
                                        ByVal CodMacroSottoGruppo As String, ByVal CodONU As String) As Boolean
        Try
            Dim UpdateProdotto As String = " UPDATE an_prod_stgr"
            UpdateProdotto &= " SET PWDATA=CURRENT_TIMESTAMP,"
            UpdateProdotto &= " PWUTENTE=?,"
            UpdateProdotto &= " PWPROGRAMMA=?,"
            UpdateProdotto &= " DESCRIZIONE=?,"
            ' As in the insert, these two values are literals in the SQL text and take no
            ' parameter.
            UpdateProdotto &= " ESCLUDILISTAMOV=" & Utility.Convert_BooleanToInt(EscludiListaMov) & ","
            UpdateProdotto &= " UTILIZZARAE=" & UtilizzaRAE & ","
            UpdateProdotto &= " CATEGRAE=?,"
            UpdateProdotto &= " TIPOLOGIAIMBALLAGGIO=?,"
            UpdateProdotto &= " TARIFFADOGANALE=?,"
            UpdateProdotto &= " MACROSTGR=?,"
            UpdateProdotto &= " CODONU=?"
            UpdateProdotto &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            UpdateProdotto &= " AND CODICE=?"

            Dim ComandoUpdate As New Odbc.OdbcCommand(UpdateProdotto, DBdata, DBdataTran)
            ' Ten values in placeholder order: the eight SET values, then Login.Azienda for the
            ' DITTA filter and the validated code for CODICE.
            ComandoUpdate.Parameters.AddWithValue("?", Login.Utente)
            ComandoUpdate.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            ComandoUpdate.Parameters.AddWithValue("?", Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoUpdate.Parameters.AddWithValue("?", Utility.ValidateString(If(CategRae, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoUpdate.Parameters.AddWithValue("?", Utility.ValidateString(If(TipologiaImballaggio, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoUpdate.Parameters.AddWithValue("?", Utility.ValidateString(If(TariffaDoganale, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoUpdate.Parameters.AddWithValue("?", Utility.ValidateString(If(CodMacroSottoGruppo, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoUpdate.Parameters.AddWithValue("?", Utility.ValidateString(If(CodONU, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoUpdate.Parameters.AddWithValue("?", Login.Azienda)
            ComandoUpdate.Parameters.AddWithValue("?", Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.StringaNumerica))

            ' Zero matched rows, for example an unknown code or a row belonging to another
            ' company, becomes an exception whose message carries the code; the method then logs
            ' it and returns False.
            If Not ComandoUpdate.ExecuteNonQuery > 0 Then Throw New Exception("ER_ModificaSottoGruppo_" & Codice)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a MacroSottogruppo from the row the enumerator points at, so the caller must already
    ''' have had MoveNext return True; otherwise Current holds no row and the read fails. Any
    ''' failure, such as a missing column or a value that can't be assigned to its member, is logged
    ''' and yields Nothing.
    ''' </summary>
    Public Function RiempiStrutturaMacroSottogruppo(ByVal RigheDati As IEnumerator(Of DataRow)) As MacroSottogruppo
        Try
            Return New MacroSottogruppo With {.Inuse = RigheDati.Current("INUSE"),
                                              .UserInuse = RigheDati.Current("USERINUSE"),
                                              .PrgInuse = RigheDati.Current("PRGINUSE"),
                                              .PWData = RigheDati.Current("PWDATA"),
                                              .PWUtente = RigheDati.Current("PWUTENTE"),
                                              .PWProgramma = RigheDati.Current("PWPROGRAMMA"),
                                              .Ditta = RigheDati.Current("DITTA"),
                                              .Stato = RigheDati.Current("STATO"),
                                              .Codice = RigheDati.Current("CODICE"),
                                              .Descrizione = RigheDati.Current("DESCRIZIONE")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection for a single lookup outside any transaction and closes it after the read.
    ''' </summary>
    Public Function RecuperaMacroSottogruppo(ByVal Codice As String) As MacroSottogruppo
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Output As MacroSottogruppo = RecuperaMacroSottogruppo(DBData, Nothing, Codice)
            DBData.Close()
            Return Output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' For callers holding an open connection but no transaction; passes Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function RecuperaMacroSottogruppo(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String) As MacroSottogruppo
        Try
            Return RecuperaMacroSottogruppo(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a macro-subgroup by code among shared rows and those of Login.Azienda. Each
    ''' matching row overwrites OutPut, so with both a shared and a company row the one returned
    ''' last by the database wins. With no match, an empty New MacroSottogruppo is returned, while
    ''' Nothing means an error was logged.
    ''' </summary>
    Public Function RecuperaMacroSottogruppo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String) As MacroSottogruppo
        Try
            Dim OutPut As New MacroSottogruppo
            Dim Where As String = "SELECT * FROM an_prod_macstgr WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICE=?"
            ' Login.Azienda fills the DITTA placeholder and the validated code fills the CODICE
            ' one, in the order they appear in the query.
            Dim RigheDati As IEnumerator(Of DataRow) = GetIEnumeratorParametri(DBdata, DBdataTran, Where, Login.Azienda, Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Where)
            While RigheDati.MoveNext()
                OutPut = RiempiStrutturaMacroSottogruppo(RigheDati)
            End While
            Return OutPut
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and resolves a subgroup code to its macro-subgroup without a
    ''' transaction.
    ''' </summary>
    Public Function RecuperaMacroSottoGruppoDaSottoGruppo(ByVal CodiceSottogruppo As String) As MacroSottogruppo
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Output As MacroSottogruppo = RecuperaMacroSottoGruppoDaSottoGruppo(DBData, Nothing, CodiceSottogruppo)
            DBData.Close()
            Return Output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same lookup on a caller's open connection, passing Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaMacroSottoGruppoDaSottoGruppo(ByRef DBData As Odbc.OdbcConnection, ByVal CodiceSottogruppo As String) As MacroSottogruppo
        Try
            Return RecuperaMacroSottoGruppoDaSottoGruppo(DBData, Nothing, CodiceSottogruppo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves a subgroup to its macro-subgroup in one query: the inner SELECT on vl_prod_stgr
    ''' yields the MACROSTGR values of subgroup rows with that code, and the outer SELECT returns
    ''' the an_prod_macstgr rows with those codes. For example, subgroup "S1" whose MACROSTGR is
    ''' "M2" returns macro-subgroup "M2"; an unmatched MACROSTGR leaves the default empty structure.
    ''' </summary>
    Public Function RecuperaMacroSottoGruppoDaSottoGruppo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceSottogruppo As String) As MacroSottogruppo
        Try
            Dim OutPut As New MacroSottogruppo
            Dim Where As String = "SELECT * FROM an_prod_macstgr WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Where &= " AND CODICE IN ("
            Where &= " SELECT MACROSTGR FROM vl_prod_stgr WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            Where &= " AND CODICE=?"
            Where &= ")"
            ' The company code is passed twice because the outer and inner queries each carry a
            ' DITTA placeholder, and both come before the subgroup code in the text.
            Dim RigheDati As IEnumerator(Of DataRow) = GetIEnumeratorParametri(DBdata, DBdataTran, Where, Login.Azienda, Login.Azienda, Utility.ValidateString(If(CodiceSottogruppo, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Where)
            ' As in the direct lookup, the last row read wins, so several matching macro-subgroups
            ' collapse to one result.
            While RigheDati.MoveNext()
                OutPut = RiempiStrutturaMacroSottogruppo(RigheDati)
            End While
            Return OutPut
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and a transaction, inserts through the transactional overload and commits
    ''' only on success. A False from the overload is raised as an exception, so the Catch rolls
    ''' back and returns False.
    ''' </summary>
    Public Function InserisciMacroSottoGruppo(ByVal Codice As String, ByVal Descrizione As String, ByVal UsaDitta As Boolean) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not InserisciMacroSottoGruppo(DBData, DBDataTran, Codice, Descrizione, UsaDitta) Then Throw New Exception("er_InserisciMacroSottoGruppo")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State = ConnectionState.Open Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one macro-subgroup row in the caller's transaction, with the same fixed INUSE,
    ''' USERINUSE, PRGINUSE and STATO values as the subgroup insert. DITTA is either bound to
    ''' Login.Azienda or written as ''. After logging, it returns False unless exactly one row is
    ''' affected, and leaves rollback to the transaction's owner.
    ''' </summary>
    Public Function InserisciMacroSottoGruppo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal UsaDitta As Boolean) As Boolean
        Dim InsertProdotto As String = ""

        Try
            InsertProdotto = "INSERT INTO an_prod_macstgr (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE)"
            InsertProdotto &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            If UsaDitta Then
                InsertProdotto &= "?,"
            Else
                InsertProdotto &= "'',"
            End If
            InsertProdotto &= "'',"
            InsertProdotto &= "?,"
            InsertProdotto &= "?)"

            Dim ComandoInsert As New Odbc.OdbcCommand(InsertProdotto, DBdata, DBdataTran)
            ' Bind order: PWUTENTE, PWPROGRAMMA, DITTA only when UsaDitta, then CODICE and
            ' DESCRIZIONE. The UsaDitta test here must match the one that built the text.
            ComandoInsert.Parameters.AddWithValue("?", Login.Utente)
            ComandoInsert.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            If UsaDitta Then ComandoInsert.Parameters.AddWithValue("?", Login.Azienda)
            ComandoInsert.Parameters.AddWithValue("?", Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoInsert.Parameters.AddWithValue("?", Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))

            If ComandoInsert.ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_an_prod_macstgr")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same open, begin, commit-or-rollback and close sequence as the other
    ''' transactional wrappers.
    ''' </summary>
    Public Function ModificaMacroSottoGruppo(ByVal Codice As String, ByVal Descrizione As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaMacroSottoGruppo(DBData, DBDataTran, Codice, Descrizione) Then Throw New Exception("er_ModificaMacroSottoGruppo")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State = ConnectionState.Open Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Changes only the description and audit columns of a macro-subgroup. Unlike the subgroup
    ''' update, it requires exactly one affected row. A code present both as a shared row and as a
    ''' company row therefore updates two rows and returns False, which makes the wrapper roll the
    ''' change back.
    ''' </summary>
    Public Function ModificaMacroSottoGruppo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String) As Boolean
        Try
            Dim UpdateProdotto As String = " UPDATE an_prod_macstgr"
            UpdateProdotto &= " SET PWDATA=CURRENT_TIMESTAMP,"
            UpdateProdotto &= " PWUTENTE=?,"
            UpdateProdotto &= " PWPROGRAMMA=?,"
            UpdateProdotto &= " DESCRIZIONE=?"
            UpdateProdotto &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            UpdateProdotto &= " AND CODICE=?"
            Dim ComandoUpdate As New Odbc.OdbcCommand(UpdateProdotto, DBdata, DBdataTran)
            ' Five values in placeholder order: PWUTENTE, PWPROGRAMMA and DESCRIZIONE, then
            ' Login.Azienda and the validated code for the WHERE clause.
            ComandoUpdate.Parameters.AddWithValue("?", Login.Utente)
            ComandoUpdate.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            ComandoUpdate.Parameters.AddWithValue("?", Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoUpdate.Parameters.AddWithValue("?", Login.Azienda)
            ComandoUpdate.Parameters.AddWithValue("?", Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.StringaNumerica))
            If ComandoUpdate.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaMacroSottoGruppo_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Funzioni/Strutture per la gestione dei Gruppi"

    ''' <summary>
    ''' Maps only CODICE, DESCRIZIONE and TARIFFADOGANALE, the last going into CodTarifDogana. It
    ''' needs a prior successful MoveNext and returns Nothing, after logging, if a column is missing
    ''' or can't be assigned.
    ''' </summary>
    Public Function RiempiStrutturaGruppo(ByVal RigheDati As IEnumerator(Of DataRow)) As Gruppo
        Try
            Return New Gruppo With {.Codice = RigheDati.Current("CODICE"),
                                    .Descrizione = RigheDati.Current("DESCRIZIONE"),
                                    .CodTarifDogana = RigheDati.Current("TARIFFADOGANALE")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for one group lookup and closes it after the read.
    ''' </summary>
    Public Function RecuperaGruppo(ByVal Codice As String) As Gruppo
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Output As Gruppo = RecuperaGruppo(DBData, Nothing, Codice)
            DBData.Close()
            Return Output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' For callers with an open connection and no transaction; passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaGruppo(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String) As Gruppo
        Try
            Return RecuperaGruppo(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as the macro-subgroup lookup, against an_prod_grup: the last matching row wins,
    ''' no match gives an empty Gruppo, and Nothing signals a logged error.
    ''' </summary>
    Public Function RecuperaGruppo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String) As Gruppo
        Try
            Dim OutPut As New Gruppo
            Dim Where As String = "SELECT * FROM an_prod_grup WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CODICE=?"
            Dim RigheDati As IEnumerator(Of DataRow) = GetIEnumeratorParametri(DBdata, DBdataTran, Where, Login.Azienda, Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Where)
            While RigheDati.MoveNext()
                OutPut = RiempiStrutturaGruppo(RigheDati)
            End While
            Return OutPut
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads every group visible to Login.Azienda on a new connection. The Finally closes the
    ''' connection whenever it is not already Closed, including after a failure.
    ''' </summary>
    Public Function RecuperaListaGruppi() As Dictionary(Of String, Gruppo)
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Output As Dictionary(Of String, Gruppo) = RecuperaListaGruppi(DBData, Nothing)
            DBData.Close()
            Return Output
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers with an open connection and no transaction.
    ''' </summary>
    Public Function RecuperaListaGruppi(ByRef DBdata As Odbc.OdbcConnection) As Dictionary(Of String, Gruppo)
        Try
            Return RecuperaListaGruppi(DBdata, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the visible groups keyed by CODICE, with Login.Azienda in the single placeholder. No
    ''' rows give an empty dictionary, while Nothing means an error was logged.
    ''' </summary>
    Public Function RecuperaListaGruppi(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Dictionary(Of String, Gruppo)
        Try
            Dim OutPut As New Dictionary(Of String, Gruppo)
            Dim Where As String = "SELECT * FROM an_prod_grup WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Dim RigheDati As IEnumerator(Of DataRow) = GetIEnumeratorParametri(DBData, DBDataTran, Where, Login.Azienda)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Where)

            ' Shared "G1" followed by company "G1" keeps the company row, because its DITTA equals
            ' Login.Azienda. Company "G1" followed by shared "G1" also keeps the company row,
            ' because the key already exists and '' differs from the company. Convert.ToString
            ' turns a NULL DITTA into "", so NULL rows behave like '' rows.
            While RigheDati.MoveNext()
                ' If a code exists both as a shared row and as a company row, the company row
                ' is kept.
                If Not OutPut.ContainsKey(RigheDati.Current("CODICE")) OrElse Convert.ToString(RigheDati.Current("DITTA")) = Login.Azienda & "" Then
                    OutPut(RigheDati.Current("CODICE")) = RiempiStrutturaGruppo(RigheDati)
                End If
            End While

            Return OutPut
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and a transaction, inserts through the transactional overload, and
    ''' commits only when it returns True; otherwise it rolls back.
    ''' </summary>
    Public Function InserisciGruppo(ByVal Codice As String, ByVal Descrizione As String, ByVal TariffaDoganale As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not InserisciGruppo(DBData, DBDataTran, Codice, Descrizione, TariffaDoganale) Then Throw New Exception("er_InserisciGruppo")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State = ConnectionState.Open Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one group row in the caller's transaction. Unlike the other two inserts there is no
    ''' UsaDitta choice: DITTA is always bound to Login.Azienda, so the row matches only lookups run
    ''' under that company. After logging, it returns False unless exactly one row is inserted.
    ''' </summary>
    Public Function InserisciGruppo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal TariffaDoganale As String) As Boolean
        Dim InsertProdotto As String = ""

        Try
            InsertProdotto = "INSERT INTO an_prod_grup (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,TARIFFADOGANALE)VALUES"
            InsertProdotto &= "(0,'','',CURRENT_TIMESTAMP,?,?,"
            InsertProdotto &= "?,'',"
            InsertProdotto &= "?,"
            InsertProdotto &= "?,"
            InsertProdotto &= "?)"

            Dim ComandoInsert As New Odbc.OdbcCommand(InsertProdotto, DBdata, DBdataTran)
            ' Six values in placeholder order: PWUTENTE, PWPROGRAMMA, DITTA, CODICE, DESCRIZIONE,
            ' TARIFFADOGANALE.
            ComandoInsert.Parameters.AddWithValue("?", Login.Utente)
            ComandoInsert.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            ComandoInsert.Parameters.AddWithValue("?", Login.Azienda)
            ComandoInsert.Parameters.AddWithValue("?", Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoInsert.Parameters.AddWithValue("?", Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))
            ComandoInsert.Parameters.AddWithValue("?", Utility.ValidateString(If(TariffaDoganale, ""), TelnoVan.TelnoVan.MatchType.StringaNumerica))

            If ComandoInsert.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciGruppo")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
