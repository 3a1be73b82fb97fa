' Reads, writes and deletes an element's document-sending rules, the INOLTRO columns of
' an_enti_rinv. Reads go to vl_enti_rinv and accept either the row of the current company,
' Login.Azienda, or a row whose DITTA is empty. Inserts, updates and deletes act on an_enti_rinv.
' Each operation has a form that opens its own connection, and the writing ones also open a
' transaction that they commit or roll back; each delegates to a form that works on a caller's
' connection and transaction. ModificaRegoleInvioDoc reads first and then updates or falls back to
' an insert, and every failure is logged and returned as Nothing or False.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniElementi

    ''' <summary>
    ''' Copies the current row into a new RegoleInvioDoc. CODICEELEMENTOREGOLE and each INOLTRO
    ''' column are copied only when not DBNull, so a NULL leaves that property at the value a new
    ''' RegoleInvioDoc starts with. The other columns are copied with no such check. Any failure is
    ''' logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRegoleInvioDoc(ByVal RigheDati As System.Collections.IEnumerator) As RegoleInvioDoc
        Try
            Dim NuovoElemento As New RegoleInvioDoc
            NuovoElemento.CodiceElemento = RigheDati.Current("CODICEELEMENTO")
            If Not RigheDati.Current("CODICEELEMENTOREGOLE") Is System.DBNull.Value Then NuovoElemento.CodiceElementoRegole = RigheDati.Current("CODICEELEMENTOREGOLE")
            If Not RigheDati.Current("INOLTROINTESTATARIO") Is System.DBNull.Value Then NuovoElemento.InoltroIntestatario = RigheDati.Current("INOLTROINTESTATARIO")
            NuovoElemento.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            If Not RigheDati.Current("INOLTROCLIENTEFATTURAZIONE") Is System.DBNull.Value Then NuovoElemento.InoltroClienteFatturazione = RigheDati.Current("INOLTROCLIENTEFATTURAZIONE")
            NuovoElemento.Capozona = RigheDati.Current("CAPOZONA")
            If Not RigheDati.Current("INOLTROCAPOZONA") Is System.DBNull.Value Then NuovoElemento.InoltroCapozona = RigheDati.Current("INOLTROCAPOZONA")
            NuovoElemento.Agente = RigheDati.Current("AGENTE")
            If Not RigheDati.Current("INOLTROAGENTE") Is System.DBNull.Value Then NuovoElemento.InoltroAgente = RigheDati.Current("INOLTROAGENTE")
            NuovoElemento.Associazione = RigheDati.Current("ASSOCIAZIONE")
            If Not RigheDati.Current("INOLTROASSOCIAZIONE") Is System.DBNull.Value Then NuovoElemento.InoltroAssociazione = RigheDati.Current("INOLTROASSOCIAZIONE")
            NuovoElemento.Consorzio = RigheDati.Current("CONSORZIO")
            If Not RigheDati.Current("INOLTROCONSORZIO") Is System.DBNull.Value Then NuovoElemento.InoltroConsorzio = RigheDati.Current("INOLTROCONSORZIO")
            NuovoElemento.Negozio = RigheDati.Current("NEGOZIO")
            If Not RigheDati.Current("INOLTRONEGOZIO") Is System.DBNull.Value Then NuovoElemento.InoltroNegozio = RigheDati.Current("INOLTRONEGOZIO")
            If Not RigheDati.Current("INOLTRODEFAULTLIVELLIINF") Is System.DBNull.Value Then NuovoElemento.InoltroDefaultLivelliInf = RigheDati.Current("INOLTRODEFAULTLIVELLIINF")

            Return NuovoElemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection around a read with no transaction. The company is not an
    ''' argument: the read takes it from Login.Azienda.
    ''' </summary>
    Public Function RecuperaRegoleInvioDoc(ByVal CodiceElemento As String) As RegoleInvioDoc
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim NuovoElemento As RegoleInvioDoc = RecuperaRegoleInvioDoc(DBData, Nothing, CodiceElemento)

            DBData.Close()

            Return NuovoElemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Form for a caller holding an open connection but no transaction; the connection stays open.
    ''' </summary>
    Public Function RecuperaRegoleInvioDoc(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceElemento As String) As RegoleInvioDoc
        Try
            Return RecuperaRegoleInvioDoc(DBdata, Nothing, CodiceElemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty RegoleInvioDoc when nothing matches and Nothing on error. Because DITTA may
    ''' equal Login.Azienda or '', a company row and a shared row can both be returned. The loop
    ''' keeps the last one, and with no ORDER BY the query does not fix which of the two that is.
    ''' </summary>
    Public Function RecuperaRegoleInvioDoc(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceElemento As String) As RegoleInvioDoc
        Try
            Dim NuovoElemento As New RegoleInvioDoc

            Dim StrSQL As String = "SELECT * FROM vl_enti_rinv WHERE (DITTA=? OR DITTA='') AND CODICEELEMENTO=?"

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            ' A command on a connection with a pending local transaction must be enlisted in it,
            ' so the transaction is passed whenever one is given.
            If DBdataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(StrSQL, DBdata)
            Else
                DBCommand = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            ' ODBC binds ? markers by position: company first, then element. The & "" turns
            ' Nothing into an empty string.
            DBCommand.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("@CodiceElemento", CodiceElemento & "")

            Dim DbDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim myDataTable As New System.Data.DataTable

            DbDataAdapter.Fill(myDataTable)

            Dim RigheDati As System.Collections.IEnumerator = myDataTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                NuovoElemento = RiempiStrutturaRegoleInvioDoc(RigheDati)
            End While

            Return NuovoElemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The inner overload signals failure with False, so False is raised here to reach the
    ''' rollback. A commit happens only after the insert succeeded.
    ''' </summary>
    Public Function InserisciRegoleInvioDoc(ByVal Ditta As String, ByVal CodiceElemento As String, _
                                            ByVal InoltroIntestatario As String, ByVal InoltroClienteFatturazione As String, _
                                            ByVal InoltroCapozona As String, ByVal InoltroAgente As String, ByVal InoltroAssociazione As String, _
                                            ByVal InoltroConsorzio As String, ByVal InoltroNegozio As String, ByVal InoltroDefaultLivelliInf As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Transazione Apertura
            DBDataTran = DBData.BeginTransaction()

            If Not InserisciRegoleInvioDoc(DBData, DBDataTran, Ditta, CodiceElemento, _
                                           InoltroIntestatario, InoltroClienteFatturazione, _
                                           InoltroCapozona, InoltroAgente, InoltroAssociazione, _
                                           InoltroConsorzio, InoltroNegozio, _
                                           InoltroDefaultLivelliInf) Then
                Throw New Exception("er_InserisciRegoleInvioDoc")
            End If

            'Transazione Commit
            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            'Transazione Rollback
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one an_enti_rinv row for Ditta, with cleared in-use flags, an empty STATO and a
    ''' CURRENT_TIMESTAMP audit stamp. It runs in the caller's transaction, so nothing is committed
    ''' here.
    ''' </summary>
    Public Function InserisciRegoleInvioDoc(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Ditta As String, ByVal CodiceElemento As String, _
                                            ByVal InoltroIntestatario As String, ByVal InoltroClienteFatturazione As String, _
                                            ByVal InoltroCapozona As String, ByVal InoltroAgente As String, ByVal InoltroAssociazione As String, _
                                            ByVal InoltroConsorzio As String, ByVal InoltroNegozio As String, _
                                            ByVal InoltroDefaultLivelliInf As String) As Boolean
        Try
            Dim StrSQL As String = "INSERT INTO an_enti_rinv (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            StrSQL += "CODICEELEMENTO,INOLTROINTESTATARIO,INOLTROCLIENTEFATTURAZIONE,INOLTROCAPOZONA,INOLTROAGENTE,INOLTROASSOCIAZIONE,INOLTROCONSORZIO,INOLTRONEGOZIO,INOLTRODEFAULTLIVELLIINF)"
            StrSQL += "VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            ' The element code and every INOLTRO value are embedded as quoted literals after
            ' Utility.ValidateString, and & "" first turns a Nothing value into an empty string.
            ' Only user, program and company are ? markers, bound below in that order.
            StrSQL += "'" & Utility.ValidateString(CodiceElemento, CType(4, MatchType)) & "',"
            StrSQL += "'" & Utility.ValidateString(InoltroIntestatario & "", CType(4, MatchType)) & "',"
            StrSQL += "'" & Utility.ValidateString(InoltroClienteFatturazione & "", CType(4, MatchType)) & "',"
            StrSQL += "'" & Utility.ValidateString(InoltroCapozona & "", CType(4, MatchType)) & "',"
            StrSQL += "'" & Utility.ValidateString(InoltroAgente & "", CType(4, MatchType)) & "',"
            StrSQL += "'" & Utility.ValidateString(InoltroAssociazione & "", CType(4, MatchType)) & "',"
            StrSQL += "'" & Utility.ValidateString(InoltroConsorzio & "", CType(4, MatchType)) & "',"
            StrSQL += "'" & Utility.ValidateString(InoltroNegozio & "", CType(4, MatchType)) & "',"
            StrSQL += "'" & Utility.ValidateString(InoltroDefaultLivelliInf & "", CType(4, MatchType)) & "')"

            Dim DbCommand As New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            DbCommand.Parameters.AddWithValue("@Utente", Login.Utente & "")
            DbCommand.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            DbCommand.Parameters.AddWithValue("@Ditta", Ditta & "")
            ' Any positive row count is accepted here, whereas the import-rules insert requires
            ' exactly one.
            If Not DbCommand.ExecuteNonQuery > 0 Then
                Throw New Exception("er_InserisciRegoleInvioDoc")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction around the update-or-insert. It commits only when
    ''' the inner overload returns True; False or an exception rolls back, so a failed fallback
    ''' insert leaves no partial change.
    ''' </summary>
    Public Function ModificaRegoleInvioDoc(ByVal Ditta As String, ByVal CodiceElemento As String, _
                                           ByVal InoltroIntestatario As String, ByVal InoltroClienteFatturazione As String, _
                                           ByVal InoltroCapozona As String, ByVal InoltroAgente As String, ByVal InoltroAssociazione As String, _
                                           ByVal InoltroConsorzio As String, ByVal InoltroNegozio As String, ByVal InoltroDefaultLivelliInf As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Transazione Apertura
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaRegoleInvioDoc(DBData, DBDataTran, Ditta, CodiceElemento, _
                                          InoltroIntestatario, InoltroClienteFatturazione, _
                                          InoltroCapozona, InoltroAgente, InoltroAssociazione, _
                                          InoltroConsorzio, InoltroNegozio, _
                                          InoltroDefaultLivelliInf) Then
                Throw New Exception("er_ModificaRegoleInvioDoc")
            End If

            'Transazione Commit
            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            'Transazione Rollback
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs in the caller's transaction, so the existence read, the update and any fallback insert
    ''' all see the same uncommitted state.
    ''' </summary>
    Public Function ModificaRegoleInvioDoc(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Ditta As String, ByVal CodiceElemento As String, _
                                           ByVal InoltroIntestatario As String, ByVal InoltroClienteFatturazione As String, _
                                           ByVal InoltroCapozona As String, ByVal InoltroAgente As String, ByVal InoltroAssociazione As String, _
                                           ByVal InoltroConsorzio As String, ByVal InoltroNegozio As String, _
                                           ByVal InoltroDefaultLivelliInf As String) As Boolean
        Try
            Dim TestoSQL As String

            ' The existence test reuses RecuperaRegoleInvioDoc, which may find the shared
            ' empty-DITTA row. A blank or Nothing CodiceElementoRegole, after & "" and Trim,
            ' counts as no rule and goes straight to the insert. If the read returns Nothing, this
            ' property access throws and the method returns False.
            If (RecuperaRegoleInvioDoc(DBdata, DBdataTran, CodiceElemento).CodiceElementoRegole & "").Trim <> "" Then
                TestoSQL = "UPDATE an_enti_rinv"
                ' PWUTENTE is embedded as a literal. PWPROGRAMMA, DITTA and CODICEELEMENTO are ?
                ' markers, bound by position in that order.
                TestoSQL = TestoSQL & " SET PWUTENTE='" & Utility.ValidateString(Login.Utente & "", CType(4, MatchType)) & "',"
                TestoSQL = TestoSQL & " PWDATA=CURRENT_TIMESTAMP,"
                TestoSQL = TestoSQL & " PWPROGRAMMA=?,"
                TestoSQL = TestoSQL & " INOLTROINTESTATARIO='" & Utility.ValidateString(InoltroIntestatario & "", CType(4, MatchType)) & "',"
                TestoSQL = TestoSQL & " INOLTROCLIENTEFATTURAZIONE='" & Utility.ValidateString(InoltroClienteFatturazione & "", CType(4, MatchType)) & "',"
                TestoSQL = TestoSQL & " INOLTROCAPOZONA='" & Utility.ValidateString(InoltroCapozona & "", CType(4, MatchType)) & "',"
                TestoSQL = TestoSQL & " INOLTROAGENTE='" & Utility.ValidateString(InoltroAgente & "", CType(4, MatchType)) & "',"
                TestoSQL = TestoSQL & " INOLTROASSOCIAZIONE='" & Utility.ValidateString(InoltroAssociazione & "", CType(4, MatchType)) & "',"
                TestoSQL = TestoSQL & " INOLTROCONSORZIO='" & Utility.ValidateString(InoltroConsorzio & "", CType(4, MatchType)) & "',"
                TestoSQL = TestoSQL & " INOLTRONEGOZIO='" & Utility.ValidateString(InoltroNegozio & "", CType(4, MatchType)) & "',"
                TestoSQL = TestoSQL & " INOLTRODEFAULTLIVELLIINF='" & Utility.ValidateString(InoltroDefaultLivelliInf & "", CType(4, MatchType)) & "'"
                TestoSQL = TestoSQL & " WHERE DITTA=?"
                TestoSQL = TestoSQL & " AND CODICEELEMENTO=?"

                Dim DbCommand As New Odbc.OdbcCommand(TestoSQL, DBdata, DBdataTran)
                ' These three AddWithValue calls must keep the order of the ? markers above,
                ' because the ODBC provider ignores the parameter names.
                DbCommand.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
                DbCommand.Parameters.AddWithValue("@Ditta", Ditta & "")
                DbCommand.Parameters.AddWithValue("@CodiceElemento", CodiceElemento & "")
                ' At most one row must change. Zero rows, for example when the row found above has
                ' a different DITTA than the Ditta argument, mean the row is inserted instead;
                ' several rows fail the call.
                Dim RigheAggiornate As Integer = DbCommand.ExecuteNonQuery
                If RigheAggiornate = 0 Then
                    If Not InserisciRegoleInvioDoc(DBdata, DBdataTran, Ditta, CodiceElemento, InoltroIntestatario, InoltroClienteFatturazione, InoltroCapozona, InoltroAgente, InoltroAssociazione, InoltroConsorzio, InoltroNegozio, InoltroDefaultLivelliInf) Then
                        Throw New Exception("er_InserisciRegoleInvioDoc")
                    End If
                ElseIf RigheAggiornate <> 1 Then
                    Throw New Exception("er_update_an_enti_regoleinviodoc")
                End If
            Else
                ' No rule was found for the company or as a shared row, so a company row is
                ' inserted with the given values.
                If Not InserisciRegoleInvioDoc(DBdata, DBdataTran, Ditta, CodiceElemento, InoltroIntestatario, InoltroClienteFatturazione, InoltroCapozona, InoltroAgente, InoltroAssociazione, InoltroConsorzio, InoltroNegozio, InoltroDefaultLivelliInf) Then
                    Throw New Exception("er_InserisciRegoleInvioDoc")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the rule of CodiceElemento for Login.Azienda inside its own transaction. The inner
    ''' overload's False is raised as an exception so that Catch rolls back. No return type is
    ''' declared, so True or False comes back typed as Object.
    ''' </summary>
    Public Function EliminaRegoleInvioDoc(ByVal CodiceElemento As String)
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Transazione Apertura
            DBDataTran = DBData.BeginTransaction()

            If Not EliminaRegoleInvioDoc(DBData, DBDataTran, CodiceElemento) Then
                Throw New Exception("er_EliminaRegoleInvioDoc")
            End If

            'Transazione Commit
            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            'Transazione Rollback
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the WHERE conditions as text for Utility.DeleteRecord. DITTA comes from
    ''' Login.Azienda, not from an argument, and the method needs the caller's connection and
    ''' transaction.
    ''' </summary>
    Public Function EliminaRegoleInvioDoc(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceElemento As String)
        Try
            'Elimina Configurazione
            Dim TestoWHERE As New System.Collections.Specialized.StringCollection
            TestoWHERE.Add("DITTA='" & Utility.ValidateString(Login.Azienda & "", CType(4, MatchType)) & "'")
            TestoWHERE.Add("CODICEELEMENTO='" & Utility.ValidateString(CodiceElemento & "", CType(4, MatchType)) & "'")
            ' The company row is deleted if present, otherwise the empty-DITTA row.
            Dim RigheEliminate As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_rinv", TestoWHERE, True)
            If RigheEliminate = 0 Then
                ' Only the DITTA condition is replaced. The CODICEELEMENTO condition at index 1 is
                ' reused for the second delete.
                TestoWHERE(0) = "DITTA=''"
                RigheEliminate = Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_rinv", TestoWHERE, True)
            End If
            ' Exactly one row must be removed in total. For example, with no company row and one
            ' shared row the deletes return 0 and then 1, which succeeds. Counts of 0 and 0, or 2
            ' from the first delete, throw, and the outer overload then rolls back.
            If Not RigheEliminate = 1 Then
                Throw New Exception("er_delete_an_enti_rinv")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
