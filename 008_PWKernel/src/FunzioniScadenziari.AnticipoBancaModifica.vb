' Edits, deletes and pays bank advances on receivable due dates, which are stored as rows of
' dt_scad_antbon. ModificaAnticipoBanca and EliminaAnticipoBanca each have two overloads. The
' outer overload opens a company-database connection and transaction, calls the overload that
' takes them, and commits or rolls back on its Boolean result; PagaAntBon's outer form follows the
' same pattern. The configured accounting software is read from the GestioneScadenziari parameters
' under MODCONTABILITA, and only PEGASOWEB causes accounting registrations to be deleted or
' written. Inner failures are raised as exceptions carrying a code and the key, logged through
' Utility.LogRecord, and returned as False.
Imports TelnoVan.TelnoVan
Imports System.Web
Imports Siberix.ReportWriter
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Net.Mail
Imports System.Data.Odbc
Imports System.Math
Imports System.Linq
Imports TelnoVan
Imports System.Data.SqlClient
Imports System.Collections.Generic


Partial Public Class FunzioniScadenziari

#Region "AnticipoBonificoBanca"


    ''' <summary>
    ''' Wraps the transactional overload so the row update and any registration changes are
    ''' committed together or not at all; returns False after logging on any failure.
    ''' </summary>
    Public Function ModificaAnticipoBanca(ByVal Chiave As Integer, _
                                          ByVal Perc As Decimal, _
                                          ByVal ContoAnt As String, _
                                          ByVal ContoAntTrans As String) As Boolean
        Dim odbcDBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            odbcDBData.ConnectionString = Login.DBAziendaString
            odbcDBData.Open()
            DBDataTran = odbcDBData.BeginTransaction()
            ' The inner overload signals failure by returning False rather than throwing, so it is
            ' turned into an exception here to reach the rollback in Catch.
            If Not Me.ModificaAnticipoBanca(odbcDBData, DBDataTran, Chiave, Perc, ContoAnt, ContoAntTrans) Then Throw New Exception("er_ModificaAnticipoBanca_" & Chiave)

            DBDataTran.Commit()
            odbcDBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so there is nothing
            ' to roll back then.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally
            ' Closes the connection on paths that skipped the Close above, such as after an
            ' exception.
            If odbcDBData.State <> ConnectionState.Closed Then odbcDBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Recomputes the advance amount as a new percentage of its due date's amount and, under
    ''' PegasoWeb accounting, replaces the accounting registration with one using ContoAnt and
    ''' ContoAntTrans. It never commits or rolls back: the caller owns the transaction and must undo
    ''' partial work when False comes back.
    ''' </summary>
    Public Function ModificaAnticipoBanca(ByRef DBData As OdbcConnection, _
                                          ByRef DBDataTran As OdbcTransaction, _
                                          ByVal Chiave As Integer, _
                                          ByVal Perc As Decimal, _
                                          ByVal ContoAnt As String, _
                                          ByVal ContoAntTrans As String) As Boolean
        ' A second connection to the company database, outside the caller's transaction, used only
        ' by PegasoWeb_InserisciRegAntBon below.
        Dim odbcDBAziendale As New OdbcConnection

        Try
            odbcDBAziendale.ConnectionString = Login.DBAziendaString
            odbcDBAziendale.Open()
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim FunzC As New FunzioniContabilita(Login)
            ' A missing key or an unlisted value leaves SoftwareContabilita at Nessuno, and no
            ' registration is then deleted or inserted; the value is concatenated with "" and
            ' trimmed so Nothing or padded text still compare.
            Dim Parameters As Dictionary(Of String, String) = Utility.GetParameters("GestioneScadenziari", "", True)
            Dim SoftwareContabilita As FunzioniContabilita.SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.Nessuno
            If Parameters.ContainsKey("MODCONTABILITA") Then
                Select Case (Parameters("MODCONTABILITA") & "").Trim
                    Case "GALDANEX_IBMACG" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.GALDANEX_IbmACG
                    Case "GALDANEX_WINLINE" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.GALDANEX_WinLine
                    Case "GARROREL_WINLINE" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.GARROREL_WinLine
                    Case "MELLALIA_TEAMSYS" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.MELLALIA_TeamSystem
                    Case "EVTEBEX_MIRONO" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.Evtebex_MIRONO
                    Case "LORRENIX_JGALILEO" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.Lorrenix_jGalileo
                    Case "PEGASOWEB" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.PegasoWeb
                    Case "AS400_ACG" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.AS400_ACG
                End Select
            End If

            Dim StrSQL As String = ""
            Dim cmdTMP As OdbcCommand = Nothing

            ' Read through the caller's connection and transaction; a non-positive Chiave in the
            ' result is treated as not found and aborts.
            Dim AntBon As AnticipoBonificoBanca = Me.PrelevaAnticipoBonificoBanca(DBData, DBDataTran, Chiave)
            If AntBon.Chiave <= 0 Then Throw New Exception("er_PrelevaAnticipoBonificoBanca_" & Chiave)


            ' The due date linked to this advance; its Importo is the base for the percentage
            ' below.
            Dim Scad As Scadenza = Me.PrelevaScadenzaDaKAntBon(DBData, DBDataTran, AntBon.Chiave)
            If Scad.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenzaDaKAntBon_ " & AntBon.Chiave)

            ' The company bank must resolve to a non-blank code, and this is checked whatever
            ' accounting software is set, even though the bank is only passed on to the PegasoWeb
            ' insert.
            Dim BancaAziendale As FunzioniPegasoWeb.StrutturaBancaAzienda = FunzioniPW.RecuperaBancaAzienda((AntBon.CodBancaAzienda & "").Trim, True)
            If (BancaAziendale.CodiceBanca & "").Trim = "" Then Throw New Exception("er_RecuperaBancaAzienda_" & (AntBon.CodBancaAzienda & "").Trim)

            ' The old registration is removed before the amounts change, and only when one exists;
            ' the insert further down runs under PegasoWeb even when KRegCont was 0.
            If (AntBon.KRegCont > 0 AndAlso SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.PegasoWeb) Then
                If Not FunzC.EliminaRegistrazione(DBData, DBDataTran, AntBon.KRegCont,
                                                  True, False, False, False, False, True, False, False, False) Then
                    Throw New Exception("er_EliminaRegistrazioneAntBon_" & Chiave)
                End If
            End If

            ' For example, Importo 1500 and Perc 80 give 1200; Importo 100 and Perc 33.333 give
            ' 33.333, which is stored as 33.33.
            Dim ImportoAnt As Decimal = (Scad.Importo * Perc) / 100

            ' IMPORTORES is set equal to the new IMPORTO, so the residual restarts at the full new
            ' amount. Math.Round on Decimal rounds half to even, so 0.125 becomes 0.12. The comma
            ' is replaced because ToString follows the current culture, and the SQL literal needs
            ' a dot.
            StrSQL = "UPDATE dt_scad_antbon SET"
            StrSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            StrSQL &= " PWUTENTE='" & (Login.Utente & "").Replace("'", "''") & "',"
            StrSQL &= " PWPROGRAMMA='" & (Login.ApplicazioneDelTab & "").Replace("'", "''") & "',"
            StrSQL &= " PERCANT=" & Math.Round(Perc, 2).ToString.Replace(",", ".") & ","
            StrSQL &= " IMPORTO=" & Math.Round(ImportoAnt, 2).ToString.Replace(",", ".") & ","
            StrSQL &= " IMPORTORES=" & Math.Round(ImportoAnt, 2).ToString.Replace(",", ".")
            StrSQL &= " WHERE CHIAVE=" & Chiave

            ' The command joins the caller's transaction when one is supplied; otherwise it runs
            ' on the bare connection.
            If DBDataTran Is Nothing Then cmdTMP = New OdbcCommand(StrSQL, DBData) Else cmdTMP = New OdbcCommand(StrSQL, DBData, DBDataTran)
            ' Exactly one row must change; zero rows, meaning the key is missing, or more than one
            ' row aborts the whole operation.
            If Not (cmdTMP.ExecuteNonQuery() = 1) Then Throw New Exception("er_LegaRegistrazioneAnticipoBanca_" & Chiave)

            ' Writes the new registration for the advance against its due date and company bank,
            ' in the same transaction as the update.
            If SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.PegasoWeb Then
                If Not FunzC.PegasoWeb_InserisciRegAntBon(DBData, DBDataTran, odbcDBAziendale, AntBon.Chiave, Scad, BancaAziendale, ContoAnt, ContoAntTrans) Then Throw New Exception("er_PegasoWeb_InserisciRegAntBon_" & AntBon.Chiave & "_KScad_" & Scad.Chiave)
            End If


            odbcDBAziendale.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If odbcDBAziendale.State <> ConnectionState.Closed Then odbcDBAziendale.Close()
        End Try
    End Function
    ''' <summary>
    ''' Wraps the transactional delete overload with its own connection and transaction, committing
    ''' only on success.
    ''' </summary>
    Public Function EliminaAnticipoBanca(ByVal Chiave As Integer, ByVal EliminaRegContabilita As Boolean) As Boolean
        Dim odbcDBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            odbcDBData.ConnectionString = Login.DBAziendaString
            odbcDBData.Open()
            DBDataTran = odbcDBData.BeginTransaction()
            If Not Me.EliminaAnticipoBanca(odbcDBData, DBDataTran, Chiave, EliminaRegContabilita) Then Throw New Exception("er_EliminaAnticipoBanca_" & Chiave)

            DBDataTran.Commit()
            odbcDBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally
            If odbcDBData.State <> ConnectionState.Closed Then odbcDBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Optionally deletes the advance's accounting registration, then deletes the advance row,
    ''' detaches every due date that points to it, and recomputes the payment state of their
    ''' invoices. It uses only the caller's connection and transaction and leaves commit or rollback
    ''' to the caller.
    ''' </summary>
    Public Function EliminaAnticipoBanca(ByRef DBData As OdbcConnection,
                                         ByRef DBDataTran As OdbcTransaction,
                                         ByVal Chiave As Integer, ByVal EliminaRegContabilita As Boolean) As Boolean
        Try
            Dim FunzC As New FunzioniContabilita(Login), Parameters As Dictionary(Of String, String) = Utility.GetParameters("GestioneScadenziari", "", True)
            Dim SoftwareContabilita As FunzioniContabilita.SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.Nessuno, StrSQL As String = ""
            Dim cmdTMP As OdbcCommand = Nothing

            Dim AntBon As AnticipoBonificoBanca = Me.PrelevaAnticipoBonificoBanca(DBData, DBDataTran, Chiave)
            If AntBon.Chiave <= 0 Then Throw New Exception("er_PrelevaAnticipoBonificoBanca_" & Chiave)

            ' The parameters are inspected only when a registration exists and the caller asked
            ' for its removal; otherwise no accounting data is touched.
            If (AntBon.KRegCont > 0 AndAlso EliminaRegContabilita) Then

                If Parameters.ContainsKey("MODCONTABILITA") Then
                    Select Case (Parameters("MODCONTABILITA") & "").Trim
                        Case "GALDANEX_IBMACG" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.GALDANEX_IbmACG
                        Case "GALDANEX_WINLINE" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.GALDANEX_WinLine
                        Case "GARROREL_WINLINE" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.GARROREL_WinLine
                        Case "MELLALIA_TEAMSYS" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.MELLALIA_TeamSystem
                        Case "EVTEBEX_MIRONO" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.Evtebex_MIRONO
                        Case "LORRENIX_JGALILEO" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.Lorrenix_jGalileo
                        Case "PEGASOWEB" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.PegasoWeb
                        Case "AS400_ACG" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.AS400_ACG
                    End Select
                End If


                If SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.PegasoWeb Then
                    If Not FunzC.EliminaRegistrazione(DBData, DBDataTran, AntBon.KRegCont,
                                                      True, False, False, False, False, True, False, False, False) Then
                        Throw New Exception("er_EliminaRegistrazionePagamento_" & Chiave)
                    End If
                End If

            End If

            Dim Criteri As New System.Collections.Specialized.StringCollection
            ' Matches the row for the current company or rows with no company set; DeleteRecord
            ' must report exactly one deleted row.
            Criteri.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & (Login.Azienda & "").Replace("'", "''") & "') AND CHIAVE=" & Chiave)
            If Not Utility.DeleteRecord(DBData, DBDataTran, "dt_scad_antbon", Criteri, True) = 1 Then
                Throw New Exception("er_EliminaAnticipoBanca_" & Chiave)
            End If

            ' Invoice keys are collected before the update below because, once KANTBON is reset to
            ' 0, these due dates can no longer be found by the advance key.
            StrSQL = "SELECT DISTINCT CHIAVEFATTURA FROM dt_scad WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & (Login.Azienda & "").Replace("'", "''") & "') AND KANTBON=" & Chiave
            cmdTMP = New OdbcCommand(StrSQL, DBData, DBDataTran)

            Dim rsTMP As OdbcDataReader = cmdTMP.ExecuteReader()
            Dim FattureStr As String = ""

            ' Builds a comma-separated list such as "12,15,"; the trailing comma is trimmed next
            ' to give "12,15". DISTINCT keeps each invoice once.
            While rsTMP.Read
                FattureStr &= rsTMP("CHIAVEFATTURA") & ","
            End While

            rsTMP.Close()

            If FattureStr.EndsWith(",") Then FattureStr = FattureStr.Substring(0, FattureStr.Length - 1)

            StrSQL = "UPDATE dt_scad SET "
            StrSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            StrSQL &= " PWUTENTE='" & (Login.Utente & "").Replace("'", "''") & "',"
            StrSQL &= " PWPROGRAMMA='" & (Login.ApplicazioneDelTab & "").Replace("'", "''") & "',"
            ' Resetting KANTBON and setting PAGAMENTO to 'N' returns each due date to unpaid and
            ' unlinked.
            StrSQL &= " KANTBON=0,PAGAMENTO='N' WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & (Login.Azienda & "").Replace("'", "''") & "') AND KANTBON=" & Chiave

            cmdTMP = New OdbcCommand(StrSQL, DBData, DBDataTran)

            ' At least one due date must be detached, so an advance with no linked due date fails
            ' here even though its row was already deleted; the caller's rollback undoes that.
            If cmdTMP.ExecuteNonQuery() <= 0 Then Throw New Exception("er_Update_dt_scad_" & Chiave)


            If (FattureStr & "").Trim <> "" Then
                Dim FattureKey() As String = FattureStr.Split(",")
                For Each StrChiave As String In FattureKey
                    ' Keys that are blank or "0" are skipped because they belong to due dates with
                    ' no invoice; every other invoice has its customer payment state recomputed.
                    If (StrChiave & "").Trim <> "" AndAlso (StrChiave & "").Trim <> "0" Then
                        If Not AggiornaPagamentoFattura(DBData, DBDataTran, (StrChiave & "").Trim, True, FunzioniScadenziari.TipoScadenziario.Cliente) Then Throw New Exception("er_AggiornaPagamentoFattura_" & StrChiave)
                    End If
                Next
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections to the company database and one to Login.DBString, and gives all three
    ''' to the overload that does the payment. Only odbcDBData carries the transaction, so only work
    ''' done through it is committed or rolled back here.
    ''' </summary>
    Public Function PagaAntBon(ByVal ChiaviAntBon As String, ByVal DataReg As Integer) As Boolean

        Dim odbcDBData As New OdbcConnection, odbcDBDataPW As New OdbcConnection, odbcDBdatitemp As New OdbcConnection, DBDataTran As OdbcTransaction = Nothing
        Try
            odbcDBdatitemp.ConnectionString = Login.DBAziendaString
            odbcDBdatitemp.Open()
            odbcDBDataPW.ConnectionString = Login.DBString
            odbcDBDataPW.Open()

            odbcDBData.ConnectionString = Login.DBAziendaString
            odbcDBData.Open()
            DBDataTran = odbcDBData.BeginTransaction()

            ' False from the inner overload is raised as an exception so that the Catch block
            ' rolls back.
            If Not Me.PagaAntBon(odbcDBData, DBDataTran, odbcDBDataPW, odbcDBdatitemp, ChiaviAntBon, DataReg) Then
                Throw New Exception("er_PagaAntBon_" & ChiaviAntBon)
            End If

            DBDataTran.Commit()
            odbcDBData.Close()
            odbcDBdatitemp.Close()
            odbcDBDataPW.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally
            ' Closes any connection that is still open after an exception or an early exit.
            If odbcDBDataPW.State <> ConnectionState.Closed Then odbcDBDataPW.Close()
            If odbcDBData.State <> ConnectionState.Closed Then odbcDBData.Close()
            If odbcDBdatitemp.State <> ConnectionState.Closed Then odbcDBdatitemp.Close()
            If odbcDBDataPW.State <> ConnectionState.Closed Then odbcDBDataPW.Close()
        End Try
    End Function

#End Region

End Class
