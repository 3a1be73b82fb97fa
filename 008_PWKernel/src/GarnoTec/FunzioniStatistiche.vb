' Maintains two tables through ODBC: manually forced warehouse cost rows in st_costforz (update
' and delete) and turnover adjustment rows in st_rettfatt (read, insert, update, cancel, restore,
' delete). It also offers an in-memory helper that adds or subtracts weekly quantity and value
' totals. Most write operations come in pairs: one overload opens a connection from
' Login.DBAziendaString, starts a transaction, calls the overload that takes a connection and
' transaction, then commits or rolls back. The inner overloads never commit; they require exactly
' one affected row and report failure by logging and returning False, so the caller's transaction
' decides the outcome. Reads follow the same chain with an optional transaction.
Imports PWKernel
Imports System.Data.Odbc


Namespace Global.PWKernel
Partial Public Class FunzioniStatistiche

#Region "Proprieta"
#End Region

#Region "Metodi"

#Region "Funzioni pubbliche"

#Region "Costi magazzino manuali"

    ''' <summary>
    ''' Rewrites every editable column of the st_costforz row identified by chiave and stamps
    ''' PWDATA, PWUTENTE and PWPROGRAMMA from the server clock and Login. It runs inside the
    ''' caller's transaction and neither commits nor rolls back, so the caller must do so. It
    ''' returns False (after logging) when the statement fails or when it touches anything other
    ''' than one row, for example when chiave does not exist.
    ''' </summary>
    Public Function ModificaCostiMagaForzati(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal chiave As Integer, ByVal Prodotto As String, ByVal Magazzino As String, ByVal UM As String, ByVal AnnoMeseInizio As Integer, ByVal AnnoMeseFine As Integer, ByVal CPManodopera As Decimal, ByVal CPMateriale As Decimal, ByVal CPMacchina As Decimal, ByVal CPLavEsterna As Decimal, ByVal CPIndiretto As Decimal, ByVal CPAltri As Decimal, ByVal CPDirezionali As Decimal, ByVal CPAgg1 As Decimal, ByVal CPAgg2 As Decimal, ByVal CPAgg3 As Decimal) As Boolean
        Try
            Dim sSQL As String

            sSQL = "UPDATE st_costforz"
            sSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sSQL &= " PWUTENTE='" & Login.Utente & "',"
            sSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sSQL &= " MAGAZZINO='" & Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            sSQL &= " PRODOTTO='" & Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            sSQL &= " ANNOMESEINIZIO=" & AnnoMeseInizio & ","
            sSQL &= " ANNOMESEFINE=" & AnnoMeseFine & ","
            ' Math.Round without a MidpointRounding argument rounds halves to even, unlike the
            ' AwayFromZero used for VALDIF below, so 2.0000005 becomes 2.000000 here. Replace
            ' turns a culture's decimal comma into the dot the SQL literal needs, so "3,25" is
            ' written as 3.25.
            sSQL &= " CPMANODOPERA = " & Math.Round(CPManodopera, 6).ToString.Replace(",", ".") & ","
            sSQL &= " CPMATERIALE = " & Math.Round(CPMateriale, 6).ToString.Replace(",", ".") & ","
            sSQL &= " CPMACCHINA = " & Math.Round(CPMacchina, 6).ToString.Replace(",", ".") & ","
            sSQL &= " CPLAVESTERNA = " & Math.Round(CPLavEsterna, 6).ToString.Replace(",", ".") & ","
            sSQL &= " CPINDIRETTO = " & Math.Round(CPIndiretto, 6).ToString.Replace(",", ".") & ","
            sSQL &= " CPALTRI = " & Math.Round(CPAltri, 6).ToString.Replace(",", ".") & ","
            sSQL &= " CPDIREZIONALI = " & Math.Round(CPDirezionali, 6).ToString.Replace(",", ".") & ","
            sSQL &= " CPAGG1 = " & Math.Round(CPAgg1, 6).ToString.Replace(",", ".") & ","
            sSQL &= " CPAGG2 = " & Math.Round(CPAgg2, 6).ToString.Replace(",", ".") & ","
            sSQL &= " CPAGG3 = " & Math.Round(CPAgg3, 6).ToString.Replace(",", ".") & ","
            sSQL &= " UM='" & Utility.ValidateString(UM, TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            sSQL &= " WHERE CHIAVE=" & chiave

            Dim dbCommand As OdbcCommand = New OdbcCommand(sSQL, dbData, dbDataTran)
            ' A count other than 1 is turned into an exception, so zero matches and multiple
            ' matches both end in the Catch and yield False.
            If dbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_update_st_costforz_" & chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one forced cost row in its own connection and transaction by delegating to the
    ''' overload below. When that overload returns False, it throws so the Catch rolls back. In that
    ''' case the failure is logged twice: once by the inner overload and once here.
    ''' </summary>
    Public Function EliminaCostiMagaForzati(ByVal chiave As Integer) As Boolean
        Dim dbData As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing

        Try
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()
            dbDataTran = dbData.BeginTransaction()

            If Not EliminaCostiMagaForzati(dbData, dbDataTran, chiave) Then Throw New Exception("er_EliminaForzatura_" & chiave)
            dbDataTran.Commit()
            dbData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' dbDataTran is still Nothing if Open or BeginTransaction failed, so there is nothing
            ' to roll back in that case.
            If dbDataTran IsNot Nothing Then dbDataTran.Rollback()
            Return False
        Finally
            ' ConnectionState.Closed is 0, so this closes the connection only when an exception
            ' left it open, such as after a failed delete.
            If dbData.State <> 0 Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the st_costforz row whose CHIAVE equals chiave through Utility.DeleteRecord, using
    ''' the caller's transaction. Any count other than 1 makes it log and return False.
    ''' </summary>
    Public Function EliminaCostiMagaForzati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal chiave As Integer) As Boolean
        Try
            Dim Condizioni As New Specialized.StringCollection
            Condizioni.Add("CHIAVE=" & CStr(chiave))

            If Utility.DeleteRecord(DBData, DBDataTran, "st_costforz", Condizioni, True) <> 1 Then Throw New Exception("ErrDelete")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Statistica VA/QT"
    ''' <summary>
    ''' Adds qta and vaTot to the week slot of listaQT and listaVA when somma is True, and subtracts
    ''' them otherwise. This lets a caller move a quantity and value in or out of a weekly total. If
    ''' reading or writing a slot throws, the error is logged under "PWNET" and False is returned.
    ''' Because QT is updated before VA, a failure on the VA slot leaves the QT change in place.
    ''' </summary>
    Public Function SommaValoriStatWeek(ByRef objValStat As ValStatWeek, ByVal week As Integer, ByVal qta As Decimal, ByVal vaTot As Decimal, ByVal somma As Boolean) As Boolean
        Try
            If somma Then
                objValStat.listaQT(week) += qta
                objValStat.listaVA(week) += vaTot


            Else
                objValStat.listaQT(week) -= qta
                objValStat.listaVA(week) -= vaTot
            End If


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")

            Return False
        End Try
    End Function
#End Region

#Region "Rettifiche fatturato"

    ''' <summary>
    ''' Copies the row the enumerator is currently positioned on into a new RettificaFatturato, so
    ''' MoveNext must already have returned True. The columns are read by name through the
    ''' late-bound Current. A missing column, or a DBNull in a column converted with CStr or CDec,
    ''' makes it log and return Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRettificaFatturato(ByVal RigheDati As IEnumerator) As RettificaFatturato
        Try
            Return New RettificaFatturato With {
                .Chiave = CInt(RigheDati.Current("CHIAVE")),
                .Anno = CInt(RigheDati.Current("ANNO")),
                .Mese = CInt(RigheDati.Current("MESE")),
                .ClieFat = CStr(RigheDati.Current("CLIEFAT")),
                .ClieSped = CStr(RigheDati.Current("CLIESPED")),
                .ClieRett = CStr(RigheDati.Current("CLIERETT")),
                .ValDif = CDec(RigheDati.Current("VALDIF"))
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one active adjustment by key using a dedicated connection with no transaction. The
    ''' connection is closed on both success and error paths.
    ''' </summary>
    Public Function RecuperaRettificaFatturato(ByVal Chiave As Integer) As RettificaFatturato
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim tmpRetFat As RettificaFatturato = RecuperaRettificaFatturato(DBData, Chiave)
            DBData.Close()
            Return tmpRetFat
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that runs the lookup on the caller's open connection with no
    ''' transaction.
    ''' </summary>
    Public Function RecuperaRettificaFatturato(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As RettificaFatturato
        Try
            Return RecuperaRettificaFatturato(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the row with the given CHIAVE only if it belongs to the current company or to none
    ''' (DITTA null or empty), and only if STATO is null or empty. A row cancelled by
    ''' AnnullaRettificaFatturato (STATO "A") is therefore not found. The command is built with or
    ''' without the transaction so it can run inside a caller's pending work.
    ''' </summary>
    Public Function RecuperaRettificaFatturato(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As RettificaFatturato
        Try
            Dim sSQL As String = "SELECT * FROM st_rettfatt WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & Chiave
            Dim dbCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                dbCommand = New OdbcCommand(sSQL, DBData)
            Else
                dbCommand = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            Dim daData As New OdbcDataAdapter(dbCommand)
            Dim dtData As New DataTable
            daData.Fill(dtData)

            Dim objRigheDati As IEnumerator = dtData.Rows.GetEnumerator
            ' With no matching row, the loop never runs and the caller receives this freshly
            ' constructed object rather than Nothing. Nothing comes back only on an error, or when
            ' the row could not be mapped.
            Dim objRettificaFatturato As New RettificaFatturato
            ' If more than one row matched, each one overwrites the previous, so the last row read
            ' is returned.
            While objRigheDati.MoveNext
                objRettificaFatturato = RiempiStrutturaRettificaFatturato(objRigheDati)
            End While

            Return objRettificaFatturato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up an adjustment by period and client codes using a dedicated connection.
    ''' ChiaveDaEscludere is passed on unchanged.
    ''' </summary>
    Public Function RecuperaRettificaFatturatoDaParametri(ByVal Anno As Integer, ByVal Mese As Integer, ByVal ClieFat As String, ByVal ClieSped As String, ByVal ClieRett As String, Optional ByVal ChiaveDaEscludere As Integer = 0) As RettificaFatturato
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim tmpRetFat As RettificaFatturato = RecuperaRettificaFatturatoDaParametri(DBData, Anno, Mese, ClieFat, ClieSped, ClieRett, ChiaveDaEscludere)
            DBData.Close()
            Return tmpRetFat
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that runs the parameter lookup on the caller's connection with no
    ''' transaction.
    ''' </summary>
    Public Function RecuperaRettificaFatturatoDaParametri(ByRef DBData As OdbcConnection, ByVal Anno As Integer, ByVal Mese As Integer, ByVal ClieFat As String, ByVal ClieSped As String, ByVal ClieRett As String, Optional ByVal ChiaveDaEscludere As Integer = 0) As RettificaFatturato
        Try
            Return RecuperaRettificaFatturatoDaParametri(DBData, Nothing, Anno, Mese, ClieFat, ClieSped, ClieRett, ChiaveDaEscludere)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds a company row (or a row with no company) with the same ANNO, MESE, CLIEFAT, CLIESPED
    ''' and CLIERETT. Unlike the lookup by key, it has no STATO filter, so cancelled rows also
    ''' match. Client codes that are Nothing are treated as "" and all codes are trimmed, so " C01 "
    ''' matches a stored "C01". As with the lookup by key, no match returns an empty new object and
    ''' several matches return the last one read.
    ''' </summary>
    Public Function RecuperaRettificaFatturatoDaParametri(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer, ByVal Mese As Integer, ByVal ClieFat As String, ByVal ClieSped As String, ByVal ClieRett As String, Optional ByVal ChiaveDaEscludere As Integer = 0) As RettificaFatturato
        Try
            Dim sSQL As String = "SELECT * FROM st_rettfatt WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
            ' The default 0 disables the exclusion. A nonzero value lets a row being edited be
            ' compared with other rows without matching itself; for example, ChiaveDaEscludere =
            ' 12 ignores row 12.
            If ChiaveDaEscludere <> 0 Then sSQL &= " AND CHIAVE <> " & ChiaveDaEscludere
            sSQL &= " AND ANNO = " & Anno
            sSQL &= " AND MESE = " & Mese
            sSQL &= " AND CLIEFAT = '" & Utility.ValidateString(If(ClieFat, "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            sSQL &= " AND CLIESPED = '" & Utility.ValidateString(If(ClieSped, "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            sSQL &= " AND CLIERETT = '" & Utility.ValidateString(If(ClieRett, "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            Dim dbCommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                dbCommand = New OdbcCommand(sSQL, DBData)
            Else
                dbCommand = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            Dim daData As New OdbcDataAdapter(dbCommand)
            Dim dtData As New DataTable
            daData.Fill(dtData)

            Dim objRigheDati As IEnumerator = dtData.Rows.GetEnumerator
            Dim objRettificaFatturato As New RettificaFatturato
            While objRigheDati.MoveNext
                objRettificaFatturato = RiempiStrutturaRettificaFatturato(objRigheDati)
            End While

            Return objRettificaFatturato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one adjustment in its own transaction. On failure it rolls back, and the exception
    ''' message carries all the input values.
    ''' </summary>
    Public Function InserisciRettificaFatturato(ByVal Anno As Integer, ByVal Mese As Integer, ByVal ClieFat As String, ByVal ClieSped As String, ByVal ClieRett As String, ByVal ValDif As Decimal) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not InserisciRettificaFatturato(DBData, DBDataTran, Anno, Mese, ClieFat, ClieSped, ClieRett, ValDif) Then Throw New Exception("er_InserisciRettificaFatturato_" & Anno & "_" & Mese & "_" & ClieFat & "_" & ClieSped & "_" & ClieRett & "_" & ValDif)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts an active adjustment for the current company inside the caller's transaction. INUSE
    ''' is set to 0, USERINUSE to the session id, PRGINUSE to empty, STATO to empty, and the audit
    ''' columns from Login. Client codes that are Nothing become "" and all codes are trimmed before
    ''' they are written.
    ''' </summary>
    Public Function InserisciRettificaFatturato(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer, ByVal Mese As Integer, ByVal ClieFat As String, ByVal ClieSped As String, ByVal ClieRett As String, ByVal ValDif As Decimal) As Boolean
        Try
            Dim sSQL As String = "INSERT INTO st_rettfatt (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, ANNO, MESE, CLIEFAT, CLIESPED, CLIERETT, VALDIF) VALUES"
            sSQL &= "(0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' The key is computed inside the INSERT as one more than the largest CHIAVE across the
            ' whole table, regardless of DITTA, or 1 when the table is empty. For example,
            ' existing keys 3 and 7 give 8.
            sSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM st_rettfatt AS NEWK), "
            sSQL &= Anno & ","
            sSQL &= Mese & ","
            sSQL &= "'" & Utility.ValidateString(If(ClieFat, "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            sSQL &= "'" & Utility.ValidateString(If(ClieSped, "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            sSQL &= "'" & Utility.ValidateString(If(ClieRett, "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' Rounds to 6 decimals with halves away from zero, so 2.0000005 becomes 2.000001. A
            ' decimal ',' of the current culture then becomes '.': "12,5" becomes 12.5.
            sSQL &= Math.Round(ValDif, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ")"

            Dim dbCommand As OdbcCommand = New OdbcCommand(sSQL, DBData, DBDataTran)
            ' Exactly one inserted row counts as success; any other count is logged and reported
            ' as False.
            If dbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRettificaFatturato_" & Anno & "_" & Mese & "_" & ClieFat & "_" & ClieSped & "_" & ClieRett & "_" & ValDif)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates one adjustment in its own transaction, rolling back and returning False when the
    ''' inner update fails.
    ''' </summary>
    Public Function ModificaRettificaFatturato(ByVal Chiave As Integer, ByVal Anno As Integer, ByVal Mese As Integer, ByVal ClieFat As String, ByVal ClieSped As String, ByVal ClieRett As String, ByVal ValDif As Decimal) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not ModificaRettificaFatturato(DBData, DBDataTran, Chiave, Anno, Mese, ClieFat, ClieSped, ClieRett, ValDif) Then Throw New Exception("er_ModificaRettificaFatturato_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites period, client codes and VALDIF of the row with the given CHIAVE, and refreshes
    ''' the audit columns. DITTA and STATO are left untouched, so a cancelled row stays cancelled.
    ''' Success requires exactly one updated row.
    ''' </summary>
    Public Function ModificaRettificaFatturato(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Anno As Integer, ByVal Mese As Integer, ByVal ClieFat As String, ByVal ClieSped As String, ByVal ClieRett As String, ByVal ValDif As Decimal) As Boolean
        Try
            Dim sSQL As String = "UPDATE st_rettfatt SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            sSQL &= " ANNO = " & Anno & ","
            sSQL &= " MESE = " & Mese & ","
            sSQL &= " CLIEFAT = '" & Utility.ValidateString(If(ClieFat, "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            sSQL &= " CLIESPED = '" & Utility.ValidateString(If(ClieSped, "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            sSQL &= " CLIERETT = '" & Utility.ValidateString(If(ClieRett, "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' Uses the same away-from-zero rounding to 6 decimals and the same comma-to-dot
            ' conversion as the insert, so both paths store identical literals for the same value.
            sSQL &= " VALDIF = " & Math.Round(ValDif, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
            sSQL &= " WHERE CHIAVE = " & Chiave

            Dim dbCommand As OdbcCommand = New OdbcCommand(sSQL, DBData, DBDataTran)
            If dbCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRettificaFatturato_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancels one adjustment in its own transaction, rolling back if the flag could not be set on
    ''' exactly one row.
    ''' </summary>
    Public Function AnnullaRettificaFatturato(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not AnnullaRettificaFatturato(DBData, DBDataTran, Chiave) Then Throw New Exception("er_AnnullaRettificaFatturato_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Cancellation is logical: STATO is set to "A" through Utility.SetFlag, so the row remains in
    ''' the table. After this, RecuperaRettificaFatturato by key no longer finds it, while the
    ''' parameter lookup still does.
    ''' </summary>
    Public Function AnnullaRettificaFatturato(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Condizioni As New Specialized.StringCollection
            Condizioni.Add("CHIAVE=" & Chiave)
            If Utility.SetFlag(DBData, DBDataTran, "st_rettfatt", "A", "STATO", Condizioni) <> 1 Then Throw New Exception("er_AnnullaRettificaFatturato_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores one cancelled adjustment in its own transaction, rolling back on failure.
    ''' </summary>
    Public Function RipristinaRettificaFatturato(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not RipristinaRettificaFatturato(DBData, DBDataTran, Chiave) Then Throw New Exception("er_RipristinaRettificaFatturato_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reverses AnnullaRettificaFatturato by setting STATO back to "". This makes the row visible
    ''' again to the lookup by key. Success requires exactly one flagged row.
    ''' </summary>
    Public Function RipristinaRettificaFatturato(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Condizioni As New Specialized.StringCollection
            Condizioni.Add("CHIAVE=" & Chiave)
            If Utility.SetFlag(DBData, DBDataTran, "st_rettfatt", "", "STATO", Condizioni) <> 1 Then Throw New Exception("er_RipristinaRettificaFatturato_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Physically deletes one adjustment in its own transaction, rolling back when the inner delete
    ''' does not remove exactly one row.
    ''' </summary>
    Public Function EliminaRettificaFatturato(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaRettificaFatturato(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaRettificaFatturato_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike the cancellation, this removes the row through Utility.DeleteRecord, so it cannot be
    ''' restored with RipristinaRettificaFatturato. A count other than 1 is logged and reported as
    ''' False.
    ''' </summary>
    Public Function EliminaRettificaFatturato(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Condizioni As New Specialized.StringCollection
            Condizioni.Add("CHIAVE=" & Chiave)

            If Utility.DeleteRecord(DBData, DBDataTran, "st_rettfatt", Condizioni, True) <> 1 Then Throw New Exception("er_EliminaRettificaFatturato_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region
#End Region

#End Region

End Class
End Namespace
