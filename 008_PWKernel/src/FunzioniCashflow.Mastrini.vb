' Reads and maintains cash-flow account records (mastrini) in the an_liquid_mastr table, and
' removes a group after unlinking whatever points at it. Most operations come as a chain of
' overloads. The outermost opens its own connection from Login.DBAziendaString, and for writes
' also a transaction, which it commits on success or rolls back on failure. It delegates to an
' overload that takes the caller's connection and transaction, and only that one runs SQL. Every
' query restricts rows to those with a blank or null DITTA or the current Login.Azienda. Readers
' and updates also treat a blank or null STATO as the only active state.
Imports System.Data.Odbc

Partial Public Class FunzioniCashflow

#Region "Funzioni Database"
#Region "Gruppi"
    ''' <summary>
    ''' Runs entirely inside the caller's transaction and never commits or rolls back itself. A
    ''' False result leaves earlier steps applied, so the caller must roll back. The links from
    ''' accounts, parameters and storno groups are cleared first, and the group row is deleted last.
    ''' </summary>
    Public Function EliminaGruppo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                  ByVal CodiceGruppo As String) As Boolean
        Try
            ' Each writer starts with this licence check. The thrown exception lands in the Catch,
            ' so an unlicensed call is logged and returns False instead of propagating.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            'Ci devono essere dei Mastrini associati al gruppo
            Dim MastriniDaAggiornare As ArrayList = RecuperaListaMastriniDaGruppo(DBData, DBDataTran, CodiceGruppo, True)
            ' Passing True for the state filter picks up only active accounts; cancelled accounts
            ' lose the link too, through the direct update below.
            If Not MastriniDaAggiornare Is Nothing AndAlso MastriniDaAggiornare.Count > 0 Then
                ' Each account is rewritten with all of its read values except the group, which is
                ' passed as empty. ModificaMastrino demands exactly one affected row, so an
                ' account code active both under a blank DITTA and under the current company makes
                ' the whole removal fail.
                For Each Mastrino As Mastrino In MastriniDaAggiornare
                    'Lo modifichiamo per togliere il codice gruppo
                    If ModificaMastrino(DBData, DBDataTran, Mastrino.CodiceConto, "", Mastrino.BancaRate,
                                        Mastrino.Segno, Mastrino.TipoPosticipoScad,
                                        Mastrino.PosticipoScad, Mastrino.ExtraCont) = False Then Throw New Exception("er_ModificaMastrino_" & Mastrino.CodiceConto)
                Next
            End If
            ' The affected row count is not checked, so this update succeeds when no rows are left
            ' to unlink. Its positional placeholders receive PWUTENTE, PWPROGRAMMA, DITTA and
            ' CODICEGRUPPO in the order the parameters are added below.
            Dim ComandoAnnullati As New OdbcCommand("UPDATE an_liquid_mastr SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?, CODICEGRUPPO = '' WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND CODICEGRUPPO = ?", DBData, DBDataTran)
            AggiungiParametroSQL(ComandoAnnullati, "@PWUTENTE", Login.Utente)
            AggiungiParametroSQL(ComandoAnnullati, "@PWPROGRAMMA", Login.ApplicazioneDelTab)
            AggiungiParametroSQL(ComandoAnnullati, "@DITTA", Login.Azienda)
            AggiungiParametroSQL(ComandoAnnullati, "@CODICEGRUPPO", Utility.ValidateString(CodiceGruppo, TelnoVan.TelnoVan.MatchType.StringaAlfaNumerica))
            ComandoAnnullati.ExecuteNonQuery()
            'Ci devono essere dei Parametri associati al gruppo
            Dim ParametriDaAggiornare As ArrayList = RecuperaListaParametriDaGruppo(DBData, DBDataTran, CodiceGruppo, False)
            If Not ParametriDaAggiornare Is Nothing AndAlso ParametriDaAggiornare.Count > 0 Then
                ' Parameters are fetched with False as the last argument. A parameter may
                ' reference the group through CodGruppo, CodGruppoIva or both, and only the
                ' matching field is cleared.
                For Each Parametro As Parametro In ParametriDaAggiornare
                    'Lo modifichiamo per togliere il codice gruppo
                    If (Parametro.CodGruppo Is Nothing OrElse Parametro.CodGruppo.Trim = "") = False AndAlso _
                        Parametro.CodGruppo.Trim = CodiceGruppo Then Parametro.CodGruppo = ""
                    If (Parametro.CodGruppoIva Is Nothing OrElse Parametro.CodGruppoIva.Trim = "") = False AndAlso _
                        Parametro.CodGruppoIva.Trim = CodiceGruppo Then Parametro.CodGruppoIva = ""
                    ' The whole parameter record is written back, so each field other than the
                    ' cleared group codes keeps the value just read. Causali is trimmed on the way
                    ' back.
                    If Not ModificaParametro(DBData, DBDataTran, _
                                             Parametro.Chiave, Parametro.TipoCalc, Parametro.CodGruppo, Parametro.Segno, _
                                             Parametro.TipoPosticipoScad, Parametro.PosticipoScad, Parametro.PercRisc, Parametro.CodGruppoIva, _
                                             Parametro.ModalitaModPag, Parametro.TipoModPag, Parametro.ModalitaCausali, Parametro.Causali.Trim, _
                                             Parametro.ModalitaBanche, Parametro.Banche, _
                                             Parametro.ModalitaContiRiepilogo, Parametro.ContiRiepilogo, _
                                             Parametro.ModalitaCategorie, Parametro.Categorie) Then _
                                    Throw New Exception("er_ModificaParametro_" & Parametro.Chiave)
                Next
            End If
            'Ci devono essere dei Gruppi associati al gruppo (Gruppi di Storno)
            Dim GruppiDaAggiornare As ArrayList = RecuperaListaGruppiDaGruppoStorno(DBData, DBDataTran, CodiceGruppo, False)
            If Not GruppiDaAggiornare Is Nothing AndAlso GruppiDaAggiornare.Count > 0 Then
                ' Groups that use this group for storno are rewritten with an empty second
                ' argument. Their code, description, ordering and flags are passed through
                ' unchanged.
                For Each Gruppo As Gruppo In GruppiDaAggiornare
                    'Lo modifichiamo per togliere il codice gruppo
                    If ModificaGruppo(DBData, DBDataTran, _
                                      Gruppo.Codice, "", Gruppo.Descrizione, _
                                      Gruppo.InpOut, Gruppo.Ordine, Gruppo.TipoTotale, Gruppo.Escluso, Gruppo.UsaCdCVdC) = False Then _
                           Throw New Exception("er_ModificaGruppo_" & Gruppo.Codice)
                Next
            End If
            'Eliminiamo adesso il gruppo stesso
            Dim StrSQL As New Collections.Specialized.StringCollection
            ' The condition filters only on CODICE and has no DITTA clause. The code is passed
            ' through ValidateString before it is embedded in the literal.
            StrSQL.Add("CODICE = '" & Utility.ValidateString(CodiceGruppo, TelnoVan.TelnoVan.MatchType.StringaAlfaNumerica) & "'")
            ' A result of zero or less means nothing was deleted, for example when the code does
            ' not exist. That case becomes a failure even though every unlinking step above has
            ' already run.
            If Utility.DeleteRecord(DBData, DBDataTran, "an_liquid_gruppi", StrSQL) <= 0 Then Throw New Exception("er_EliminaGruppo")
            Return True
        Catch ex As Exception
            ' Every error, including the custom "er_..." messages thrown above, is logged with the
            ' current user and reported only as False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a Mastrino from the DataRow the enumerator currently points at, reading columns by
    ''' name. The numeric columns are cast to the Segno, TipoPosticipoScadenze and LettConto enums.
    ''' The caller must already have called MoveNext successfully.
    ''' </summary>
    Private Function RiempiStrutturaMastrino(ByVal RigheDati As IEnumerator) As Mastrino
        Try
            Return New Mastrino() With {.CodiceConto = RigheDati.Current("CODICECONTO"),
                                        .CodiceGruppo = RigheDati.Current("CODICEGRUPPO"),
                                        .Segno = CType(RigheDati.Current("SEGNO"), Segno),
                                        .BancaRate = RigheDati.Current("BANCARATE"),
                                        .TipoPosticipoScad = CType(RigheDati.Current("TIPOPOSTSCAD"), TipoPosticipoScadenze),
                                        .PosticipoScad = RigheDati.Current("POSTSCAD"),
                                        .ExtraCont = CType(RigheDati.Current("EXTRACONT"), LettConto)}
        Catch ex As Exception
            ' When any column read or conversion fails, a blank Mastrino is returned instead of an
            ' exception. List readers then get a blank entry in place of the bad row.
            Utility.LogRecord(ex, Login.Utente)
            Return New Mastrino
        End Try
    End Function
#End Region

#Region "Mastrini"
    ''' <summary>
    ''' OdbcCommand binds "?" placeholders by position, not by name, so the order of calls to this
    ''' helper must match the order of "?" in the SQL. The names are labels only.
    ''' </summary>
    Private Sub AggiungiParametroSQL(ByVal Comando As OdbcCommand, ByVal Nome As String, ByVal Valore As String)
        ' A Nothing value is bound as an empty string, so these parameters never send SQL NULL.
        ' Null-tolerant matches rely on the explicit "IS NULL OR = ''" clauses in the SQL instead.
        Comando.Parameters.AddWithValue(Nome, If(Valore, ""))
    End Sub

    ''' <summary>
    ''' Opens a private connection with no transaction and returns Nothing on any error. The Finally
    ''' block also closes the connection when an exception skipped the Close call.
    ''' </summary>
    Public Function RecuperaMastrino(ByVal CodiceConto As String, ByVal CodiceGruppo As String) As Mastrino
        Dim DBCashflow As New OdbcConnection
        Try
            DBCashflow.ConnectionString = Login.DBAziendaString
            DBCashflow.Open()

            Dim Ris As Mastrino = RecuperaMastrino(DBCashflow, CodiceConto, CodiceGruppo)

            DBCashflow.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' ConnectionState.Closed is 0, so any other state, such as Open or Broken, triggers a
            ' close.
            If CInt(DBCashflow.State) <> 0 Then
                DBCashflow.Close()
            End If
        End Try
    End Function

    Public Function RecuperaMastrino(ByRef DBData As OdbcConnection, ByVal CodiceConto As String, ByVal CodiceGruppo As String) As Mastrino
        Try
            ' CodiceConto.Trim throws on Nothing. The exception is caught here, so a missing
            ' account code yields Nothing instead of a blank Mastrino.
            Return RecuperaMastrino(DBData, Nothing, CodiceConto.Trim, CodiceGruppo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up an active account by both account and group code, and the group must match exactly.
    ''' For example, passing "" finds the row whose CODICEGRUPPO is empty.
    ''' </summary>
    Public Function RecuperaMastrino(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                     ByVal CodiceConto As String, ByVal CodiceGruppo As String) As Mastrino
        Try
            Dim StrSQL As String = "SELECT * FROM an_liquid_mastr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            StrSQL &= " AND CODICECONTO = ?"
            StrSQL &= " AND CODICEGRUPPO = ?"
            Dim Comando As OdbcCommand = Nothing
            ' A command built with a Nothing transaction is avoided here by choosing the
            ' two-argument constructor when the caller has no transaction.
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(StrSQL, DBData)
            Else
                Comando = New OdbcCommand(StrSQL, DBData, DBDataTran)
            End If
            ' Bound in the order DITTA, CODICECONTO, CODICEGRUPPO, matching the three "?"
            ' placeholders in StrSQL.
            AggiungiParametroSQL(Comando, "@DITTA", Login.Azienda)
            AggiungiParametroSQL(Comando, "@CODICECONTO", Utility.ValidateString(Trim(CodiceConto), TelnoVan.TelnoVan.MatchType.StringaAlfaNumerica))
            AggiungiParametroSQL(Comando, "@CODICEGRUPPO", Utility.ValidateString(Trim(CodiceGruppo), TelnoVan.TelnoVan.MatchType.StringaAlfaNumerica))
            Dim dataAdapter As New OdbcDataAdapter(Comando)
            Dim TabellaDati As New DataTable()
            dataAdapter.Fill(TabellaDati)

            Dim RigheDati As IEnumerator = TabellaDati.Rows.GetEnumerator()
            Dim Mastrino As New Mastrino
            ' The loop keeps overwriting the result, so with several matching rows the last one
            ' returned wins. With no match, the blank Mastrino created above is returned, not
            ' Nothing.
            While RigheDati.MoveNext() = True
                Mastrino = RiempiStrutturaMastrino(RigheDati)
            End While
            Return Mastrino
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaMastrinoDaConto(ByVal CodiceConto As String) As Mastrino
        Dim DBCashflow As New OdbcConnection
        Try
            DBCashflow.ConnectionString = Login.DBAziendaString
            DBCashflow.Open()

            Dim Ris As Mastrino = RecuperaMastrinoDaConto(DBCashflow, CodiceConto)

            DBCashflow.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CInt(DBCashflow.State) <> 0 Then
                DBCashflow.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction, so the innermost overload builds a command without one.
    ''' </summary>
    Public Function RecuperaMastrinoDaConto(ByRef DBData As OdbcConnection, ByVal CodiceConto As String) As Mastrino
        Try
            Return RecuperaMastrinoDaConto(DBData, Nothing, CodiceConto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same lookup as RecuperaMastrino without the group filter. An account code is expected to be
    ''' active in one group at a time, and if several rows match, the last one read is returned.
    ''' </summary>
    Public Function RecuperaMastrinoDaConto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                            ByVal CodiceConto As String) As Mastrino
        Try
            Dim StrSQL As String = "SELECT * FROM an_liquid_mastr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            StrSQL &= " AND CODICECONTO = ?"
            Dim Comando As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(StrSQL, DBData)
            Else
                Comando = New OdbcCommand(StrSQL, DBData, DBDataTran)
            End If
            AggiungiParametroSQL(Comando, "@DITTA", Login.Azienda)
            AggiungiParametroSQL(Comando, "@CODICECONTO", Utility.ValidateString(Trim(CodiceConto), TelnoVan.TelnoVan.MatchType.StringaAlfaNumerica))
            Dim dataAdapter As New OdbcDataAdapter(Comando)
            Dim TabellaDati As New DataTable()
            dataAdapter.Fill(TabellaDati)

            Dim RigheDati As IEnumerator = TabellaDati.Rows.GetEnumerator()
            Dim Mastrino As New Mastrino
            While RigheDati.MoveNext() = True
                Mastrino = RiempiStrutturaMastrino(RigheDati)
            End While
            Return Mastrino
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every active account visible to the current company. The result is an empty list
    ''' when none match and Nothing when the query fails.
    ''' </summary>
    Public Function RecuperaListaMastrini() As ArrayList
        Dim DBCashflow As New OdbcConnection
        Try
            DBCashflow.ConnectionString = Login.DBAziendaString
            DBCashflow.Open()

            Dim Ris As ArrayList = RecuperaListaMastrini(DBCashflow)

            DBCashflow.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CInt(DBCashflow.State) <> 0 Then
                DBCashflow.Close()
            End If
        End Try
    End Function
    Public Function RecuperaListaMastrini(ByRef DBData As OdbcConnection) As ArrayList
        Try
            Return RecuperaListaMastrini(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaListaMastrini(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try
            ' The only bound parameter is DITTA. The STATO clause excludes cancelled accounts.
            Dim StrSQL As String = "SELECT * FROM an_liquid_mastr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            Dim Comando As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(StrSQL, DBData)
            Else
                Comando = New OdbcCommand(StrSQL, DBData, DBDataTran)
            End If
            AggiungiParametroSQL(Comando, "@DITTA", Login.Azienda)
            Dim dataAdapter As New OdbcDataAdapter(Comando)
            Dim TabellaDati As New DataTable()
            dataAdapter.Fill(TabellaDati)

            Dim RigheDati As IEnumerator = TabellaDati.Rows.GetEnumerator()
            Dim RisList As New ArrayList
            While RigheDati.MoveNext() = True
                RisList.Add(RiempiStrutturaMastrino(RigheDati))
            End While
            Return RisList
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' FiltraStato defaults to True, which returns only active accounts. False also returns
    ''' accounts flagged in STATO, such as those cancelled by AnnullaMastrino.
    ''' </summary>
    Public Function RecuperaListaMastriniDaGruppo(ByVal CodGruppo As String, Optional ByVal FiltraStato As Boolean = True) As ArrayList
        Dim DBCashflow As New OdbcConnection
        Try
            DBCashflow.ConnectionString = Login.DBAziendaString
            DBCashflow.Open()

            Dim Ris As ArrayList = RecuperaListaMastriniDaGruppo(DBCashflow, CodGruppo, FiltraStato)

            DBCashflow.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CInt(DBCashflow.State) <> 0 Then
                DBCashflow.Close()
            End If
        End Try
    End Function
    Public Function RecuperaListaMastriniDaGruppo(ByRef DBData As OdbcConnection, ByVal CodGruppo As String, Optional ByVal FiltraStato As Boolean = True) As ArrayList
        Try
            Return RecuperaListaMastriniDaGruppo(DBData, Nothing, CodGruppo, FiltraStato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike the single-record lookups, the group code is not trimmed before validation, so
    ''' trailing blanks are kept in the comparison.
    ''' </summary>
    Public Function RecuperaListaMastriniDaGruppo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                                  ByVal CodGruppo As String, Optional ByVal FiltraStato As Boolean = True) As ArrayList
        Try
            Dim StrSQL As String = "SELECT * FROM an_liquid_mastr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) "
            ' The SQL fragments end with a space, so the optional clause joins cleanly whether it
            ' is added or not.
            If FiltraStato = True Then StrSQL &= "AND (STATO IS NULL OR STATO = '') "
            StrSQL &= "AND CODICEGRUPPO = ?"
            Dim Comando As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(StrSQL, DBData)
            Else
                Comando = New OdbcCommand(StrSQL, DBData, DBDataTran)
            End If
            AggiungiParametroSQL(Comando, "@DITTA", Login.Azienda)
            ' CODICEGRUPPO is bound second because its "?" follows DITTA in the text.
            AggiungiParametroSQL(Comando, "@CODICEGRUPPO", Utility.ValidateString(CodGruppo, TelnoVan.TelnoVan.MatchType.StringaAlfaNumerica))
            Dim dataAdapter As New OdbcDataAdapter(Comando)
            Dim TabellaDati As New DataTable()
            dataAdapter.Fill(TabellaDati)

            Dim RigheDati As IEnumerator = TabellaDati.Rows.GetEnumerator()
            Dim RisList As New ArrayList
            While RigheDati.MoveNext() = True
                RisList.Add(RiempiStrutturaMastrino(RigheDati))
            End While
            Return RisList
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Public entry point that wraps the insert in its own connection and transaction. A False
    ''' result from the inner call is turned into an exception so that the Catch rolls back.
    ''' </summary>
    Public Function InserisciMastrino(ByVal CodiceConto As String, ByVal CodiceGruppo As String, _
                                      ByVal BancaRate As String, ByVal Segno As Segno, _
                                      ByVal TipoPostScad As TipoPosticipoScadenze, ByVal PostScad As Integer, _
                                      ByVal ExtraCont As LettConto) As Boolean
        Dim DBCashflow As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBCashflow.ConnectionString = Login.DBAziendaString
            DBCashflow.Open()
            ' The transaction is assigned only after the connection opens. If Open fails, DBTran
            ' stays Nothing and no rollback is attempted.
            DBTran = DBCashflow.BeginTransaction

            If InserisciMastrino(DBCashflow, DBTran, CodiceConto, CodiceGruppo, BancaRate, Segno, TipoPostScad, PostScad, ExtraCont) = False Then Throw New Exception("er_InserisciMastrino_" & CodiceConto)

            DBTran.Commit()

            DBCashflow.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The insert is undone before the connection is closed in Finally.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return False
        Finally
            If CInt(DBCashflow.State) <> 0 Then
                DBCashflow.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new, unlocked, active row: INUSE 0, empty USERINUSE, PRGINUSE and STATO, and
    ''' stamps it with the current time, user and program. No lookup for an existing row with the
    ''' same account code is made first.
    ''' </summary>
    Public Function InserisciMastrino(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                      ByVal CodiceConto As String, ByVal CodiceGruppo As String, _
                                      ByVal BancaRate As String, ByVal Segno As Segno, _
                                      ByVal TipoPostScad As TipoPosticipoScadenze, ByVal PostScad As Integer, _
                                      ByVal ExtraCont As LettConto) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            Dim StrSQL As String = "INSERT INTO an_liquid_mastr (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICECONTO, CODICEGRUPPO, BANCARATE, SEGNO, TIPOPOSTSCAD, POSTSCAD, EXTRACONT) VALUES"
            ' Six placeholders are bound by the calls below in column order: PWUTENTE,
            ' PWPROGRAMMA, DITTA, CODICECONTO, CODICEGRUPPO, BANCARATE.
            StrSQL &= " (0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            StrSQL &= "?,"
            StrSQL &= "?,"
            StrSQL &= "?,"
            ' The enums and PostScad are written as integer literals. For example, Segno 1,
            ' TipoPostScad 0, PostScad 30 and ExtraCont 2 end the statement with "1,0,30,2)".
            StrSQL &= CInt(Segno) & ","
            StrSQL &= CInt(TipoPostScad) & ","
            StrSQL &= PostScad & ","
            StrSQL &= CInt(ExtraCont)
            StrSQL &= ")"
            Dim Comando As New OdbcCommand(StrSQL, DBData, DBDataTran)
            AggiungiParametroSQL(Comando, "@PWUTENTE", Login.Utente)
            AggiungiParametroSQL(Comando, "@PWPROGRAMMA", Login.ApplicazioneDelTab)
            AggiungiParametroSQL(Comando, "@DITTA", Login.Azienda)
            AggiungiParametroSQL(Comando, "@CODICECONTO", Utility.ValidateString((CodiceConto), TelnoVan.TelnoVan.MatchType.StringaAlfaNumerica))
            AggiungiParametroSQL(Comando, "@CODICEGRUPPO", Utility.ValidateString((CodiceGruppo), TelnoVan.TelnoVan.MatchType.StringaAlfaNumerica))
            AggiungiParametroSQL(Comando, "@BANCARATE", Utility.ValidateString((BancaRate), TelnoVan.TelnoVan.MatchType.StringaAlfaNumerica))
            ' Zero affected rows is treated as failure, which the Catch turns into a logged False.
            If Comando.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_InserisciMastrino")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the update in a private connection and transaction and commits only when exactly one
    ''' row was changed.
    ''' </summary>
    Public Function ModificaMastrino(ByVal CodiceConto As String, ByVal CodiceGruppo As String, _
                                     ByVal BancaRate As String, ByVal Segno As Segno, _
                                     ByVal TipoPostScad As TipoPosticipoScadenze, ByVal PostScad As Integer, _
                                     ByVal ExtraCont As LettConto) As Boolean
        Dim DBCashflow As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBCashflow.ConnectionString = Login.DBAziendaString
            DBCashflow.Open()
            DBTran = DBCashflow.BeginTransaction

            If ModificaMastrino(DBCashflow, DBTran, CodiceConto, CodiceGruppo, BancaRate, Segno, TipoPostScad, PostScad, ExtraCont) = False Then Throw New Exception("er_ModificaMastrino_" & CodiceConto)

            DBTran.Commit()

            DBCashflow.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return False
        Finally
            If CInt(DBCashflow.State) <> 0 Then
                DBCashflow.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every editable field of the active account identified by CodiceConto, including
    ''' CodiceGruppo. Callers wanting to change a single field must pass the others back as read.
    ''' EliminaGruppo does this with an empty group.
    ''' </summary>
    Public Function ModificaMastrino(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                     ByVal CodiceConto As String, ByVal CodiceGruppo As String, _
                                     ByVal BancaRate As String, ByVal Segno As Segno, _
                                     ByVal TipoPostScad As TipoPosticipoScadenze, ByVal PostScad As Integer, _
                                     ByVal ExtraCont As LettConto) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            Dim StrSQL As String = "UPDATE an_liquid_mastr "
            StrSQL &= " SET PWDATA = CURRENT_TIMESTAMP,"
            StrSQL &= " PWUTENTE = ?,"
            StrSQL &= " PWPROGRAMMA = ?, "
            StrSQL &= " CODICEGRUPPO = ?,"
            StrSQL &= " BANCARATE = ?,"
            ' Segno, TipoPostScad, PostScad and ExtraCont go in as integer text. The strings go in
            ' through the positional placeholders.
            StrSQL &= " SEGNO = " & CInt(Segno) & ","
            StrSQL &= " TIPOPOSTSCAD = " & CInt(TipoPostScad) & ","
            StrSQL &= " POSTSCAD = " & PostScad & ","
            StrSQL &= " EXTRACONT =" & CInt(ExtraCont)
            StrSQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')" & _
                        " AND CODICECONTO = ?"
            Dim Comando As New OdbcCommand(StrSQL, DBData, DBDataTran)
            ' Bound in the order PWUTENTE, PWPROGRAMMA, CODICEGRUPPO, BANCARATE, DITTA,
            ' CODICECONTO, matching the SET list first and then the WHERE clause.
            AggiungiParametroSQL(Comando, "@PWUTENTE", Login.Utente)
            AggiungiParametroSQL(Comando, "@PWPROGRAMMA", Login.ApplicazioneDelTab)
            AggiungiParametroSQL(Comando, "@CODICEGRUPPO", Utility.ValidateString(CodiceGruppo, TelnoVan.TelnoVan.MatchType.StringaAlfaNumerica))
            AggiungiParametroSQL(Comando, "@BANCARATE", Utility.ValidateString(BancaRate, TelnoVan.TelnoVan.MatchType.StringaAlfaNumerica))
            AggiungiParametroSQL(Comando, "@DITTA", Login.Azienda)
            AggiungiParametroSQL(Comando, "@CODICECONTO", Utility.ValidateString(CodiceConto, TelnoVan.TelnoVan.MatchType.StringaAlfaNumerica))
            ' Any count other than 1 fails: zero when the account is missing or already cancelled,
            ' two or more when several active rows share the code.
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaGruppo")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Here the rollback runs before logging, which is the reverse of the insert and update
    ''' wrappers. Either way the change is undone and False is returned.
    ''' </summary>
    Public Function AnnullaMastrino(ByVal Codice As String) As Boolean
        Dim DBCashflow As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBCashflow.ConnectionString = Login.DBAziendaString
            DBCashflow.Open()
            DBTran = DBCashflow.BeginTransaction

            If AnnullaMastrino(DBCashflow, DBTran, Codice) = False Then Throw New Exception("er_AnnullaMastrino_" & Codice)

            DBTran.Commit()
            DBCashflow.Close()
            Return True
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CInt(DBCashflow.State) <> 0 Then
                DBCashflow.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Cancels an account by setting STATO to "A" through Utility.SetFlag. The active readers then
    ''' stop returning it. The conditions are passed as literal SQL text rather than bound
    ''' parameters.
    ''' </summary>
    Public Function AnnullaMastrino(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                    ByVal Codice As String) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            Dim Condizione As New Collections.Specialized.StringCollection
            Condizione.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            ' The account must still be active. Cancelling an already cancelled account matches
            ' zero rows and is reported as a failure.
            Condizione.Add("(STATO IS NULL OR STATO = '')")
            Condizione.Add("CODICECONTO = '" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.StringaAlfaNumerica) & "'")
            ' Exactly one updated row is required, the same rule ModificaMastrino enforces.
            If Utility.SetFlag(DBData, DBDataTran, _
                               "an_liquid_mastr", "A", "STATO", _
                               Condizione) <> 1 Then Throw New Exception("er_Utility.SetFlag_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same open, begin, delegate, commit pattern as AnnullaMastrino. Any failure is
    ''' logged, rolled back and returned as False.
    ''' </summary>
    Public Function RipristinaMastrino(ByVal Codice As String) As Boolean
        Dim DBCashflow As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBCashflow.ConnectionString = Login.DBAziendaString
            DBCashflow.Open()
            DBTran = DBCashflow.BeginTransaction

            If RipristinaMastrino(DBCashflow, DBTran, Codice) = False Then Throw New Exception("er_RipristinaMastrino_" & Codice)

            DBTran.Commit()
            DBCashflow.Close()
            Return True
        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CInt(DBCashflow.State) <> 0 Then
                DBCashflow.Close()
            End If
        End Try
    End Function
#End Region
#End Region

End Class
