' Stores and edits attachment rows in dt_ddtfor_all for supplier DDTs, and queries how order rows
' and pre-delivery notes (prebolle) link to DDT headers and rows. Each public operation comes in
' two forms. The short form opens its own company connection, and when needed an archive
' connection, begins transactions on them, and delegates to a form that takes connections from the
' caller. The inner forms never let exceptions escape: they log through Utility.LogRecord and
' return -1, False or Nothing, and the outer form turns that result into a commit or a rollback.
' Editing an attachment updates its row and then the linked document's attributes through
' FunzioniDocumentale; deleting removes the row and then the linked file.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan.StringCrypt
Imports TelnoVan.TelnoVan
Imports TelnoVan.Utility
Imports System.IO
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniPreFatture
Imports PWKernel.SpiderProject
Imports PWKernel.FunzioniMessaggi

Partial Public Class FunzioniDDTFornitore

#Region "Allegati"
    '-----------------------------------------------------------------------------------------------------------
    ' Data una connessione e se necessario una transazione già aperta inserisce un allegato al DDT.
    ' Inserisce un record nella tabella dt_ddtfor_all
    ' Ritorna un intero che rappresenta la chiave primaria dell'allegato inserito
    '-----------------------------------------------------------------------------------------------------------
    Public Function InserisciRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Integer
        ' The caller owns the connection and transaction and must roll back on failure. Any error,
        ' including an unexpected row count, is logged and becomes -1, so callers must test for -1
        ' rather than catch an exception.
        Try
            ' Starting at 1 means an empty table, where MAX returns NULL, gets key 1.
            Dim ChiaveNumerica As Integer = 1
            Dim Stringa As String
            Dim Comando As OdbcCommand

            ' Prima di inserire la riga nella tabella di legame determino qual'è la massima riga utilizzata
            Stringa = "SELECT MAX(CHIAVE) FROM dt_ddtfor_all"
            ' The read runs inside the caller's transaction, which ADO.NET requires for a command
            ' on a connection with a pending local transaction.
            Comando = New OdbcCommand(Stringa, DBdata, DBdataTran)
            ' Appending "" turns a NULL scalar into an empty string, which the next line treats as
            ' an empty table. Example: MAX(CHIAVE) returns 41, so Ris is "41" and the new key is
            ' 42.
            Dim Ris As String = Comando.ExecuteScalar & ""
            If Ris.Trim <> "" Then ChiaveNumerica = Integer.Parse(Ris) + 1

            ' The row starts with INUSE 0, an empty lock user and program, and an empty STATO. The
            ' audit user, program and company come from Login. The numeric keys are concatenated
            ' as they are, while description and type pass through Utility.ValidateString before
            ' being quoted.
            Stringa = "INSERT INTO dt_ddtfor_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEDDT,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            Stringa += " VALUES(0,'','',"
            Stringa += "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Stringa += "'" & Login.Azienda & "','',"
            Stringa += CStr(ChiaveNumerica) & ","
            Stringa += CStr(ChiaveDDT) & ","
            Stringa += CStr(CodiceDocumento) & ","
            Stringa += "'" & Utility.ValidateString(DescrizioneAllegato, MatchType.Stringa) & "',"
            Stringa += "'" & Utility.ValidateString(TipoDocumento, MatchType.Stringa) & "')"
            Comando = New OdbcCommand(Stringa, DBdata, DBdataTran)
            ' Exactly one affected row counts as success. Any other count raises an exception
            ' whose message is the error code, and the catch below turns it into -1.
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_inseriscirigaallegato")
            End If

            Return ChiaveNumerica
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    '-----------------------------------------------------------------------------------------------------------
    ' Modifica le descrizione di un allegato, Quindi in dt_ddtfor_all e sul file fisico
    '-----------------------------------------------------------------------------------------------------------
    Public Function ModificaAllegato(ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        ' Opens the company database and the archive database, each with its own transaction, so
        ' the inner overload's work is committed or discarded together.
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            Dim Ris As Boolean = ModificaAllegato(DBAzienda, DBAziendaTran, DBArchivio, DBArchivioTran, Chiave, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento)
            ' A False result is turned into an exception so that both transactions are rolled back
            ' in the catch.
            If Ris = False Then Throw New Exception("er_ModificaAllegatoPratica")

            DBAziendaTran.Commit()
            ' Clearing the reference after its commit means that if the archive commit throws, the
            ' catch rolls back only the archive transaction and does not touch the one already
            ' committed.
            DBAziendaTran = Nothing
            DBArchivioTran.Commit()
            DBAzienda.Close()
            DBArchivio.Close()

            ' At this point Ris can only be True, because False was turned into an exception
            ' above.
            Return Ris
        Catch ex As Exception
            ' Either transaction may still be Nothing if the failure happened while opening or
            ' beginning, so each is checked before rollback.
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes connections left open by an exception. The state check skips those already
            ' closed on the success path.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    '-----------------------------------------------------------------------------------------------------------
    ' Modifica le descrizione di un allegato, Quindi in dt_ddtfor_all e sul file fisico
    '-----------------------------------------------------------------------------------------------------------
    Public Function ModificaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String) As Boolean
        ' All the work runs on DBdata and its transaction. Note the argument order: ChiaveAllegato
        ' goes before Chiave, matching ModificaRigaAllegato's parameter order, not this method's.
        Try
            Dim Ris As Boolean = ModificaRigaAllegato(DBdata, DBdataTran, ChiaveAllegato, Chiave, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento)
            If Ris = False Then Throw New Exception("er_modificaallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '-----------------------------------------------------------------------------------------------------------
    ' Modifica il titolo dell'allegato in Archivio e la descrizione sull'allegato stesso (Relazione ddtfor_all)
    '-----------------------------------------------------------------------------------------------------------
    Public Function ModificaRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal Chiave As Integer, ByVal ChiaveDocumento As Integer, ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
        Try
            Dim DocFunz As New FunzioniDocumentale(Login)
            Dim Documento As FunzioniDocumentale.DocumentProperty
            ' The document's properties are loaded first. A Codice of zero or less is treated as
            ' not found and aborts before the attachment row is touched.
            Documento = DocFunz.ProprietaDocumento(DBdata, DBdataTran, ChiaveDocumento)
            If Documento.Codice <= 0 Then
                Throw New Exception("er_DocOrigine_" & ChiaveDocumento)
            End If

            Dim Stringa As String
            Dim Comando As OdbcCommand
            ' Description and type are bound as ODBC positional "?" parameters. ODBC ignores the
            ' parameter names, so the AddWithValue calls must stay in the same order as the
            ' markers.
            Stringa = "UPDATE dt_ddtfor_all SET"
            Stringa += " PWDATA=CURRENT_TIMESTAMP,"
            Stringa += " PWUTENTE='" & Login.Utente & "',"
            Stringa += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Stringa += " DESCRIZIONE=?,"
            Stringa += " TIPODOCUMENTO=?"
            Stringa += " WHERE CHIAVE = " & ChiaveAllegato
            Comando = New OdbcCommand(Stringa, DBdata, DBdataTran)
            ' A Nothing description or type is sent as an empty string rather than NULL.
            Comando.Parameters.AddWithValue("@DESCRIZIONE", If(Descrizione, ""))
            Comando.Parameters.AddWithValue("@TIPODOCUMENTO", If(Tipo, ""))
            Dim Ris As Integer = Comando.ExecuteNonQuery
            ' CHIAVE must identify exactly one row. Zero matches, for example an unknown
            ' ChiaveAllegato, count as failure.
            If Ris <> 1 Then
                Throw New Exception("er_modificarigaallegato")
            End If

            ' The same type, number, date and description are then copied to the document's
            ' attributes, keeping the EleIntestatario read above. The row update has already run,
            ' so a failure here relies on the caller rolling back the transaction to undo it.
            Dim Ris2 As Boolean = DocFunz.ModificaAttributiFile(DBdata, DBdataTran, Documento.Codice, Tipo, Numero, Data, Descrizione, Documento.EleIntestatario, 0)
            If Ris2 = False Then
                Throw New Exception("er_ModificaAttributiFile_" & Documento.Codice)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    '-----------------------------------------------------------------------------------------------------------
    ' Cancella la riga d'allegato passata
    '-----------------------------------------------------------------------------------------------------------
    Public Function EliminaAllegato(ByVal Chiave As String) As Boolean
        ' Same pattern as the short ModificaAllegato: two connections, two transactions, and
        ' commit only when the inner overload returns True.
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction
            Dim Ris As Boolean = EliminaAllegato(DBAzienda, DBAziendaTran, DBArchivio, DBArchivioTran, Chiave)
            ' A False result is turned into an exception so the catch rolls back both
            ' transactions.
            If Ris = False Then Throw New Exception("er_EliminaAllegato")

            DBAziendaTran.Commit()
            ' Cleared after commit so a failing archive commit does not lead to a rollback of this
            ' already committed transaction.
            DBAziendaTran = Nothing
            DBArchivioTran.Commit()
            DBAzienda.Close()
            DBArchivio.Close()

            Return Ris
        Catch ex As Exception
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function


    '-----------------------------------------------------------------------------------------------------------
    ' Data una connessione e se necessario una transazione già aperta cancella la riga d'allegato passata
    '-----------------------------------------------------------------------------------------------------------
    Public Function EliminaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            ' The attachment is read before its row is deleted, because its CodiceDocumento is
            ' needed to remove the file afterwards. A non-numeric Chiave makes CInt throw, which
            ' is logged and returns False. A Chiave of zero or less in the result means the row
            ' was not found.
            Dim Allegato As FunzioniDDTFornitore.AllegatoDDT = RecuperaAllegato(DBdata, DBdataTran, CInt(Chiave))
            If Allegato.Chiave <= 0 Then Throw New Exception("er_RecuperaAllegato")

            Dim Collezione As New Specialized.StringCollection
            ' Utility.DeleteRecord receives its filter as "column=value" strings. Example: Chiave
            ' "12" gives "CHIAVE=12".
            Collezione.Add("CHIAVE=" & Chiave)
            Dim Ris As Integer
            Ris = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtfor_all", Collezione, True)
            ' A result of zero or less counts as failure, so deleting an already missing row
            ' aborts the operation.
            If Ris <= 0 Then Throw New Exception("er_delete_dt_ddtfor_all_" & Chiave)

            Dim Descr As New FunzioniDocumentale(Login)
            ' The row is removed first and the file second. Only this call uses the archive
            ' connection, and a failure in either step throws so the caller can roll back both.
            Dim Ris2 As Boolean = Descr.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.CodiceDocumento)
            If Ris2 = False Then Throw New Exception("er_EliminaFile")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Collegamento righe (prebolle) degli ordini di acquisto/conto lavoro"
    ''' <summary>
    ''' Opens its own connection with no transaction. It returns Nothing on error and an empty list
    ''' when nothing matches, so callers can tell the two apart.
    ''' </summary>
    Public Function RecuperaChiaviDDTFornitoreDaChiaveOrdine(ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ris As ArrayList = RecuperaChiaviDDTFornitoreDaChiaveOrdine(DBData, Nothing, ChiaveOrdine, TipoOrdine)
            DBData.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaChiaviDDTFornitoreDaChiaveOrdine(ByRef DBData As OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As ArrayList
        Try
            ' Delegates with no transaction, so the command is created on the bare connection.
            Return RecuperaChiaviDDTFornitoreDaChiaveOrdine(DBData, Nothing, ChiaveOrdine, TipoOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaChiaviDDTFornitoreDaChiaveOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine) As ArrayList
        Try
            Dim Risultato As New ArrayList

            Dim Stringa As String

            ' Only rows with an empty STATO are considered. The order type becomes a letter: 'A'
            ' for Acquisto, 'C' for ContoLavoro, 'P' for Prebolla, and '' for anything else.
            ' Example: ContoLavoro with key 15 gives "... CHIAVEORDINE=15 AND TIPOORDINE='C'".
            Stringa = "SELECT CHIAVEDDT FROM dt_ddtfor_rows WHERE STATO='' AND CHIAVEORDINE=" & ChiaveOrdine
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                    Stringa &= " AND TIPOORDINE='A'"
                Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                    Stringa &= " AND TIPOORDINE='C'"
                Case TelnoVan.TelnoVan.TipoOrdine.Prebolla
                    Stringa &= " AND TIPOORDINE='P'"
                Case Else
                    Stringa &= " AND TIPOORDINE=''"
            End Select

            Dim Comando As OdbcCommand = Nothing
            ' The command is bound to the transaction only when one is supplied, so the same
            ' overload serves callers with and without a transaction.
            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(Stringa, DBData)
            Else
                Comando = New OdbcCommand(Stringa, DBData, DBDataTran)
            End If
            Using Rec As OdbcDataReader = Comando.ExecuteReader
            Do While Rec.Read
                ' Blank or NULL keys are skipped. Contains compares the boxed database values with
                ' Equals, so a DDT that has several rows for the order appears once. Example: rows
                ' 7, 7, 9 give [7, 9]. The items are the raw values from the reader, not converted
                ' to Integer.
                If (Rec("CHIAVEDDT") & "").ToString.Trim <> "" Then
                    If Risultato.Contains(Rec("CHIAVEDDT")) = False Then
                        Risultato.Add(Rec("CHIAVEDDT"))
                    End If
                End If
            Loop
            End Using

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns Nothing on error, an empty list when no DDT matches.
    ''' </summary>
    Public Function RecuperaDDTFornitoreDaChiaveRigaOrdine(ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal ChiaveRigaOrdine As Integer) As List(Of FunzioniDDTFornitore.TestataDDTFornitore)
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ris As List(Of FunzioniDDTFornitore.TestataDDTFornitore) = RecuperaDDTFornitoreDaChiaveRigaOrdine(DBData, TipoOrdine, ChiaveRigaOrdine)
            DBData.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaDDTFornitoreDaChiaveRigaOrdine(ByRef DBData As OdbcConnection, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal ChiaveRigaOrdine As Integer) As List(Of FunzioniDDTFornitore.TestataDDTFornitore)
        Try
            ' Only Acquisto and ContoLavoro are mapped. Any other type, Prebolla included, leaves
            ' the letter empty, so the query then matches only rows with TIPOORDINE=''.
            Dim TipoLettera As String = ""
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                    TipoLettera &= "A"
                Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                    TipoLettera &= "C"
            End Select

            Dim Risultato As New List(Of TestataDDTFornitore)
            Dim Stringa As String

            ' Returns whole DDT headers whose CHIAVE appears among the active rows of that order
            ' row. The IN subquery collapses duplicates, so a DDT with several matching rows is
            ' returned once.
            Stringa = "SELECT * FROM dt_ddtfor_head WHERE CHIAVE IN ( " & _
                      "SELECT CHIAVEDDT FROM dt_ddtfor_rows WHERE STATO='' AND TIPOORDINE = '" & TipoLettera & "' AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine & ")"
            Dim Adattatore As New OdbcDataAdapter(Stringa, DBData)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)

            ' The enumerator itself is handed to RiempiStrutturaTestataDDTFornitore once per row
            ' while MoveNext walks the filled table.
            Dim Righe As IEnumerator = Tabella.Rows.GetEnumerator
            Do While Righe.MoveNext
                Risultato.Add(RiempiStrutturaTestataDDTFornitore(Righe))
            Loop
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns Nothing on error, an empty list when no DDT matches.
    ''' </summary>
    Public Function RecuperaDDTFornitoreDaChiaveRigaPrebolla(ByVal ChiaveRigaPrebolla As Integer) As List(Of FunzioniDDTFornitore.TestataDDTFornitore)
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ris As List(Of FunzioniDDTFornitore.TestataDDTFornitore) = RecuperaDDTFornitoreDaChiaveRigaPrebolla(DBData, ChiaveRigaPrebolla)
            DBData.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaDDTFornitoreDaChiaveRigaPrebolla(ByRef DBData As OdbcConnection, ByVal ChiaveRigaPrebolla As Integer) As List(Of FunzioniDDTFornitore.TestataDDTFornitore)
        Try
            Dim Risultato As New List(Of TestataDDTFornitore)
            Dim Stringa As String

            ' Same lookup as the order-row version, but keyed on the prebolla row with no order
            ' type filter.
            Stringa = "SELECT * FROM dt_ddtfor_head WHERE CHIAVE IN ( " & _
                      "SELECT CHIAVEDDT FROM dt_ddtfor_rows WHERE STATO='' AND CHIAVERIGAPREBOLLA=" & ChiaveRigaPrebolla & ")"
            Dim Adattatore As New OdbcDataAdapter(Stringa, DBData)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)

            Dim Righe As IEnumerator = Tabella.Rows.GetEnumerator
            Do While Righe.MoveNext
                Risultato.Add(RiempiStrutturaTestataDDTFornitore(Righe))
            Loop
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one link record from the row at Current. A DBNull key, date or quantity becomes 0,
    ''' and a DBNull number becomes "". This covers the NULL DDT columns that the residual branch of
    ''' the query below produces.
    ''' </summary>
    Private Function RiempiStrutturaCollegamentiPrebolleDDT(ByVal RigheDati As IEnumerator(Of DataRow)) As CollegamentiPrebolleDDT
        Dim Risultato As New CollegamentiPrebolleDDT
        Risultato.ChiavePrebolla = If(RigheDati.Current("CHIAVEPREBOLLA") Is DBNull.Value, 0, RigheDati.Current("CHIAVEPREBOLLA"))
        Risultato.NumeroPrebolla = If(RigheDati.Current("NUMEROPREBOLLA") Is DBNull.Value, "", RigheDati.Current("NUMEROPREBOLLA"))
        Risultato.DataPrebolla = If(RigheDati.Current("DATAPREBOLLA") Is DBNull.Value, 0, RigheDati.Current("DATAPREBOLLA"))
        Risultato.ChiaveDDT = If(RigheDati.Current("CHIAVEDDT") Is DBNull.Value, 0, RigheDati.Current("CHIAVEDDT"))
        Risultato.NumeroDDT = If(RigheDati.Current("NUMERODDT") Is DBNull.Value, "", RigheDati.Current("NUMERODDT"))
        Risultato.DataDDT = If(RigheDati.Current("DATADDT") Is DBNull.Value, 0, RigheDati.Current("DATADDT"))
        Risultato.Quantita = If(RigheDati.Current("QUANTITA") Is DBNull.Value, 0, RigheDati.Current("QUANTITA"))
        Return Risultato
    End Function

    ''' <summary>
    ''' Lists, for one order row, which prebolle were turned into which DDTs and how much stays
    ''' open. The type letter follows the same rule as RecuperaDDTFornitoreDaChiaveRigaOrdine, so
    ''' other types match TIPOORDINE=''.
    ''' </summary>
    Public Function RecuperaPrebolleDDTDaChiaveRigaOrdine(ByRef DBData As OdbcConnection, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal ChiaveRigaOrdine As Integer) As List(Of FunzioniDDTFornitore.CollegamentiPrebolleDDT)
        Try
            Dim TipoLettera As String = ""
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                    TipoLettera &= "A"
                Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                    TipoLettera &= "C"
            End Select

            Dim Risultato As New List(Of CollegamentiPrebolleDDT)
            Dim Stringa As String

            ' The first branch takes the order row's lines whose causale is not a prebolla
            ' causale, meaning actual DDT lines, and looks up their prebolla's number and date
            ' from its header. The second branch takes prebolla lines with a positive residual
            ' (QUANTITA-QUANTITAEVASA) and shows them as prebolle with NULL DDT columns. Grouping
            ' then sums quantities per prebolla/DDT pair. Example: prebolla 10 with 100 ordered
            ' and 60 fulfilled, and DDT 20 lines of 35 and 25 linked to it, give (10, 20, 60) and
            ' (10, NULL, 40).
            Stringa = "SELECT CHIAVEPREBOLLA, NUMEROPREBOLLA, DATAPREBOLLA, CHIAVEDDT, NUMERODDT, DATADDT, SUM(QUANTITA) AS QUANTITA" & _
                        " FROM ( " & _
                        "    SELECT " & _
                        "      CHIAVEPREBOLLA, " & _
                        "      (SELECT NUMERODDT FROM dt_ddtfor_head WHERE CHIAVE = dt_ddtfor_rows.CHIAVEPREBOLLA) AS NUMEROPREBOLLA," & _
                        "       (SELECT DATADDT FROM dt_ddtfor_head WHERE CHIAVE = dt_ddtfor_rows.CHIAVEPREBOLLA) AS DATAPREBOLLA," & _
                        "       CHIAVEDDT, NUMERODDT, DATADDT, QUANTITA " & _
                        "    FROM dt_ddtfor_rows " & _
                        "    WHERE TIPOORDINE = '" & TipoLettera & "' AND CHIAVERIGAORDINE = " & ChiaveRigaOrdine & " " & _
                        "    AND CAUSALE NOT IN ( " & _
                        "          SELECT CODICE FROM an_causaliacq " & _
                        "          WHERE TIPOCAUSALE = '" & TIPI_CAUSALI_ACQUISTO(TipoCausaleAcquisto.Prebolla) & "' " & _
                        "    ) " & _
                        "    UNION ALL " & _
                        "    SELECT " & _
                        "      CHIAVEDDT AS CHIAVEPREBOLLA, NUMERODDT AS NUMEROPREBOLLA, DATADDT AS DATAPREBOLLA, " & _
                        "      NULL AS CHIAVEDDT, NULL AS NUMERODDT, NULL AS DATADDT, QUANTITA-QUANTITAEVASA AS QUANTITA " & _
                        "    FROM dt_ddtfor_rows " & _
                        "    WHERE TIPOORDINE = '" & TipoLettera & "' AND CHIAVERIGAORDINE =" & ChiaveRigaOrdine & " " & _
                        "    AND (QUANTITA - QUANTITAEVASA) > 0 " & _
                        "    AND CAUSALE IN ( " & _
                        "          SELECT CODICE FROM an_causaliacq " & _
                        "          WHERE TIPOCAUSALE = '" & TIPI_CAUSALI_ACQUISTO(TipoCausaleAcquisto.Prebolla) & "' " & _
                        "    ) " & _
                        ") AS T GROUP BY CHIAVEPREBOLLA, NUMEROPREBOLLA, DATAPREBOLLA, CHIAVEDDT, NUMERODDT, DATADDT"
            Dim Adattatore As New OdbcDataAdapter(Stringa, DBData)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)

            Dim Righe As IEnumerator = Tabella.Rows.GetEnumerator
            Do While Righe.MoveNext
                Risultato.Add(RiempiStrutturaCollegamentiPrebolleDDT(Righe))
            Loop
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same grouping as RecuperaPrebolleDDTDaChiaveRigaOrdine, but keyed on the prebolla row. It
    ''' has only the DDT-line branch: there is no causale filter and no residual row, so every
    ''' matching line is summed into its prebolla/DDT pair.
    ''' </summary>
    Public Function RecuperaPrebolleDDTDaChiaveRigaPrebolla(ByRef DBData As OdbcConnection, ByVal ChiaveRigaPrebolla As Integer) As List(Of FunzioniDDTFornitore.CollegamentiPrebolleDDT)
        Try
            Dim Risultato As New List(Of CollegamentiPrebolleDDT)
            Dim Stringa As String

            Stringa = "SELECT CHIAVEPREBOLLA, NUMEROPREBOLLA, DATAPREBOLLA, CHIAVEDDT, NUMERODDT, DATADDT, SUM(QUANTITA) AS QUANTITA" & _
                        " FROM ( " & _
                        "    SELECT " & _
                        "      CHIAVEPREBOLLA, " & _
                        "      (SELECT NUMERODDT FROM dt_ddtfor_head WHERE CHIAVE = dt_ddtfor_rows.CHIAVEPREBOLLA) AS NUMEROPREBOLLA," & _
                        "       (SELECT DATADDT FROM dt_ddtfor_head WHERE CHIAVE = dt_ddtfor_rows.CHIAVEPREBOLLA) AS DATAPREBOLLA," & _
                        "       CHIAVEDDT, NUMERODDT, DATADDT, QUANTITA " & _
                        "    FROM dt_ddtfor_rows " & _
                        "    WHERE CHIAVERIGAPREBOLLA = " & ChiaveRigaPrebolla & " " & _
                        ") AS T GROUP BY CHIAVEPREBOLLA, NUMEROPREBOLLA, DATAPREBOLLA, CHIAVEDDT, NUMERODDT, DATADDT"
            Dim Adattatore As New OdbcDataAdapter(Stringa, DBData)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)

            Dim Righe As IEnumerator = Tabella.Rows.GetEnumerator
            Do While Righe.MoveNext
                Risultato.Add(RiempiStrutturaCollegamentiPrebolleDDT(Righe))
            Loop
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates with no transaction. It returns Nothing on error,
    ''' which callers must separate from an empty result.
    ''' </summary>
    Public Function RecuperaCausaliAcquistoBollettabili(Optional ByVal Ditta As String = "", Optional ByVal Prebolle As Boolean = False) As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ris As String = RecuperaCausaliAcquistoBollettabili(DBData, Nothing, Ditta, Prebolle)
            DBData.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection without a transaction. Errors are logged and Nothing is
    ''' returned.
    ''' </summary>
    Public Function RecuperaCausaliAcquistoBollettabili(ByRef DBData As OdbcConnection, Optional ByVal Ditta As String = "", Optional ByVal Prebolle As Boolean = False) As String
        Try
            Return RecuperaCausaliAcquistoBollettabili(DBData, Nothing, Ditta, Prebolle)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
