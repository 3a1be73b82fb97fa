' Reads, inserts, updates and deletes the product references attached to purchase order rows in
' dt_ordacq_rows_ref, and derives them from a product's supplier references. The write operations
' are layered: an outer overload opens its own connection from Login.DBAziendaString and starts a
' transaction, an optional middle overload starts a transaction on a connection the caller opened,
' and a core overload works inside the caller's connection and transaction and never commits. Core
' overloads log errors and return False or Nothing, and the outer layers turn that into a
' rollback. So in one call, every write lands or none does, including the reset of the order
' header's print status. Company, user and program come from Login at each call and are bound as
' positional ODBC parameters.
Imports System.Data.Odbc
Imports System.Collections.Specialized

Partial Public Class FunzioniOrdiniAcquisto

    'Sezione puntamento funzioni di aggiornamento
    Private Function RiempiStrutturaReferenzaRiga(ByVal RigheDati As System.Collections.IEnumerator) As ReferenzaRiga
        ' Expects the enumerator to already point at a row, meaning MoveNext has returned True.
        ' Current is read late-bound and indexed by column name. A missing column, or a value that
        ' cannot be converted to the matching property type, raises an error. That row then yields
        ' Nothing after logging, not a partly filled object.
        Try
            Dim Referenza As New ReferenzaRiga With {
                .Chiave = RigheDati.Current("CHIAVE"),
                .ChiaveOrdine = RigheDati.Current("CHIAVEORDINE"),
                .ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE"),
                .CodiceReferenza = RigheDati.Current("CODEREFPROD"),
                .DescrizioneReferenza = RigheDati.Current("DESCREFPROD"),
                .UM = RigheDati.Current("UM"),
                .RapportoUM = RigheDati.Current("RAPPORTOUM"),
                .Etichette = RigheDati.Current("ETICHETTE"),
                .DescrizioneAggiuntiva = RigheDati.Current("DESCRIZIONEAGGIUNTIVA")}
            Return Referenza
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, reads without a transaction and closes the connection. It returns
    ''' Nothing if opening or reading fails. The Finally block closes the connection only when an
    ''' exception left it open, because the normal path has already closed it.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ByVal ChiaveRigaOrdine As Integer) As ReferenzaRiga
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Referenza As ReferenzaRiga
            Referenza = RecuperaReferenzaRiga(DBdata, Nothing, ChiaveRigaOrdine)

            DBdata.Close()
            Return Referenza
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reads on a connection that the caller has already opened and still owns. Passing Nothing as
    ''' the transaction makes the command run outside any transaction. The ByRef connection is never
    ''' reassigned here.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaOrdine As Integer) As ReferenzaRiga
        Try
            Return RecuperaReferenzaRiga(DBdata, Nothing, ChiaveRigaOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Core read. When no row matches it returns a new empty ReferenzaRiga, not Nothing, so callers
    ''' must check its fields to detect absence. Nothing means an error was logged.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer) As ReferenzaRiga
        Try

            Dim Referenza As New ReferenzaRiga

            ' A row matches when its company equals Login.Azienda or is blank or NULL, so
            ' references saved without a company are returned for every company. The single ? is
            ' bound by position to the DITTA parameter added below.
            Dim cmd As String = "SELECT * FROM dt_ordacq_rows_ref WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine
            Dim DbCommand As OdbcCommand = New OdbcCommand(cmd, DBdata)
            ' When a transaction is supplied, the command is rebuilt enlisted in it. ADO.NET
            ' refuses to execute a command whose connection has a pending local transaction that
            ' the command does not carry.
            If Not DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(cmd, DBdata, DBdataTran)
            End If
            DbCommand.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim Adattatore As OdbcDataAdapter = New OdbcDataAdapter(DbCommand)
            Dim MyTable As DataTable = New DataTable

            Adattatore.Fill(MyTable)

            ' Each matching row overwrites Referenza, so the last row in result order wins. For
            ' example, one row for the current company and one blank-company row yield whichever
            ' the database returns second. A row that fails to map leaves Nothing, unless a later
            ' row replaces it.
            Dim RigheDati As System.Collections.IEnumerator = MyTable.Rows.GetEnumerator
            While RigheDati.MoveNext
                Referenza = RiempiStrutturaReferenzaRiga(RigheDati)
            End While

            Return Referenza
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the core insert in its own connection and transaction. It commits only when the core
    ''' insert and the header print-status reset both succeed; any failure rolls both back and
    ''' returns False.
    ''' </summary>
    Public Function InserisciReferenzaRiga(ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal UM As String, ByVal RapportoUM As Decimal, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveOrdine, ChiaveRigaOrdine, Codice, Descrizione, UM, RapportoUM, Etichette, DescrizioneAggiuntiva) Then
                Throw New Exception("er_InserisciReferenzaRiga")
            Else
                DBdataTran.Commit()
            End If

            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Core insert of one reference for an order row, run in the caller's transaction; the caller
    ''' commits. It returns False when the insert does not affect exactly one row or when the order
    ''' header's print status cannot be reset.
    ''' </summary>
    Public Function InserisciReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal UM As String, ByVal RapportoUM As Decimal, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Try
            ' The 16 columns pair one-to-one, in order, with the 16 values built below. INUSE
            ' starts at 0, USERINUSE, PRGINUSE and STATO start as empty strings, and PWDATA takes
            ' the database's current timestamp.
            Dim cmdInsert As String = "INSERT INTO dt_ordacq_rows_ref (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVEORDINE,CHIAVERIGAORDINE,CODEREFPROD,DESCREFPROD,UM,RAPPORTOUM,ETICHETTE,DESCRIZIONEAGGIUNTIVA)"
            cmdInsert &= " VALUES(0,'','',"
            cmdInsert &= "CURRENT_TIMESTAMP,?,?,"
            cmdInsert &= "?,'',"
            cmdInsert &= CStr(ChiaveOrdine) & ","
            cmdInsert &= CStr(ChiaveRigaOrdine) & ","
            ' Free-text fields pass through Utility.ValidateString and are placed inside single
            ' quotes in the statement. UM instead is bound as a parameter.
            cmdInsert &= "'" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.EsattoMaxima) & "',"
            cmdInsert &= "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.EsattoMaxima) & "',"
            cmdInsert &= "?,"
            ' Rounded to 6 decimals with Math.Round's default banker's rounding. A decimal comma
            ' from the current culture is turned into the dot SQL expects. For example, 2.5000005
            ' rounds to 2.500000, because the digit before the midpoint is even; under a comma
            ' culture "2,500000" becomes "2.500000".
            cmdInsert &= Math.Round(RapportoUM, 6).ToString.Replace(",", ".") & ","
            cmdInsert &= "'" & Utility.ValidateString(Etichette, TelnoVan.TelnoVan.MatchType.EsattoMaxima) & "',"
            cmdInsert &= "'" & Utility.ValidateString(DescrizioneAggiuntiva, TelnoVan.TelnoVan.MatchType.EsattoMaxima) & "'"
            cmdInsert &= ")"

            Dim CommandInsert As OdbcCommand = New OdbcCommand(cmdInsert, DBdata, DBdataTran)
            ' ODBC binds parameters by position, not by name. These four calls must stay in the
            ' order PWUTENTE, PWPROGRAMMA, DITTA, UM to match the four ? in the VALUES list.
            CommandInsert.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            CommandInsert.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            CommandInsert.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            CommandInsert.Parameters.AddWithValue("UM", If(UM, ""))

            ' Exactly one affected row is required. Any other count is treated as a failure, so
            ' the outer layer rolls back.
            If CommandInsert.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciReferenzeRiga_" & ChiaveRigaOrdine)
            End If

            ' Any change to a reference marks the order header as not printed. This runs in the
            ' same transaction, so a rollback also restores the previous print status.
            If Not SettaFlagStampatoTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, FunzioniDocumentale.StatoStampaDocumento.NonStampato) Then
                Throw New Exception("er_SettaFlagStampatoTestataOrdineAcquisto_" & ChiaveOrdine)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Update wrapper with the same commit-or-rollback pattern as the insert wrapper.
    ''' ChiaveReferenza selects the row to change, while ChiaveOrdine only names the header whose
    ''' print status is reset.
    ''' </summary>
    Public Function ModificaReferenzaRiga(ByVal ChiaveOrdine As Integer, ByVal ChiaveReferenza As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal UM As String, ByVal RapportoUM As Decimal, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaReferenzaRiga(DBdata, DBdataTran, ChiaveOrdine, ChiaveReferenza, Codice, Descrizione, UM, RapportoUM, Etichette, DescrizioneAggiuntiva) Then
                Throw New Exception("er_ModificaReferenzaRiga")
            Else
                DBdataTran.Commit()
            End If

            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Core update. It overwrites every editable field of the reference with key CHIAVE and stamps
    ''' PWDATA, PWUTENTE and PWPROGRAMMA. The row's order key, order-row key and DITTA are left as
    ''' they were.
    ''' </summary>
    Public Function ModificaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal ChiaveReferenza As Integer, ByVal Codice As String, ByVal Descrizione As String, ByVal UM As String, ByVal RapportoUM As Decimal, ByVal Etichette As String, ByVal DescrizioneAggiuntiva As String) As Boolean
        Try
            Dim cmdUpdate As String = "UPDATE dt_ordacq_rows_ref SET"
            cmdUpdate &= " PWDATA=CURRENT_TIMESTAMP,"
            cmdUpdate &= " PWUTENTE=?,"
            cmdUpdate &= " PWPROGRAMMA=?,"
            cmdUpdate &= " CODEREFPROD='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.EsattoMaxima) & "',"
            cmdUpdate &= " DESCREFPROD='" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.EsattoMaxima) & "',"
            cmdUpdate &= " UM=?,"
            cmdUpdate &= " RAPPORTOUM=" & Math.Round(RapportoUM, 6).ToString.Replace(",", ".") & ","
            cmdUpdate &= " ETICHETTE= '" & Utility.ValidateString(Etichette, TelnoVan.TelnoVan.MatchType.EsattoMaxima) & "',"
            cmdUpdate &= " DESCRIZIONEAGGIUNTIVA= '" & Utility.ValidateString(DescrizioneAggiuntiva, TelnoVan.TelnoVan.MatchType.EsattoMaxima) & "'"
            cmdUpdate &= " WHERE CHIAVE=" & ChiaveReferenza

            Dim CommandUpdate As OdbcCommand = New OdbcCommand(cmdUpdate, DBdata, DBdataTran)
            ' Three positional placeholders, bound in the same order as they appear in the SET
            ' list: PWUTENTE, PWPROGRAMMA, UM.
            CommandUpdate.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            CommandUpdate.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            CommandUpdate.Parameters.AddWithValue("UM", If(UM, ""))

            ' A key that matches no row gives a count of 0, which is reported as a failure.
            ' Updating a reference that has been deleted therefore returns False rather than
            ' succeeding silently.
            If CommandUpdate.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaReferenzeRiga_" & ChiaveReferenza)
            End If

            If Not SettaFlagStampatoTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, FunzioniDocumentale.StatoStampaDocumento.NonStampato) Then
                Throw New Exception("er_SettaFlagStampatoTestataOrdineAcquisto_" & ChiaveOrdine)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Entry point that derives a row's references using its own connection and transaction. It
    ''' commits only if the whole derivation, notes included, succeeds.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByVal CodiceProdotto As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, ChiaveOrdine, ChiaveRigaOrdine, CodiceElemento, DataValidita) Then
                Throw New Exception("er_CalcolaReferenzeRiga")
            Else
                DBdataTran.Commit()
            End If

            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses a connection that the caller opened and still owns; it is not closed here. This
    ''' overload starts, commits or rolls back its own transaction on that connection, so the
    ''' caller's other work is not part of it.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As OdbcConnection, ByVal CodiceProdotto As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction
            If Not CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, ChiaveOrdine, ChiaveRigaOrdine, CodiceElemento, DataValidita) Then
                Throw New Exception("er_CalcolaReferenzeRiga")
            Else
                DBdataTran.Commit()
            End If
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the element's master record with address retrieval off and all five Boolean options
    ''' False. It then delegates to the overload that takes the loaded record.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal CodiceElemento As String, ByVal DataValidita As Integer) As Boolean
        Try
            Dim objProd As New FunzioniElementi(Login)
            Dim objEntita As FunzioniElementi.AnagraficaElementi
            objEntita = objProd.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' A record whose Codice is Nothing or only spaces is treated as not found, and the
            ' derivation stops before touching the order.
            If If(objEntita.Codice, "").Trim = "" Then
                Throw New Exception("er_objEnti_" & CodiceElemento)
            End If
            If Not CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, ChiaveOrdine, ChiaveRigaOrdine, objEntita, DataValidita) Then
                Throw New Exception("er_calcRef_" & ChiaveRigaOrdine)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Core derivation. It asks FunzioniProdotti for the product's supplier-type references for
    ''' objEntita, valid at DataValidita, and copies the first one onto the order row along with its
    ''' notes meant for purchase orders. An empty list counts as success with nothing inserted. A
    ''' Nothing list makes the For Each throw, which is logged and returns False.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal objEntita As FunzioniElementi.AnagraficaElementi, ByVal DataValidita As Integer) As Boolean
        Dim objProd As FunzioniProdotti

        Try
            objProd = New FunzioniProdotti(Login)
            Dim listRef As ArrayList
            listRef = objProd.CalcolaReferenza(DBdata, DBdataTran, CodiceProdotto, objEntita, FunzioniProdotti.TipoReferenza.Fornitore, DataValidita)
            For Each ref As FunzioniProdotti.ReferenzaProdotto In listRef
                If Not InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveOrdine, ChiaveRigaOrdine, ref.CodiceReferenzaProdotto, ref.DescrizioneReferenzaProdotto, ref.UMElemento, ref.RapportoUM, ref.Etichette, ref.DescrizioneAggiuntiva) Then
                    Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRigaOrdine)
                End If
                ' Notes are looked up by the product reference's own key, ref.Chiave, not by the
                ' order-row reference just inserted. A Nothing result aborts the whole derivation.
                Dim listNote As ArrayList = objProd.RecuperaListaNoteReferenza(DBdata, DBdataTran, ref.Chiave)
                If listNote Is Nothing Then
                    Throw New Exception("er_RecuperaListaNoteReferenza_" & ref.Chiave)
                End If
                For Each itm As FunzioniProdotti.NoteReferenzaProdotto In listNote
                    ' A value of 0 skips the note. A value of 1 passes False as the seventh
                    ' argument, and any other non-zero value, such as 2, passes True. In this call
                    ' the row key comes before the order key, which is the reverse of
                    ' InserisciReferenzaRiga.
                    If itm.RiportaSuOrdineAcquisto <> 0 Then
                        If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, itm.Nota, itm.TipoNota, itm.RiportaSuOrdineAcquisto <> 1, False) Then
                            Throw New Exception("er_InserisciNotaRigaOrdine" & itm.Chiave)
                        End If
                    End If
                Next
                Exit For 'riporta sul documento solo il primo fornitore, anche se ne avesse piu di uno
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every reference of one order row in its own connection and transaction.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByVal ChiaveRigaOrdine As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaReferenzeRiga(DBdata, DBdataTran, ChiaveRigaOrdine) Then
                Throw New Exception("er_EliminaReferenzeRiga")
            Else
                DBdataTran.Commit()
            End If

            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Same delete on a caller-owned connection, which stays open afterwards. The transaction is
    ''' started and ended inside this overload.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaOrdine As Integer) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaReferenzeRiga(DBdata, DBdataTran, ChiaveRigaOrdine) Then
                Throw New Exception("er_EliminaReferenzeRiga")
            Else
                DBdataTran.Commit()
            End If
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes by order-row key, passing a single condition string to Utility.DeleteRecord, inside
    ''' the caller's transaction.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer) As Boolean
        Try
            Dim mySQLCollectionKey As New StringCollection
            mySQLCollectionKey.Add("CHIAVERIGAORDINE=" & ChiaveRigaOrdine)

            ' Only a negative result counts as a failure. A row with no references, where 0 rows
            ' are deleted, is still a success.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordacq_rows_ref", mySQLCollectionKey) < 0 Then
                Throw New Exception("er_EliminaReferenzeRiga_" & ChiaveRigaOrdine)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes a single reference, selected by its own key CHIAVE, in its own connection and
    ''' transaction.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByVal ChiaveReferenza As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaReferenzaRiga(DBdata, DBdataTran, ChiaveReferenza) Then
                Throw New Exception("er_EliminaReferenzaRiga")
            Else
                DBdataTran.Commit()
            End If

            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Single-reference delete on a caller-owned connection that stays open. The transaction is
    ''' begun and finished here.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveReferenza As Integer) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaReferenzaRiga(DBdata, DBdataTran, ChiaveReferenza) Then
                Throw New Exception("er_EliminaReferenzaRiga")
            Else
                DBdataTran.Commit()
            End If
            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Core single-reference delete, inside the caller's transaction.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReferenza As Integer) As Boolean
        Try
            Dim mySQLCollectionKey As New StringCollection
            mySQLCollectionKey.Add("CHIAVE=" & ChiaveReferenza)

            ' As with the per-row delete, 0 deleted rows counts as success, so deleting a key that
            ' no longer exists returns True.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordacq_rows_ref", mySQLCollectionKey) < 0 Then
                Throw New Exception("er_EliminaReferenzaRiga_" & ChiaveReferenza)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Funzioni per import ordine automatico da frontend tramite chiavi esterne
    Public Function RecuperaRigheOrdineAcquistoDaProgramma(ByVal ChiaveOrdPrgOri As Integer, ByVal ChiaveRigaPrgOri As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        ' Finds purchase order rows by the source program's order and row keys, ChiaveOrdPrgOri
        ' and ChiaveRigaPrgOri. It opens and closes its own connection, and returns Nothing to
        ' signal a failure that has been logged.
        Dim DBdata As New OdbcConnection
        Try
            'Apro connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim arRet As ArrayList = RecuperaRigheOrdineAcquistoDaProgramma(DBdata, ChiaveOrdPrgOri, ChiaveRigaPrgOri, RecuperaNote, ModalitaRecuperaNote)

            'Chiudo connessione
            DBdata.Close()
            Return arRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reads outside any transaction by passing Nothing as the transaction. The caller's connection
    ''' is left open for the caller to close.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquistoDaProgramma(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdPrgOri As Integer, ByVal ChiaveRigaPrgOri As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim arRet As ArrayList = RecuperaRigheOrdineAcquistoDaProgramma(DBdata, Nothing, ChiaveOrdPrgOri, ChiaveRigaPrgOri, RecuperaNote, ModalitaRecuperaNote)
            Return arRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try


    End Function
End Class
