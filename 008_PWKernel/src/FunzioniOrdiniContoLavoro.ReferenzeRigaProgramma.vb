' Stores, computes and removes the product references attached to contract-work order rows (table
' dt_ordter_rows_ref), and also fetches the order rows generated from a program row and refreshes
' a program row's progress. Most operations come as a chain of overloads: the outer one opens its
' own connection from Login.DBAziendaString and starts a transaction, a middle one (where present)
' starts a transaction on the caller's open connection, and the innermost runs the SQL inside the
' caller's transaction without committing. Every method catches its exceptions, logs them with
' Utility.LogRecord and reports failure as False or Nothing. The wrappers turn a False result back
' into an exception so that the Catch block rolls everything back. Inserting or editing a
' reference also resets the order header's print state to not printed, in the same transaction.
Imports System.Data.Odbc
Partial Public Class FunzioniOrdiniContoLavoro


#Region "Dati"

#Region "Dati relazione referenza Enti"

    ''' <summary>
    ''' Returns the reference stored for an order row, matching rows of the current company or rows
    ''' with a blank or null company. The transaction is optional: passing Nothing runs the query
    ''' without one. With no matching row it returns an empty new ReferenzaRiga rather than Nothing.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOrdine As Integer) As ReferenzaRiga
        Try
            Dim Referenza As New ReferenzaRiga
            Dim SQLQuery As String = "SELECT * FROM dt_ordter_rows_ref " &
                    "WHERE (DITTA='" & Login.Azienda & "' OR DITTA='' OR DITTA IS NULL) " &
                    "AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine
            Dim DBCommand As New Odbc.OdbcCommand(SQLQuery, DBdata)
            ' When the connection has a pending local transaction, ADO.NET rejects a command that
            ' is not enlisted in it, so the command is rebuilt with the transaction.
            If DBdataTran IsNot Nothing Then
                DBCommand = New Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If

            Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim DBData_Rec As New DataTable
            DBDataAdapter.Fill(DBData_Rec)

            With DBData_Rec
                ' If several rows match, each one overwrites the previous result, so the last row
                ' returned by the database wins.
                For Each Riga As DataRow In .Rows
                    Referenza = RiempiStrutturaReferenzaRiga(Riga)
                Next
            End With

            Return Referenza

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing is returned only on an error, so callers can tell a failure apart from an
            ' empty result.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Standalone entry point: opens a private connection and transaction, so the reference insert
    ''' and the header print-state reset are committed together or not at all.
    ''' </summary>
    Public Function InserisciReferenzaRiga(ChiaveOrdine As Integer, ChiaveRigaOrdine As Integer, Codice As String, Descrizione As String, UM As String, RapportoUM As Decimal, Etichette As String, DescrizioneAggiuntiva As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            Dim Ris As Boolean
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            Ris = InserisciReferenzaRiga(DBData, DBDataTran, ChiaveOrdine, ChiaveRigaOrdine, Codice, Descrizione, UM, RapportoUM, Etichette, DescrizioneAggiuntiva)
            ' Turning the False result into an exception sends control to the Catch block, which
            ' is the only place that rolls back.
            If Not Ris Then Throw New Exception("er_InserisciReferenzaRiga")

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            ' The transaction is still Nothing if opening the connection or beginning the
            ' transaction failed, so there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' State is a ConnectionState enum whose Closed value is 0, so any other state counts
            ' as True and the connection is closed even after an exception.
            If DBData.State Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one reference row inside the caller's transaction and leaves the commit or rollback
    ''' to the caller. The audit columns take the server's CURRENT_TIMESTAMP, the current user and
    ''' the tab application; INUSE is 0 and the lock user, lock program and STATO are written empty.
    ''' Text values go through Utility.ValidateString with an exact match before being quoted.
    ''' </summary>
    Public Function InserisciReferenzaRiga(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveOrdine As Integer, ChiaveRigaOrdine As Integer, Codice As String, Descrizione As String, UM As String, RapportoUM As Decimal, Etichette As String, DescrizioneAggiuntiva As String) As Boolean
        Try
            Dim SQLQuery As String = "INSERT INTO dt_ordter_rows_ref (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVEORDINE,CHIAVERIGAORDINE,CODEREFPROD,DESCREFPROD,UM,RAPPORTOUM,ETICHETTE,DESCRIZIONEAGGIUNTIVA)"
            SQLQuery &= " VALUES(0,'','',"
            SQLQuery &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLQuery &= "'" & Login.Azienda & "','',"
            SQLQuery &= ChiaveOrdine & ","
            SQLQuery &= ChiaveRigaOrdine & ","
            SQLQuery &= "'" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.Exact) & "',"
            SQLQuery &= "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Exact) & "',"
            SQLQuery &= "'" & Utility.ValidateString(UM, TelnoVan.TelnoVan.MatchType.Exact) & "',"
            ' Rounds to six decimals and swaps a decimal comma for a point, so the SQL literal is
            ' valid under a comma culture such as Italian: 1.23456789 becomes "1,234568" there and
            ' is sent as 1.234568.
            SQLQuery &= Math.Round(RapportoUM, 6).ToString.Replace(",", ".") & ","
            SQLQuery &= "'" & Utility.ValidateString(Etichette, TelnoVan.TelnoVan.MatchType.Exact) & "',"
            SQLQuery &= "'" & Utility.ValidateString(DescrizioneAggiuntiva, TelnoVan.TelnoVan.MatchType.Exact) & "'"
            SQLQuery &= ")"

            Dim DBCommand As New Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
            ' Anything other than exactly one affected row counts as a failure.
            If DBCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciReferenzeRiga_" & ChiaveRigaOrdine)

            ' The header goes back to not printed, so a change to a row reference marks the order
            ' as needing a new print. A failure here also leaves the insert to be rolled back by
            ' the transaction owner.
            If Not SettaFlagStampatoTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, FunzioniDocumentale.StatoStampaDocumento.NonStampato) Then Throw New Exception("er_SettaFlagStampatoTestataOrdineContoLavoro_ " & ChiaveOrdine)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone edit in its own connection and transaction. ChiaveOrdine is used only to reset
    ''' the header's print state, and ChiaveReferenza selects the row to change.
    ''' </summary>
    Public Function ModificaReferenzaRiga(ChiaveOrdine As Integer, ChiaveReferenza As Integer, Codice As String, Descrizione As String, UM As String, RapportoUM As Decimal, Etichette As String, DescrizioneAggiuntiva As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            Dim Ris As Boolean
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            Ris = ModificaReferenzaRiga(DBData, DBDataTran, ChiaveOrdine, ChiaveReferenza, Codice, Descrizione, UM, RapportoUM, Etichette, DescrizioneAggiuntiva)
            If Not Ris Then Throw New Exception("er_ModificaReferenzaRiga")

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the audit fields and every editable field of one reference identified by CHIAVE.
    ''' Company, order key and row key are left as they are, and the WHERE clause has no company
    ''' filter. It runs in the caller's transaction and does not commit.
    ''' </summary>
    Public Function ModificaReferenzaRiga(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveOrdine As Integer, ChiaveReferenza As Integer, Codice As String, Descrizione As String, UM As String, RapportoUM As Decimal, Etichette As String, DescrizioneAggiuntiva As String) As Boolean
        Try
            Dim SQLQuery As String = "UPDATE dt_ordter_rows_ref SET"
            SQLQuery &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLQuery &= " PWUTENTE='" & Login.Utente & "',"
            SQLQuery &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLQuery &= " CODEREFPROD='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.Exact) & "',"
            SQLQuery &= " DESCREFPROD='" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Exact) & "',"
            SQLQuery &= " UM='" & Utility.ValidateString(UM, TelnoVan.TelnoVan.MatchType.Exact) & "',"
            SQLQuery &= " RAPPORTOUM=" & Math.Round(RapportoUM, 6).ToString.Replace(",", ".") & ","
            SQLQuery &= " ETICHETTE= '" & Utility.ValidateString(Etichette, TelnoVan.TelnoVan.MatchType.Exact) & "',"
            SQLQuery &= " DESCRIZIONEAGGIUNTIVA= '" & Utility.ValidateString(DescrizioneAggiuntiva, TelnoVan.TelnoVan.MatchType.Exact) & "'"
            SQLQuery &= " WHERE CHIAVE=" & ChiaveReferenza

            Dim DBCommand As New Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
            ' An unknown key updates zero rows and is reported as a failure, as is any count other
            ' than one.
            If DBCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaReferenzeRiga_" & ChiaveReferenza)

            ' Same print-state reset as the insert, inside the same transaction.
            If Not SettaFlagStampatoTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, FunzioniDocumentale.StatoStampaDocumento.NonStampato) Then Throw New Exception("er_SettaFlagStampatoTestataOrdineContoLavoro_ " & ChiaveOrdine)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Calcola referenze"
    ''' <summary>
    ''' Standalone entry point for computing a row's reference from an element code, using its own
    ''' connection and transaction.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(CodiceProdotto As String, ChiaveOrdine As Integer, ChiaveRigaOrdine As Integer, CodiceElemento As String, DataValidita As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            Dim Ris As Boolean

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            Ris = CalcolaReferenzeRiga(DBData, DBDataTran, CodiceProdotto, ChiaveOrdine, ChiaveRigaOrdine, CodiceElemento, DataValidita)
            If Not Ris Then Throw New Exception("er_CalcolaReferenzeRiga")

            DBDataTran.Commit()

            DBData.Close()
            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection but starts and commits its own transaction on it, so the
    ''' result is durable when this returns. The connection must therefore have no other transaction
    ''' pending.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As Odbc.OdbcConnection, CodiceProdotto As String, ChiaveOrdine As Integer, ChiaveRigaOrdine As Integer, CodiceElemento As String, DataValidita As Integer) As Boolean
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            Dim Ris As Boolean
            DBDataTran = DBdata.BeginTransaction
            Ris = CalcolaReferenzeRiga(DBdata, DBDataTran, CodiceProdotto, ChiaveOrdine, ChiaveRigaOrdine, CodiceElemento, DataValidita)
            If Not Ris Then Throw New Exception("er_CalcolaReferenzeRiga")

            DBDataTran.Commit()

            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the element's master record through PrelevaAnagraficaElementi with addresses not
    ''' retrieved and the other optional flags off, then passes it to the overload that takes the
    ''' record.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, CodiceProdotto As String, ChiaveOrdine As Integer, ChiaveRigaOrdine As Integer, CodiceElemento As String, DataValidita As Integer) As Boolean
        Try
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim objElemento As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' A blank code after trimming means the element was not found, and the method stops
            ' before touching any reference.
            If Trim(objElemento.Codice) = "" Then Throw New Exception("er_objEnti_" & CodiceElemento)

            If Not CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, ChiaveOrdine, ChiaveRigaOrdine, objElemento, DataValidita) Then Throw New Exception("er_calcRef_" & ChiaveRigaOrdine)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Core of the calculation. It asks FunzioniProdotti.CalcolaReferenza for the supplier-type
    ''' references of the product for this entity as valid at DataValidita. Only the first result is
    ''' saved on the row, and its notes are copied onto the row. An empty list inserts nothing and
    ''' still returns True. A Nothing list makes For Each throw, which is caught and returned as
    ''' False.
    ''' </summary>
    Public Function CalcolaReferenzeRiga(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, CodiceProdotto As String, ChiaveOrdine As Integer, ChiaveRigaOrdine As Integer, objEntita As FunzioniElementi.AnagraficaElementi, DataValidita As Integer) As Boolean
        Dim FunzioniProdotti As FunzioniProdotti
        Dim ReferenzaGenerica As FunzioniProdotti.ReferenzaProdotto
        Dim Referenza As FunzioniProdotti.ReferenzaProdotto
        Dim ListaNoteReferenza As ArrayList

        Try
            FunzioniProdotti = New FunzioniProdotti(Login)
            Dim ArrReferenze As ArrayList = FunzioniProdotti.CalcolaReferenza(DBdata, DBdataTran, CodiceProdotto, objEntita, FunzioniProdotti.TipoReferenza.Fornitore, DataValidita)

            ' The loop body runs at most once because of the Exit For at its end; later references
            ' are ignored.
            For Each ReferenzaGenerica In ArrReferenze
                Referenza = ReferenzaGenerica
                ' Each reference saved this way also resets the header to not printed, through the
                ' inner insert.
                If Not InserisciReferenzaRiga(DBdata, DBdataTran, ChiaveOrdine, ChiaveRigaOrdine, Referenza.CodiceReferenzaProdotto, Referenza.DescrizioneReferenzaProdotto, Referenza.UMElemento, Referenza.RapportoUM, Referenza.Etichette, Referenza.DescrizioneAggiuntiva) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRigaOrdine)
                ' Notes are read by the product reference's own key. Nothing means a read error
                ' and aborts, while an empty list simply copies no notes.
                ListaNoteReferenza = FunzioniProdotti.RecuperaListaNoteReferenza(DBdata, DBdataTran, Referenza.Chiave)
                If ListaNoteReferenza Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & Referenza.Chiave)
                For Each NotaReferenzaGenerica In ListaNoteReferenza
                    Dim NotaReferenza As FunzioniProdotti.NoteReferenzaProdotto = NotaReferenzaGenerica
                    ' Notes marked Nessuno are not copied. Every other mode is copied, and the
                    ' printable flag is True unless the mode is NonStampabile. For example, a
                    ' NonStampabile note is inserted with the flag False, and a note with any
                    ' other mode except Nessuno is inserted with True.
                    If NotaReferenza.RiportaSuOrdineContoLavoro <> TelnoVan.TelnoVan.TipoRiportoNota.Nessuno Then
                        If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, NotaReferenza.Nota, NotaReferenza.TipoNota, NotaReferenza.RiportaSuOrdineContoLavoro <> TelnoVan.TelnoVan.TipoRiportoNota.NonStampabile, False) Then
                            Throw New Exception("er_InserisciNotaRigaOrdine" & NotaReferenza.Chiave)
                        End If
                    End If
                Next
                'Solo la prima referenza
                Exit For
            Next

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Standalone removal of all references of an order row, in its own connection and transaction.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ChiaveRigaOrdine As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            Dim Ris As Boolean
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            Ris = EliminaReferenzeRiga(DBData, DBDataTran, ChiaveRigaOrdine)
            If Not Ris Then Throw New Exception("er_EliminaReferenzeRiga")

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs on the caller's open connection with its own transaction, which it commits before
    ''' returning.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByRef DBdata As Odbc.OdbcConnection, ChiaveRigaOrdine As Integer) As Boolean
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            Dim Ris As Boolean
            DBDataTran = DBdata.BeginTransaction
            Ris = EliminaReferenzeRiga(DBdata, DBDataTran, ChiaveRigaOrdine)
            If Not Ris Then Throw New Exception("er_EliminaReferenzeRiga")

            DBDataTran.Commit()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every reference whose CHIAVERIGAORDINE matches, with no company filter. Only a
    ''' negative result from Utility.DeleteRecord counts as a failure, so a row with no references
    ''' is deleted successfully.
    ''' </summary>
    Public Function EliminaReferenzeRiga(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveRigaOrdine As Integer) As Boolean
        Try
            Dim Condizione As New Specialized.StringCollection
            Condizione.Add("CHIAVERIGAORDINE=" & ChiaveRigaOrdine)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordter_rows_ref", Condizione, True) < 0 Then Throw New Exception("er_EliminaReferenzeRiga_" & ChiaveRigaOrdine)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone removal of a single reference chosen by its CHIAVE, in its own connection and
    ''' transaction.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ChiaveReferenza As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            Dim Ris As Boolean
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            Ris = EliminaReferenzaRiga(DBData, DBDataTran, ChiaveReferenza)
            If Not Ris Then Throw New Exception("er_EliminaReferenzaRiga")

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same as the standalone version, but on the caller's open connection with a transaction
    ''' started and committed here.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByRef DBdata As Odbc.OdbcConnection, ChiaveReferenza As Integer) As Boolean
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            Dim Ris As Boolean
            DBDataTran = DBdata.BeginTransaction
            Ris = EliminaReferenzaRiga(DBdata, DBDataTran, ChiaveReferenza)
            If Not Ris Then Throw New Exception("er_EliminaReferenzaRiga")

            DBDataTran.Commit()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the one reference with this CHIAVE. As with the row-wide delete, zero rows affected
    ''' is still success and only a negative count fails.
    ''' </summary>
    Public Function EliminaReferenzaRiga(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveReferenza As Integer) As Boolean
        Try
            Dim Condizione As New Specialized.StringCollection
            Condizione.Add("CHIAVE=" & ChiaveReferenza)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordter_rows_ref", Condizione, True) < 0 Then Throw New Exception("er_EliminaReferenzaRiga_" & ChiaveReferenza)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Avanzamento Rigevoli"
    ''' <summary>
    ''' Returns the contract-work order rows generated from a given program order and program row.
    ''' It opens its own connection and runs without a transaction.
    ''' </summary>
    Public Function RecuperaRigheOrdineContoLavoroDaProgramma(ChiaveOrdPrgOri As Integer, ChiaveRigaPrgOri As Integer, RecuperaDistinteRiga As Boolean, RecuperaNote As Boolean, ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ris As ArrayList = RecuperaRigheOrdineContoLavoroDaProgramma(DBdata, ChiaveOrdPrgOri, ChiaveRigaPrgOri, RecuperaDistinteRiga, RecuperaNote, ModalitaRecuperaNote)

            DBdata.Close()

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection if an exception left it open; State is compared as a number,
            ' with 0 meaning closed.
            If DBdata.State Then DBdata.Close()
        End Try

    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction, so the innermost overload builds its commands without
    ''' one.
    ''' </summary>
    Public Function RecuperaRigheOrdineContoLavoroDaProgramma(ByRef DBdata As Odbc.OdbcConnection, ChiaveOrdPrgOri As Integer, ChiaveRigaPrgOri As Integer, RecuperaDistinteRiga As Boolean, RecuperaNote As Boolean, ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Return RecuperaRigheOrdineContoLavoroDaProgramma(DBdata, Nothing, ChiaveOrdPrgOri, ChiaveRigaPrgOri, RecuperaDistinteRiga, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Selects the order rows whose source program order and program row match, with no company
    ''' filter. For each row it optionally loads the notes and linked bills, and builds the row
    ''' structure with Nothing for the parts not requested. It returns an empty list when nothing
    ''' matches and Nothing on error.
    ''' </summary>
    Public Function RecuperaRigheOrdineContoLavoroDaProgramma(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveOrdPrgOri As Integer, ChiaveRigaPrgOri As Integer, RecuperaDistinteRiga As Boolean, RecuperaNote As Boolean, ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Dim ArrRighe As New ArrayList

            Dim DBCommand As Odbc.OdbcCommand

            Dim SQLQuery As String
            SQLQuery = "SELECT * FROM dt_ordter_rows WHERE CHIAVERIGAPRGORI=" & ChiaveRigaPrgOri & " AND CHIAVEORDPRGORI=" & ChiaveOrdPrgOri

            ' The command is enlisted only when a transaction is supplied, so this one method
            ' serves both the transactional and the non-transactional callers.
            If DBdataTran IsNot Nothing Then DBCommand = New Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran) Else DBCommand = New Odbc.OdbcCommand(SQLQuery, DBdata)
            Dim DBDataAdapter As New Odbc.OdbcDataAdapter(DBCommand)
            Dim DBData_Rec As New DataTable
            DBDataAdapter.Fill(DBData_Rec)

            With DBData_Rec
                For Each Riga As DataRow In .Rows
                    Dim ArrRigheCollegate As ArrayList = Nothing
                    Dim ArrNote As ArrayList = Nothing

                    ' Notes and bills are fetched with the same connection and transaction as the
                    ' main query, so inside a transaction they also see uncommitted changes.
                    If RecuperaNote Then ArrNote = RecuperaNoteRigaOrdine(DBdata, DBdataTran, Riga("CHIAVE"), ModalitaRecuperaNote)
                    If RecuperaDistinteRiga Then ArrRigheCollegate = RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, Riga("CHIAVE"), "")

                    ' The sub-lists are added into the row structure when they are built, so the
                    ' order of the returned list follows the order of the rows from the query.
                    ArrRighe.Add(RiempiStrutturaRigaOrdineContoLavoro(Riga, ArrRigheCollegate, ArrNote))
                Next
            End With

            Return ArrRighe

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Standalone wrapper that runs the program row progress update in its own connection and
    ''' transaction, rolling back if the update reports failure.
    ''' </summary>
    Public Function AggiornaQuantitaProgrammaDaOrdine(ChiaveRiga As Integer, ChiaveRigaPrg As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            Dim Ris As Boolean
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction
            Ris = AggiornaQuantitaProgrammaDaOrdine(DBData, DBDataTran, ChiaveRigaPrg)
            If Not Ris Then Throw New Exception("Er_AggiornaQuantitaProgrammaDaOrdine")

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Delegates to aggAvanzBolleRigaOrdTer for the given program row with its flag set to True,
    ''' inside the caller's transaction, and turns a False result into a logged failure.
    ''' </summary>
    Public Function AggiornaQuantitaProgrammaDaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveRigaPrg As Integer) As Boolean
        Try
            If Not aggAvanzBolleRigaOrdTer(DBdata, DBdataTran, ChiaveRigaPrg, True) Then Throw New Exception("er_aggAvanzBolleRigaOrdTer_" & ChiaveRigaPrg)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
