' Creates, updates and deletes balance-sheet index records (an_indicidibilancio), plus display
' models (an_indicidibilancio_modelli) and their columns (an_indicidibilancio_colonne). Each
' operation comes as a pair of overloads. The outer overload opens a connection from
' Login.DBAziendaString, begins a transaction and calls the inner overload. It commits if that
' call succeeds and rolls back if it fails. The inner overload builds the SQL and runs it on the
' caller's connection and transaction without committing, logging any error and reporting it as
' False or -1 rather than throwing, so a caller can group several inner calls in one transaction.
' Every written row is stamped with the time, Login.Utente and Login.ApplicazioneDelTab, and rows
' are scoped by the DITTA company column.
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports System.Text.RegularExpressions
Imports TelnoVan

Partial Public Class FunzioniAnagraficheCoge

    ''' <summary>
    ''' Updates one index in its own transaction and returns True only after the commit. Any failure
    ''' is logged and returns False, and nothing is left half-written because the whole update is
    ''' rolled back.
    ''' </summary>
    Public Function ModificaIndiceBilancio(ByVal Codice As String, _
                                           ByVal Descrizione As String, _
                                           ByVal DescLunga As String, _
                                           ByVal Formula As String, _
                                           ByVal Formato As FormatoVisibilita, _
                                           ByVal Spiegazione As String, _
                                           ByVal CampoPer As String, _
                                           ByVal Negativo As Boolean, _
                                           ByVal ValorzConto As FunzioniCashflow.LettConto, _
                                           ByVal LivelloRiclassificato As Integer, _
                                           ByVal TipoCalcolo As TipoCalcoloIndice, _
                                           ByVal SegnoRecord As FunzioniContabilita.SegnoRecord, _
                                           ByVal SegnoRecordDest As FunzioniContabilita.SegnoRecord, _
                                           ByVal CausCont As String, _
                                           ByVal CausContDest As String, _
                                           ByVal VociDiCosto As List(Of String), _
                                           ByVal CentriDiCosto As List(Of String), _
                                           ByVal DataDaUtil As String) As Boolean
        Dim DBData As New OdbcConnection()
        ' DBDataTran starts as Nothing so the catch block can tell whether BeginTransaction was
        ' reached; if Open fails, no rollback is attempted on a transaction that never existed.
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' The inner overload swallows its own errors and returns False, so its result must be
            ' checked here rather than relying on an exception.
            If ModificaIndiceBilancio(DBData, _
                                      DBDataTran, _
                                      Codice, _
                                      Descrizione, _
                                      DescLunga, _
                                      Formula, _
                                      Formato, _
                                      Spiegazione, _
                                      CampoPer, _
                                      Negativo, _
                                      ValorzConto, _
                                      LivelloRiclassificato, _
                                      TipoCalcolo, _
                                      SegnoRecord, _
                                      SegnoRecordDest, _
                                      CausCont, _
                                      CausContDest, _
                                      VociDiCosto, _
                                      CentriDiCosto, _
                                      DataDaUtil) = False Then
                ' Turning a False result into an exception sends inner failures through the same
                ' catch path as thrown errors, so both cases get logged and rolled back the same
                ' way.
                Throw New Exception("er_ModificaIndiceBilancio_" & Codice)
            End If

            ' The commit must come before the close. The Finally block only closes connections the
            ' earlier paths left open, such as after a rollback in the catch block.
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' Finally runs after the Return in both the Try and the Catch, so this check covers
            ' every exit path.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Updates all editable columns of the index whose CODICE matches, inside the caller's
    ''' transaction, and does not commit. The WHERE clause matches rows whose DITTA is null, empty
    ''' or the current company, so an index shared by all companies can be edited as well as a
    ''' company-specific one. The update must touch exactly one row. If no row matches, or the same
    ''' code exists both as a shared row and as a company row, the exception is logged and False is
    ''' returned.
    ''' </summary>
    Public Function ModificaIndiceBilancio(ByRef DBData As OdbcConnection, _
                                           ByRef DBDataTran As OdbcTransaction, _
                                           ByVal Codice As String, _
                                           ByVal Descrizione As String, _
                                           ByVal DescLunga As String, _
                                           ByVal Formula As String, _
                                           ByVal Formato As FormatoVisibilita, _
                                           ByVal Spiegazione As String, _
                                           ByVal CampoPer As String, _
                                           ByVal Negativo As Boolean, _
                                           ByVal ValorzConto As FunzioniCashflow.LettConto, _
                                           ByVal LivelloRiclassificato As Integer, _
                                           ByVal TipoCalcolo As TipoCalcoloIndice, _
                                           ByVal SegnoRecord As FunzioniContabilita.SegnoRecord, _
                                           ByVal SegnoRecordDest As FunzioniContabilita.SegnoRecord, _
                                           ByVal CausCont As String, _
                                           ByVal CausContDest As String, _
                                           ByVal VociDiCosto As List(Of String), _
                                           ByVal CentriDiCosto As List(Of String), _
                                           ByVal DataDaUtil As String) As Boolean
        Try
            Dim StrSQL As String = "UPDATE an_indicidibilancio"
            ' The audit columns PWDATA, PWUTENTE and PWPROGRAMMA are refreshed on every update,
            ' whichever fields actually changed.
            StrSQL &= " SET PWDATA= CURRENT_TIMESTAMP,"
            StrSQL &= " PWUTENTE= '" & Login.Utente & "',"
            StrSQL &= " PWPROGRAMMA= '" & Login.ApplicazioneDelTab & "',"
            ' Concatenating with an empty string turns a Nothing argument into "" before
            ' validation, so a null description is stored as an empty string rather than reaching
            ' ValidateString as Nothing.
            StrSQL &= " DESCRIZIONE= '" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            StrSQL &= " DESCLUNGA= '" & Utility.ValidateString(DescLunga & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            StrSQL &= " FORMULA= '" & Utility.ValidateString(Formula & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' FORMATO is written without quotes, so Formato must render as a numeric literal once
            ' concatenated and validated.
            StrSQL &= " FORMATO= " & Utility.ValidateString(Formato & "", TelnoVan.TelnoVan.MatchType.Stringa) & ","
            ' SPIEGAZIONE is validated with the Testo match type, while the other text columns in
            ' this statement use Stringa.
            StrSQL &= " SPIEGAZIONE= '" & Utility.ValidateString(Spiegazione & "", TelnoVan.TelnoVan.MatchType.Testo) & "',"
            ' The Boolean is stored as an integer column through Convert_BooleanToInt rather than
            ' as a database boolean.
            StrSQL &= " NEGATIVO= " & Utility.Convert_BooleanToInt(Negativo) & ","
            StrSQL &= " CAMPOPER= '" & Utility.ValidateString(CampoPer & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' The ValorzConto argument is stored in the CALCOLAEXTRA column. ValorzConto,
            ' TipoCalcolo and the two SegnoRecord values are concatenated unquoted, so each must
            ' render as a number.
            StrSQL &= " CALCOLAEXTRA = " & ValorzConto & ","
            StrSQL &= " LIVELLORICLASSIFICATO = " & LivelloRiclassificato & ","
            StrSQL &= " TIPOCALCOLO = " & TipoCalcolo & ","
            StrSQL &= " SEGNORECORD=" & SegnoRecord & ","
            StrSQL &= " SEGNORECORDDEST=" & SegnoRecordDest & ","
            StrSQL &= " CAUSCONT= '" & Utility.ValidateString(CausCont & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            StrSQL &= " CAUSCONTDEST= '" & Utility.ValidateString(CausContDest & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' These two columns are ODBC positional placeholders. ODBC binds by position, not by
            ' parameter name, so the AddWithValue calls below must stay in the same order as these
            ' question marks.
            StrSQL &= " VOCEDICOSTO= ?,"
            StrSQL &= " CENTRODICOSTO= ?,"
            StrSQL &= " DATADAUTIL='" & Utility.ValidateString(DataDaUtil & "", TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            ' Only Codice selects the row. The code is not trimmed here, unlike in the delete
            ' path, so a code with trailing spaces will not match a stored trimmed code.
            StrSQL &= " WHERE CODICE = '" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            StrSQL &= " AND (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"

            Dim DBCommand As New OdbcCommand(StrSQL, DBData, DBDataTran)
            ' Each list is stored as one comma-separated string. For example, {"A01","B02"}
            ' becomes "A01,B02", and an empty list becomes "". A Nothing list makes String.Join
            ' throw, which is caught and reported as False.
            DBCommand.Parameters.AddWithValue("@VOCEDICOSTO", String.Join(",", VociDiCosto))
            DBCommand.Parameters.AddWithValue("@CENTRODICOSTO", String.Join(",", CentriDiCosto))
            ' Exactly one affected row is the only success case. Zero or several rows both raise
            ' an exception, and the outer overload then rolls back.
            If DBCommand.ExecuteNonQuery = 1 Then
            Else
                Throw New Exception("er_UPDATE an_indicidibilancio")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one new index in its own transaction, using the same open, call, commit or rollback
    ''' pattern as the update. It returns True only after the commit and False after logging any
    ''' failure.
    ''' </summary>
    Public Function InserisciIndiceBilancio(ByVal Codice As String, _
                                            ByVal Descrizione As String, _
                                            ByVal DescLunga As String, _
                                            ByVal Formula As String, _
                                            ByVal Formato As FormatoVisibilita, _
                                            ByVal Spiegazione As String, _
                                            ByVal CampoPer As String, _
                                            ByVal Negativo As Boolean, _
                                            ByVal ValorzConto As FunzioniCashflow.LettConto, _
                                            ByVal LivelloRiclassificato As Integer, _
                                            ByVal TipoCalcolo As TipoCalcoloIndice, _
                                            ByVal SegnoRecord As FunzioniContabilita.SegnoRecord, _
                                            ByVal SegnoRecordDest As FunzioniContabilita.SegnoRecord, _
                                            ByVal CausCont As String, _
                                            ByVal CausContDest As String, _
                                            ByVal VociDiCosto As List(Of String), _
                                            ByVal CentriDiCosto As List(Of String), _
                                            ByVal DataDaUtil As String) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction wraps the code checks and the INSERT performed by the inner
            ' overload, so a failed insert leaves no partial row behind.
            DBDataTran = DBData.BeginTransaction()

            If InserisciIndiceBilancio(DBData, _
                                       DBDataTran, _
                                       Codice, _
                                       Descrizione, _
                                       DescLunga, _
                                       Formula, _
                                       Formato, _
                                       Spiegazione, _
                                       CampoPer, _
                                       Negativo, _
                                       ValorzConto, _
                                       LivelloRiclassificato, _
                                       TipoCalcolo, _
                                       SegnoRecord, _
                                       SegnoRecordDest, _
                                       CausCont, _
                                       CausContDest, _
                                       VociDiCosto, _
                                       CentriDiCosto, _
                                       DataDaUtil) = False Then
                Throw New Exception("er_InserisciModVisIndici")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new index inside the caller's transaction after two checks: the code must not
    ''' already exist and must match RegexCodiceIndice. The existence check runs first, so a used
    ''' code is reported as already used even if it also fails the pattern. The new row always
    ''' belongs to the current company (DITTA = Login.Azienda) and is marked MODIFICABILE = 1.
    ''' Exactly one row must be inserted, otherwise False is returned after logging.
    ''' </summary>
    Public Function InserisciIndiceBilancio(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                            ByVal Codice As String, _
                                            ByVal Descrizione As String, _
                                            ByVal DescLunga As String, _
                                            ByVal Formula As String, _
                                            ByVal Formato As FormatoVisibilita, _
                                            ByVal Spiegazione As String, _
                                            ByVal CampoPer As String, _
                                            ByVal Negativo As Boolean, _
                                            ByVal ValorzConto As FunzioniCashflow.LettConto, _
                                            ByVal LivelloRiclassificato As Integer, _
                                            ByVal TipoCalcolo As TipoCalcoloIndice, _
                                            ByVal SegnoRecord As FunzioniContabilita.SegnoRecord, _
                                            ByVal SegnoRecordDest As FunzioniContabilita.SegnoRecord, _
                                            ByVal CausCont As String, _
                                            ByVal CausContDest As String, _
                                            ByVal VociDiCosto As List(Of String), _
                                            ByVal CentriDiCosto As List(Of String), _
                                            ByVal DataDaUtil As String) As Boolean
        Try
            ' ControllaEsistenzaCodice receives only the code, not this connection or transaction.
            If ControllaEsistenzaCodice(Codice) Then Throw New Exception("er_inserisciindicebilancio_codiceusato")
            If Not RegexCodiceIndice.IsMatch(Codice) Then Throw New Exception("er_inserisciindicebilancio_codicenonvalido")

            Dim StrSQL As String
            ' The VALUES list below must keep the same order as this column list. CALCOLAEXTRA
            ' receives ValorzConto, and the INUSE, USERINUSE, PRGINUSE and STATO columns start as
            ' 0 or empty strings.
            StrSQL = "INSERT INTO an_indicidibilancio (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,DESCLUNGA,FORMULA,FORMATO,MODIFICABILE,SPIEGAZIONE,CAMPOPER,NEGATIVO,CALCOLAEXTRA,LIVELLORICLASSIFICATO, TIPOCALCOLO,SEGNORECORD,SEGNORECORDDEST,CAUSCONT,CAUSCONTDEST,VOCEDICOSTO,CENTRODICOSTO,DATADAUTIL)"
            ' Unlike the update, only DataDaUtil is concatenated with "" before validation, so how
            ' a Nothing argument is stored for the other text fields depends on ValidateString.
            StrSQL += " VALUES (0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','','" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            StrSQL += "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Stringa) & "','" & Utility.ValidateString(DescLunga, TelnoVan.TelnoVan.MatchType.Stringa) & "','" & Utility.ValidateString(Formula, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' Formato, Negativo, ValorzConto, LivelloRiclassificato, TipoCalcolo and both
            ' SegnoRecord values go in unquoted, in the same order as FORMATO through
            ' SEGNORECORDDEST in the column list. The literal 1 between them fills MODIFICABILE.
            StrSQL += Formato & ",1,'" & Utility.ValidateString(Spiegazione, TelnoVan.TelnoVan.MatchType.Testo) & "','" & Utility.ValidateString(CampoPer, TelnoVan.TelnoVan.MatchType.Stringa) & "'," & Utility.Convert_BooleanToInt(Negativo) & "," & ValorzConto & "," & LivelloRiclassificato & "," & TipoCalcolo & "," & SegnoRecord & "," & SegnoRecordDest & ","
            StrSQL += "'" & Utility.ValidateString(CausCont, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            StrSQL += "'" & Utility.ValidateString(CausContDest, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' These two placeholders are bound by position to the cost item and cost centre
            ' parameters added below, in that order.
            StrSQL += "?,"
            StrSQL += "?,'" & Utility.ValidateString(DataDaUtil & "", TelnoVan.TelnoVan.MatchType.Stringa) & "')"

            Dim DBCommand As New OdbcCommand(StrSQL, DBData, DBDataTran)
            ' The lists are joined with commas just as in the update, so both write paths store
            ' the same string format for the same input.
            DBCommand.Parameters.AddWithValue("@VOCEDICOSTO", String.Join(",", VociDiCosto))
            DBCommand.Parameters.AddWithValue("@CENTRODICOSTO", String.Join(",", CentriDiCosto))
            If DBCommand.ExecuteNonQuery = 1 Then
            Else
                Throw New Exception("er_INSERT an_indicidibilancio")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one index in its own transaction. The row and its account references are removed
    ''' together or not at all.
    ''' </summary>
    Public Function EliminaIndiceBilancio(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If EliminaIndiceBilancio(DBData, DBDataTran, Codice) = False Then
                Throw New Exception("er_EliminaIndiceBilancio_" & Codice)
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes the index row and then its references to accounts, both on the caller's connection
    ''' and transaction, so a failure in the second step lets the outer overload roll back the
    ''' first. The delete must remove exactly one row. Because it is scoped like the update (shared
    ''' rows or the current company), a code present both as a shared and as a company row counts as
    ''' a failure.
    ''' </summary>
    Public Function EliminaIndiceBilancio(ByRef DBData As OdbcConnection, _
                                          ByRef DBDataTran As OdbcTransaction, _
                                          ByVal Codice As String) As Boolean
        Try
            Dim Filtro As New StringCollection
            ' The two conditions are passed to Utility.DeleteRecord as the row filter: the company
            ' scope, and the code with surrounding spaces trimmed.
            Filtro.Add("(DITTA Is NULL Or DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            Filtro.Add("CODICE = '" & Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "'")

            ' DeleteRecord's return value is compared with 1, so a missing code stops the method
            ' before the account references are touched.
            If Utility.DeleteRecord(DBData, DBDataTran, "an_indicidibilancio", Filtro, True) <> 1 Then Throw New Exception("er_EliminaIndiceBilancio_" & Codice)

            ' An empty account and the Generico type are passed with the index code to
            ' EliminaRifIndiceAConto, which removes the rows linking this index to accounts. A
            ' False result aborts the whole delete through the exception.
            If EliminaRifIndiceAConto(DBData, DBDataTran, "", FunzioniAnagraficheCoge.TipologiaContoGeRiep.Generico, Codice) = False Then Throw New Exception("er_EliminaRifIndiceAConto_" & Codice)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a display model in its own transaction and returns its new key. It returns -1 on any
    ''' failure, after logging and rolling back.
    ''' </summary>
    Public Function InserisciModVisIndici(ByVal Descrizione As String, _
                              ByVal Utenti As String, _
                              ByVal Gruppi As String, _
                              ByVal DefaultMostraMese As Boolean, _
                              ByVal DefaultNascondiPercConfr As Boolean, _
                              ByVal MostraSuDesktop As Boolean, _
                              ByVal NascondiModVisualizza As Boolean, _
                              ByVal SimulaAmmo As Boolean, _
                              ByVal SimulaRatRis As Boolean) As Integer
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            Dim Chiave As Integer = InserisciModVisIndici(DBData, DBDataTran, _
                                        Descrizione, Utenti, Gruppi, _
                                        DefaultMostraMese, _
                                        DefaultNascondiPercConfr, _
                                        MostraSuDesktop, _
                                        NascondiModVisualizza, _
                                        SimulaAmmo, _
                                        SimulaRatRis)
            ' The inner overload signals failure with -1, so any key that is not positive is
            ' treated as a failure and forces the rollback.
            If Chiave <= 0 Then Throw New Exception("er_InserisciModVisIndici")

            DBDataTran.Commit()
            DBData.Close()
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Creates a display model row inside the caller's transaction and returns its key, or -1 after
    ''' logging an error. The key is the current maximum CHIAVE over the whole table plus one,
    ''' whatever the company. For example, with existing keys 3 and 7 the new key is 8, and on an
    ''' empty table COALESCE gives 0 + 1 = 1. Reading the maximum and inserting inside the same
    ''' transaction ties the two steps together, but the key is still computed by the caller rather
    ''' than by the database.
    ''' </summary>
    Public Function InserisciModVisIndici(ByRef DBData As OdbcConnection, _
                                          ByRef DBDataTran As OdbcTransaction, _
                                          ByVal Descrizione As String, _
                                          ByVal Utenti As String, _
                                          ByVal Gruppi As String, _
                                          ByVal DefaultMostraMese As Boolean, _
                                          ByVal DefaultNascondiPercConfr As Boolean, _
                                          ByVal MostraSuDesktop As Boolean, _
                                          ByVal NascondiModVisualizza As Boolean, _
                                          ByVal SimulaAmmo As Boolean, _
                                          ByVal SimulaRatRis As Boolean) As Integer
        Try
            ' The initial value of 1 is always replaced by the query result below.
            Dim Chiave As Integer = 1
            Dim strSql As String = "SELECT COALESCE(MAX(CHIAVE), 0) + 1 FROM an_indicidibilancio_modelli"
            ' ExecuteScalar returns an Object, which is converted to Integer on assignment to
            ' Chiave.
            Chiave = New OdbcCommand(strSql, DBData, DBDataTran).ExecuteScalar()

            strSql = "INSERT INTO an_indicidibilancio_modelli (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,DESCRIZIONE,UTENTIABILITATI,"
            strSql &= "GRUPPIABILITATI,DEFAULTMOSTRAMESE,DEFAULTNASCONDICONFR,MOSTRASUDESKTOP,NASCONDIMODVISUALIZZA,SIMULAAMMO,SIMULARATRIS)"
            ' The model belongs to the current company, and the key computed above is written
            ' explicitly into CHIAVE.
            strSql &= " VALUES (0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "',''," & Chiave & ","
            ' Utenti and Gruppi are stored as single validated strings in UTENTIABILITATI and
            ' GRUPPIABILITATI. Any list format inside them is decided by the caller.
            strSql &= "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Stringa) & "','" & Utility.ValidateString(Utenti, TelnoVan.TelnoVan.MatchType.Stringa)
            strSql &= "','" & Utility.ValidateString(Gruppi, TelnoVan.TelnoVan.MatchType.Stringa) & "'," & Utility.Convert_BooleanToInt(DefaultMostraMese)
            ' The six flags follow the column order DEFAULTMOSTRAMESE, DEFAULTNASCONDICONFR,
            ' MOSTRASUDESKTOP, NASCONDIMODVISUALIZZA, SIMULAAMMO, SIMULARATRIS, each stored as an
            ' integer.
            strSql &= "," & Utility.Convert_BooleanToInt(DefaultNascondiPercConfr) & "," & Utility.Convert_BooleanToInt(MostraSuDesktop)
            strSql &= "," & Utility.Convert_BooleanToInt(NascondiModVisualizza)
            strSql &= "," & Utility.Convert_BooleanToInt(SimulaAmmo)
            strSql &= "," & Utility.Convert_BooleanToInt(SimulaRatRis) & ")"

            Dim DBCommand As New OdbcCommand(strSql, DBData, DBDataTran)
            If DBCommand.ExecuteNonQuery = 1 Then
            Else
                Throw New Exception("er_INSERT an_indicidibilancio_modelli")
            End If

            ' The key is returned only after exactly one row was inserted, so callers can use it
            ' straight away to add columns to the model.
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Adds one column to a display model in its own transaction and returns the new column key. It
    ''' returns -1 on any failure, after rolling back.
    ''' </summary>
    Public Function InserisciColonnaModVisIndici(ByVal ChiaveModello As Integer, ByVal Descrizione As String, ByVal Indici As String) As Integer
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            Dim Chiave As Integer = InserisciColonnaModVisIndici(DBData, DBDataTran, ChiaveModello, Descrizione, Indici)
            ' As with models, a key that is not positive means the inner insert failed, and the
            ' transaction is rolled back.
            If Chiave <= 0 Then Throw New Exception("er_InserisciColonnaModVisIndici")

            DBDataTran.Commit()
            DBData.Close()
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Adds a column to the model ChiaveModello inside the caller's transaction. Two values are
    ''' computed first. CHIAVE is the table-wide maximum plus one. ORDINE is the maximum within that
    ''' model plus one, so the new column goes last: a model whose columns have ORDINE 1, 2 and 3
    ''' gets 4, and a model with no columns gets 1. Returns the new key, or -1 after logging.
    ''' </summary>
    Public Function InserisciColonnaModVisIndici(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                                 ByVal ChiaveModello As Integer, _
                                                 ByVal Descrizione As String, _
                                                 ByVal Indici As String) As Integer
        Try
            Dim Chiave As Integer = 1
            Dim Ordine As Integer = 1
            Dim strSql As String = "SELECT COALESCE(MAX(CHIAVE), 0) + 1 FROM an_indicidibilancio_colonne"
            Chiave = New OdbcCommand(strSql, DBData, DBDataTran).ExecuteScalar()
            ' The ORDINE maximum is filtered only by CHIAVEMODELLO, so columns of other models do
            ' not affect this model's numbering.
            strSql = "SELECT COALESCE(MAX(ORDINE), 0) + 1 FROM an_indicidibilancio_colonne WHERE CHIAVEMODELLO = " & ChiaveModello
            ' As with the key, the initial 1 is replaced by the query result, which COALESCE
            ' guarantees is at least 1.
            Ordine = New OdbcCommand(strSql, DBData, DBDataTran).ExecuteScalar()

            strSql = "INSERT INTO an_indicidibilancio_colonne (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEMODELLO,DESCRIZIONE,INDICI,ORDINE)"
            ' CHIAVEMODELLO is written as given, with no check here that the model exists.
            strSql &= " VALUES (0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "',''," & Chiave & "," & ChiaveModello & ","
            strSql &= "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Stringa)
            ' Indici is stored as one validated string, so the caller decides how several indices
            ' are encoded in it.
            strSql &= "','" & Utility.ValidateString(Indici, TelnoVan.TelnoVan.MatchType.Stringa) & "'," & Ordine & ");"

            Dim DBCommand As New OdbcCommand(strSql, DBData, DBDataTran)
            If DBCommand.ExecuteNonQuery = 1 Then
            Else
                Throw New Exception("er_INSERT an_indicidibilancio_colonne")
            End If

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates a display model's description, enabled users and groups, and flags in its own
    ''' transaction. It returns True only after the commit.
    ''' </summary>
    Public Function ModificaModVisIndici(ByVal ChiaveMod As Integer, _
                             ByVal Descrizione As String, _
                             ByVal Utenti As String, _
                             ByVal Gruppi As String, _
                             ByVal DefaultMostraMese As Boolean, _
                             ByVal DefaultNascondiPercConfr As Boolean, _
                             ByVal MostraSuDesktop As Boolean, _
                             ByVal NascondiModVisualizza As Boolean, _
                             ByVal SimulaAmmo As Boolean, _
                             ByVal SimulaRatRis As Boolean) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If ModificaModVisIndici(DBData, DBDataTran, ChiaveMod, Descrizione, Utenti, Gruppi, DefaultMostraMese, DefaultNascondiPercConfr, MostraSuDesktop, NascondiModVisualizza, SimulaAmmo, SimulaRatRis) = False Then
                Throw New Exception("er_ModificaModVisIndici")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every editable column of the model with key ChiaveMod inside the caller's
    ''' transaction, and does not commit. The WHERE clause combines the condition returned by
    ''' Utility.SQL_DittaStato with the key. Exactly one row must be updated, otherwise the error is
    ''' logged and False is returned.
    ''' </summary>
    Public Function ModificaModVisIndici(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                             ByVal ChiaveMod As Integer, _
                             ByVal Descrizione As String, _
                             ByVal Utenti As String, _
                             ByVal Gruppi As String, _
                             ByVal DefaultMostraMese As Boolean, _
                             ByVal DefaultNascondiPercConfr As Boolean, _
                             ByVal MostraSuDesktop As Boolean, _
                             ByVal NascondiModVisualizza As Boolean, _
                             ByVal SimulaAmmo As Boolean, _
                             ByVal SimulaRatRis As Boolean) As Boolean
        Try
            Dim StrSQL As String = "UPDATE an_indicidibilancio_modelli "
            ' The audit columns are refreshed along with the data on every save.
            StrSQL &= " SET PWDATA = CURRENT_TIMESTAMP,"
            StrSQL &= " PWUTENTE = '" & Login.Utente & "',"
            StrSQL &= " PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            ' Each text value is concatenated with "" before validation, so Nothing is stored as
            ' an empty string.
            StrSQL &= " DESCRIZIONE = '" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            StrSQL &= " UTENTIABILITATI = '" & Utility.ValidateString(Utenti & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            StrSQL &= " GRUPPIABILITATI = '" & Utility.ValidateString(Gruppi & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' Every flag is rewritten on each save, so callers must pass the current value of
            ' flags they do not mean to change.
            StrSQL &= " DEFAULTMOSTRAMESE = " & Utility.Convert_BooleanToInt(DefaultMostraMese) & ","
            StrSQL &= " DEFAULTNASCONDICONFR = " & Utility.Convert_BooleanToInt(DefaultNascondiPercConfr) & ","
            StrSQL &= " MOSTRASUDESKTOP = " & Utility.Convert_BooleanToInt(MostraSuDesktop) & ","
            StrSQL &= " NASCONDIMODVISUALIZZA = " & Utility.Convert_BooleanToInt(NascondiModVisualizza) & ","
            StrSQL &= " SIMULAAMMO = " & Utility.Convert_BooleanToInt(SimulaAmmo) & ","
            StrSQL &= " SIMULARATRIS = " & Utility.Convert_BooleanToInt(SimulaRatRis)
            ' Only this WHERE clause limits the update. Since CHIAVE is unique table-wide by
            ' construction in the insert, the extra condition can only narrow the match to zero or
            ' one row.
            StrSQL &= " WHERE " & Utility.SQL_DittaStato(True, False, "DITTA", "") & " AND CHIAVE = " & ChiaveMod

            Dim DBCommand As New OdbcCommand(StrSQL, DBData, DBDataTran)
            If DBCommand.ExecuteNonQuery = 1 Then
            Else
                Throw New Exception("er_UPDATE an_indicidibilancio_modelli")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates a model column's description, indices and position in its own transaction. It
    ''' returns True only after the commit and False after logging and rolling back.
    ''' </summary>
    Public Function ModificaColModVisIndici(ByVal ChiaveColonna As Integer, ByVal Descrizione As String, ByVal Indici As String, ByVal Ordine As Integer) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If ModificaColModVisIndici(DBData, DBDataTran, ChiaveColonna, Descrizione, Indici, Ordine) = False Then
                Throw New Exception("er_ModificaColModVisIndici")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the description, index string and ORDINE of one column inside the caller's
    ''' transaction. The row is selected by key and by the SQL_DittaStato condition, and exactly one
    ''' row must be updated. ORDINE is written as given; the other columns of the same model are not
    ''' renumbered, so a caller moving a column must update its neighbours too.
    ''' </summary>
    Public Function ModificaColModVisIndici(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                            ByVal ChiaveColonna As Integer, _
                                            ByVal Descrizione As String, _
                                            ByVal Indici As String, _
                                            ByVal Ordine As Integer) As Boolean
        Try
            Dim StrSQL As String = "UPDATE an_indicidibilancio_colonne "
            StrSQL &= " SET PWDATA = CURRENT_TIMESTAMP,"
            StrSQL &= " PWUTENTE = '" & Login.Utente & "',"
            StrSQL &= " PWPROGRAMMA= '" & Login.ApplicazioneDelTab & "',"
            StrSQL &= " DESCRIZIONE= '" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            StrSQL &= " INDICI = '" & Utility.ValidateString(Indici & "", TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' Ordine is an Integer concatenated unquoted, so it always forms a valid numeric
            ' literal.
            StrSQL &= " ORDINE = " & Ordine
            StrSQL &= " WHERE " & Utility.SQL_DittaStato(True, False, "DITTA", "") & " AND CHIAVE = " & ChiaveColonna

            Dim DBCommand As New OdbcCommand(StrSQL, DBData, DBDataTran)
            ' As in every inner method here, only a single affected row counts as success.
            ' Anything else is logged and returned as False, and the outer overload then rolls
            ' back.
            If DBCommand.ExecuteNonQuery = 1 Then
            Else
                Throw New Exception("er_UPDATE an_indicidibilancio_colonne")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
