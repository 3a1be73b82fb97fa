' Manages general-ledger account records: it picks the lookup source, key column, label column and
' filter for an account popup from a posting causale and a row type; it reads an account's
' description and state; it checks whether a registration uses accounts flagged for analytic
' accounting; and it updates, deletes, annuls, restores or locks an account row in an_contige.
' Most operations come in layers. An outer overload opens a connection from Login.DBAziendaString,
' and for writes starts a transaction, then delegates to an overload that takes the caller's
' connection and transaction, so several steps can share one transaction. Every layer logs
' exceptions with Utility.LogRecord and returns a failure value instead of rethrowing. The three
' read queries accept rows whose DITTA is null, empty or equal to Login.Azienda.
Imports System.Data.Odbc
Imports System.Collections.Specialized

Partial Public Class FunzioniAnagraficheCoge
#Region "Conti"

    ''' <summary>
    ''' Opens a dedicated connection and delegates. The four ByRef outputs are only assigned by the
    ''' innermost overload, so if the causale cannot be loaded the caller gets back whatever values
    ''' it passed in.
    ''' </summary>
    Public Sub CostruisciPopUpInfoConto(ByVal CodCausaleContabile As String, ByVal TipoRiga As String, ByRef TabellaRif As String, ByRef CampoCodice As String, ByRef CampoDesc As String, ByRef Filter As String)
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            CostruisciPopUpInfoConto(DBData, CodCausaleContabile, TipoRiga, TabellaRif, CampoCodice, CampoDesc, Filter)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Loads the causale by trimmed code and treats an empty Codice as "not found". The thrown
    ''' exception is caught and logged below, so the outputs stay untouched and the caller is never
    ''' told of the failure.
    ''' </summary>
    Public Sub CostruisciPopUpInfoConto(ByRef DBData As OdbcConnection, ByVal CodCausaleContabile As String, ByVal TipoRiga As String, ByRef TabellaRif As String, ByRef CampoCodice As String, ByRef CampoDesc As String, ByRef Filter As String)
        Try
            Dim Fun As New FunzioniAnagrafiche(Login)
            Dim ObjCausaleContabile As FunzioniAnagrafiche.CausaleContabile = Fun.RecuperaCausaleContabile(DBData, CodCausaleContabile.Trim)

            If ObjCausaleContabile.Codice.Trim = "" Then
                Throw New Exception("er_RecuperaCausaleContabile_" & CodCausaleContabile.Trim)
            End If

            CostruisciPopUpInfoConto(DBData, ObjCausaleContabile, TipoRiga, TabellaRif, CampoCodice, CampoDesc, Filter)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the lookup source from the row type and the causale's account typology. "T" reads
    ''' TipoContiTestata, while "C" and "D" both read TipoContiContropart. Any other row type, or a
    ''' typology with no Case, leaves all four outputs unchanged. For example, TipoRiga "C" with
    ''' TipoContiContropart = Economici yields an_contige, CODICE, DESCRIZIONE and Filter
    ''' "TIPOCONTO=1". Filter is a bare condition with no WHERE keyword, and "" means no
    ''' restriction.
    ''' </summary>
    Public Sub CostruisciPopUpInfoConto(ByRef DBData As OdbcConnection, ByVal ObjCausaleContabile As FunzioniAnagrafiche.CausaleContabile, ByVal TipoRiga As String, ByRef TabellaRif As String, ByRef CampoCodice As String, ByRef CampoDesc As String, ByRef Filter As String)
        Try
            ' Trimmed so that a padded value such as "T " still matches.
            Select Case TipoRiga.Trim
                Case "T"
                    '***** testata
                    Select Case ObjCausaleContabile.TipoContiTestata
                        Case TipologiaConti.All
                            TabellaRif = "vl_conti_coge"
                            CampoCodice = "CODICE"
                            CampoDesc = "DESCRIZIONE"
                            Filter = ""
                        Case TipologiaConti.Generici
                            TabellaRif = "an_contige"
                            CampoCodice = "CODICE"
                            CampoDesc = "DESCRIZIONE"
                            Filter = ""
                        Case TipologiaConti.Economici
                            TabellaRif = "an_contige"
                            CampoCodice = "CODICE"
                            CampoDesc = "DESCRIZIONE"
                            ' Integer concatenation produces the text "TIPOCONTO=1"; the
                            ' Patrimoniali branch produces "TIPOCONTO=0".
                            Filter = "TIPOCONTO=" & 1
                        Case TipologiaConti.Patrimoniali
                            TabellaRif = "an_contige"
                            CampoCodice = "CODICE"
                            CampoDesc = "DESCRIZIONE"
                            Filter = "TIPOCONTO=" & 0
                        ' Customer and supplier typologies read vl_enti_pfin, using CONTOSTANDARD
                        ' as the code and RAGIONE as the label. Entities with an empty
                        ' CONTOSTANDARD are excluded, and customers are kept only where CODICE
                        ' equals CLIENTEFATTURAZIONE.
                        Case TipologiaConti.ClientiFornitore
                            TabellaRif = "vl_enti_pfin"
                            CampoCodice = "CONTOSTANDARD"
                            CampoDesc = "RAGIONE"
                            Filter = "CONTOSTANDARD<>'' AND ((CODICE=CLIENTEFATTURAZIONE and TIPO= 'CLIENTE') OR TIPO='FORNITORE')"
                        Case TipologiaConti.Clienti
                            TabellaRif = "vl_enti_pfin"
                            CampoCodice = "CONTOSTANDARD"
                            CampoDesc = "RAGIONE"
                            Filter = "CONTOSTANDARD<>'' AND CODICE=CLIENTEFATTURAZIONE and TIPO= 'CLIENTE'"
                        Case TipologiaConti.Fornitori
                            TabellaRif = "vl_enti_pfin"
                            CampoCodice = "CONTOSTANDARD"
                            CampoDesc = "RAGIONE"
                            Filter = "CONTOSTANDARD<>'' AND TIPO= 'FORNITORE'"
                    End Select
                ' Same mapping as the header branch, driven by the counterpart typology; changing
                ' one branch does not change the other.
                Case "C", "D"
                    '***** contropartita
                    Select Case ObjCausaleContabile.TipoContiContropart
                        Case TipologiaConti.All
                            TabellaRif = "vl_conti_coge"
                            CampoCodice = "CODICE"
                            CampoDesc = "DESCRIZIONE"
                            Filter = ""
                        Case TipologiaConti.Generici
                            TabellaRif = "an_contige"
                            CampoCodice = "CODICE"
                            CampoDesc = "DESCRIZIONE"
                            Filter = ""
                        Case TipologiaConti.Economici
                            TabellaRif = "an_contige"
                            CampoCodice = "CODICE"
                            CampoDesc = "DESCRIZIONE"
                            Filter = "TIPOCONTO=" & 1
                        Case TipologiaConti.Patrimoniali
                            TabellaRif = "an_contige"
                            CampoCodice = "CODICE"
                            CampoDesc = "DESCRIZIONE"
                            Filter = "TIPOCONTO=" & 0
                        Case TipologiaConti.ClientiFornitore
                            TabellaRif = "vl_enti_pfin"
                            CampoCodice = "CONTOSTANDARD"
                            CampoDesc = "RAGIONE"
                            Filter = "CONTOSTANDARD<>'' AND ((CODICE=CLIENTEFATTURAZIONE and TIPO= 'CLIENTE') OR TIPO='FORNITORE')"
                        Case TipologiaConti.Clienti
                            TabellaRif = "vl_enti_pfin"
                            CampoCodice = "CONTOSTANDARD"
                            CampoDesc = "RAGIONE"
                            Filter = "CONTOSTANDARD<>'' AND CODICE=CLIENTEFATTURAZIONE and TIPO= 'CLIENTE'"
                        Case TipologiaConti.Fornitori
                            TabellaRif = "vl_enti_pfin"
                            CampoCodice = "CONTOSTANDARD"
                            CampoDesc = "RAGIONE"
                            Filter = "CONTOSTANDARD<>'' AND TIPO= 'FORNITORE'"
                    End Select
            End Select
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when the connection cannot be opened. That is the same value returned for an
    ''' unknown code or a null description, so "" cannot tell an error apart from a missing account.
    ''' </summary>
    Public Function RecuperaDescrizioneConto(ByVal CodConto As String) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaDescrizioneConto = RecuperaDescrizioneConto(DBData, CodConto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return ""
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Runs outside any transaction by passing Nothing.
    ''' </summary>
    Public Function RecuperaDescrizioneConto(ByRef DBData As OdbcConnection, ByVal CodConto As String) As String
        Try
            RecuperaDescrizioneConto = RecuperaDescrizioneConto(DBData, Nothing, CodConto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reads DESCRIZIONE from vl_conti_coge, matching the trimmed code together with the company
    ''' filter. If both a shared row and a company-specific row match, ExecuteScalar returns the
    ''' first one the database delivers.
    ''' </summary>
    Public Function RecuperaDescrizioneConto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodConto As String) As String
        Try
            Dim Ssql As String
            Dim DBCommand As OdbcCommand
            Dim Result As String

            Ssql = "SELECT DESCRIZIONE FROM vl_conti_coge WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
            Ssql = Ssql & " AND CODICE='" & Utility.ValidateString(CodConto.Trim) & "'"

            DBCommand = Nothing
            ' When a transaction is pending on the connection, the command must be enlisted in it
            ' or ODBC refuses to execute it; that is why the command is built with DBDataTran when
            ' one is given.
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(Ssql, DBData)
            Else
                DBCommand = New OdbcCommand(Ssql, DBData, DBDataTran)
            End If
            ' Concatenating with "" turns both "no row" (Nothing) and a null column into an empty
            ' string.
            Result = DBCommand.ExecuteScalar & ""

            Return Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection for the check. A failure to connect reports False, which reads the
    ''' same as "no analytic accounts".
    ''' </summary>
    Public Function PresenzaContiAnalitica(KRegTestata As Int32) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            PresenzaContiAnalitica = PresenzaContiAnalitica(DBData, KRegTestata)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DBData.Close()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function PresenzaContiAnalitica(ByRef DBData As OdbcConnection, KRegTestata As Int32) As Boolean
        Try
            PresenzaContiAnalitica = PresenzaContiAnalitica(DBData, Nothing, KRegTestata)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Counts the distinct accounts that are used by non-annulled rows (STATO null or empty) of
    ''' dt_coge_lg for registration KRegTestata and that are flagged USAANALITICA=1. For example, a
    ''' registration with rows on three accounts, one of them flagged, gives a count of 1 and so
    ''' True.
    ''' </summary>
    Public Function PresenzaContiAnalitica(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KRegTestata As Int32) As String
        Try
            Dim Ssql As String
            Dim DBCommand As OdbcCommand
            Dim Result As Object

            Ssql = "SELECT COUNT(*) FROM vl_conti_coge WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')  "
            Ssql = Ssql & " AND CODICE IN (SELECT DISTINCT CODCONTO FROM dt_coge_lg WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            ' KRegTestata is an integer, so it is inserted without quotes.
            Ssql = Ssql & " AND KREGTESTATA=" & KRegTestata & ") AND USAANALITICA=1"

            DBCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(Ssql, DBData)
            Else
                DBCommand = New OdbcCommand(Ssql, DBData, DBDataTran)
            End If

            Result = DBCommand.ExecuteScalar

            ' A missing or null scalar yields False; only a positive count yields True.
            If Not (Result Is Nothing OrElse Result Is DBNull.Value) And (Integer.Parse(Result) > 0) Then Return True

            Return False

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the update in its own transaction. A False result from the inner overload is turned
    ''' into an exception so that the rollback path below runs.
    ''' </summary>
    Public Function ModificaConto(ByVal CodiceConto As String, ByVal Descrizione As String, ByVal TipoConto As TipoConto, ByVal VoceCosto As String, ByVal CentroCosto As String, ByVal ContoCespite As Boolean, ByVal ContoRiepilogo As String, ByVal ContoRiepilogoA1 As String, ByVal ContoRiepilogoA2 As String, ByVal ContoRiepilogoA3 As String, ByVal ValutaDef As String, ByVal SezConto As SezConto, ByVal UsaAnalitica As Boolean, ByVal Confidenziale As Boolean, ByVal TipoCosto As TipoCosto) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaConto(DBData, DBDataTran, CodiceConto, Descrizione, TipoConto, VoceCosto, CentroCosto, ContoCespite, ContoRiepilogo, ContoRiepilogoA1, ContoRiepilogoA2, ContoRiepilogoA3, ValutaDef, SezConto, UsaAnalitica, Confidenziale, TipoCosto) Then
                Throw New Exception("er_ModificaConto_" & CodiceConto)
            End If

            ' The connection is closed here on success; the Finally block closes it on every other
            ' path.
            DBDataTran.Commit()
            DBData.Close()

            ModificaConto = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            ModificaConto = False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Rewrites every editable column of the account and stamps the audit columns: PWDATA from the
    ''' database clock, PWUTENTE from the current user and PWPROGRAMMA from the current application
    ''' tab. The row is matched by CODICE alone, and this code is not trimmed, unlike the delete,
    ''' annul and restore paths. Each string has &amp; "" applied so that Nothing becomes an empty
    ''' string before ValidateString. The enum and Boolean parameters go in as numbers, the Booleans
    ''' through Convert_BooleanToInt.
    ''' </summary>
    Public Function ModificaConto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceConto As String, ByVal Descrizione As String, ByVal TipoConto As TipoConto, ByVal VoceCosto As String, ByVal CentroCosto As String, ByVal ContoCespite As Boolean, ByVal ContoRiepilogo As String, ByVal ContoRiepilogoA1 As String, ByVal ContoRiepilogoA2 As String, ByVal ContoRiepilogoA3 As String, ByVal ValutaDef As String, ByVal SezConto As SezConto, ByVal UsaAnalitica As Boolean, ByVal Confidenziale As Boolean, ByVal TipoCosto As TipoCosto) As Boolean
        Try
            Dim Ssql As String
            Ssql = "UPDATE an_contige"
            Ssql &= " SET PWDATA= CURRENT_TIMESTAMP,"
            Ssql &= " PWUTENTE= '" & Login.Utente & "',"
            Ssql &= " PWPROGRAMMA= '" & Login.ApplicazioneDelTab & "',"
            Ssql &= " DESCRIZIONE= '" & Utility.ValidateString(Descrizione & "") & "',"
            Ssql &= " TIPOCONTO=" & TipoConto & ","
            Ssql &= " VOCEDICOSTO = '" & Utility.ValidateString(VoceCosto & "") & "',"
            Ssql &= " CENTRODICOSTO= '" & Utility.ValidateString(CentroCosto & "") & "',"
            Ssql &= " CONTOCESPITE=" & Utility.Convert_BooleanToInt(ContoCespite) & ","
            Ssql &= " CONTORIEPILOGO= '" & Utility.ValidateString(ContoRiepilogo & "") & "',"
            Ssql &= " CONTORIEPILOGOA1= '" & Utility.ValidateString(ContoRiepilogoA1 & "") & "',"
            Ssql &= " CONTORIEPILOGOA2= '" & Utility.ValidateString(ContoRiepilogoA2 & "") & "',"
            Ssql &= " CONTORIEPILOGOA3= '" & Utility.ValidateString(ContoRiepilogoA3 & "") & "',"
            Ssql &= " VALUTADEF= '" & Utility.ValidateString(ValutaDef & "") & "',"
            Ssql &= " SEZCONTO= " & SezConto & ","
            Ssql &= " USAANALITICA= " & Utility.Convert_BooleanToInt(UsaAnalitica) & ","
            Ssql &= " CONFIDENZIALE= " & Utility.Convert_BooleanToInt(Confidenziale) & ","
            Ssql &= " TIPOCOSTO=" & TipoCosto

            Ssql &= " WHERE CODICE = '" & Utility.ValidateString(CodiceConto & "") & "'"

            Dim Cmd As New OdbcCommand(Ssql, DBData, DBDataTran)

            ' Exactly one updated row counts as success. An unknown code (0 rows) or a duplicated
            ' code (more than 1) both fail, and the outer overload then rolls back.
            If Cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_UPDATE an_contige")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wraps the two delete steps in one transaction, so either both take effect or neither does.
    ''' </summary>
    Public Function EliminaConto(ByVal CodiceConto As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not EliminaConto(DBData, DBDataTran, CodiceConto) Then
                Throw New Exception("er_EliminaConto")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes the account row and then calls EliminaRifIndiceAConto with type Generico in the same
    ''' transaction. The delete must affect exactly one row, and a failure in either step returns
    ''' False, so the wrapper rolls back.
    ''' </summary>
    Public Function EliminaConto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceConto As String) As Boolean
        Try
            Dim SQLWhere As New StringCollection

            SQLWhere.Add("CODICE = '" & Utility.ValidateString(CodiceConto.Trim) & "'")

            If Utility.DeleteRecord(DBData, DBDataTran, "an_contige", SQLWhere, True) <> 1 Then
                Throw New Exception("er_EliminaConto_" & CodiceConto)
            End If

            If Not EliminaRifIndiceAConto(DBData, DBDataTran, CodiceConto, TipologiaContoGeRiep.Generico, "") Then
                Throw New Exception("er_EliminaRifIndiceAConto_" & CodiceConto)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function AnnullaConto(ByVal CodiceConto As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not AnnullaConto(DBData, DBDataTran, CodiceConto) Then
                Throw New Exception("er_AnnullaConto")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Marks the account as annulled by setting STATO to "A" through Utility.SetFlag rather than
    ''' deleting it; exactly one row must be affected.
    ''' </summary>
    Public Function AnnullaConto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceConto As String) As Boolean
        Try
            Dim SQLWhere As New StringCollection

            SQLWhere.Add("CODICE = '" & Utility.ValidateString(CodiceConto.Trim) & "'")

            If Utility.SetFlag(DBData, DBDataTran, "an_contige", "A", "STATO", SQLWhere) <> 1 Then
                Throw New Exception("er_AnnullaConto_" & CodiceConto)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Transaction wrapper for restoring an annulled account; it commits only when the inner
    ''' overload reports success.
    ''' </summary>
    Public Function RipristinaConto(ByVal CodiceConto As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not RipristinaConto(DBData, DBDataTran, CodiceConto) Then
                Throw New Exception("er_RipristinaConto")
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reverses AnnullaConto by setting STATO back to the empty string; as with annulling, exactly
    ''' one row must be affected.
    ''' </summary>
    Public Function RipristinaConto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceConto As String, Optional ByRef Count As Integer = 0) As Boolean
        Try
            Dim SQLWhere As New StringCollection

            SQLWhere.Add("CODICE = '" & Utility.ValidateString(CodiceConto.Trim) & "'")

            If Utility.SetFlag(DBData, DBDataTran, "an_contige", "", "STATO", SQLWhere) <> 1 Then
                Throw New Exception("er_RipristinaConto_" & CodiceConto)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns "-1" on any error, "" when no row matches or STATO is empty or null, and otherwise
    ''' the stored state, for example "A" after AnnullaConto.
    ''' </summary>
    Public Function RecuperaStatoConto(ByVal CodiceConto As String) As String
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Passes Nothing as the transaction directly instead of going through the two-argument
            ' overload.
            Dim Result As String = RecuperaStatoConto(DBData, Nothing, CodiceConto)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "-1"
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    Public Function RecuperaStatoConto(ByRef DBData As OdbcConnection, ByVal CodiceConto As String) As String
        Try
            Return RecuperaStatoConto(DBData, Nothing, CodiceConto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "-1"
        End Try
    End Function
    ''' <summary>
    ''' Reads STATO with the company filter and the trimmed code, and can join a pending transaction
    ''' through DBdataTran.
    ''' </summary>
    Public Function RecuperaStatoConto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceConto As String) As String
        Try
            Dim Result As String = ""

            Dim Ssql As String = "SELECT STATO FROM an_contige WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND CODICE = '" & Utility.ValidateString(CodiceConto.Trim) & "'"

            Dim DBDataAdapter As New OdbcDataAdapter(Ssql, DBdata)
            ' Assigning the transaction, or Nothing when there is none, lets the adapter's SELECT
            ' run on a connection that has a pending transaction.
            DBDataAdapter.SelectCommand.Transaction = DBdataTran
            Dim DBDataTable As New DataTable

            DBDataAdapter.Fill(DBDataTable)

            ' When several rows match, for example a shared row and a company-specific row, the
            ' loop leaves the value of the last row returned.
            For Each DBMyRow As Object In DBDataTable.Rows
                Result = DBMyRow("STATO") & ""
            Next

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "-1"
        End Try
    End Function
    ''' <summary>
    ''' Takes the lock in a transaction of its own and commits it at once, so the lock outlives this
    ''' call and the connection. Any failure rolls back and returns False.
    ''' </summary>
    Public Function BloccaRecordConto(ByVal CodiceConto As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not BloccaRecordConto(DBData, DBDataTran, CodiceConto) Then
                Throw New Exception("er_BloccaRecordConto_" & CodiceConto)
            Else
                DBDataTran.Commit()
                DBData.Close()
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Locking is idempotent: when IsDBRecordLock already reports the row as locked, nothing is
    ''' written and the call still succeeds. Otherwise DBRecordLock is called with the session ID
    ''' and "AnagraficheCoge", and if it fails this returns False.
    ''' </summary>
    Public Function BloccaRecordConto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceConto As String) As Boolean
        Try
            Dim SQLWhere As New Collections.Specialized.StringCollection

            ' The code is not trimmed here, so a padded code can match a different row set than
            ' the trimmed lookups in the other operations.
            SQLWhere.Add("CODICE='" & Utility.ValidateString(CodiceConto & "") & "'")

            '*****se già lock...non rifaccio il lock
            If Not Utility.IsDBRecordLock(DBdata, DBdataTran, SQLWhere, "an_contige", True).isLock Then
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_contige", SQLWhere, True, Login.SessionID, "AnagraficheCoge", True) Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region
End Class
