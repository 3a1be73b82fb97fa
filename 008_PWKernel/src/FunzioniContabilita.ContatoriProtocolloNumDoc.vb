' Computes, reserves and checks accounting document numbers and protocol numbers. Most public
' operations come in pairs: one overload opens its own ODBC connection to Login.DBAziendaString,
' usually with a transaction, and passes the work to an overload that runs on the caller's
' connection, so several steps can share one transaction. The numbering methods read the counter
' configuration through recuperaConfCodici, decide whether an old number can be kept, and
' otherwise draw a new one from calcolaNumDoc_Contatore. The Setta methods write a chosen number
' back to its counter, and the Controlla methods query dt_coge_lg or the invoice header tables to
' see whether a number is already used. Failures are logged and returned as an empty string or
' False, not thrown.
Imports System.Data.Odbc
Imports System.Collections.Generic
Imports System.IO
Imports TelnoVan.TelnoVan
Imports System.Linq
Imports System.Text.RegularExpressions

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Returns the protocol number for a registration, or an empty string on any failure. A
    ''' non-blank CodContatoreProto overrides the counter set on the causale, and if both are blank
    ''' the call fails. An existing OldProtocollo is kept unless the year changed and the counter
    ''' resets yearly, or the causale changed to one with a different protocol counter.
    ''' ListConfNumProto hands the configuration that was read back to the caller, so the same list
    ''' can be reused for later counter calls.
    ''' </summary>
    Public Function CalcolaNumProtocollo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjCausCont As FunzioniAnagrafiche.CausaleContabile, ByVal DataDoc As String, ByVal OldProtocollo As String,
                                              ByVal OldDataDoc As Integer, ByVal OldCausaleCont As String, ByVal ContatoreDefinitivo As Boolean, ByVal NoSblocco As Boolean,
                                              ByRef ListConfNumProto As ArrayList, ByVal CodContatoreProto As String) As String
        Try
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim objOldCausCont As New FunzioniAnagrafiche.CausaleContabile

            Dim CodContatoreProtocollo As String = ""

            If If(CodContatoreProto, "").Trim() = "" Then
                If If(ObjCausCont.CodContatoreNumProto, "").Trim() = "" Then
                    Throw New Exception("er_impostacontatorecauscont")
                Else
                    CodContatoreProtocollo = ObjCausCont.CodContatoreNumProto
                End If
            Else
                CodContatoreProtocollo = If(CodContatoreProto, "").Trim()
            End If

            ' This list drives the rest of the method: the tipo of each entry decides the yearly
            ' reset test, and the whole list is passed to the counter function.
            ListConfNumProto = FunzioniPegasoWeb.recuperaConfCodici(DBdata, DBdataTran, "DOC", If(CodContatoreProtocollo, "").Trim(), Nothing)

            ' A missing or empty configuration means the counter code has no setup, so no number
            ' can be built.
            If ListConfNumProto Is Nothing OrElse (ListConfNumProto IsNot Nothing AndAlso ListConfNumProto.Count = 0) Then
                Throw New Exception("er_recuperaConfCodici_DOC_" & If(CodContatoreProtocollo, "").Trim())
            End If

            Dim CalcolaProtocollo As Boolean = True

            ' DataDoc is expected to start with a four-digit year, as in yyyymmdd. For example,
            ' "20240315" gives Anno 2024, converted implicitly from the substring.
            Dim Anno As Integer = DataDoc.ToString().Substring(0, 4)

            ' The method starts from keeping the old number whenever one exists, and each test
            ' below can only switch it back to recalculating.
            If If(OldProtocollo, "").Trim() <> "" Then 'checks if it has to recalculate the protocol
                CalcolaProtocollo = False

                If Utility.IsDate(OldDataDoc) Then
                    Dim OldAnno As Integer = OldDataDoc.ToString().Substring(0, 4)

                    ' Example: an old date of 20231220 and a new date of 20240105 give the years
                    ' 2023 and 2024. If any configuration entry is numAnnuale or anno, a new
                    ' number is drawn for the new year.
                    If OldAnno <> Anno Then
                        For Each confCodice As FunzioniPegasoWeb.confCodici In ListConfNumProto
                            If confCodice.tipo = FunzioniPegasoWeb.tipoConfCodici.numAnnuale OrElse confCodice.tipo = FunzioniPegasoWeb.tipoConfCodici.anno Then CalcolaProtocollo = True : Exit For
                        Next
                    End If
                End If

                ' Only reached when the year test kept the number. A different causale forces a
                ' new number only if it points at a different protocol counter, so two causali
                ' that share one counter keep the old number.
                If CalcolaProtocollo = False AndAlso If(OldCausaleCont, "").Trim() <> "" AndAlso If(OldCausaleCont, "").Trim() <> If(ObjCausCont.Codice, "").Trim() Then
                    objOldCausCont = FunzioniAnagrafiche.RecuperaCausaleContabile(DBdata, DBdataTran, If(OldCausaleCont, "").Trim)
                    ' A blank code on the returned object means the old causale was not found, and
                    ' that stops the calculation.
                    If If(objOldCausCont.Codice, "").Trim() = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & If(OldCausaleCont, "").Trim())
                    If If(CodContatoreProtocollo, "").Trim() <> If(objOldCausCont.CodContatoreNumProto, "").Trim() Then CalcolaProtocollo = True
                End If
            End If

            Dim Protocollo As String = ""

            If CalcolaProtocollo = True Then
                ' NoSblocco lets the caller skip this step. Otherwise SbloccaContatore must
                ' succeed before a number is drawn.
                If Not NoSblocco Then
                    If Not FunzioniPegasoWeb.SbloccaContatore(DBdata, DBdataTran, False, "SessionID", "") Then Throw New Exception("er_SbloccaContatore_" & If(CodContatoreProtocollo, "").Trim())
                End If

                ' The number is built from the configuration list for year Anno, inside the
                ' caller's transaction.
                Protocollo = FunzioniPegasoWeb.calcolaNumDoc_Contatore(DBdata, DBdataTran, ListConfNumProto, Anno, False)
            Else
                Protocollo = OldProtocollo
            End If

            Return Protocollo

        Catch ex As Exception
            ' Any failure is logged under the current user and returned as an empty string, which
            ' callers must treat as no number.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Standalone form: opens a connection and a transaction and writes the protocol to its
    ''' counter. It commits only when the inner overload returns True; a False result is turned into
    ''' an exception so that the rollback in the catch runs.
    ''' </summary>
    Public Function SettaContatoreProtocollo(ByVal CodContatoreProtocollo As String, ByVal Protocollo As String, ByVal DataProtocollo As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not SettaContatoreProtocollo(DBdata, DBdataTran, CodContatoreProtocollo, Protocollo, DataProtocollo) Then Throw New Exception("er_SettaContatoreProtocollo_" & CodContatoreProtocollo)

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Closes the connection when the error path left it open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores Protocollo as the value of counter CodContatoreProtocollo for the year taken from the
    ''' first four characters of DataProtocollo, for example "2024" from "20240315". It runs in the
    ''' caller's transaction and does not commit or roll back.
    ''' </summary>
    Public Function SettaContatoreProtocollo(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodContatoreProtocollo As String, ByVal Protocollo As String, ByVal DataProtocollo As String) As Boolean

        Try
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)

            Dim ListConfNumProto As ArrayList = FunzioniPegasoWeb.recuperaConfCodici(DBdata, DBDataTran, "DOC", CodContatoreProtocollo, Nothing)
            ' A counter code with no configuration is treated as an error.
            If Not ListConfNumProto.Count > 0 Then Throw New Exception("er_listConfNumDoc_" & CodContatoreProtocollo)

            If Not FunzioniPegasoWeb.SettaContatoreNumeroDoc(DBdata, DBDataTran, Protocollo, DataProtocollo.ToString().Substring(0, 4), ListConfNumProto) Then Throw New Exception("er_SettaContatoreNumeroDoc")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction and passes the work to the transactional overload.
    ''' That overload catches its own errors, so this catch mainly sees failures to open the
    ''' connection.
    ''' </summary>
    Public Function CalcolaNumDoc(ByVal ObjCausCont As FunzioniAnagrafiche.CausaleContabile, ByVal DataDoc As String, ByVal OldNumDoc As String,
                                              ByVal OldDataDoc As Integer, ByVal OldCausaleCont As String, ByVal ContatoreDefinitivo As Boolean, ByVal NoSblocco As Boolean,
                                              ByRef ListConfNumDoc As ArrayList) As String
        Dim ConnData As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            ConnData.ConnectionString = Login.DBAziendaString
            ConnData.Open()
            DBdataTran = ConnData.BeginTransaction()

            Return CalcolaNumDoc(ConnData, DBdataTran, ObjCausCont, DataDoc, OldNumDoc, OldDataDoc, OldCausaleCont, ContatoreDefinitivo, NoSblocco, ListConfNumDoc)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return ""
        Finally
            If ConnData.State <> ConnectionState.Closed Then ConnData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Makes the same keep-or-recalculate decision as CalcolaNumProtocollo, but for the document
    ''' number. The counter always comes from the causale's CodContatoreNumDoc, since there is no
    ''' override parameter.
    ''' </summary>
    Public Function CalcolaNumDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjCausCont As FunzioniAnagrafiche.CausaleContabile, ByVal DataDoc As String, ByVal OldNumDoc As String,
                                              ByVal OldDataDoc As Integer, ByVal OldCausaleCont As String, ByVal ContatoreDefinitivo As Boolean, ByVal NoSblocco As Boolean,
                                              ByRef ListConfNumDoc As ArrayList) As String
        Try
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim objOldCausCont As New FunzioniAnagrafiche.CausaleContabile

            If If(ObjCausCont.CodContatoreNumDoc, "").Trim() = "" Then
                Throw New Exception("er_impostacontatorecauscont")
            End If

            ListConfNumDoc = FunzioniPegasoWeb.recuperaConfCodici(DBdata, DBdataTran, "DOC", If(ObjCausCont.CodContatoreNumDoc, "").Trim(), Nothing)

            If ListConfNumDoc Is Nothing OrElse (ListConfNumDoc IsNot Nothing AndAlso ListConfNumDoc.Count = 0) Then
                Throw New Exception("er_recuperaConfCodici_DOC_" & If(ObjCausCont.CodContatoreNumDoc, "").Trim())
            End If

            Dim CalcolaProtocollo As Boolean = True

            Dim Anno As Integer = DataDoc.ToString().Substring(0, 4)

            If If(OldNumDoc, "").Trim() <> "" Then 'checks if it has to recalculate the protocol
                CalcolaProtocollo = False

                If Utility.IsDate(OldDataDoc) Then
                    Dim OldAnno As Integer = OldDataDoc.ToString().Substring(0, 4)

                    If OldAnno <> Anno Then
                        For Each confCodice As FunzioniPegasoWeb.confCodici In ListConfNumDoc
                            If confCodice.tipo = FunzioniPegasoWeb.tipoConfCodici.numAnnuale OrElse confCodice.tipo = FunzioniPegasoWeb.tipoConfCodici.anno Then CalcolaProtocollo = True : Exit For
                        Next
                    End If
                End If

                If CalcolaProtocollo = False AndAlso If(OldCausaleCont, "").Trim() <> "" AndAlso If(OldCausaleCont, "").Trim() <> If(ObjCausCont.Codice, "").Trim() Then
                    objOldCausCont = FunzioniAnagrafiche.RecuperaCausaleContabile(DBdata, DBdataTran, If(OldCausaleCont, "").Trim)
                    If If(objOldCausCont.Codice, "").Trim() = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & If(OldCausaleCont, "").Trim())
                    ' The two counter codes are compared as they are, without trimming, so codes
                    ' that differ only in surrounding spaces count as different counters.
                    If ObjCausCont.CodContatoreNumDoc <> objOldCausCont.CodContatoreNumDoc Then CalcolaProtocollo = True
                End If
            End If

            Dim Protocollo As String = ""

            If CalcolaProtocollo = True Then
                If Not NoSblocco Then
                    If Not FunzioniPegasoWeb.SbloccaContatore(DBdata, DBdataTran, False, "SessionID", "") Then Throw New Exception("er_SbloccaContatore_" & If(ObjCausCont.CodContatoreNumDoc, "").Trim())
                End If

                Protocollo = FunzioniPegasoWeb.calcolaNumDoc_Contatore(DBdata, DBdataTran, ListConfNumDoc, Anno, False)
            Else
                Protocollo = OldNumDoc
            End If
            Return Protocollo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Standalone form with its own connection and transaction. It commits when the inner call
    ''' succeeds and rolls back otherwise.
    ''' </summary>
    Public Function SettaContatoreNumDoc(ByVal ObjCausCont As FunzioniAnagrafiche.CausaleContabile, ByVal NumDoc As String, ByVal DataReg As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not SettaContatoreNumDoc(DBData, DBDataTran, ObjCausCont, NumDoc, DataReg) Then Throw New Exception("er_SettaContatoreNumDoc_" & CStr(ObjCausCont.TipoContNumProto))

            DBDataTran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes NumDoc to the causale's document counter for the year of DataReg. DataReg is an
    ''' integer date such as 20240315, whose text form gives the year "2024".
    ''' </summary>
    Public Function SettaContatoreNumDoc(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjCausCont As FunzioniAnagrafiche.CausaleContabile, ByVal NumDoc As String, ByVal DataReg As Integer) As Boolean
        Try
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)

            Dim ListConfNumDoc As ArrayList = FunzioniPegasoWeb.recuperaConfCodici(DBdata, DBDataTran, "DOC", (ObjCausCont.CodContatoreNumDoc), Nothing)
            ' No configuration for the causale's counter is treated as an error.
            If Not ListConfNumDoc.Count > 0 Then Throw New Exception("er_listConfNumDoc_" & ObjCausCont.CodContatoreNumDoc)

            If Not FunzioniPegasoWeb.SettaContatoreNumeroDoc(DBdata, DBDataTran, NumDoc, DataReg.ToString().Substring(0, 4), ListConfNumDoc) Then Throw New Exception("er_SettaContatoreNumeroDoc")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when NumDoc is free. It opens a connection without a transaction and resolves
    ''' the causale code through the next overload.
    ''' </summary>
    Public Function ControllaNumDocUnivoco(ByVal NumDoc As String, ByVal CodCausCont As String, ByVal KTestata As Integer) As Boolean
        Dim ConnData As OdbcConnection = New OdbcConnection

        Try
            ConnData.ConnectionString = Login.DBAziendaString
            ConnData.Open()

            Return ControllaNumDocUnivoco(ConnData, NumDoc, CodCausCont, KTestata)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ConnData.State <> ConnectionState.Closed Then ConnData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the causale by its code and returns False when it is not found, so an unknown causale
    ''' never reports a number as free.
    ''' </summary>
    Public Function ControllaNumDocUnivoco(ByRef DBData As OdbcConnection, ByVal NumDoc As String, ByVal CodCausCont As String, ByVal KTestata As Integer) As Boolean
        Try
            Dim fAnagrafiche As New FunzioniAnagrafiche(Login)

            Dim objCausCont As FunzioniAnagrafiche.CausaleContabile = fAnagrafiche.RecuperaCausaleContabile(DBData, CodCausCont)

            If If(objCausCont.Codice, "").Trim() = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & CodCausCont)

            Return ControllaNumDocUnivoco(DBData, NumDoc, objCausCont, KTestata)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Searches dt_coge_lg for a row with the same NUMDOC under any causale that shares this
    ''' causale's protocol counter. A nonzero KTestata excludes that registration, so saving an
    ''' existing document again does not collide with itself. Any error also returns False, which
    ''' means the number is not free.
    ''' </summary>
    Public Function ControllaNumDocUnivoco(ByRef DBData As OdbcConnection, ByVal NumDoc As String, ByVal ObjCausCont As FunzioniAnagrafiche.CausaleContabile, ByVal KTestata As Integer) As Boolean
        Try
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)

            Dim cmdContTes As OdbcCommand = Nothing
            Dim Parametri As New List(Of String)
            ' Only the existence of a matching row matters; the constant returned is not
            ' otherwise used.
            Dim strCount As String = "SELECT 1 FROM dt_coge_lg"
            ' Rows whose DITTA is null or blank match every company, and only rows with a null or
            ' blank STATO are considered.
            strCount = strCount & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            Parametri.Add(Login.Azienda & "")
            Dim CausaliCont As String() = FunzioniAnagrafiche.RecuperaCausaliContabiliDaCodiceContatore(DBData, If(ObjCausCont.CodContatoreNumProto, "").Trim()).Split(","c)
            ' One placeholder is added per causale, so "A,B,C" becomes "IN (?,?,?)". ODBC
            ' parameters are positional, so Parametri must be filled in the same order as the
            ' placeholders appear.
            strCount = strCount & " AND CAUSCONT IN (" & String.Join(",", Enumerable.Repeat("?", CausaliCont.Length)) & ")"
            Parametri.AddRange(CausaliCont)
            strCount = strCount & " AND NUMDOC=?"
            ' NumDoc goes through ValidateString before binding, and & "" turns a Nothing result
            ' into an empty string.
            Parametri.Add(Utility.ValidateString(NumDoc, MatchType.StrictCharAndSpace) & "")
            ' KTestata is an Integer, so it is appended to the SQL text directly rather than bound
            ' as a parameter.
            If KTestata <> 0 Then strCount = strCount & " AND KREGTESTATA<>" & KTestata

            cmdContTes = New OdbcCommand(strCount, DBData)
            For Each Parametro As String In Parametri
                cmdContTes.Parameters.AddWithValue("?", Parametro)
            Next

            ' When no row matches, ExecuteScalar returns Nothing, which & "" turns into an
            ' empty string, meaning the number is free. Any matching row returns 1, so the
            ' number counts as taken.
            If (cmdContTes.ExecuteScalar() & "").Trim() = "" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone form: opens a connection and a transaction so the check runs the same way as the
    ''' transactional overload.
    ''' </summary>
    Public Function ControllaProtocolloUnivoco(ByVal Protocollo As String, ByVal CodContatoreProtocollo As String, ByVal AnnoCompetenzaProtocollo As Integer, ByVal ColonnaData As String, ByVal KTestata As Integer) As Boolean
        Dim ConnData As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            ConnData.ConnectionString = Login.DBAziendaString
            ConnData.Open()

            DBdataTran = ConnData.BeginTransaction()

            Return ControllaProtocolloUnivoco(ConnData, DBdataTran, Protocollo, CodContatoreProtocollo, AnnoCompetenzaProtocollo, ColonnaData, KTestata)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If ConnData.State <> ConnectionState.Closed Then ConnData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when Protocollo is unused on counter CodContatoreProtocollo in dt_coge_lg
    ''' within the year AnnoCompetenzaProtocollo, measured on the date column ColonnaData. When
    ''' DBdataTran is given, the query runs inside it, so rows written earlier in the same
    ''' transaction are seen.
    ''' </summary>
    Public Function ControllaProtocolloUnivoco(ByRef DBData As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                ByVal Protocollo As String, ByVal CodContatoreProtocollo As String, ByVal AnnoCompetenzaProtocollo As Integer, ByVal ColonnaData As String,
                                                ByVal KTestata As Integer) As Boolean
        Try
            Dim cmdContTes As OdbcCommand = Nothing
            Dim Parametri As New List(Of String)
            Dim strCount As String = "SELECT NUMPRIVA FROM dt_coge_lg"
            strCount = strCount & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            Parametri.Add(Login.Azienda & "")
            strCount = strCount & " AND CODICECONTNUMPROTO=?"
            Parametri.Add(Utility.ValidateString(If(CodContatoreProtocollo, "").Trim(), MatchType.StrictCharAndSpace) & "")
            strCount = strCount & " AND NUMPRIVA=?"
            Parametri.Add(Utility.ValidateString(Protocollo, MatchType.StrictCharAndSpace) & "")
            ' A column name cannot be a parameter, so it is checked by VerificaNomeColonna before
            ' it goes into the SQL text.
            Dim Colonna As String = VerificaNomeColonna(ColonnaData)
            ' Dates are compared as yyyymmdd numbers. For example, the year 2024 gives
            ' Colonna>=20240101 AND Colonna<=20241231.
            strCount = strCount & " AND " & Colonna & ">=" & AnnoCompetenzaProtocollo & "0101 AND " & Colonna & "<=" & AnnoCompetenzaProtocollo & "1231"
            If KTestata <> 0 Then strCount = strCount & " AND KREGTESTATA<>" & KTestata

            ' An OdbcCommand on a connection with an open transaction has to be enlisted in that
            ' transaction, so the command is tied to it whenever one is given.
            If DBdataTran IsNot Nothing Then
                cmdContTes = New OdbcCommand(strCount, DBData, DBdataTran)
            Else
                cmdContTes = New OdbcCommand(strCount, DBData)
            End If
            For Each Parametro As String In Parametri
                cmdContTes.Parameters.AddWithValue("?", Parametro)
            Next

            If (cmdContTes.ExecuteScalar() & "").Trim() = "" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone form: opens a plain connection without a transaction and returns the inner
    ''' result.
    ''' </summary>
    Public Function ControllaProtocolloUnivocoFattura(ByVal Protocollo As String, ByVal objCausCont As PWKernel.FunzioniAnagrafiche.CausaleContabile, ByVal KFatt As Integer, ByVal CodContatoreProto As String, ByVal ColonnaData As String, ByVal AnnoCompetenzaProtocollo As Integer) As Boolean
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim risControllo As Boolean = ControllaProtocolloUnivocoFattura(DBData, Protocollo, objCausCont, KFatt, CodContatoreProto, ColonnaData, AnnoCompetenzaProtocollo)

            DBData.Close()

            Return risControllo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checks the invoice headers instead of the journal. Purchase causali search dt_fatfor_head by
    ''' PROTOCOLLO and protocol counter; sale causali search dt_fatven_head by NUMEROFATTURA,
    ''' limited to the invoice causali linked to this accounting causale. A nonzero KFatt excludes
    ''' the invoice being edited by its CHIAVE.
    ''' </summary>
    Public Function ControllaProtocolloUnivocoFattura(ByRef DBData As OdbcConnection, ByVal Protocollo As String, ByVal objCausCont As PWKernel.FunzioniAnagrafiche.CausaleContabile, ByVal KFatt As Integer, ByVal CodContatoreProto As String, ByVal ColonnaData As String, ByVal AnnoCompetenzaProtocollo As Integer) As Boolean
        Try
            Dim CausaliFatturaAcq As String = FunzioniAnagrafiche.RecuperaCausaliAcqVenDaCausaleCont(DBData, objCausCont)
            ' The linked causale list is required for both invoice types, even though only the
            ' sale branch uses it.
            If If(CausaliFatturaAcq, "").Trim() = "" Then Throw New Exception("er_RecuperaCausaliAcqVenDaCausaleCont_" & objCausCont.Codice)


            Dim cmdContTes As OdbcCommand = Nothing
            Dim Parametri As New List(Of String)
            Dim strCount As String = "SELECT "

            ' The selected column only makes ExecuteScalar return a non-empty value when a
            ' matching row exists.
            Select Case objCausCont.TipoCausale
                Case PWKernel.FunzioniAnagrafiche.TipoCausaleContabile.FattAcquisto
                    strCount = strCount & " PROTOCOLLO FROM dt_fatfor_head"
                Case PWKernel.FunzioniAnagrafiche.TipoCausaleContabile.FattVendita
                    strCount = strCount & " NUMEROFATTURA FROM dt_fatven_head"
            End Select

            strCount = strCount & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            Parametri.Add(Login.Azienda & "")

            ' Each branch appends its conditions in the same order as it adds their parameters, so
            ' the positional placeholders line up.
            Select Case objCausCont.TipoCausale
                Case PWKernel.FunzioniAnagrafiche.TipoCausaleContabile.FattAcquisto
                    strCount = strCount & " AND  PROTOCOLLO=?"
                    Parametri.Add(Utility.ValidateString(Protocollo, MatchType.StrictCharAndSpace) & "")
                    strCount = strCount & " AND CODICECONTPROTO=?"
                    Parametri.Add(Utility.ValidateString(CodContatoreProto, MatchType.StrictCharAndSpace) & "")
                Case PWKernel.FunzioniAnagrafiche.TipoCausaleContabile.FattVendita
                    strCount = strCount & " AND NUMEROFATTURA=?"
                    Parametri.Add(Utility.ValidateString(Protocollo, MatchType.StrictCharAndSpace) & "")
                    ' Example: the list "V1,V2" adds "CAUSALE IN(?,?)", with V1 and V2 bound in
                    ' that order.
                    Dim CausaliFattura As String() = If(CausaliFatturaAcq, "").Trim.Split(","c)
                    strCount = strCount & " AND CAUSALE IN(" & String.Join(",", Enumerable.Repeat("?", CausaliFattura.Length)) & ")"
                    Parametri.AddRange(CausaliFattura)
            End Select


            Dim Colonna As String = VerificaNomeColonna(ColonnaData)
            ' Same yyyymmdd year range as in ControllaProtocolloUnivoco, on the validated column.
            strCount = strCount & " AND " & Colonna & ">=" & AnnoCompetenzaProtocollo & "0101 AND " & Colonna & "<=" & AnnoCompetenzaProtocollo & "1231"
            If KFatt <> 0 Then strCount = strCount & " AND CHIAVE<>" & KFatt

            cmdContTes = New OdbcCommand(strCount, DBData)
            For Each Parametro As String In Parametri
                cmdContTes.Parameters.AddWithValue("?", Parametro)
            Next

            ' No row gives Nothing, which becomes an empty string and means the number is free;
            ' any found value means it is taken.
            If (cmdContTes.ExecuteScalar() & "").Trim() = "" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts a plain identifier or one qualified with a single dot, such as DATAREG or h.DATAREG,
    ''' and returns it trimmed. Anything else, including a blank name or text with spaces or quotes,
    ''' throws ArgumentException, which the calling check turns into False.
    ''' </summary>
    Private Shared Function VerificaNomeColonna(ByVal Colonna As String) As String
        Dim Nome As String = If(Colonna, "").Trim()
        If Not Regex.IsMatch(Nome, "^[A-Za-z_][A-Za-z0-9_]*(\.[A-Za-z_][A-Za-z0-9_]*)?$") Then Throw New ArgumentException("er_ColonnaData")
        Return Nome
    End Function

    ''' <summary>
    ''' Deletes an accounting registration inside one transaction, passing every flag unchanged to
    ''' the transactional overload. A False result from that overload is raised as an exception so
    ''' the rollback runs, and nothing is committed unless the whole deletion succeeds.
    ''' </summary>
    Public Function EliminaRegistrazione(ByVal KRegCont As Integer, ByVal EliminaTestata As Boolean, ByVal EliminaScadDaContabilita As Boolean, ByVal EliminaEffettoColl As Boolean, ByVal EliminaTestataPagColl As Boolean, ByVal EliminaDistintaColl As Boolean, ByVal EliminaCoAn As Boolean, ByVal EliminaCesp As Boolean, ByVal EliminaAntBonColl As Boolean, ByVal EliminaRatRisColl As Boolean) As Boolean
        Dim DbData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing

        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            DbDataTran = DbData.BeginTransaction()

            If Not EliminaRegistrazione(DbData, DbDataTran, KRegCont, EliminaTestata, EliminaScadDaContabilita, EliminaEffettoColl, EliminaTestataPagColl, EliminaDistintaColl, EliminaCoAn, EliminaCesp, EliminaAntBonColl, EliminaRatRisColl) Then Throw New Exception("er_EliminaRegistrazione_" & KRegCont)

            DbDataTran.Commit()
            DbData.Close()

            Return True
        Catch ex As Exception
            If DbDataTran IsNot Nothing Then DbDataTran.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try
    End Function

End Class
