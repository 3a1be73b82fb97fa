' Recalculates and synchronizes fixed-asset data in the company database over ODBC. It deletes
' depreciation rows by grouping key, sets the CAPITALIZZATO flag on an_prod_cesp, copies
' latest-year totals from an_prod_cesp_ammo into an_prod_cesp, reads a project type's default
' capitalized flag, and reruns depreciation for invoice costs. Most operations come in three
' overloads: one opens its own connection from Login.DBAziendaString, one takes a connection
' without a transaction, and one takes a connection and transaction and does the work. Each method
' logs any exception with Utility.LogRecord and returns False, so callers check the Boolean. Inner
' failures are raised as "er_" exceptions, so a chain of calls stops at the first failing step.
Imports System.Data.Odbc

Imports System.Math
Imports System.Collections.Generic
Imports TelnoVan.TelnoVan
Imports System.Net.Mail

Partial Public Class FunzioniCespiti

#Region "Ammortamenti"

    ''' <summary>
    ''' Keys are read into a list and the reader is closed before any deletion, so no reader is
    ''' still open when EliminaAmmortamento runs its own commands on the same connection and
    ''' transaction. When UsaDitta is True, rows whose DITTA is null, empty or equal to
    ''' Login.Azienda all match.
    ''' </summary>
    Public Function EliminaAmmortamentiDaRaggruppamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRaggruppamento As Integer, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String), Optional ByVal Anno As Integer = 0) As Boolean
        Try
            Dim sSQL As String
            sSQL = "SELECT CHIAVE FROM an_prod_cesp_ammo WHERE CHIAVERAGGRUPPAMENTO=" & ChiaveRaggruppamento
            If UsaDitta Then sSQL += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            ' The default Anno of 0 adds no year filter, so rows of every year in the grouping are
            ' selected and deleted.
            If Anno > 0 Then sSQL += " AND ANNO=" & Anno
            Dim cmdArrivi As OdbcCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Only one ? placeholder exists here, and it is bound only when UsaDitta added it; a
            ' Nothing company becomes "".
            If UsaDitta Then cmdArrivi.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim ListaChiavi As New List(Of Integer)
            Using drArrivi As OdbcDataReader = cmdArrivi.ExecuteReader()
                While drArrivi.Read()
                    ListaChiavi.Add(CInt(drArrivi.Item("CHIAVE")))
                End While
            End Using
            For Each Chiave As Integer In ListaChiavi
                ' A single failed deletion throws, which skips the remaining keys and makes the
                ' method return False, while deletions already executed stay in the caller's
                ' transaction.
                If Not EliminaAmmortamento(DBdata, DBdataTran, Chiave, UsaDitta, ListaParametriCespiti, False, 0) Then
                    Throw New Exception("er_EliminaAmmortamento_" & Chiave)
                End If
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Opens its own connection and passes no transaction, so each statement of the worker overload
    ''' takes effect on its own.
    ''' </summary>
    Public Function AggiornaCapitalizzatoCespite(ByVal Cespite As String, ByVal UsaDitta As Boolean) As Boolean
        Dim DBAziendaMSSQL As OdbcConnection = New OdbcConnection

        Try

            'apertura connessione DB
            DBAziendaMSSQL.ConnectionString = Login.DBAziendaString
            DBAziendaMSSQL.Open()


            If Not AggiornaCapitalizzatoCespite(DBAziendaMSSQL, Nothing, Cespite, UsaDitta) Then Throw New Exception("er_AggiornaCapitalizzatoCespite_" + Cespite)


            DBAziendaMSSQL.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Runs on both paths: after success the connection is already closed, and after a
            ' failure this closes it before False is returned.
            If Not DBAziendaMSSQL.State = ConnectionState.Closed Then DBAziendaMSSQL.Close()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, so the worker builds commands without one.
    ''' </summary>
    Public Function AggiornaCapitalizzatoCespite(ByRef DBData As OdbcConnection, ByVal Cespite As String, ByVal UsaDitta As Boolean) As Boolean
        Try
            Return AggiornaCapitalizzatoCespite(DBData, Nothing, Cespite, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets CAPITALIZZATO=1 on the asset only when the asset exists and at least one row in
    ''' an_prod_cesp_cost for it has CAPITALIZZATO=1. It never writes 0, and a missing asset or no
    ''' capitalized cost still returns True with no update. Example: two cost rows with only one
    ''' flagged give a count of 1, so the update runs.
    ''' </summary>
    Public Function AggiornaCapitalizzatoCespite(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Cespite As String, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim sSQL As String = "SELECT COUNT(*) FROM an_prod_cesp WHERE CODICEPRODOTTO=?"
            If UsaDitta Then sSQL += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "

            Dim cmdMyCom As OdbcCommand = Nothing
            ' Attaches the caller's transaction only when one is given; the same branch is
            ' repeated for each later command.
            If DBDataTran Is Nothing Then
                cmdMyCom = New OdbcCommand(sSQL, DBData)
            Else
                cmdMyCom = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            cmdMyCom.Parameters.AddWithValue("CODICEPRODOTTO", If(Cespite, ""))
            If UsaDitta Then cmdMyCom.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' COUNT(*) comes back as an Object and is converted implicitly to Integer.
            Dim Esito As Integer = cmdMyCom.ExecuteScalar()

            If Esito = -1 Then Throw New Exception("er_AggiornaCapitalizzatoCespite_" + Cespite)
            If Esito > 0 Then
                sSQL = "SELECT COUNT(*) FROM an_prod_cesp_cost WHERE CAPITALIZZATO=1 AND CESPITE=?"
                If UsaDitta Then sSQL += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "

                If DBDataTran Is Nothing Then
                    cmdMyCom = New OdbcCommand(sSQL, DBData)
                Else
                    cmdMyCom = New OdbcCommand(sSQL, DBData, DBDataTran)
                End If
                cmdMyCom.Parameters.AddWithValue("CESPITE", If(Cespite, ""))
                If UsaDitta Then cmdMyCom.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
                ' Same CESPITE and optional DITTA binding order as the first query; the count is
                ' of cost rows flagged as capitalized.
                Esito = cmdMyCom.ExecuteScalar()

                If Esito = -1 Then Throw New Exception("er_AggiornaCapitalizzatoCespite_" + Cespite)
                If Esito > 0 Then
                    sSQL = "UPDATE an_prod_cesp"
                    sSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
                    sSQL += " PWUTENTE=?,"
                    sSQL += " PWPROGRAMMA=?,"
                    sSQL += " CAPITALIZZATO=1"
                    sSQL += " WHERE CODICEPRODOTTO=?"
                    If UsaDitta Then sSQL += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "

                    If DBDataTran Is Nothing Then
                        cmdMyCom = New OdbcCommand(sSQL, DBData)
                    Else
                        cmdMyCom = New OdbcCommand(sSQL, DBData, DBDataTran)
                    End If
                    cmdMyCom.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
                    cmdMyCom.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                    cmdMyCom.Parameters.AddWithValue("CODICEPRODOTTO", If(Cespite, ""))
                    If UsaDitta Then cmdMyCom.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
                    ' Exactly one asset row must be updated. If the DITTA filter matches the same
                    ' code twice (for example, once with an empty DITTA and once with the current
                    ' company), the count is 2 and the method returns False.
                    If cmdMyCom.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaCapitalizzatoCespite_" + Cespite)
                End If
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same self-opening connection pattern as AggiornaCapitalizzatoCespite, here for the
    ''' depreciation totals.
    ''' </summary>
    Public Function AggiornaAmmortamentoCespite(ByVal CodiceCespite As String, ByVal UsaDitta As Boolean) As Boolean
        Dim DBAziendaMSSQL As OdbcConnection = New OdbcConnection

        Try

            'apertura connessione DB
            DBAziendaMSSQL.ConnectionString = Login.DBAziendaString
            DBAziendaMSSQL.Open()


            If Not AggiornaAmmortamentoCespite(DBAziendaMSSQL, Nothing, CodiceCespite, UsaDitta) Then Throw New Exception("er_AggiornaAmmortamentoCespite_" + CodiceCespite)


            DBAziendaMSSQL.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Not DBAziendaMSSQL.State = ConnectionState.Closed Then DBAziendaMSSQL.Close()
        End Try

        Return False
    End Function

    Public Function AggiornaAmmortamentoCespite(ByRef DBData As OdbcConnection, ByVal CodiceCespite As String, ByVal UsaDitta As Boolean) As Boolean
        Try
            Return AggiornaAmmortamentoCespite(DBData, Nothing, CodiceCespite, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Copies the totals of the asset's most recent depreciation year into an_prod_cesp.
    ''' </summary>
    Public Function AggiornaAmmortamentoCespite(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceCespite As String, ByVal UsaDitta As Boolean) As Boolean
        Try

            Dim sSQL As String
            Dim cmdMyCom As OdbcCommand
            Dim drMyDati As OdbcDataReader
            Dim AnnoAmmoAttuale As Integer

            ' COALESCE turns "no depreciation rows" into year 0. The next query then filters on
            ' ANNO=0, matches nothing, and its aggregates come back as NULL.
            sSQL = "SELECT COALESCE(MAX(ANNO),0) FROM an_prod_cesp_ammo WHERE CESPITE=?"
            If UsaDitta Then sSQL += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            ' The three-argument constructor is used directly here, with DBDataTran possibly
            ' Nothing, which leaves the command without a transaction.
            cmdMyCom = New OdbcCommand(sSQL, DBData, DBDataTran)
            cmdMyCom.Parameters.AddWithValue("CESPITE", If(CodiceCespite, ""))
            If UsaDitta Then cmdMyCom.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            AnnoAmmoAttuale = cmdMyCom.ExecuteScalar()


            ' Aggregates only the year just found. Example: two rows for 2023 with VALOREACQUISTO
            ' 1000 and 500 give VALORETOTCESPITE 1500. MAX(ANNO) is that same year, or NULL when
            ' no row exists.
            sSQL = "SELECT MAX(ANNO) AS ANNOAMMORTAMENTOATTUALE, SUM(VALOREACQUISTO) AS VALORETOTCESPITE,SUM(VALORERESIDUO) AS VALORERESIDUO, SUM(VALOREFONDO) AS VALOREFONDOATT FROM an_prod_cesp_ammo WHERE"
            sSQL += " ANNO=" & AnnoAmmoAttuale & " AND CESPITE=?"
            If UsaDitta Then sSQL += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "

            If DBDataTran Is Nothing Then
                cmdMyCom = New OdbcCommand(sSQL, DBData)
            Else
                cmdMyCom = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            cmdMyCom.Parameters.AddWithValue("CESPITE", If(CodiceCespite, ""))
            If UsaDitta Then cmdMyCom.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            drMyDati = cmdMyCom.ExecuteReader()

            ' The aggregate query returns exactly one row, so it is read once.
            If drMyDati.Read Then

                sSQL = "UPDATE an_prod_cesp SET"
                If Not drMyDati("VALORETOTCESPITE") Is System.DBNull.Value Then
                    ' Rounds to 6 decimals and replaces a culture decimal comma with a period so
                    ' the literal is valid SQL, e.g. 1234,5 becomes 1234.5.
                    sSQL += " VALORETOTCESPITE=" + Math.Round(drMyDati("VALORETOTCESPITE"), 6).ToString.Replace(",", ".") + ","
                Else
                    ' NULL sums, which happen when the year has no rows, are written as 0 rather
                    ' than left unchanged.
                    sSQL += " VALORETOTCESPITE=0,"
                End If
                If Not drMyDati("VALORERESIDUO") Is System.DBNull.Value Then
                    sSQL += " VALORERESIDUO=" + Math.Round(drMyDati("VALORERESIDUO"), 6).ToString.Replace(",", ".") + ","
                Else
                    sSQL += " VALORERESIDUO=0,"
                End If
                If Not drMyDati("VALOREFONDOATT") Is System.DBNull.Value Then
                    sSQL += " VALOREFONDOATT=" + Math.Round(drMyDati("VALOREFONDOATT"), 6).ToString.Replace(",", ".") + ","
                Else
                    sSQL += " VALOREFONDOATT=0,"
                End If
                If Not drMyDati("ANNOAMMORTAMENTOATTUALE") Is System.DBNull.Value Then
                    ' Written last and without a trailing comma; when the year is NULL the column
                    ' is left as it was.
                    sSQL = sSQL & " ANNOAMMORTAMENTOATTUALE=" & drMyDati("ANNOAMMORTAMENTOATTUALE")
                End If

                ' When ANNOAMMORTAMENTOATTUALE was skipped, the SET list ends in
                ' "VALOREFONDOATT=...,", and the trailing comma is removed before the WHERE is
                ' appended.
                If sSQL.EndsWith(",") Then sSQL = sSQL.TrimEnd(",")

                sSQL += " WHERE CODICEPRODOTTO=?"
                If UsaDitta Then sSQL += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "

                ' The reader is closed before the UPDATE runs on the same connection.
                drMyDati.Close()

                If DBDataTran Is Nothing Then
                    cmdMyCom = New OdbcCommand(sSQL, DBData)
                Else
                    cmdMyCom = New OdbcCommand(sSQL, DBData, DBDataTran)
                End If
                cmdMyCom.Parameters.AddWithValue("CODICEPRODOTTO", If(CodiceCespite, ""))
                If UsaDitta Then cmdMyCom.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

                ' Exactly one asset row must change; zero or several matching rows make the method
                ' return False.
                If cmdMyCom.ExecuteNonQuery <> 1 Then
                    Throw New Exception("er_AggiornaAmmortamentoCespite_" + CodiceCespite)
                End If
            End If
            ' Closes the reader when Read returned no row and the block above was skipped.
            If Not drMyDati.IsClosed Then drMyDati.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the project type's default capitalized flag. False
    ''' covers both "not capitalized" and any error.
    ''' </summary>
    Public Function ControllaCapitalizzatoCespite(ByVal ChiavePratica As Integer, ByVal UsaDitta As Boolean) As Boolean
        Dim DBAziendaMSSQL As OdbcConnection = New OdbcConnection

        Try

            'apertura connessione DB
            DBAziendaMSSQL.ConnectionString = Login.DBAziendaString
            DBAziendaMSSQL.Open()


            Dim Capitalizzato As Boolean
            Capitalizzato = ControllaCapitalizzatoCespite(DBAziendaMSSQL, Nothing, ChiavePratica, UsaDitta)


            DBAziendaMSSQL.Close()
            Return Capitalizzato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Not DBAziendaMSSQL.State = ConnectionState.Closed Then DBAziendaMSSQL.Close()
        End Try

        Return False
    End Function

    Public Function ControllaCapitalizzatoCespite(ByRef DBData As OdbcConnection, ByVal ChiavePratica As Integer, ByVal UsaDitta As Boolean) As Boolean
        Try
            Return ControllaCapitalizzatoCespite(DBData, Nothing, ChiavePratica, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return False
    End Function

    Public Function ControllaCapitalizzatoCespite(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiavePratica As Integer, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim Pratica As Pratica
            Pratica = Nothing
            ' A ChiavePratica of 0 skips the lookup and forwards Nothing to the overload that
            ' reads the project type.
            If Not ChiavePratica = 0 Then
                Pratica = RecuperaPratica(DBData, DBDataTran, ChiavePratica, UsaDitta)
                ' A returned record with a key of 0 or less counts as not found.
                If Pratica.Chiave <= 0 Then Throw New Exception("er_RecuperaPratica_" & ChiavePratica)
            End If
            Return ControllaCapitalizzatoCespite(DBData, DBDataTran, Pratica, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads CAPITALIZZATODEFAULT for the project's TipoProgetto among rows with an empty STATO; a
    ''' project key of 0 or less yields False without querying.
    ''' </summary>
    Public Function ControllaCapitalizzatoCespite(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Pratica As Pratica, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim Capitalizzato As Boolean = False
            If Pratica.Chiave > 0 Then
                Dim CapitalizzatoDefault As Integer = -1
                Dim sSQL As String = "SELECT CAPITALIZZATODEFAULT FROM an_ces_tippr WHERE (STATO IS NULL OR STATO='') "
                If UsaDitta Then sSQL += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
                sSQL += " AND CODICE=?"
                Dim cmdMyCom As OdbcCommand = New OdbcCommand(sSQL, DBData)
                If Not DBDataTran Is Nothing Then cmdMyCom = New OdbcCommand(sSQL, DBData, DBDataTran)
                ' In this query the DITTA placeholder comes before CODICE, so DITTA must be added
                ' first, because ODBC binds ? markers by position.
                If UsaDitta Then cmdMyCom.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
                cmdMyCom.Parameters.AddWithValue("CODICE", If(Pratica.TipoProgetto, ""))
                Dim Esito As Object = cmdMyCom.ExecuteScalar()
                ' When no row is found or the value is not an integer, TryParse stores 0, so the
                ' result is False. Only a stored 1 yields True, and any other integer keeps the
                ' False default.
                Integer.TryParse(Esito, CapitalizzatoDefault)
                If CapitalizzatoDefault = 0 Then
                    Capitalizzato = False
                ElseIf CapitalizzatoDefault = 1 Then
                    Capitalizzato = True
                End If
            End If
            Return Capitalizzato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Ricalcola tutti gli ammortamenti di un cespite/componentr sulla base di tutti i costi fatture che analizza
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="Cespite"></param>
    ''' <param name="Componente"></param>
    ''' <param name="PercAmmortamento"></param>
    ''' <param name="PercAmmortamentoPrimoAnno"></param>
    ''' <param name="AnnoAttuale"></param>
    ''' <param name="ListaCFAnalizzati">Contiene le chiavi dei costi fatture analizazti per tenere traccia di quelli già ricalcolati</param>
    ''' <param name="UsaDitta"></param>
    ''' <param name="ListaParametriCespiti">Contiene le impostazioni dell'utente</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RicalcolaAmmortamentiCespite_DaListaCostiFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Cespite As String, ByVal Componente As String, ByVal PercAmmortamento As Decimal, ByVal PercAmmortamentoPrimoAnno As Decimal, ByVal AnnoAttuale As Integer, ByRef ListaCFAnalizzati As ArrayList, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean
        ' Picks the cost list by component, or by asset when Componente is empty or equals
        ' Cespite; VB string comparison also treats a Nothing Componente as "". ListaCFAnalizzati
        ' is passed ByRef and filled across calls, so a cost already recalculated for another
        ' asset or component is skipped. A key is added only after its recalculation succeeds.
        Try

            Dim LCF As ArrayList = New ArrayList
            If (Cespite = Componente) Or (Componente = "") Then
                LCF = RecuperaListaCostiFattureDaCodiceProdotto(DBData, DBDataTran, Cespite, UsaDitta)
            Else
                LCF = RecuperaListaCostiFattureDaCodiceProdotto(DBData, DBDataTran, Componente, UsaDitta)
            End If

            'Ciclo i costi fattuore
            For Each SingoloCF As CostoFattura In LCF
                'Il costo fattura non è ancora stato analizzato(superfluo poiché lista generata con chiavi univoche, rimasto come leggacy if)
                If Not ListaCFAnalizzati.Contains(SingoloCF.Chiave) Then
                    'Ricalcolo gli ammortamenti del costo fattura
                    If Not RicalcolaAmmortamentiCespite_DaCostoFattura(DBData, DBDataTran, Cespite, Componente, PercAmmortamento, PercAmmortamentoPrimoAnno, AnnoAttuale, SingoloCF, UsaDitta, ListaParametriCespiti, 0) Then Throw New Exception("er_RicalcolaAmmortamentiCespite_DaCostoFattura_" & SingoloCF.Chiave)
                    'Aggiungo il costo fattura alla lista di quelli analizzati
                    ListaCFAnalizzati.Add(SingoloCF.Chiave)
                End If
            Next


            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Ricalcola tutti gli ammortamenti di un cespite/componentr sulla base del costo fattura passto dal chiamante.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="Cespite"></param>
    ''' <param name="Componente"></param>
    ''' <param name="PercAmmortamento"></param>
    ''' <param name="PercAmmortamentoPrimoAnno"></param>
    ''' <param name="AnnoAttuale"></param>
    ''' <param name="ChiaveCostoFattura"></param>
    ''' <param name="UsaDitta"></param>
    ''' <param name="ListaParametriCespiti"></param>
    ''' <param name="AnnoInizioAmmoForzato">Nel caso di verifica integrita dati possiamo essere costretti ad effettuare un ricalcolo partento da un anno specifico, vedi VerificaAnalizzaCespiti</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RicalcolaAmmortamentiCespite_DaCostoFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Cespite As String, ByVal Componente As String, ByVal PercAmmortamento As Decimal, ByVal PercAmmortamentoPrimoAnno As Decimal, ByVal AnnoAttuale As Integer, ByVal ChiaveCostoFattura As Integer, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String), Optional ByVal AnnoInizioAmmoForzato As Integer = 0) As Boolean
        ' Loads the cost by key and delegates to the overload that takes the CostoFattura. A key
        ' of 0 or less on the loaded record means not found and returns False before any
        ' recalculation.
        Try

            Dim SingoloCF As CostoFattura = RecuperaCostoFattura(DBData, DBDataTran, ChiaveCostoFattura, UsaDitta)
            If SingoloCF.Chiave <= 0 Then Throw New Exception("er_RecuperaCostoFattura_" & ChiaveCostoFattura)

            'Ricalcolo gli ammortamenti del costo fattura
            If Not RicalcolaAmmortamentiCespite_DaCostoFattura(DBData, DBDataTran, Cespite, Componente, PercAmmortamento, PercAmmortamentoPrimoAnno, AnnoAttuale, SingoloCF, UsaDitta, ListaParametriCespiti, AnnoInizioAmmoForzato) Then Throw New Exception("er_RicalcolaAmmortamentiCespite_DaCostoFattura_" & ChiaveCostoFattura)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Derives two years from the cost with opposite priorities and hands the total amount to
    ''' RicalcolaAmmortamenti. The start year prefers a forced year, then DataCompetenza, then
    ''' DataFattura. The cost year prefers DataFattura, then DataCompetenza.
    ''' </summary>
    Public Function RicalcolaAmmortamentiCespite_DaCostoFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Cespite As String, ByVal Componente As String, ByVal PercAmmortamento As Decimal, ByVal PercAmmortamentoPrimoAnno As Decimal, ByVal AnnoAttuale As Integer, ByVal CostoFattura As CostoFattura, ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String), Optional ByVal AnnoInizioAmmoForzato As Integer = 0) As Boolean
        Try

            Dim AnnoInizioAmmo As Integer = 0
            If AnnoInizioAmmoForzato > 0 Then
                AnnoInizioAmmo = AnnoInizioAmmoForzato
            ElseIf Utility.IsDate(CStr(CostoFattura.DataCompetenza)) Then
                ' The year is the first four characters of the text form, e.g. "2023-05-10" gives
                ' 2023. Text that does not start with a number makes Integer.Parse throw, and the
                ' method returns False.
                AnnoInizioAmmo = Integer.Parse(CostoFattura.DataCompetenza.ToString.Substring(0, 4))
            ElseIf Utility.IsDate(CStr(CostoFattura.DataFattura)) Then
                AnnoInizioAmmo = Integer.Parse(CostoFattura.DataFattura.ToString.Substring(0, 4))
            Else
                Throw New Exception("er_NessunaDataValida_PerAnnoInizioAmmo_CostoFattura_" & CostoFattura.Chiave)
            End If

            Dim AnnoCosto As Integer = 0
            If Utility.IsDate(CStr(CostoFattura.DataFattura)) Then
                ' DataFattura is preferred here, so a cost invoiced in 2022 with competence in
                ' 2023 gets cost year 2022 and start year 2023.
                AnnoCosto = Integer.Parse(CostoFattura.DataFattura.ToString.Substring(0, 4))
            ElseIf Utility.IsDate(CStr(CostoFattura.DataCompetenza)) Then
                AnnoCosto = Integer.Parse(CostoFattura.DataCompetenza.ToString.Substring(0, 4))
            Else
                Throw New Exception("er_NessunaDataValida_PerAnnoCosto_CostoFattura_" & CostoFattura.Chiave)
            End If

            'Imposto una quantità di base in caso di raggruppamento quantità
            Dim QuantitaBase As Decimal = 1
            ' A quantity of 0 or less counts as 1. Example: Valore 200 with Quantita 3 passes 600,
            ' while Quantita 0 passes 200.
            If CostoFattura.Quantita > 0 Then QuantitaBase = CostoFattura.Quantita

            'Ricalcolo gli ammortamenti
            If Not RicalcolaAmmortamenti(DBData, DBDataTran, CostoFattura.Chiave, 0, Cespite, Componente, AnnoCosto, CostoFattura.Valore * QuantitaBase, PercAmmortamento, PercAmmortamentoPrimoAnno, AnnoInizioAmmo, AnnoAttuale, 0, UsaDitta, ListaParametriCespiti) Then Throw New Exception("er_RicalcolaAmmortamenti_KCF_" & CostoFattura.Chiave)


            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return False
    End Function

#End Region

End Class
