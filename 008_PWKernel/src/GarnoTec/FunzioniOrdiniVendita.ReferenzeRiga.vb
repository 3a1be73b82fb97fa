' Manages the reference records attached to sales order rows: the dt_ordven_rows_ref table (edit,
' delete, and fill from a product's customer references) and its companion dt_ordven_tran_ref
' (read, insert, edit). Most operations come in three overloads. One opens its own connection and
' transaction from Login.DBAziendaString; one opens only a transaction on a connection the caller
' supplies; one works inside the caller's transaction and does not commit. The innermost overloads
' log any exception through Utility.LogRecord and return False, and the outer ones turn that False
' into an exception so their catch block rolls the transaction back. Free-text values pass through
' Utility.ValidateString before being spliced into SQL, while audit user, program and company go
' in as positional parameters.
Imports PWKernel
Imports System.Data.Odbc

Namespace Global.PWKernel
Partial Public Class FunzioniOrdiniVendita

#Region " Modifica Referenza Riga "

    ''' <summary>
    ''' Updates code, descriptions and labels of one dt_ordven_rows_ref row selected by its CHIAVE
    ''' and stamps the audit columns. It runs inside the caller's transaction and never commits it.
    ''' It returns True only when exactly one row changed.
    ''' </summary>
    Public Function ModificaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReferenza As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Try
            Dim _query As String

            _query = "UPDATE dt_ordven_rows_ref SET"
            _query &= " PWDATA=CURRENT_TIMESTAMP,"
            _query &= " PWUTENTE=?,"
            _query &= " PWPROGRAMMA=?,"
            _query &= " CODEREFPROD='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.TestoLibero) & "',"
            _query &= " DESCREFPROD='" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.TestoLibero) & "',"
            _query &= " ETICHETTE= '" & Utility.ValidateString(Etichette, TelnoVan.TelnoVan.MatchType.TestoLibero) & "',"
            _query &= " DESCRIZIONEAGGIUNTIVA= '" & Utility.ValidateString(DescrizioneAggiuntiva, TelnoVan.TelnoVan.MatchType.TestoLibero) & "'"

            _query &= " WHERE CHIAVE=" & ChiaveReferenza


            ' ODBC binds the ? markers by position, not by name, so parameters must be added in
            ' the order the markers appear: user first, then program. A Nothing value becomes an
            ' empty string.
            Dim _cmd As New OdbcCommand(_query, DBdata, DBdataTran)
            _cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            _cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))


            ' Zero affected rows, for example when no reference has that key, raises just as more
            ' than one would, so the caller sees False and an outer overload rolls back.
            If _cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaReferenzeRiga_" & ChiaveReferenza)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Calcola Referenze Riga "

    ''' <summary>
    ''' Standalone entry point. It opens its own connection to the company database, begins a
    ''' transaction and runs the transactional overload with the element code, then commits on
    ''' success. Any failure rolls back and returns False.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByVal CodiceProdotto As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer, ByVal CaricaNotePrecedenti As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, ChiaveOrdine, ChiaveRigaOrdine, CodiceElemento, DataValidita, CaricaNotePrecedenti) Then Throw New Exception("er_CalcolaReferenzeRiga")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' The transaction is still Nothing when Open or BeginTransaction failed, so rollback
            ' is skipped in that case.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on the failure paths. On success it was already closed after
            ' Commit, so this test is false.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works on a connection the caller has already opened. It begins and commits its own
    ''' transaction there but leaves the connection open for the caller to close.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer, ByVal CaricaNotePrecedenti As Boolean) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction

            If Not CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, ChiaveOrdine, ChiaveRigaOrdine, CodiceElemento, DataValidita, CaricaNotePrecedenti) Then Throw New Exception("er_CalcolaReferenzeRiga")

            DBdataTran.Commit()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Loads the element's master data from its code with address retrieval off and every optional
    ''' flag False, then delegates to the overload that takes the element record. Everything runs
    ''' inside the caller's transaction.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer, ByVal CaricaNotePrecedenti As Boolean) As Boolean
        Try
            Dim objFunzioniElementi As New FunzioniElementi(Login)
            Dim objEntita As FunzioniElementi.AnagraficaElementi
            objEntita = objFunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)

            ' A blank or Nothing Codice on the returned record means the element was not found.
            ' Failing here keeps references from being calculated against an empty entity.
            If If(objEntita.Codice, "").Trim = "" Then Throw New Exception("er_objEnti_" & CodiceElemento)

            If Not CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, ChiaveOrdine, ChiaveRigaOrdine, objEntita, DataValidita, CaricaNotePrecedenti) Then Throw New Exception("er_calcRef_" & ChiaveRigaOrdine)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the customer-type references for the product and element that are valid at
    ''' DataValidita, then copies notes from the first reference onto the order row.
    ''' CaricaNotePrecedenti decides whether the reference row itself is also inserted and which
    ''' notes qualify.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal objEntita As FunzioniElementi.AnagraficaElementi, ByVal DataValidita As Integer, ByVal CaricaNotePrecedenti As Boolean) As Boolean
        Dim objFunzioniProdotti As FunzioniProdotti
        Dim referenze As System.Collections.ArrayList
        Dim strutturaRef As FunzioniProdotti.ReferenzaProdotto
        Dim note As System.Collections.ArrayList
        Dim strutturaNota As FunzioniProdotti.NoteReferenzaProdotto

        Try
            'recupero le referenze associate al prodotto
            objFunzioniProdotti = New FunzioniProdotti(Login)
            ' The result is iterated directly, so an empty list means nothing is written and the
            ' method returns True.
            referenze = objFunzioniProdotti.CalcolaReferenza(DBdata, DBdataTran, CodiceProdotto, objEntita, FunzioniProdotti.TipoReferenza.Cliente, DataValidita)

            'per ogni referenza inserisco le note d'ordine vendita
            'se uno ha parametri diversi esco
            For Each strutturaRef In referenze


                ' With the flag set, the reference row is inserted first. Then every note whose
                ' sales-order carry-over setting is non-zero is copied.
                If CaricaNotePrecedenti Then
                    'inserisco le note riporta su ordine cliente
                    If Not InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveOrdine, ChiaveRigaOrdine, strutturaRef.CodiceReferenzaProdotto, strutturaRef.DescrizioneReferenzaProdotto, strutturaRef.Etichette, strutturaRef.DescrizioneAggiuntiva) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRigaOrdine)


                    note = objFunzioniProdotti.RecuperaListaNoteReferenza(DBdata, DBdataTran, strutturaRef.Chiave)
                    ' A Nothing note list counts as a lookup failure and aborts the whole
                    ' calculation, while an empty list simply copies no notes.
                    If note Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & strutturaRef.Chiave)

                    For Each strutturaNota In note
                        If strutturaNota.RiportaSuOrdineVendita Then

                            ' Comparing the carry-over setting with TipoRiportoNota.Sempre turns
                            ' it into a Boolean flag for the note row. The DDT, invoice and
                            ' production-order settings are passed through from the note
                            ' unchanged.
                            If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, strutturaNota.Nota, strutturaNota.TipoNota, strutturaNota.RiportaSuOrdineVendita = TelnoVan.TelnoVan.TipoRiportoNota.Sempre, True, strutturaNota.RiportaSuDDTVendita, strutturaNota.RiportaSuFattureVendita, False, strutturaNota.RiportaSuOrdineProduzione) Then Throw New Exception("er_InserisciNotaRigaOrdine" & strutturaNota.Chiave)
                        End If
                    Next
                Else
                    ' Without the flag, no reference row is inserted. Only notes that are carried
                    ' to sales orders and whose offer carry-over setting is Mai are copied.
                    note = objFunzioniProdotti.RecuperaListaNoteReferenza(DBdata, DBdataTran, strutturaRef.Chiave)
                    If note Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & strutturaRef.Chiave)

                    For Each strutturaNota In note
                        If strutturaNota.RiportaSuOrdineVendita AndAlso strutturaNota.RiportaSuOffertaVendita = TelnoVan.TelnoVan.TipoRiportoNota.Mai Then
                            If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, strutturaNota.Nota, strutturaNota.TipoNota, strutturaNota.RiportaSuOrdineVendita = TelnoVan.TelnoVan.TipoRiportoNota.Sempre, True, strutturaNota.RiportaSuDDTVendita, strutturaNota.RiportaSuFattureVendita, False, strutturaNota.RiportaSuOrdineProduzione) Then Throw New Exception("er_InserisciNotaRigaOrdine" & strutturaNota.Chiave)
                        End If
                    Next
                End If
                ' Leaves the loop after the first reference, so only the first element of
                ' referenze is used. For example, with three references returned, the second and
                ' third are ignored.
                Exit For
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Elimina Referenze Riga "
    ''' <summary>
    ''' Standalone entry point. It opens a connection and a transaction, deletes every reference of
    ''' the order row, then commits, or rolls back on failure.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByVal ChiaveRigaOrdine As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaReferenzeRiga(DBdata, DBdataTran, ChiaveRigaOrdine) Then Throw New Exception("er_EliminaReferenzeRiga")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection with its own transaction, and leaves the connection open
    ''' afterwards.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaOrdine As Integer) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaReferenzeRiga(DBdata, DBdataTran, ChiaveRigaOrdine) Then Throw New Exception("er_EliminaReferenzeRiga")

            DBdataTran.Commit()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every dt_ordven_rows_ref row linked to the order row. Any non-negative count from
    ''' Utility.DeleteRecord counts as success, so a row with no references still returns True.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer) As Boolean
        Try
            Dim _wherefields As New System.Collections.Specialized.StringCollection

            _wherefields.Add("CHIAVERIGAORDINE=" & ChiaveRigaOrdine)

            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordven_rows_ref", _wherefields, True) >= 0 Then Throw New Exception("er_EliminaReferenzeRiga_" & ChiaveRigaOrdine)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Elimina Referenze Riga "
    ''' <summary>
    ''' Same layering as EliminaReferenzeRiga, but removes a single reference by its own key instead
    ''' of all references of an order row.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByVal ChiaveReferenza As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaReferenzaRiga(DBdata, DBdataTran, ChiaveReferenza) Then Throw New Exception("er_EliminaReferenzaRiga_" & ChiaveReferenza)

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Caller's connection, own transaction committed here; the connection stays open.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveReferenza As Integer) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaReferenzaRiga(DBdata, DBdataTran, ChiaveReferenza) Then Throw New Exception("er_EliminaReferenzaRiga_" & ChiaveReferenza)

            DBdataTran.Commit()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters on CHIAVE, so at most the one reference with that key is removed. Zero deleted rows
    ''' is still reported as success.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReferenza As Integer) As Boolean
        Try
            Dim _wherefields As New System.Collections.Specialized.StringCollection

            _wherefields.Add("CHIAVE=" & ChiaveReferenza)

            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordven_rows_ref", _wherefields, True) >= 0 Then Throw New Exception("er_EliminaReferenzaRiga_" & ChiaveReferenza)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Copies the columns of the row the enumerator currently points at into a new
    ''' ReferenzaRigaTransito, so MoveNext must already have returned True. Any read error is logged
    ''' and Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaReferenzaRigaTransito(ByVal RigheDati As System.Collections.IEnumerator) As ReferenzaRigaTransito
        Try
            Dim _return As New ReferenzaRigaTransito

            _return.Chiave = RigheDati.Current("CHIAVE")
            _return.ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE")

            _return.CodiceReferenza = RigheDati.Current("CODEREFPROD")
            _return.DescrizioneReferenza = RigheDati.Current("DESCREFPROD")
            _return.Etichette = RigheDati.Current("ETICHETTE")
            _return.DescrizioneAggiuntiva = RigheDati.Current("DESCRIZIONEAGGIUNTIVA")

            Return _return
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region " Recupera Referenza Prodotto "

    ''' <summary>
    ''' Opens a connection without a transaction and passes Nothing as the transaction to the worker
    ''' overload.
    ''' </summary>
    Public Function RecuperaReferenzaRigaTransito(ByVal ChiaveRigaOrdine As Integer) As ReferenzaRigaTransito
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim objRet As ReferenzaRigaTransito = RecuperaReferenzaRigaTransito(DBData, Nothing, ChiaveRigaOrdine)

            DBData.Close()

            Return objRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaReferenzaRigaTransito(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaOrdine As Integer) As ReferenzaRigaTransito
        Try
            Return RecuperaReferenzaRigaTransito(DBdata, Nothing, ChiaveRigaOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the transit reference of an order row, matching either the logged-in company or rows
    ''' whose company is blank or NULL. It returns an empty new object when no row matches, the last
    ''' row read when several match, and Nothing on error.
    ''' </summary>
    Public Function RecuperaReferenzaRigaTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer) As ReferenzaRigaTransito
        Try
            Dim objRet As New ReferenzaRigaTransito
            Dim _query As String = "SELECT * FROM dt_ordven_tran_ref WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine
            Dim _cmd As New OdbcCommand(_query, DBdata)

            ' Binds the command to the transaction only when one is supplied. A command run on a
            ' connection that has a pending transaction must carry that transaction.
            If DBdataTran IsNot Nothing Then _cmd = New OdbcCommand(_query, DBdata, DBdataTran)
            _cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim _da As New OdbcDataAdapter(_cmd)
            Dim _dt As New DataTable

            _da.Fill(_dt)
            Dim _righe As System.Collections.IEnumerator = _dt.Rows.GetEnumerator
            ' Each matching row overwrites objRet, so with two rows the second one is returned.
            While _righe.MoveNext
                objRet = RiempiStrutturaReferenzaRigaTransito(_righe)
            End While


            Return objRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region " Inserisci Referenza Prodotto "
    ''' <summary>
    ''' Standalone insert. It opens a connection and a transaction, runs the worker, then commits or
    ''' rolls back.
    ''' </summary>
    Public Function InserisciReferenzaRigaTransito(ByVal ChiaveRigaOrdine As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not InserisciReferenzaRigaTransito(DBData, DBDataTran, ChiaveRigaOrdine, Codice, Descrizione, Etichette, DescrizioneAggiuntiva) Then Throw New Exception("er_InserisciReferenzaRiga")

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one transit reference for the order row, tagged with the current company and user.
    ''' The in-use flags are cleared and STATO is left blank.
    ''' </summary>
    Public Function InserisciReferenzaRigaTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Try
            Dim _query As String

            _query = "INSERT INTO dt_ordven_tran_ref (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERIGAORDINE,CODEREFPROD,DESCREFPROD,ETICHETTE,DESCRIZIONEAGGIUNTIVA)"
            _query &= " VALUES(0,'','',"
            _query &= "CURRENT_TIMESTAMP,?,?,"
            _query &= "?,'',"
            ' The key is the current maximum plus one, or 1 when the table is empty. For example,
            ' existing keys 3 and 7 give 8.
            _query &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordven_tran_ref AS NEWK),"
            _query &= ChiaveRigaOrdine & ","

            _query &= "'" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.TestoLibero) & "',"
            _query &= "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.TestoLibero) & "',"
            _query &= "'" & Utility.ValidateString(Etichette, TelnoVan.TelnoVan.MatchType.TestoLibero) & "',"
            _query &= "'" & Utility.ValidateString(DescrizioneAggiuntiva, TelnoVan.TelnoVan.MatchType.TestoLibero) & "'"
            _query &= ")"

            Dim _cmd As New OdbcCommand(_query, DBdata, DBdataTran)
            ' Three positional markers are filled in order: user, program, company.
            _cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            _cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            _cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            ' Exactly one row must be inserted, otherwise the call reports failure.
            If _cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciReferenzeRiga_" & ChiaveRigaOrdine)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region " Modifica Referenza Riga "
    ''' <summary>
    ''' Standalone update of a transit reference, with its own connection and transaction.
    ''' </summary>
    Public Function ModificaReferenzaRigaTransito(ByVal ChiaveReferenza As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaReferenzaRigaTransito(DBData, DBDataTran, ChiaveReferenza, Codice, Descrizione, Etichette, DescrizioneAggiuntiva) Then Throw New Exception("er_ModificaReferenzaRiga")

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Mirrors ModificaReferenzaRiga, but against dt_ordven_tran_ref. Exactly one row must be
    ''' affected, otherwise it logs and returns False without committing.
    ''' </summary>
    Public Function ModificaReferenzaRigaTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReferenza As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Try
            Dim _query As String

            _query = "UPDATE dt_ordven_tran_ref SET"
            _query &= " PWDATA=CURRENT_TIMESTAMP,"
            _query &= " PWUTENTE=?,"
            _query &= " PWPROGRAMMA=?,"
            _query &= " CODEREFPROD='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.TestoLibero) & "',"
            _query &= " DESCREFPROD='" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.TestoLibero) & "',"
            _query &= " ETICHETTE= '" & Utility.ValidateString(Etichette, TelnoVan.TelnoVan.MatchType.TestoLibero) & "',"
            _query &= " DESCRIZIONEAGGIUNTIVA= '" & Utility.ValidateString(DescrizioneAggiuntiva, TelnoVan.TelnoVan.MatchType.TestoLibero) & "'"

            _query &= " WHERE CHIAVE=" & ChiaveReferenza


            Dim _cmd As New OdbcCommand(_query, DBdata, DBdataTran)
            _cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            _cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))


            If _cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaReferenzeRiga_" & ChiaveReferenza)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
End Namespace
