' Maintains rows of pw_confcauscont and reads cost centres from an_coan_ccost and cost items from
' an_coan_vcost. It also declares the BudgetSpesa structure. Each public write method comes in two
' overloads. The short one opens its own connection from Login.DBAziendaString and begins a
' transaction. It then calls the overload that takes a connection and transaction, and commits
' only when that overload returns True. Each read comes in three overloads: no connection, a
' connection only (which passes Nothing as the transaction), and a connection plus transaction,
' where the actual query runs. Failures are logged through Utility.LogRecord and reported as False
' or Nothing, never rethrown to the caller.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagraficheCoge


#Region "Configurazione causali contabili automatiche"
    ''' <summary>
    ''' Self-contained update: when the inner overload returns False it has already logged its own
    ''' error. The Throw here then sends control to the Catch, which logs a second record, rolls
    ''' back and returns False.
    ''' </summary>
    Public Function ModificaConfCausCont(KConf As Integer, CodCausCont As String, Ciclo As FunzioniAnagrafiche.TipoCausale, TipoCausale As String, LocaleEst As FunzioniAnagrafiche.LocaEst, FattEle As StatoPresenzaFattEle, Elemento As String, NoIva As Boolean) As Boolean
        Dim _Connessione As New OdbcConnection
        Dim _Transazione As OdbcTransaction = Nothing
        Try
            _Connessione.ConnectionString = Login.DBAziendaString
            _Connessione.Open()

            ' The transaction is started before delegating, so the single UPDATE is either
            ' committed here or rolled back in the Catch; the inner overload never commits.
            _Transazione = _Connessione.BeginTransaction

            If ModificaConfCausCont(_Connessione, _Transazione, KConf, CodCausCont, Ciclo, TipoCausale, LocaleEst, FattEle, Elemento, NoIva) Then
                Call _Transazione.Commit()
            Else
                Throw New Exception("er_ModificaConfCausCont_" & KConf)
            End If

            _Connessione.Close()
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            ' The transaction is still Nothing when Open or BeginTransaction fails, so the
            ' rollback is skipped in that case.
            If _Transazione IsNot Nothing Then
                Call _Transazione.Rollback()
            End If
            Return False
        Finally
            ' On the success path the connection is already closed. This covers exits through the
            ' Catch, for example after a failed Commit or Rollback.
            If _Connessione.State <> ConnectionState.Closed Then
                _Connessione.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Runs inside the caller's connection and transaction and leaves commit or rollback to the
    ''' caller. OdbcCommand binds ? markers by position, not by name. The five AddWithValue calls
    ''' must therefore stay in the same order as the markers: PWUTENTE, PWPROGRAMMA, CODICECAUSCONT,
    ''' TIPOCAUSALE, ELEMENTO.
    ''' </summary>
    Public Function ModificaConfCausCont(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KConf As Integer, CodCausCont As String, Ciclo As FunzioniAnagrafiche.TipoCausale, TipoCausale As String, LocaleEst As FunzioniAnagrafiche.LocaEst, FattEle As StatoPresenzaFattEle, Elemento As String, NoIva As Boolean) As Boolean
        Try
            Dim _Query As String

            _Query = "UPDATE pw_confcauscont"
            _Query += " SET PWDATA= CURRENT_TIMESTAMP,"
            _Query += " PWUTENTE= ?,"
            _Query += " PWPROGRAMMA= ?,"
            _Query += " CODICECAUSCONT=?,"
            ' Ciclo, LocaleEst and FattEle are enums, and & writes their numeric value into the
            ' SQL text. For example, a Ciclo whose underlying value is 2 produces "CICLO=2,".
            _Query += " CICLO=" & Ciclo & ","
            _Query += " TIPOCAUSALE=?,"
            _Query += " LOCALEESTERO=" & LocaleEst & ","
            _Query += " FATTELE=" & FattEle & ","
            _Query += " ELEMENTO=?,"
            ' NOIVA is written as the integer literal returned by Utility.Convert_BooleanToInt,
            ' not as a bound parameter.
            _Query += " NOIVA=" & Utility.Convert_BooleanToInt(NoIva)

            ' The key is concatenated as a number; KConf 15 gives "WHERE  CHIAVE =15".
            _Query += " WHERE  CHIAVE =" & KConf

            Dim _Comando As New OdbcCommand(_Query, DBData, DBDataTran)
            ' Appending "" turns a Nothing value into an empty string, so no parameter is bound as
            ' null.
            _Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            _Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Free-text values pass through Utility.ValidateString with MatchType.NoApici before
            ' being bound.
            _Comando.Parameters.AddWithValue("CODICECAUSCONT", Utility.ValidateString(CodCausCont, TelnoVan.TelnoVan.MatchType.NoApici) & "")
            _Comando.Parameters.AddWithValue("TIPOCAUSALE", Utility.ValidateString(TipoCausale, TelnoVan.TelnoVan.MatchType.NoApici) & "")
            _Comando.Parameters.AddWithValue("ELEMENTO", Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.NoApici) & "")
            ' Exactly one row must change. A missing key (0 rows) or a duplicated key (2 or more)
            ' raises an exception, which is logged and turned into False, making the outer
            ' overload roll back.
            If _Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE pw_confcauscont")

            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same wrapper pattern as ModificaConfCausCont: own connection and transaction, commit on
    ''' True, log and roll back otherwise.
    ''' </summary>
    Public Function EliminaConfCausCont(KConf As Integer) As Boolean
        Dim _Connessione As New OdbcConnection
        Dim _Transazione As OdbcTransaction = Nothing
        Try
            _Connessione.ConnectionString = Login.DBAziendaString
            _Connessione.Open()

            _Transazione = _Connessione.BeginTransaction

            If EliminaConfCausCont(_Connessione, _Transazione, KConf) Then
                Call _Transazione.Commit()
            Else
                Throw New Exception("er_EliminaConfCausCont_" & KConf)
            End If

            _Connessione.Close()
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            If _Transazione IsNot Nothing Then
                Call _Transazione.Rollback()
            End If
            Return False
        Finally
            If _Connessione.State <> ConnectionState.Closed Then
                _Connessione.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Physically removes the row, unlike AnnullaConfCausCont, which only marks it. The same
    ''' one-row rule applies: any other affected count is logged and returns False.
    ''' </summary>
    Public Function EliminaConfCausCont(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KConf As Integer) As Boolean
        Try
            Dim _Query As String

            _Query = "DELETE FROM pw_confcauscont WHERE CHIAVE = " & KConf

            Dim _Comando As New OdbcCommand(_Query, DBData, DBDataTran)
            If _Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_EliminaConfCausCont_" & KConf)

            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Transactional wrapper around the marking overload below; it returns False and rolls back if
    ''' the key does not match exactly one row.
    ''' </summary>
    Public Function AnnullaConfCausCont(KConf As Integer) As Boolean
        Dim _Connessione As New OdbcConnection
        Dim _Transazione As OdbcTransaction = Nothing
        Try
            _Connessione.ConnectionString = Login.DBAziendaString
            _Connessione.Open()

            _Transazione = _Connessione.BeginTransaction

            If AnnullaConfCausCont(_Connessione, _Transazione, KConf) Then
                Call _Transazione.Commit()
            Else
                Throw New Exception("er_AnnullaConfCausCont_" & KConf)
            End If

            _Connessione.Close()
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            If _Transazione IsNot Nothing Then
                Call _Transazione.Rollback()
            End If
            Return False
        Finally
            If _Connessione.State <> ConnectionState.Closed Then
                _Connessione.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Keeps the row and sets STATO to 'A', stamping PWDATA, PWUTENTE and PWPROGRAMMA.
    ''' RipristinaConfCausCont writes STATO back to an empty string, so the two calls form a
    ''' reversible pair.
    ''' </summary>
    Public Function AnnullaConfCausCont(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KConf As Integer) As Boolean
        Try
            Dim _Query As String

            _Query = "UPDATE pw_confcauscont"
            _Query += " SET PWDATA= CURRENT_TIMESTAMP,"
            _Query += " PWUTENTE= ?,"
            _Query += " PWPROGRAMMA= ?,"
            _Query += " STATO= 'A'"
            _Query += " WHERE  CHIAVE =" & KConf

            Dim _Comando As New OdbcCommand(_Query, DBData, DBDataTran)
            ' Positional binding: the user goes to the first ? and the program to the second.
            _Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            _Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If _Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_AnnullaConfCausCont_" & KConf)

            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Transactional wrapper around the restoring overload below, with the same commit-or-rollback
    ''' handling.
    ''' </summary>
    Public Function RipristinaConfCausCont(KConf As Integer) As Boolean
        Dim _Connessione As New OdbcConnection
        Dim _Transazione As OdbcTransaction = Nothing
        Try
            _Connessione.ConnectionString = Login.DBAziendaString
            _Connessione.Open()

            _Transazione = _Connessione.BeginTransaction

            If RipristinaConfCausCont(_Connessione, _Transazione, KConf) Then
                Call _Transazione.Commit()
            Else
                Throw New Exception("er_RipristinaConfCausCont_" & KConf)
            End If

            _Connessione.Close()
            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            If _Transazione IsNot Nothing Then
                Call _Transazione.Rollback()
            End If
            Return False
        Finally
            If _Connessione.State <> ConnectionState.Closed Then
                _Connessione.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Clears STATO to an empty string on the row with key KConf, undoing AnnullaConfCausCont, and
    ''' refreshes the audit columns.
    ''' </summary>
    Public Function RipristinaConfCausCont(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KConf As Integer) As Boolean
        Try
            Dim _Query As String

            _Query = "UPDATE pw_confcauscont"
            _Query += " SET PWDATA= CURRENT_TIMESTAMP,"
            _Query += " PWUTENTE= ?,"
            _Query += " PWPROGRAMMA= ?,"
            _Query += " STATO= ''"
            _Query += " WHERE  CHIAVE=" & KConf

            Dim _Comando As New OdbcCommand(_Query, DBData, DBDataTran)
            _Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            _Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If _Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_RipristinaConfCausCont_" & KConf)

            Return True
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Centri di costo"
    ''' <summary>
    ''' Reads the row the enumerator currently points at, so the caller must already have called
    ''' MoveNext and got True. If a column value cannot be assigned, the error is logged and Nothing
    ''' is returned instead of a partly filled object.
    ''' </summary>
    Private Function RiempiStrutturaCentroDiCosto(ByVal RigheDati As System.Collections.IEnumerator) As CentroDiCosto
        Try
            Dim _Temp As New CentroDiCosto

            _Temp.Codice = RigheDati.Current("CODICE")
            _Temp.Desc = RigheDati.Current("DESCRIZIONE")
            _Temp.CodMacroCC = RigheDati.Current("CODMACROCC")

            Return _Temp
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a private connection without a transaction and closes it on every path. Nothing is
    ''' returned on failure.
    ''' </summary>
    Public Function RecuperaCentroDiCosto(Codice As String, Optional VediAnnullati As Boolean = False) As CentroDiCosto
        Dim _Connessione As New OdbcConnection

        Try
            _Connessione.ConnectionString = Login.DBAziendaString
            _Connessione.Open()

            Dim _Temp As CentroDiCosto = RecuperaCentroDiCosto(_Connessione, Codice, VediAnnullati)

            _Connessione.Close()
            Return _Temp
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            _Connessione.Close()
            Return Nothing
        Finally
            If _Connessione.State <> ConnectionState.Closed Then
                _Connessione.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction so the three-argument overload builds its command without
    ''' one.
    ''' </summary>
    Public Function RecuperaCentroDiCosto(ByRef DBData As OdbcConnection, Codice As String, Optional VediAnnullati As Boolean = False) As CentroDiCosto
        Try
            Return RecuperaCentroDiCosto(DBData, Nothing, Codice, VediAnnullati)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the query and returns a CentroDiCosto; the two shorter overloads end up here.
    ''' </summary>
    Public Function RecuperaCentroDiCosto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codice As String, Optional VediAnnullati As Boolean = False) As CentroDiCosto
        Try
            Dim _DatiRitorno As DataTable
            Dim _OggettoLeggiDati As OdbcDataAdapter
            Dim _Comando As OdbcCommand
            Dim _RigheDati As IEnumerator
            Dim _Query As String

            ' A row matches the company when DITTA is null, empty or equal to Login.Azienda, so
            ' rows without a company are visible to every company.
            _Query = "SELECT * FROM an_coan_ccost WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            ' Unless VediAnnullati is True, only rows with STATO null or empty are returned; any
            ' other STATO value hides the row.
            If Not VediAnnullati Then _Query &= " AND (STATO IS NULL OR STATO = '') "
            _Query &= " AND CODICE = ?"

            _Comando = Nothing
            ' The transaction is attached only when one is supplied, so the same query can run
            ' either standalone or inside a caller's open transaction.
            If DBDataTran Is Nothing Then
                _Comando = New OdbcCommand(_Query, DBData)
            Else
                _Comando = New OdbcCommand(_Query, DBData, DBDataTran)
            End If
            _Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' The code is made non-null and trimmed before validation; a Nothing code becomes an
            ' empty string rather than raising on Trim.
            _Comando.Parameters.AddWithValue("CODICE", Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.NoApici) & "")
            _OggettoLeggiDati = New OdbcDataAdapter(_Comando)
            _DatiRitorno = New DataTable
            _OggettoLeggiDati.Fill(_DatiRitorno)
            _RigheDati = _DatiRitorno.Rows.GetEnumerator

            ' The result starts as an empty CentroDiCosto, so no matching row yields an empty
            ' object, not Nothing. Each matching row overwrites the previous one, so the caller
            ' receives the last row the adapter returned. For example, a shared row with DITTA ''
            ' and a company row with the same CODICE both match.
            Dim _Temp As New CentroDiCosto
            While _RigheDati.MoveNext
                _Temp = RiempiStrutturaCentroDiCosto(_RigheDati)
            End While

            Return _Temp
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wrapper with its own connection; returns Nothing when the connection or query fails.
    ''' </summary>
    Public Function RecuperaListaCentriDiCostoDaCodMacroCentro(CodiceMacroCc As String) As ArrayList
        Dim _Connessione As New OdbcConnection

        Try
            _Connessione.ConnectionString = Login.DBAziendaString
            _Connessione.Open()

            Dim _Temp As ArrayList = RecuperaListaCentriDiCostoDaCodMacroCentro(_Connessione, CodiceMacroCc)

            _Connessione.Close()
            Return _Temp
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            _Connessione.Close()
            Return Nothing
        Finally
            If _Connessione.State <> ConnectionState.Closed Then
                _Connessione.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Forwards with a Nothing transaction to the full overload.
    ''' </summary>
    Public Function RecuperaListaCentriDiCostoDaCodMacroCentro(ByRef DBData As OdbcConnection, CodiceMacroCc As String) As ArrayList
        Try
            Return RecuperaListaCentriDiCostoDaCodMacroCentro(DBData, Nothing, CodiceMacroCc)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every active cost centre of the company whose CODMACROCC equals the trimmed code.
    ''' Cancelled rows are always excluded here, with no VediAnnullati option. An empty ArrayList
    ''' means no match, and an element is Nothing if filling that row failed.
    ''' </summary>
    Public Function RecuperaListaCentriDiCostoDaCodMacroCentro(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceMacroCc As String) As ArrayList
        Try
            Dim _DatiRitorno As DataTable
            Dim _OggettoLeggiDati As OdbcDataAdapter
            Dim _Comando As OdbcCommand
            Dim _RigheDati As IEnumerator
            Dim _Query As String

            _Query = "SELECT * FROM an_coan_ccost WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
            _Query &= " AND CODMACROCC = ?"

            _Comando = Nothing
            If DBDataTran Is Nothing Then
                _Comando = New OdbcCommand(_Query, DBData)
            Else
                _Comando = New OdbcCommand(_Query, DBData, DBDataTran)
            End If
            ' DITTA is bound first and CODMACROCC second, matching the order of the ? markers.
            _Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            _Comando.Parameters.AddWithValue("CODMACROCC", Utility.ValidateString((CodiceMacroCc & "").Trim, TelnoVan.TelnoVan.MatchType.NoApici) & "")
            _OggettoLeggiDati = New OdbcDataAdapter(_Comando)
            _DatiRitorno = New DataTable
            _OggettoLeggiDati.Fill(_DatiRitorno)
            _RigheDati = _DatiRitorno.Rows.GetEnumerator

            Dim _Listino As New ArrayList
            While _RigheDati.MoveNext
                _Listino.Add(RiempiStrutturaCentroDiCosto(_RigheDati))
            End While

            Return _Listino
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wrapper with its own connection around the macro-centre list query.
    ''' </summary>
    Public Function RecuperaListaMacroCentriCostoAssociati(Optional VediAnnullati As Boolean = False) As ArrayList
        Dim _Connessione As New OdbcConnection

        Try
            _Connessione.ConnectionString = Login.DBAziendaString
            _Connessione.Open()

            Dim _Temp As ArrayList = RecuperaListaMacroCentriCostoAssociati(_Connessione, VediAnnullati)

            _Connessione.Close()
            Return _Temp
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            _Connessione.Close()
            Return Nothing
        Finally
            If _Connessione.State <> ConnectionState.Closed Then
                _Connessione.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Forwards with a Nothing transaction to the full overload.
    ''' </summary>
    Public Function RecuperaListaMacroCentriCostoAssociati(ByRef DBData As OdbcConnection, Optional VediAnnullati As Boolean = False) As ArrayList
        Try
            Return RecuperaListaMacroCentriCostoAssociati(DBData, Nothing, VediAnnullati)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the list of macro-centre codes that at least one visible cost centre refers to, as
    ''' trimmed strings rather than structures.
    ''' </summary>
    Public Function RecuperaListaMacroCentriCostoAssociati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Optional VediAnnullati As Boolean = False) As ArrayList
        Try
            Dim _DatiRitorno As DataTable
            Dim _OggettoLeggiDati As OdbcDataAdapter
            Dim _Comando As OdbcCommand
            Dim _RigheDati As IEnumerator
            Dim _Query As String

            ' DISTINCT is applied by the database before the values are trimmed. The company
            ' filter is the same as in the other cost-centre reads.
            _Query = "SELECT DISTINCT CODMACROCC FROM an_coan_ccost WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) "
            If Not VediAnnullati Then _Query &= " AND (STATO IS NULL OR STATO = '') "
            ' Empty codes are excluded here. Null codes also fail the <> comparison in SQL, so
            ' only rows with a real code reach the list.
            _Query &= " AND CODMACROCC<>''"

            _Comando = Nothing
            If DBDataTran Is Nothing Then
                _Comando = New OdbcCommand(_Query, DBData)
            Else
                _Comando = New OdbcCommand(_Query, DBData, DBDataTran)
            End If
            _Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            _OggettoLeggiDati = New OdbcDataAdapter(_Comando)
            _DatiRitorno = New DataTable
            _OggettoLeggiDati.Fill(_DatiRitorno)
            _RigheDati = _DatiRitorno.Rows.GetEnumerator

            Dim _Listino As New ArrayList
            While _RigheDati.MoveNext
                ' Each value is made non-null and trimmed before being added to the list.
                _Listino.Add((_RigheDati.Current("CODMACROCC") & "").Trim)
            End While

            Return _Listino
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Voce di costo"
    ''' <summary>
    ''' Same row-filling rule as RiempiStrutturaCentroDiCosto, reading CODICE, DESCRIZIONE and
    ''' CATEGCONTCESP from the current row.
    ''' </summary>
    Private Function RiempiStrutturaVoceDiCosto(ByVal RigheDati As System.Collections.IEnumerator) As VoceDiCosto
        Try
            Dim _Temp As New VoceDiCosto

            _Temp.Codice = RigheDati.Current("CODICE")
            _Temp.Desc = RigheDati.Current("DESCRIZIONE")
            _Temp.CodCategContCesp = RigheDati.Current("CATEGCONTCESP")

            Return _Temp
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Wrapper with its own connection; returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaVoceDiCosto(Codice As String, Optional VediAnnullati As Boolean = False) As VoceDiCosto
        Dim _Connessione As New OdbcConnection

        Try
            _Connessione.ConnectionString = Login.DBAziendaString
            _Connessione.Open()

            Dim _Temp As VoceDiCosto = RecuperaVoceDiCosto(_Connessione, Codice, VediAnnullati)

            _Connessione.Close()
            Return _Temp
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            _Connessione.Close()
            Return Nothing
        Finally
            If _Connessione.State <> ConnectionState.Closed Then
                _Connessione.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Forwards with a Nothing transaction to the full overload.
    ''' </summary>
    Public Function RecuperaVoceDiCosto(ByRef DBData As OdbcConnection, Codice As String, Optional VediAnnullati As Boolean = False) As VoceDiCosto
        Try
            Return RecuperaVoceDiCosto(DBData, Nothing, Codice, VediAnnullati)
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Mirrors RecuperaCentroDiCosto on an_coan_vcost. It uses the same company and STATO filters
    ''' and trimmed-code lookup, and returns an empty VoceDiCosto when nothing matches or the last
    ''' matching row when several do.
    ''' </summary>
    Public Function RecuperaVoceDiCosto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codice As String, Optional VediAnnullati As Boolean = False) As VoceDiCosto
        Try
            Dim _DatiRitorno As DataTable
            Dim _OggettoLeggiDati As OdbcDataAdapter
            Dim _Comando As OdbcCommand
            Dim _RigheDati As IEnumerator
            Dim _Query As String

            _Query = "SELECT * FROM an_coan_vcost WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            If Not VediAnnullati Then _Query &= " AND (STATO IS NULL OR STATO = '') "
            _Query &= " AND CODICE = ?"

            _Comando = Nothing
            If DBDataTran Is Nothing Then
                _Comando = New OdbcCommand(_Query, DBData)
            Else
                _Comando = New OdbcCommand(_Query, DBData, DBDataTran)
            End If
            _Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            _Comando.Parameters.AddWithValue("CODICE", Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.NoApici) & "")
            _OggettoLeggiDati = New OdbcDataAdapter(_Comando)
            _DatiRitorno = New DataTable
            _OggettoLeggiDati.Fill(_DatiRitorno)
            _RigheDati = _DatiRitorno.Rows.GetEnumerator

            Dim _Temp As New VoceDiCosto
            While _RigheDati.MoveNext
                _Temp = RiempiStrutturaVoceDiCosto(_RigheDati)
            End While

            Return _Temp
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

    Partial Public Structure BudgetSpesa

        ''' <summary>
        ''' Twelve monthly amounts (Mese01 to Mese12) each have a Saldato flag with the same number,
        ''' and a ConsMese set with the same indexes follows.
        ''' </summary>
        Dim Chiave As Integer
        Dim Conto As String
        Dim Anno As Integer
        Dim Tipo As TelnoVan.TelnoVan.Periodo
        Dim Mese01 As Decimal
        Dim Mese02 As Decimal
        Dim Mese03 As Decimal
        Dim Mese04 As Decimal
        Dim Mese05 As Decimal
        Dim Mese06 As Decimal
        Dim Mese07 As Decimal
        Dim Mese08 As Decimal
        Dim Mese09 As Decimal
        Dim Mese10 As Decimal
        Dim Mese11 As Decimal
        Dim Mese12 As Decimal
        Dim Saldato01 As Boolean
        Dim Saldato02 As Boolean
        Dim Saldato03 As Boolean
        Dim Saldato04 As Boolean
        Dim Saldato05 As Boolean
        Dim Saldato06 As Boolean
        Dim Saldato07 As Boolean
        Dim Saldato08 As Boolean
        Dim Saldato09 As Boolean
        Dim Saldato10 As Boolean
        Dim Saldato11 As Boolean
        Dim Saldato12 As Boolean

        Dim Banca As String
        Dim CodGruppo As String

        ''' <summary>
        ''' The posticipo and segno fields use enum types declared in FunzioniCashflow.
        ''' </summary>
        Dim TipoPosticipoScad As FunzioniCashflow.TipoPosticipoScadenze
        Dim PosticipoScad As Integer
        Dim Segno As FunzioniCashflow.Segno
        Dim UsaInCashflow As Boolean
        Dim Descrizione As String

        Dim CentroDiCosto As String
        Dim VoceDiCosto As String
        Dim Fornitore As String

        Dim ConsMese01 As Decimal
        Dim ConsMese02 As Decimal
        Dim ConsMese03 As Decimal
        Dim ConsMese04 As Decimal
        Dim ConsMese05 As Decimal
        Dim ConsMese06 As Decimal
        Dim ConsMese07 As Decimal
        Dim ConsMese08 As Decimal
        Dim ConsMese09 As Decimal
        Dim ConsMese10 As Decimal
        Dim ConsMese11 As Decimal
        Dim ConsMese12 As Decimal
        Dim TotaleAnnuo As Decimal
        Dim ConsTotaleAnnuo As Decimal
        Dim SaldatoAnnuo As Boolean

        Dim UtenteCreazione As String
        Dim DataCreazione As Integer
        Dim Revisione As Integer
        Dim DataUltimaSegnalazione As Integer

        Dim ContoCashflow As String
        Dim ModRiportaInCashflow As ModRiportoCashflow
        Dim TipoValoriz As TipoValorizzazioneBudget

        ''' <summary>
        ''' True for TipoValoriz SoloCosti or CostiERicavi; any other valorisation type gives False.
        ''' </summary>
        ReadOnly Property BudgetCosto As Boolean
            Get
                Return TipoValoriz = TipoValorizzazioneBudget.SoloCosti OrElse TipoValoriz = TipoValorizzazioneBudget.CostiERicavi
            End Get
        End Property

        Dim Nota As String
        ''' <summary>
        ''' A default property needs a parameter, so this one takes the TelnoVan instance;
        ''' budget(utility) returns Nota validated with MatchType.MultiLine.
        ''' </summary>
        Default ReadOnly Property Nota_ToHTML(Utility As TelnoVan.TelnoVan) As String
            Get
                Return Utility.ValidateString(Nota, TelnoVan.TelnoVan.MatchType.MultiLine)
            End Get
        End Property
        ''' <summary>
        ''' Same note text, validated with MatchType.ApiciMultiLine instead of MultiLine.
        ''' </summary>
        ReadOnly Property Nota_ToTextBox(Utility As TelnoVan.TelnoVan) As String
            Get
                Return Utility.ValidateString(Nota, TelnoVan.TelnoVan.MatchType.ApiciMultiLine)
            End Get
        End Property

        ''' <summary>
        ''' Running totals: each ProgressivoMeseN adds MeseN to the previous month's total. With
        ''' Mese01 100, Mese02 50 and Mese03 25, ProgressivoMese03 is 175.
        ''' </summary>
        ReadOnly Property ProgressivoMese01 As Decimal
            Get
                Return Mese01
            End Get
        End Property

        ReadOnly Property ProgressivoMese02 As Decimal
            Get
                Return ProgressivoMese01 + Mese02
            End Get
        End Property

        ReadOnly Property ProgressivoMese03 As Decimal
            Get
                Return ProgressivoMese02 + Mese03
            End Get
        End Property

        ReadOnly Property ProgressivoMese04 As Decimal
            Get
                Return ProgressivoMese03 + Mese04
            End Get
        End Property

        ''' <summary>
        ''' The chain shown here runs to month 05. Each total is recomputed from Mese01 on every
        ''' read, since nothing is cached.
        ''' </summary>
        ReadOnly Property ProgressivoMese05 As Decimal
            Get
                Return ProgressivoMese04 + Mese05
            End Get
        End Property

    End Structure

End Class
