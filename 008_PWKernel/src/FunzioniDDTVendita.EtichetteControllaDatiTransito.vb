' Deletes POD records together with their attached documents, keeps the queue of DDTs whose
' thermal labels are still pending (reading, adding and removing its rows), and checks that orders
' and setups agree with a DDT header, or with each other, before in-transit rows are confirmed.
' Most public operations come in pairs: a wrapper opens connections from the Login strings, starts
' transactions, calls an overload that takes connection and transaction, then commits, or rolls
' back on any exception, and closes in Finally. The overloads log errors and return a sentinel
' (False, Nothing, -1 or an "er_" key) instead of throwing. The wrappers turn a False back into an
' exception so that rollback runs. Check methods return "" when the data agree, or the "at_diff_"
' key of the first field that differs.
Imports System.IO
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniNotificheAlert
Imports PWKernel.FunzioniStatistiche
Imports PWKernel.FunzioniDatiAggiuntivi
Imports PWKernel.FunzioniAllestimentiVendita
Imports PWKernel.FunzioniNote
Imports PWKernel.FunzioniMatrix
Imports PWKernel.FunzioniScadenziario
Imports PWKernel.PWNotifiche
Imports PWKernel.FunzioniCRMAzioni
Imports PWKernel.FunzioniCodiciABarre
Imports PWKernel.FunzioniUtility

Partial Public Class FunzioniDDTVendita

    ''' <summary>
    ''' Cancella un POD alla chiave
    ''' </summary>
    ''' <param name="ChiavePOD">Cliave del POD da cancellare</param>
    ''' <returns>true se l'operazione e' andata a buon fine, false altrimenti</returns>
    ''' <remarks>La cancellazione sara' possibile solo se il DDT non e' stato inviato</remarks>
    Public Function EliminaPOD(ByVal ChiavePOD As Integer) As Boolean
        ' Two connections are needed because the file deletion in the inner overload works on both
        ' the data database and the archive database. Each connection gets its own transaction,
        ' and both are handed down.
        Dim myADOConn As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim myADOConnArch As New Odbc.OdbcConnection
        Dim DBArchTran As Odbc.OdbcTransaction = Nothing
        Try
            myADOConn.ConnectionString = Login.DBAziendaString
            myADOConnArch.ConnectionString = Login.DBArchivioString
            myADOConn.Open()
            myADOConnArch.Open()
            DBDataTran = myADOConn.BeginTransaction()
            DBArchTran = myADOConnArch.BeginTransaction()
            ' The inner overload returns False instead of throwing, so the exception here is what
            ' routes control to the Catch, where both transactions are rolled back.
            If EliminaPOD(myADOConn, DBDataTran, myADOConnArch, DBArchTran, ChiavePOD) = False Then
                Throw New Exception("er_EliminaPOD_" & ChiavePOD)
            End If
            DBDataTran.Commit()
            ' The committed data transaction is cleared so that, if the archive commit then
            ' throws, the Catch does not call Rollback on a transaction that is already finished.
            DBDataTran = Nothing
            DBArchTran.Commit()
            myADOConn.Close()
            myADOConnArch.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A transaction is rolled back only if it was started. If opening a connection failed,
            ' they are still Nothing and nothing is rolled back.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            If Not DBArchTran Is Nothing Then DBArchTran.Rollback()
            Return False
        Finally
            ' Closes whichever connection the Try block left open on a failure path. On success
            ' both are already closed and this does nothing.
            If myADOConn.State <> ConnectionState.Closed Then
                myADOConn.Close()
            End If
            If myADOConnArch.State <> ConnectionState.Closed Then
                myADOConnArch.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Cancella un POD alla chiave
    ''' </summary>
    ''' <param name="DBData">IN: Connessione al DB Dati</param>
    '''<param name="DBDataTran">IN: Transazione al DB Dati</param>
    ''' <param name="DBArch">IN: Connessione al DB Archivio</param>
    '''<param name="DBArchTran">IN: Transazione al DB Archivio</param>
    ''' <param name="ChiavePOD">Cliave del POD da cancellare</param>
    ''' <returns>true se l'operazione e' andata a buon fine, false altrimenti</returns>
    ''' <remarks>La cancellazione sara' possibile solo se il DDT non e' stato inviato</remarks>
    Public Function EliminaPOD(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBArch As Odbc.OdbcConnection, ByRef DBArchTran As Odbc.OdbcTransaction, ByVal ChiavePOD As Integer) As Boolean
        ' Steps run in order: load the header, refuse unless it is still unsent, delete the sent
        ' document and then the archived document, then delete the POD row. On failure it logs and
        ' returns False, and the steps already done stay pending in the caller's transactions, so
        ' the caller must roll back.
        Try
            Dim objPOD As TestataPOD = RecuperaTestataPOD(DBData, DBDataTran, ChiavePOD)
            ' A header key of zero or less is taken to mean the POD was not found.
            If objPOD.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataPOD_" & ChiavePOD)
            End If

            ' Only the NonInviato state allows deletion. Any other send state aborts before
            ' anything is removed.
            If Not objPOD.Inviato = FunzioniDocumentale.StatoInvioDocumento.NonInviato Then
                Throw New Exception("er_DocumentoGiaInviato")
            End If

            Dim objDoc As FunzioniDocumentale = New FunzioniDocumentale(Login)
            ' Document keys of zero or less mean no file is attached, so that deletion is skipped.
            If objPOD.KDocInviato > 0 Then
                If objDoc.EliminaFile(DBData, DBDataTran, DBArch, DBArchTran, objPOD.KDocInviato) = False Then
                    Throw New Exception("er_EliminaFile_" & objPOD.KDocInviato)
                End If
            End If
            If objPOD.KDocArch > 0 Then
                If objDoc.EliminaFile(DBData, DBDataTran, DBArch, DBArchTran, objPOD.KDocArch) = False Then
                    Throw New Exception("er_EliminaFile_" & objPOD.KDocArch)
                End If
            End If
            Dim resCmp As New Specialized.StringCollection
            resCmp.Add("CHIAVE=" & objPOD.Chiave)
            ' The delete condition is the single string "CHIAVE=<key>". The result must be exactly
            ' 1, so finding no row, or several, also counts as a failure.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_ddtven_pod", resCmp, True) <> 1 Then
                Throw New Exception("er_DeleteRecord_KPOD " & objPOD.Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recupera gli identificativi del DDT e degli ordini e allestimenti da stampare in termico
    ''' </summary>
    ''' <returns>un arraylist con i valori True (o False) e i KDDT</returns>
    Public Function RecuperaKDDtEtichetteDaStampare() As Collections.ArrayList
        ' No transaction is ever started here, so DBDataTran stays Nothing and the inner overload
        ' builds a plain command. On error the result is Nothing, not an empty list, so callers
        ' must check for both.
        Dim myADOConn As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            myADOConn.ConnectionString = Login.DBAziendaString
            myADOConn.Open()
            Dim result As Collections.ArrayList = RecuperaKDDtEtichetteDaStampare(myADOConn, DBDataTran)
            myADOConn.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If myADOConn.State <> ConnectionState.Closed Then
                myADOConn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Recupera gli identificativi del DDT e degli ordini e allestimenti da stampare in termico
    ''' </summary>
    ''' <param name="DBdata">IN: Connessione al DB Dati</param>
    ''' <returns>un arraylist con i valori True (o False) e i KDDT</returns>
    Public Function RecuperaKDDtEtichetteDaStampare(ByRef DBdata As Odbc.OdbcConnection) As Collections.ArrayList
        Try
            ' Passing Nothing as the transaction makes the three-argument overload create its
            ' command without enlisting it.
            Dim result As Collections.ArrayList = RecuperaKDDtEtichetteDaStampare(DBdata, Nothing)
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera gli identificativi del DDT e degli ordini e allestimenti da stampare in termico
    ''' </summary>
    ''' <param name="DBdata">IN: Connessione al DB Dati</param>
    '''<param name="DBdataTran">IN: Transazione al DB Dati</param>
    ''' <returns>un arraylist con i valori True (o False) e i KDDT</returns>
    Public Function RecuperaKDDtEtichetteDaStampare(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As Collections.ArrayList
        ' Returns each distinct KDDT from the label table whose row is still pending (STATO null
        ' or empty) and belongs to the current company or to no company. Each element is the KDDT
        ' column value as read from the DataTable. With no matching rows the list is empty.
        Try
            Dim result As New Collections.ArrayList

            Dim StringaSQL As String = "SELECT DISTINCT KDDT FROM dt_ddtven_label"
            ' Rows with a null or empty DITTA count as shared, so every company sees them as well
            ' as its own.
            StringaSQL &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            StringaSQL &= " AND (STATO IS NULL OR STATO='')"

            Dim DbCmd As Odbc.OdbcCommand = Nothing
            ' The command is enlisted in the caller's transaction only when one is given, so the
            ' same query works both inside and outside a transaction.
            If DBdataTran Is Nothing Then
                DbCmd = New Odbc.OdbcCommand(StringaSQL, DBdata)
            Else
                DbCmd = New Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            End If
            ' ODBC parameters bind by position to the "?" markers, so the name given is only a
            ' label. Appending "" turns a Nothing company into an empty string.
            DbCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim adapter As New Odbc.OdbcDataAdapter(DbCmd)
            Dim TDDT As New DataTable
            adapter.Fill(TDDT)
            For Each riga As DataRow In TDDT.Rows
                result.Add(riga("KDDT"))
            Next

            Return result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creazione di un nuovo progressivo di ETICHETTA
    ''' </summary>
    ''' <param name="DBdata">IN : Connessione al DB Dati</param>
    ''' <param name="DBdataTran">IN : Transazione al DB Dati</param>
    ''' <param name="KDDT">IN : chiave DDT </param>
    ''' <returns>-1 in caso di errore altrimenti la chiave della riga inserita</returns>
    ''' <remarks>Il numero verra' inserito in tabella $$$</remarks>
    Public Function AddLabelToCreate(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KDDT As Integer) As Integer
        ' Inserts one pending label row (empty STATO, INUSE 0) for the DDT, so that
        ' RecuperaKDDtEtichetteDaStampare will return it, and returns the new key. The key is
        ' worked out inside the INSERT as MAX(CHIAVE)+1. Example: existing keys 1 to 7 give 8, and
        ' an empty table gives COALESCE(NULL,1) = 1. Nothing is committed here, because the caller
        ' owns the transaction.
        Try
            ' Without a valid license, nothing is inserted and -1 is returned.
            If Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If

            Dim StringaSQL As String = "INSERT INTO dt_ddtven_label (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,KDDT)"
            StringaSQL &= " VALUES(0,?,'',"
            StringaSQL &= "CURRENT_TIMESTAMP,?,?,"
            ' The company code goes into the SQL as a literal, after passing through
            ' Utility.ValidateString with MatchType.SoloLettere. It is not bound as a parameter.
            StringaSQL &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.SoloLettere) & "','',"
            ' The NEWK alias lets the subquery read the same table the statement is inserting
            ' into.
            StringaSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ddtven_label AS NEWK ),"
            StringaSQL &= KDDT & ")"
            Dim DbCmd As New Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            ' These three parameters fill the three "?" markers in order: USERINUSE, PWUTENTE,
            ' PWPROGRAMMA. DITTA, CHIAVE and KDDT are literals in the text.
            DbCmd.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            DbCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            DbCmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Dim num As Integer = DbCmd.ExecuteNonQuery()
            ' Anything other than exactly one inserted row is treated as a failure.
            If num <> 1 Then
                Throw New Exception("er_AddLabelToCreate")
            End If

            'Recupero della chiave del record appena creato
            StringaSQL = "SELECT MAX(CHIAVE) FROM dt_ddtven_label WHERE USERINUSE = ?"
            ' Reads back the highest key stamped with this session's ID. This is the row just
            ' inserted, as long as this session's newest row also holds the table's highest key.
            ' Example: the insert above produced 8, so this returns 8.
            DbCmd = New Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            DbCmd.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            ' If the session has no rows, ExecuteScalar gives DBNull and CInt throws, which ends
            ' in the Catch and returns -1, just as a non-positive key does below.
            Dim pwerp As Integer = CInt(DbCmd.ExecuteScalar())
            If pwerp <= 0 Then
                Throw New Exception("er_SELECT MAX(CHIAVE) FROM dt_ddtven_label")
            End If

            Return pwerp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Eliminazione riga da etichette
    ''' </summary>
    ''' <returns>TRUE se l'operazione e' andata a buon fine, FALSE altrimenti</returns>
    ''' <remarks></remarks>
    Public Function EliminaLabelToPrintDDTVE(ByVal KDDT As Integer) As Boolean
        ' A single transaction wraps the delete. On False or an exception it is rolled back and
        ' False is returned.
        Dim myADOConn As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            myADOConn.ConnectionString = Login.DBAziendaString
            myADOConn.Open()
            DBDataTran = myADOConn.BeginTransaction()
            If EliminaLabelToPrintDDTVE(myADOConn, DBDataTran, KDDT) = False Then
                Throw New Exception("er_EliminaLabelToPrintDDTVE")
            End If
            DBDataTran.Commit()
            myADOConn.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If myADOConn.State <> ConnectionState.Closed Then
                myADOConn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Eliminazione riga da etichette
    ''' </summary>
    '''<param name="DBdata">IN: Connessione al DB Dati</param>
    '''<param name="DBdataTran">IN: Transazione al DB Dati</param>
    ''' <returns>TRUE se l'operazione e' andata a buon fine, FALSE altrimenti</returns>
    ''' <remarks></remarks>
    Public Function EliminaLabelToPrintDDTVE(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KDDT As Integer) As Boolean
        ' Deletes every label row of the DDT, whatever its DITTA or STATO. Only a negative result
        ' from DeleteRecord counts as a failure, so a DDT with no label rows still returns True.
        Try
            Dim resCmp As New Specialized.StringCollection
            resCmp.Add("KDDT=" & KDDT)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtven_label", resCmp, True) < 0 Then
                Throw New Exception("er_EliminaLabelToPrintDDTVE")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Controlla i dati per verificare se si possano inserire le righe dell'Ordine o dell'Allestimento in un DDT aperto
    ''' </summary>
    ''' <param name="ObjOrdVen">Testata ordine di vendita</param>
    ''' <param name="objAllVen">Testata allestimento di vendita</param>
    ''' <param name="ObjDDTVen">Testata DDT di vendita</param>
    ''' <returns>"" oppure il messaggio di errore da visualizzare</returns>
    ''' <remarks></remarks>
    Public Function ControllaDatiInsRigaInDDT(ByVal ObjOrdVen As TestataOrdineVendita, ByVal objAllVen As TestataAllestimentoVendita, ByVal ObjDDTVen As TestataDDTVendita) As String
        ' If the setup key is above zero, the setup is checked and the order is ignored. Otherwise
        ' the order is checked if its key is above zero. If neither is, the result is "". Text
        ' fields are compared after turning Nothing into "" and trimming, and the first mismatch
        ' in the fixed order is returned. Example: Magazzino and Valuta both differ, so the result
        ' is "at_diff_magazzino".
        Try
            If objAllVen.Chiave > 0 Then
                ' For a setup, its Intestatario is compared with the DDT's IntestatarioOriginale.
                ' The order branch below uses the order's IntestatarioOriginale instead.
                If (objAllVen.Intestatario & "").Trim <> (ObjDDTVen.IntestatarioOriginale & "").Trim Then
                    Return "at_diff_intestatario"
                ElseIf (objAllVen.Causale & "").Trim <> (ObjDDTVen.Causale & "").Trim Then
                    Return "at_diff_causale"
                ElseIf (objAllVen.ClienteFatturazione & "").Trim <> (ObjDDTVen.ClienteFatturazione & "").Trim Then
                    Return "at_diff_clientefatturazione"
                ElseIf (objAllVen.IndirizzoAlternativo & "").Trim <> (ObjDDTVen.IndirizzoAlternativo & "").Trim Then
                    Return "at_diff_indirizzo"
                ElseIf (objAllVen.Magazzino & "").Trim <> (ObjDDTVen.Magazzino & "").Trim Then
                    Return "at_diff_magazzino"
                ElseIf (objAllVen.Valuta & "").Trim <> (ObjDDTVen.Valuta & "").Trim Then
                    Return "at_diff_valuta"
                ElseIf (objAllVen.ModalitaPagamento & "").Trim <> (ObjDDTVen.ModalitaPagamento & "").Trim Then
                    Return "at_diff_modpag"
                ElseIf (objAllVen.Vettore & "").Trim <> (ObjDDTVen.Vettore & "").Trim Then
                    Return "at_diff_vettore"
                ElseIf (objAllVen.ModalitaConsegna & "").Trim <> (ObjDDTVen.ModalitaConsegna & "").Trim Then
                    Return "at_diff_modcons"
                ElseIf (objAllVen.ModalitaSpedizione & "").Trim <> (ObjDDTVen.ModalitaSpedizione & "").Trim Then
                    Return "at_diff_modsped"
                ElseIf objAllVen.ScontoPagamento <> ObjDDTVen.ScontoPagamento Then
                    Return "at_diff_scontopag"
                End If
            ElseIf ObjOrdVen.Chiave > 0 Then
                ' Same field order and same result keys as the setup branch, so callers handle
                ' both cases the same way.
                If (ObjOrdVen.IntestatarioOriginale & "").Trim <> (ObjDDTVen.IntestatarioOriginale & "").Trim Then
                    Return "at_diff_intestatario"
                ElseIf (ObjOrdVen.Causale & "").Trim <> (ObjDDTVen.Causale & "").Trim Then
                    Return "at_diff_causale"
                ElseIf (ObjOrdVen.ClienteFatturazione & "").Trim <> (ObjDDTVen.ClienteFatturazione & "").Trim Then
                    Return "at_diff_clientefatturazione"
                ElseIf (ObjOrdVen.IndirizzoAlternativo & "").Trim <> (ObjDDTVen.IndirizzoAlternativo & "").Trim Then
                    Return "at_diff_indirizzo"
                ElseIf (ObjOrdVen.Magazzino & "").Trim <> (ObjDDTVen.Magazzino & "").Trim Then
                    Return "at_diff_magazzino"
                ElseIf (ObjOrdVen.Valuta & "").Trim <> (ObjDDTVen.Valuta & "").Trim Then
                    Return "at_diff_valuta"
                ElseIf (ObjOrdVen.ModalitaPagamento & "").Trim <> (ObjDDTVen.ModalitaPagamento & "").Trim Then
                    Return "at_diff_modpag"
                ElseIf (ObjOrdVen.Vettore & "").Trim <> (ObjDDTVen.Vettore & "").Trim Then
                    Return "at_diff_vettore"
                ElseIf (ObjOrdVen.ModalitaConsegna & "").Trim <> (ObjDDTVen.ModalitaConsegna & "").Trim Then
                    Return "at_diff_modcons"
                ElseIf (ObjOrdVen.ModalitaSpedizione & "").Trim <> (ObjDDTVen.ModalitaSpedizione & "").Trim Then
                    Return "at_diff_modsped"
                ElseIf ObjOrdVen.ScontoPagamento <> ObjDDTVen.ScontoPagamento Then
                    Return "at_diff_scontopag"
                End If

            End If

            ' "" means compatible, and also covers the case where neither document has a key.
            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The "er_" key tells callers that an exception happened, as opposed to a field
            ' mismatch.
            Return "er_ControllaDatiInsRigaInDDT"
        End Try

    End Function

    ''' <summary>
    ''' Controlla i dati per verificare se si possa confermare il tutto il transito di un DDT
    ''' </summary>
    ''' <param name="DBData">IN: Connessione al DB Dati</param>
    '''<param name="DBDataTran">IN: Transazione al DB Dati</param>
    ''' <param name="Intestatario">Codice dell'intestatario</param>
    ''' <param name="Causale">Codice della clausola</param>
    ''' <param name="CodMagazzino">Codice Magazzino del DDT</param>
    ''' <param name="Valuta">Valuta del DDT</param>
    ''' <returns>"" oppure il messaggio di errore da visualizzare</returns>
    ''' <remarks></remarks>
    Public Function ControllaDatiConfermaTransitoDDT(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Intestatario As String, ByVal Causale As String _
                                                     , ByVal CodMagazzino As String, ByVal Valuta As String) As String
        ' Loads the in-transit rows matching the four filters. With zero rows, or a single row,
        ' there is nothing to compare and "" is returned. With more rows, the first distinct setup
        ' or order header met becomes the reference, and each later distinct header is compared
        ' against it field by field.
        Try
            Dim ListaRighe As Collections.ArrayList = RecuperaRigheDDTVenditaInTransito(DBData, DBDataTran, Intestatario, Causale, CodMagazzino, Valuta, False, ModalitaRestituzioneNota.Html, "")
            If ListaRighe.Count = 0 Then
                Return ""
            ElseIf ListaRighe.Count > 1 Then
                Dim ObjOrdVen As New FunzioniOrdiniVendita(Login)
                Dim objAllVen As New FunzioniAllestimentiVendita(Login)
                Dim Inte As String = ""
                Dim Cau As String = ""
                Dim CliFat As String = ""
                Dim Indir As String = ""
                Dim Mag As String = ""
                Dim Val As String = ""
                Dim Pag As String = ""
                Dim Vet As String = ""
                Dim ModCons As String = ""
                Dim ModSped As String = ""
                Dim ScontoPag As Decimal = 0
                Dim ListaChiaviOrdine As New Collections.ArrayList
                Dim ListaChiaviAllestimento As New Collections.ArrayList
                Dim Ordine As New TestataOrdineVendita
                Dim Allestimento As New TestataAllestimentoVendita
                ' Primo is shared by both branches, so the reference values may come from a setup
                ' or from an order, and later documents of either kind are checked against it.
                Dim Primo As Boolean = True

                For Each OR1 As RigaDDTInTransito In ListaRighe
                    ' The key lists make sure each header is loaded and compared only once.
                    ' Example: rows with setup 5, setup 5 and order 9 load setup 5 as the
                    ' reference, skip the second row, then compare order 9 with it.
                    If OR1.ChiaveAllestimento > 0 AndAlso Not ListaChiaviAllestimento.Contains(OR1.ChiaveAllestimento) Then
                        Allestimento = objAllVen.RecuperaTestataAllestimentoVendita(DBData, DBDataTran, OR1.ChiaveAllestimento)
                        ' A header that cannot be found raises an exception, so the result is the
                        ' "er_" key, not an "at_diff_" one.
                        If Allestimento.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & OR1.ChiaveAllestimento)
                        End If

                        If Primo = True Then
                            Inte = (Allestimento.Intestatario & "").Trim
                            Cau = (Allestimento.Causale & "").Trim
                            CliFat = (Allestimento.ClienteFatturazione & "").Trim
                            Indir = (Allestimento.IndirizzoAlternativo & "").Trim
                            Mag = (Allestimento.Magazzino & "").Trim
                            Val = (Allestimento.Valuta & "").Trim
                            Pag = (Allestimento.ModalitaPagamento & "").Trim
                            Vet = (Allestimento.Vettore & "").Trim
                            ModCons = (Allestimento.ModalitaConsegna & "").Trim
                            ModSped = (Allestimento.ModalitaSpedizione & "").Trim
                            ScontoPag = Allestimento.ScontoPagamento
                            Primo = False
                        Else
                            If (Allestimento.Intestatario & "").Trim <> (Inte & "").Trim Then
                                Return "at_diff_intestatario"
                            ElseIf (Allestimento.Causale & "").Trim <> (Cau & "").Trim Then
                                Return "at_diff_causale"
                            ElseIf (Allestimento.ClienteFatturazione & "").Trim <> (CliFat & "").Trim Then
                                Return "at_diff_clientefatturazione"
                            ElseIf (Allestimento.IndirizzoAlternativo & "").Trim <> (Indir & "").Trim Then
                                Return "at_diff_indirizzo"
                            ElseIf (Allestimento.Magazzino & "").Trim <> (Mag & "").Trim Then
                                Return "at_diff_magazzino"
                            ElseIf (Allestimento.Valuta & "").Trim <> (Val & "").Trim Then
                                Return "at_diff_valuta"
                            ElseIf (Allestimento.ModalitaPagamento & "").Trim <> (Pag & "").Trim Then
                                Return "at_diff_modpag"
                            ElseIf (Allestimento.Vettore & "").Trim <> (Vet & "").Trim Then
                                Return "at_diff_vettore"
                            ElseIf (Allestimento.ModalitaConsegna & "").Trim <> (ModCons & "").Trim Then
                                Return "at_diff_modcons"
                            ElseIf (Allestimento.ModalitaSpedizione & "").Trim <> (ModSped & "").Trim Then
                                Return "at_diff_modsped"
                            ElseIf Allestimento.ScontoPagamento <> ScontoPag Then
                                Return "at_diff_scontopag"
                            End If
                        End If
                        ' The key is recorded only after its comparison passes, because a mismatch
                        ' has already returned.
                        ListaChiaviAllestimento.Add(OR1.ChiaveAllestimento)

                    ElseIf OR1.ChiaveOrdine > 0 AndAlso Not ListaChiaviOrdine.Contains(OR1.ChiaveOrdine) Then
                        ' This branch is also reached when a row's setup key is positive but
                        ' already seen and its order key is new, so that order's header is
                        ' compared too.
                        Ordine = ObjOrdVen.RecuperaTestataOrdineVendita(DBData, DBDataTran, OR1.ChiaveOrdine)
                        If Ordine.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataOrdineVendita_" & OR1.ChiaveOrdine)
                        End If

                        If Primo = True Then
                            Inte = (Ordine.IntestatarioOriginale & "").Trim
                            Cau = (Ordine.Causale & "").Trim
                            CliFat = (Ordine.ClienteFatturazione & "").Trim
                            Indir = (Ordine.IndirizzoAlternativo & "").Trim
                            Mag = (Ordine.Magazzino & "").Trim
                            Val = (Ordine.Valuta & "").Trim
                            Pag = (Ordine.ModalitaPagamento & "").Trim
                            Vet = (Ordine.Vettore & "").Trim
                            ModCons = (Ordine.ModalitaConsegna & "").Trim
                            ModSped = (Ordine.ModalitaSpedizione & "").Trim
                            ScontoPag = Ordine.ScontoPagamento
                            Primo = False
                        Else
                            ' The order's IntestatarioOriginale is checked against the reference,
                            ' which may have been taken from a setup's Intestatario.
                            If (Ordine.IntestatarioOriginale & "").Trim <> (Inte & "").Trim Then
                                Return "at_diff_intestatario"
                            ElseIf (Ordine.Causale & "").Trim <> (Cau & "").Trim Then
                                Return "at_diff_causale"
                            ElseIf (Ordine.ClienteFatturazione & "").Trim <> (CliFat & "").Trim Then
                                Return "at_diff_clientefatturazione"
                            ElseIf (Ordine.IndirizzoAlternativo & "").Trim <> (Indir & "").Trim Then
                                Return "at_diff_indirizzo"
                            ElseIf (Ordine.Magazzino & "").Trim <> (Mag & "").Trim Then
                                Return "at_diff_magazzino"
                            ElseIf (Ordine.Valuta & "").Trim <> (Val & "").Trim Then
                                Return "at_diff_valuta"
                            ElseIf (Ordine.ModalitaPagamento & "").Trim <> (Pag & "").Trim Then
                                Return "at_diff_modpag"
                            ElseIf (Ordine.Vettore & "").Trim <> (Vet & "").Trim Then
                                Return "at_diff_vettore"
                            ElseIf (Ordine.ModalitaConsegna & "").Trim <> (ModCons & "").Trim Then
                                Return "at_diff_modcons"
                            ElseIf (Ordine.ModalitaSpedizione & "").Trim <> (ModSped & "").Trim Then
                                Return "at_diff_modsped"
                            ElseIf Ordine.ScontoPagamento <> ScontoPag Then
                                Return "at_diff_scontopag"
                            End If
                        End If
                        ListaChiaviOrdine.Add(OR1.ChiaveOrdine)

                    End If
                Next
            End If
            ' Reached when there are no rows, exactly one row, or every distinct header matched
            ' the reference.
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiConfermaTransitoDDT"
        End Try
    End Function

    ''' <summary>
    ''' Unione di piu' rotte in un solo DDT, Intestatario e Destinazione devono essere uguali
    ''' </summary>
    ''' <param name="ListaChiaviDDT">Lista di chiavi DDT (MAX 1000) separati da &, es:1&2&3</param>
    ''' <returns>TRUE se le modifiche hanno avuto successo, FALSE altrimenti</returns>
    ''' <remarks></remarks>
    Public Function UnisciRotte(ByVal ListaChiaviDDT As String) As Boolean
        ' Merges the DDTs given as an "&"-separated key list inside one transaction. The inner
        ' overload's False is turned into an exception so that the work is rolled back.
        Dim myADOConn As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            myADOConn.ConnectionString = Login.DBAziendaString
            myADOConn.Open()
            DBDataTran = myADOConn.BeginTransaction()

            ' The fourth argument is passed as an empty string. On False, the throw below sends
            ' control to the rollback.
            If UnisciRotte(myADOConn, DBDataTran, ListaChiaviDDT, "") = False Then
                Throw New Exception("er_UnisciRotte")
            End If
            DBDataTran.Commit()
            myADOConn.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If myADOConn.State <> ConnectionState.Closed Then
                myADOConn.Close()
            End If
        End Try
    End Function

End Class
