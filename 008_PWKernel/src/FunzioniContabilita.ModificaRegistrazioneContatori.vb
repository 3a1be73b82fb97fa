' Updates individual fields of accounting journal rows in table dt_coge_lg, builds description
' text from placeholders, and releases or computes numbering counters. Most operations come in
' pairs. The overload that takes an open OdbcConnection and OdbcTransaction runs its SQL inside
' the caller's transaction and never commits or rolls back; it logs any exception and returns
' False. The overload without them opens a connection from Login.DBAziendaString, begins a
' transaction, calls the first, and commits on True or rolls back on failure. All updates except
' the SDI one stamp PWUTENTE, PWDATA and PWPROGRAMMA from the shared Login object.
Option Strict Off
Option Explicit On

Imports System.Data.Odbc

Partial Public Class FunzioniContabilita

#Region "REGISTRAZIONI"

    ''' <summary>
    ''' Sets STATOREG on every journal row belonging to registration KReg, inside the caller's
    ''' transaction. There is no self-contained overload, so the caller owns commit and rollback.
    ''' Rows come from RecuperaListaRecordDaKRegistrazione with an empty fourth argument and are
    ''' updated one by one by their CHIAVE. An empty list leaves the database untouched and still
    ''' returns True.
    ''' </summary>
    Public Function ModificaStatoRegistrazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KReg As Integer, ByVal NewStato As String) As Boolean
        Try

            Dim ListaRecord As ArrayList = RecuperaListaRecordDaKRegistrazione(DBdata, DBdataTran, KReg, "")
            If ListaRecord.Count > 0 Then
                For Each RecordGiorn As RecordGiornale In ListaRecord
                    Dim strsql As String = "UPDATE dt_coge_lg"
                    strsql = strsql & " SET PWUTENTE='" & Login.Utente & "',"
                    strsql = strsql & " PWDATA=CURRENT_TIMESTAMP,"
                    strsql = strsql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
                    ' Appending "" turns a Nothing NewStato into an empty string before
                    ' ValidateString prepares it for the quoted SQL literal.
                    strsql = strsql & " STATOREG='" & Utility.ValidateString(NewStato & "", TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
                    ' LASTPWMODDATE is sent unquoted as an eight-digit yyyyMMdd number taken from
                    ' the application's clock, while PWDATA is filled by the database with
                    ' CURRENT_TIMESTAMP.
                    strsql = strsql & " LASTPWMODDATE=" & DateTime.Now.ToString("yyyyMMdd") & ","
                    strsql = strsql & " LASTPWMODUSR='" & Login.Utente & "'"
                    strsql = strsql & " WHERE CHIAVE=" & RecordGiorn.Chiave
                    Dim dbCmd As New OdbcCommand(strsql, DBdata, DBdataTran)
                    ' A row that matches nothing by its CHIAVE aborts the loop. Updates already
                    ' run for earlier rows stay pending in the caller's transaction, so the caller
                    ' has to roll back when this returns False.
                    If Not dbCmd.ExecuteNonQuery > 0 Then
                        Throw New Exception("er_ModificaStatoRegistrazione")
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            ' Errors are logged under "PWNET" and turned into False; no exception reaches the
            ' caller.
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained form that owns its connection and transaction, so the description change is
    ''' committed on its own. The same open, call, commit or rollback pattern is repeated by the
    ''' parameterless wrappers below.
    ''' </summary>
    Public Function ModificaNotaRegistrazione(ByVal Kreg As Integer, ByVal DescRiga As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction starts before the inner call so that its UPDATE runs inside it;
            ' Commit follows only a True result.
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload signals failure by returning False rather than throwing, so it is
            ' converted into an exception here to reach the rollback in the Catch.
            If Not ModificaNotaRegistrazione(DBdata, DBdataTran, Kreg, DescRiga) Then
                Throw New Exception("er_ModificaNotaRegistrazione_" & Kreg)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            ' Closes the connection on every exit path that the success branch did not already
            ' close.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Updates DESCRIGA on all rows whose KREGTESTATA equals Kreg, which covers the whole
    ''' registration in one statement, unlike the CHIAVE-based updates. At least one row must
    ''' change, otherwise the call returns False.
    ''' </summary>
    Public Function ModificaNotaRegistrazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreg As Integer, ByVal DescRiga As String) As Boolean
        Try
            Dim strsql As String = "UPDATE dt_coge_lg"
            strsql = strsql & " SET PWUTENTE='" & Login.Utente & "',"
            strsql = strsql & " PWDATA=CURRENT_TIMESTAMP,"
            strsql = strsql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strsql = strsql & " DESCRIGA='" & Utility.ValidateString(DescRiga, TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            strsql = strsql & " LASTPWMODDATE=" & DateTime.Now.ToString("yyyyMMdd") & ","
            strsql = strsql & " LASTPWMODUSR='" & Login.Utente & "'"
            strsql = strsql & " WHERE KREGTESTATA=" & Kreg
            Dim dbCmd As New OdbcCommand(strsql, DBdata, DBdataTran)
            If Not dbCmd.ExecuteNonQuery > 0 Then
                Throw New Exception("er_ModificaNotaRegistrazione")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs ModificaNumDocTestata in its own transaction, with the same commit and rollback flow as
    ''' ModificaNotaRegistrazione.
    ''' </summary>
    Public Function ModificaNumDocTestata(ByVal Kreg As Integer, ByVal NumDoc As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaNumDocTestata(DBdata, DBdataTran, Kreg, NumDoc) Then
                Throw New Exception("er_ModificaNumDocTestata_" & Kreg)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Targets a single row by CHIAVE = Kreg, so Kreg must be the key of that row itself. A key
    ''' that matches no row makes the call return False.
    ''' </summary>
    Public Function ModificaNumDocTestata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreg As Integer, ByVal NumDoc As String) As Boolean
        Try
            Dim strsql As String = "UPDATE dt_coge_lg"
            strsql = strsql & " SET PWUTENTE='" & Login.Utente & "',"
            strsql = strsql & " PWDATA=CURRENT_TIMESTAMP,"
            strsql = strsql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strsql = strsql & " NUMDOC='" & Utility.ValidateString(NumDoc, TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            strsql = strsql & " LASTPWMODDATE=" & DateTime.Now.ToString("yyyyMMdd") & ","
            strsql = strsql & " LASTPWMODUSR='" & Login.Utente & "'"
            strsql = strsql & " WHERE CHIAVE=" & Kreg
            Dim dbCmd As New OdbcCommand(strsql, DBdata, DBdataTran)
            If Not dbCmd.ExecuteNonQuery > 0 Then
                Throw New Exception("er_ModificaNumDocTestata")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs ModificaNumSdi in its own transaction and commits it.
    ''' </summary>
    Public Function ModificaNumSdi(ByVal Kreg As Integer, ByVal NumSDI As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaNumSdi(DBdata, DBdataTran, Kreg, NumSDI) Then
                Throw New Exception("er_ModificaNumSdi_" & Kreg)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes only NUMSDI, on all rows with KREGTESTATA = Kreg, and leaves the PW and LASTPWMOD
    ''' audit columns unchanged.
    ''' </summary>
    Public Function ModificaNumSdi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreg As Integer, ByVal NumSDI As String) As Boolean
        Try
            Dim strsql As String = "UPDATE dt_coge_lg"
            strsql = strsql & " SET NUMSDI='" & Utility.ValidateString(NumSDI, TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "'"
            strsql = strsql & " WHERE KREGTESTATA=" & Kreg
            Dim dbCmd As New OdbcCommand(strsql, DBdata, DBdataTran)
            ' Only a negative row count counts as failure, so a Kreg that matches no rows still
            ' returns True. Most other updates in this file require at least one changed row.
            If dbCmd.ExecuteNonQuery < 0 Then
                Throw New Exception("er_ModificaNumSdi")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs ModificaNumProtoTestata in its own transaction, so the protocol number and its counter
    ''' code are committed together.
    ''' </summary>
    Public Function ModificaNumProtoTestata(ByVal Kreg As Integer, ByVal NumProto As String, ByVal CodContatoreProto As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaNumProtoTestata(DBdata, DBdataTran, Kreg, NumProto, CodContatoreProto) Then
                Throw New Exception("er_ModificaNumProtoTestata_" & Kreg)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' NUMPRIVA and CODICECONTNUMPROTO are set in the same statement, which keeps the protocol
    ''' number paired with the counter it came from on the row with CHIAVE = Kreg. Zero affected
    ''' rows makes the call return False.
    ''' </summary>
    Public Function ModificaNumProtoTestata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreg As Integer, ByVal NumProto As String, ByVal CodContatoreProto As String) As Boolean
        Try
            Dim strsql As String = "UPDATE dt_coge_lg"
            strsql = strsql & " SET PWUTENTE='" & Login.Utente & "',"
            strsql = strsql & " PWDATA=CURRENT_TIMESTAMP,"
            strsql = strsql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strsql = strsql & " NUMPRIVA='" & Utility.ValidateString(NumProto, TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            strsql = strsql & " CODICECONTNUMPROTO='" & Utility.ValidateString(CodContatoreProto, TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            strsql = strsql & " LASTPWMODDATE=" & DateTime.Now.ToString("yyyyMMdd") & ","
            strsql = strsql & " LASTPWMODUSR='" & Login.Utente & "'"
            strsql = strsql & " WHERE CHIAVE=" & Kreg
            Dim dbCmd As New OdbcCommand(strsql, DBdata, DBdataTran)
            If Not dbCmd.ExecuteNonQuery > 0 Then
                Throw New Exception("er_ModificaNumProtoTestata")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs AttribuisciNumGiornaleIva in its own transaction. The row number is passed as text so
    ''' that "NULL" can be used to clear it.
    ''' </summary>
    Public Function AttribuisciNumGiornaleIva(ByVal Kreg As Integer, NumRigaGiornaleIva As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not AttribuisciNumGiornaleIva(DBdata, DBdataTran, Kreg, NumRigaGiornaleIva) Then
                Throw New Exception("er_AttribuisciNumGiornaleIva_KREG_" & Kreg)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function AttribuisciNumGiornaleIva(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kreg As Integer, NumRigaGiornaleIva As String) As Boolean
        Try
            ' Appending "" makes Nothing an empty string, and trimming lets " 42 " be accepted as
            ' 42.
            Dim NumRigaSql As String = (NumRigaGiornaleIva & "").Trim
            Dim NumRiga As Long
            ' Only integer text, or the word NULL in any letter case, is accepted, because the
            ' value goes into the SQL unquoted. For example, "42" gives NUMRIGAGIORNALEIVA=42 and
            ' "null" gives NUMRIGAGIORNALEIVA=null, which clears the column. An empty string or
            ' "12a" fails TryParse, is not NULL, and is rejected.
            If Not Long.TryParse(NumRigaSql, NumRiga) AndAlso NumRigaSql.ToUpper <> "NULL" Then
                Throw New Exception("er_AttribuisciNumGiornaleIva_KREG_" & Kreg)
            End If
            Dim strsql As String = "UPDATE dt_coge_lg"
            strsql = strsql & " SET PWUTENTE='" & Login.Utente & "',"
            strsql = strsql & " PWDATA=CURRENT_TIMESTAMP,"
            strsql = strsql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' The trimmed text NumRigaSql is written, not the parsed NumRiga, so the number or
            ' NULL reaches the database exactly as typed after trimming.
            strsql = strsql & " NUMRIGAGIORNALEIVA=" & NumRigaSql
            strsql = strsql & " WHERE CHIAVE=" & Kreg
            Dim dbCmd As New OdbcCommand(strsql, DBdata, DBdataTran)
            ' As in the SDI update, zero affected rows is accepted and only a negative count
            ' fails. The LASTPWMOD columns are not touched here.
            If dbCmd.ExecuteNonQuery < 0 Then
                Throw New Exception("er_AttribuisciNumGiornaleIva_KREG_" & Kreg)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs ModificaSegnalazioneCespitiRegistrazione in its own transaction and commits it.
    ''' </summary>
    Public Function ModificaSegnalazioneCespitiRegistrazione(ByVal KReg As Integer, ByVal InfoCespite As InfoCespite) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaSegnalazioneCespitiRegistrazione(DBdata, DBdataTran, KReg, InfoCespite) Then
                Throw New Exception("er_ModificaSegnalazioneCespitiRegistrazione_" & KReg)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function ModificaSegnalazioneCespitiRegistrazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KReg As Integer, ByVal InfoCespite As InfoCespite) As Boolean
        Try
            Dim strsql As String = "UPDATE dt_coge_lg"
            strsql = strsql & " SET PWUTENTE='" & Login.Utente & "',"
            strsql = strsql & " PWDATA=CURRENT_TIMESTAMP,"
            strsql = strsql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' InfoCespite is written as its underlying integer value via CInt, so the stored
            ' number follows the enum's own definition.
            strsql = strsql & " INFOCESP=" & CInt(InfoCespite)
            strsql = strsql & " WHERE CHIAVE=" & KReg
            Dim dbCmd As New OdbcCommand(strsql, DBdata, DBdataTran)
            If Not dbCmd.ExecuteNonQuery > 0 Then
                Throw New Exception("er_ModificaSegnalazioneCespitiRegistrazione")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills the placeholders {FATT}, {CLIE}, {FORN}, {CONTO} and {ANNO} in DescRiga, which is
    ''' ByRef and changed in place, according to the kind of text being built. RagSocEle feeds the
    ''' three name placeholders alike. Errors are logged and swallowed, so the caller keeps DescRiga
    ''' as far as the replacement got.
    ''' </summary>
    Public Sub PegasoWeb_CostruisciTestoRegistrazione(ByRef DescRiga As String, ByVal ObjCausCont As FunzioniAnagrafiche.CausaleContabile, ByVal ListaNumFatt As String, ByVal RagSocEle As String, ByVal TipoSostituzione As TipoSostituzioneTxtDef, ByVal AnnoCompetenza As Integer)
        Try
            Select Case TipoSostituzione
                Case TipoSostituzioneTxtDef.DescRiga
                    ' Substitution runs only when the text contains a "{"; otherwise only the
                    ' final cleanup applies.
                    If Not (DescRiga & "").Trim.IndexOf("{") = -1 Then
                        If (ListaNumFatt & "").Trim <> "" Then
                            ' Each substitution whose source value is non-blank appends a space,
                            ' whether or not the placeholder was present. For example, "Fatt.
                            ' {FATT} {CLIE}" with ListaNumFatt "12", RagSocEle "R" and
                            ' AnnoCompetenza 0 becomes "Fatt. 12 R" followed by four spaces: FATT,
                            ' CLIE, FORN and CONTO each add one, and ANNO is skipped.
                            DescRiga = DescRiga.Replace("{FATT}", ListaNumFatt) & " "
                        End If
                        If (RagSocEle & "").Trim <> "" Then
                            DescRiga = DescRiga.Replace("{CLIE}", RagSocEle) & " "
                        End If
                        If (RagSocEle & "").Trim <> "" Then
                            DescRiga = DescRiga.Replace("{FORN}", RagSocEle) & " "
                        End If
                        If (RagSocEle & "").Trim <> "" Then
                            DescRiga = DescRiga.Replace("{CONTO}", RagSocEle) & " "
                        End If
                        ' An AnnoCompetenza of zero or less leaves {ANNO} in place for the cleanup
                        ' to remove.
                        If AnnoCompetenza > 0 Then
                            DescRiga = DescRiga.Replace("{ANNO}", CStr(AnnoCompetenza)) & " "
                        End If
                    End If
                Case TipoSostituzioneTxtDef.NumDoc
                    ' For document numbers, substitution happens only when the causale's document
                    ' counter is Manuale; with any other counter type the placeholders are just
                    ' removed at the end. ObjCausCont is read only in this branch.
                    If ObjCausCont.TipoContNumDoc = PWKernel.FunzioniAnagrafiche.TipoContatore.Manuale Then
                        If Not (DescRiga & "").Trim.IndexOf("{") = -1 Then
                            If (ListaNumFatt & "").Trim <> "" Then
                                DescRiga = DescRiga.Replace("{FATT}", ListaNumFatt) & " "
                            End If
                            If (RagSocEle & "").Trim <> "" Then
                                DescRiga = DescRiga.Replace("{CLIE}", RagSocEle) & " "
                            End If
                            If (RagSocEle & "").Trim <> "" Then
                                DescRiga = DescRiga.Replace("{FORN}", RagSocEle) & " "
                            End If
                            If (RagSocEle & "").Trim <> "" Then
                                DescRiga = DescRiga.Replace("{CONTO}", RagSocEle) & " "
                            End If
                            If AnnoCompetenza > 0 Then
                                DescRiga = DescRiga.Replace("{ANNO}", CStr(AnnoCompetenza)) & " "
                            End If
                        End If
                    End If
                ' Applies the same substitution rules as the DescRiga case to protocol text.
                Case TipoSostituzioneTxtDef.Protocollo
                    If Not (DescRiga & "").Trim.IndexOf("{") = -1 Then
                        If (ListaNumFatt & "").Trim <> "" Then
                            DescRiga = DescRiga.Replace("{FATT}", ListaNumFatt) & " "
                        End If
                        If (RagSocEle & "").Trim <> "" Then
                            DescRiga = DescRiga.Replace("{CLIE}", RagSocEle) & " "
                        End If
                        If (RagSocEle & "").Trim <> "" Then
                            DescRiga = DescRiga.Replace("{FORN}", RagSocEle) & " "
                        End If
                        If (RagSocEle & "").Trim <> "" Then
                            DescRiga = DescRiga.Replace("{CONTO}", RagSocEle) & " "
                        End If
                        If AnnoCompetenza > 0 Then
                            DescRiga = DescRiga.Replace("{ANNO}", CStr(AnnoCompetenza)) & " "
                        End If
                    End If
            End Select
            ' Runs for every TipoSostituzione, including values no Case matches. It strips
            ' placeholders whose value was blank, zero or skipped, and leaves any other brace
            ' tokens as they are.
            DescRiga = DescRiga.Replace("{FATT}", "").Replace("{CLIE}", "").Replace("{FORN}", "").Replace("{CONTO}", "").Replace("{ANNO}", "")
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
        End Try
    End Sub
    ''' <summary>
    ''' Releases the protocol counter in its own transaction. Unlike the update wrappers, it logs
    ''' under Login.Utente instead of "PWNET".
    ''' </summary>
    Public Function SbloccaContatoreProtocollo(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not SbloccaContatoreProtocollo(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaContatore_" & SbloccaInteroLogin & " " & SessionID)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' When SessionID is omitted, the literal text "SessionID" is passed on as the session value.
    ''' </summary>
    Public Function SbloccaContatoreProtocollo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            ' Delegates to FunzioniPegasoWeb.SbloccaContatore, built on the shared Login.
            ' SbloccaInteroLogin and SessionID are passed through unchanged and the last argument
            ' is empty; a False result is turned into a logged failure.
            Dim objPegasoWeb As New PWKernel.FunzioniPegasoWeb(Login)
            If Not objPegasoWeb.SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID, "") Then
                Throw New Exception("er_SbloccaContatore")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Releases the counter in its own transaction, using the same flow as
    ''' SbloccaContatoreProtocollo.
    ''' </summary>
    Public Function SbloccaContatoreNumDoc(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not SbloccaContatoreNumDoc(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaContatore_" & SbloccaInteroLogin & " " & SessionID)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Makes the same SbloccaContatore call, with the same arguments, as the
    ''' SbloccaContatoreProtocollo overload that takes a connection and transaction.
    ''' </summary>
    Public Function SbloccaContatoreNumDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim objPegasoWeb As New PWKernel.FunzioniPegasoWeb(Login)
            If Not objPegasoWeb.SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID, "") Then
                Throw New Exception("er_SbloccaContatore")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Computes a protocol number in its own transaction, with an empty string as the failure
    ''' signal. ListConfNumProto is passed by reference straight through to the overload that takes
    ''' the connection and transaction.
    ''' </summary>
    Public Function CalcolaNumProtocollo(ByVal ObjCausCont As FunzioniAnagrafiche.CausaleContabile, ByVal DataDoc As String, ByVal OldProtocollo As String, ByVal OldDataDoc As Integer, ByVal OldCausaleCont As String, ByVal ContatoreDefinitivo As Boolean, ByVal NoSblocco As Boolean, ByRef ListConfNumProto As ArrayList, ByVal CodContatoreProto As String) As String
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim NewProto As String = CalcolaNumProtocollo(DBdata, DBdataTran, ObjCausCont, DataDoc, OldProtocollo, OldDataDoc, OldCausaleCont, ContatoreDefinitivo, NoSblocco, ListConfNumProto, CodContatoreProto)
            ' An empty result is treated as failure, and throwing here rolls back whatever that
            ' overload wrote within this transaction.
            If NewProto = "" Then Throw New Exception("er_CalcolaNumProtocollo")

            DBdataTran.Commit()
            DBdata.Close()

            ' The number is returned only after the transaction has committed; every failure path
            ' returns "".
            Return NewProto

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return ""
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region

End Class
