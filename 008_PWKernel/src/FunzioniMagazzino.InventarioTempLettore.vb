' Maintains inventory rows: it deletes notes on inventory rows, inserts rows into a temporary
' inventory table named by the caller, reads, inserts and deletes the attachments tied to those
' rows, and maps accounting-situation rows. Most operations come as overload chains. The outermost
' overload opens its own ODBC connection from Login.DBAziendaString, and for inserts also a
' transaction. The middle overload passes Nothing as the transaction, and the innermost one builds
' and runs the SQL. Every method catches its own exceptions, logs them with Utility.LogRecord and
' reports failure only through its return value (False, -1 or Nothing), so callers must check
' results and roll back their own transaction.
Imports System.Data.Odbc
Imports System.IO
Imports System.Web

Partial Public Class FunzioniMagazzino

#Region "Funzioni nuove"

#Region "Note su righe inventario"

    ''' <summary>
    ''' Elimina una nota di una riga inventario.
    ''' </summary>
    Public Function EliminaNotaRigainventario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean
        ' Starts as False, so any path that throws before the success assignment reports failure.
        Dim ret As Boolean

        Try

            Dim objFunzioniCommenti As New FunzioniCommenti(Login)
            Dim Nota As FunzioniCommenti.Nota
            ' The note is loaded first so that a key with no matching note is caught here. A
            ' Chiave of zero or less on the returned note means nothing was found, and the delete
            ' is never attempted.
            Nota = RecuperaNotaRigaInventario(DBdata, DBdataTran, ChiaveNota, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If Nota.Chiave <= 0 Then Throw New Exception("er_RecuperaNotaRigaFattura")

            ' Delegates to the overload that takes the note structure, so both entry points share
            ' the same delete logic.
            If Not EliminaNotaRigainventario(DBdata, DBdataTran, Nota) Then Throw New Exception("er_EliminaNotaRigainventario")

            ret = True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            ret = False
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Elimina una nota di una riga inventario.
    ''' </summary>
    Public Function EliminaNotaRigainventario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NotaOrigine As FunzioniCommenti.Nota) As Boolean
        Dim ret As Boolean

        Try

            Dim objFunzioniCommenti As New FunzioniCommenti(Login)
            Dim sWhere As New Specialized.StringCollection

            ' The delete condition is built only from the note's key. EliminaCommento receives it
            ' as a where-clause collection for the fixed table dt_invent_rows_note.
            sWhere.Add("CHIAVE=" & NotaOrigine.Chiave)
            If Not objFunzioniCommenti.EliminaCommento(DBdata, DBdataTran, "dt_invent_rows_note", sWhere) Then Throw New Exception("er_EliminaCommento")

            ret = True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            ret = False
        End Try

        Return ret
    End Function

#End Region

#Region "Allegati su righe inventario"

    ''' <summary>
    ''' Returns the new row's key on success, 0 if the insert worked but the key could not be read
    ''' back, and -1 on any failure. The row is written inside the caller's connection and
    ''' transaction.
    ''' </summary>
    Public Function InserisciRigaInventarioTempLettore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal NomeTabella As String, ByVal ChiaveInventario As Integer, ByVal CodiceProdotto As String, ByVal CodiceMagazzino As String, ByVal Quantita As Decimal, ByVal AzzeraQuantita As Boolean, ByVal ChiaveGiacenzaLottoEsistente As Integer, ByVal ChiaveTestataLotto As Integer, ByVal LottoFittizio As Boolean, ByVal TipoLotto As String, ByVal NuovoLottoInterno As String, ByVal NuovoLottoEsterno As String, ByVal DataLotto As Integer, ByVal DataScadenza As Integer, ByVal Fornitore As String, ByVal Biglietto As String, ByVal Etichetta As Integer, ByVal Ubicazione As String) As Integer
        Dim myReturn As Integer = -1

        Try

            Dim sSQL As String

            ' The column list order must match the VALUES list built below, one value per column,
            ' ending with PWINUSER and PWINDATE.
            sSQL = "INSERT INTO " & NomeTabella & " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEINVENTARIO,CODICEPRODOTTO,CODICEMAGAZZINO,QUANTITA,AZZERAQUANTITA,CHIAVEGIACENZALOTTOESISTENTE,CHIAVETESTATALOTTOESISTENTE,LOTTOFITTIZIO,TIPOLOTTO,NUOVOLOTTOINTERNO,NUOVOLOTTOESTERNO,DATALOTTO,DATASCADENZA,FORNITORE,BIGLIETTO,ETICHETTA,UBICAZIONE,"
            sSQL &= "PWINUSER,PWINDATE)"

            ' The session ID goes into USERINUSE. The key lookup after the insert relies on this
            ' to find the row just written.
            sSQL &= " VALUES(0,'" & Login.SessionID & "','',"
            sSQL &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            sSQL &= "'" & Login.Azienda & "','',"
            ' The new key is computed inside the statement as the table's largest CHIAVE plus one,
            ' or 1 when the table is empty. For example, with keys 1 to 41 present, the row gets
            ' 42.
            sSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM " & NomeTabella & " AS NEWK),"
            sSQL &= "'" & Utility.ValidateString(ChiaveInventario, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(CodiceMagazzino, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            ' Rounds to six decimals and forces a dot as the decimal separator, because ToString
            ' follows the current culture. Under a comma-decimal culture, 1.2345678 becomes
            ' "1,234568" and is then written as 1.234568.
            sSQL &= Math.Round(Quantita, 6).ToString().Replace(",", ".") & ","
            ' Booleans are stored as the lowercase text "true" or "false" inside quotes, not as
            ' numeric flags.
            sSQL &= "'" & Utility.ValidateString(AzzeraQuantita.ToString.ToLower, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(ChiaveGiacenzaLottoEsistente, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(ChiaveTestataLotto, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(LottoFittizio.ToString.ToLower, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(TipoLotto, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(NuovoLottoInterno, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(NuovoLottoEsterno, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(DataLotto, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(DataScadenza, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(Fornitore, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(Biglietto, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(Etichetta, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(Ubicazione, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "CURRENT_TIMESTAMP)"

            Dim cmdExec As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Exactly one affected row counts as success. Any other count raises an error, which
            ' the catch turns into -1.
            If cmdExec.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaInventarioTemLettore_")

            myReturn = 0

            ' Reads back the highest key carrying this session's ID. Inside the same transaction
            ' that is the row just inserted, unless this session has higher keys in the table.
            sSQL = "SELECT MAX(CHIAVE) FROM " & NomeTabella & " WHERE USERINUSE='" & Login.SessionID & "'"
            Dim cmdExecS As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Appending "" turns a Nothing or DBNull scalar into an empty string, so an empty
            ' result leaves the return at 0 instead of failing on parse.
            Dim Chiave As String = cmdExecS.ExecuteScalar & ""
            If Chiave <> "" Then
                myReturn = Integer.Parse(Chiave)
            End If

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

        Return myReturn

    End Function

    ''' <summary>
    ''' Deletes a temporary inventory row and then every attachment linked to it, all on the
    ''' caller's transaction. It returns False at the first failure, leaving rollback to the caller.
    ''' </summary>
    Public Function Elimina_RigaTabellaTempInventario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal ChiaveRiga As Integer) As Boolean
        Try


            Dim sSQL As String
            sSQL = "DELETE FROM " & Tabella
            sSQL = sSQL & " WHERE CHIAVE=" & ChiaveRiga

            Dim cmdExec As New OdbcCommand(sSQL, DBdata, DBdataTran)
            cmdExec.ExecuteNonQuery()

            Dim arrAllegati As ArrayList
            ' The attachment table name comes from the row table name by inserting "all_" after
            ' the common prefix. For example, "tm_invent_rows_x" becomes "tm_invent_rows_all_x". A
            ' Nothing result means the lookup failed, whereas an empty list means there are no
            ' attachments.
            arrAllegati = RecuperaAllegatiTempTabellaLettore(DBdata, DBdataTran, Tabella.Replace("tm_invent_rows_", "tm_invent_rows_all_"), ChiaveRiga)
            If arrAllegati Is Nothing Then Throw New Exception("er_RecuperaAllegati_" & Tabella & "_" & ChiaveRiga)

            For Each objAllegato As AllegatoTabellaTempInventario In arrAllegati
                ' Each attachment goes through the single-attachment delete, so its file on disk
                ' is removed as well as its row.
                If Not EliminaAllegatoRigaInventarioTempLettore(DBdata, DBdataTran, Tabella.Replace("tm_invent_rows_", "tm_invent_rows_all_"), objAllegato.Chiave) Then Throw New Exception("er_EliminaAllegatoRigaInventario_" & Tabella & "_" & objAllegato.Chiave)
            Next


            Dim sWhereKey As New Specialized.StringCollection
            sWhereKey.Add("CHIAVE=" & ChiaveRiga)

            Dim objFunzioniPW As New TelnoVan.TelnoVan

            ' The row is deleted a second time through the shared delete routine.
            Dim MyReturn As Integer = objFunzioniPW.DeleteRecord(DBdata, DBdataTran, Tabella, sWhereKey, True)

            ' Only a negative result counts as failure here, so a count of zero, with no row left
            ' to delete, still passes.
            If MyReturn < 0 Then Throw New Exception("er_delete_" & Tabella & "_" & ChiaveRiga)

            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the reader's current row into a new attachment structure by column name. If any
    ''' column is missing or cannot be converted, it returns Nothing instead of throwing.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoTabellaTempInventario(ByRef DBRead As OdbcDataReader) As AllegatoTabellaTempInventario
        Try
            Dim myReturn As New AllegatoTabellaTempInventario
            myReturn.Chiave = DBRead.Item("CHIAVE")
            myReturn.ChiaveRigaInventario = DBRead.Item("CHIAVERIGAINVENTARIO")
            myReturn.CodiceDocumento = DBRead.Item("CODICEDOCUMENTO")
            myReturn.Descrizione = DBRead.Item("DESCRIZIONE")
            myReturn.TipoDocumento = DBRead.Item("TIPODOCUMENTO")
            myReturn.PercorsoDocumento = DBRead.Item("PERCORSODOCUMENTO")

            Return myReturn
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection and delegates with no transaction. The Finally block closes the
    ''' connection even when the lookup throws.
    ''' </summary>
    Public Function RecuperaAllegatoTempTabellaLettore(ByVal Tabella As String, ByVal Chiave As Integer) As AllegatoTabellaTempInventario
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim myReturn As AllegatoTabellaTempInventario = RecuperaAllegatoTempTabellaLettore(DBdata, Nothing, Tabella, Chiave)

            DBdata.Close()
            Return myReturn
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaAllegatoTempTabellaLettore(ByRef DBdata As OdbcConnection, ByVal Tabella As String, ByVal Chiave As Integer) As AllegatoTabellaTempInventario
        Try
            Dim myReturn As AllegatoTabellaTempInventario = RecuperaAllegatoTempTabellaLettore(DBdata, Nothing, Tabella, Chiave)
            Return myReturn
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the query on the transaction when one is given, and on the bare connection otherwise.
    ''' </summary>
    Public Function RecuperaAllegatoTempTabellaLettore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal Chiave As Integer) As AllegatoTabellaTempInventario
        Try
            ' Starts as an empty instance. When no row matches, this unfilled object is returned
            ' rather than Nothing, which is why callers test its Chiave instead of testing for
            ' Nothing.
            Dim myReturn As New AllegatoTabellaTempInventario
            Dim sSQL As String

            sSQL = "SELECT * FROM " & Tabella & " WHERE CHIAVE=" & Chiave

            Dim cmdExec As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdExec = New OdbcCommand(sSQL, DBdata)
            Else
                cmdExec = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If

            Dim DBRead As OdbcDataReader = cmdExec.ExecuteReader
            ' If more than one row matched, the last row read overwrites the earlier ones.
            Do While DBRead.Read
                myReturn = RiempiStrutturaAllegatoTabellaTempInventario(DBRead)
            Loop

            DBRead.Close()

            Return myReturn
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, delegates, and always closes the connection in Finally. Passing no
    ''' TipoDocumento returns attachments of every type.
    ''' </summary>
    Public Function RecuperaAllegatiTempTabellaLettore(ByVal Tabella As String, ByVal ChiaveRigaInventario As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Dim objOdbcCn As New OdbcConnection

        Try
            objOdbcCn.ConnectionString = Login.DBAziendaString
            objOdbcCn.Open()


            Dim myReturn As ArrayList = RecuperaAllegatiTempTabellaLettore(objOdbcCn, Tabella, ChiaveRigaInventario, TipoDocumento)

            objOdbcCn.Close()

            Return myReturn

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If objOdbcCn.State <> ConnectionState.Closed Then objOdbcCn.Close()
        End Try
    End Function

    Public Function RecuperaAllegatiTempTabellaLettore(ByRef DBdata As OdbcConnection, ByVal Tabella As String, ByVal ChiaveRigaInventario As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim myReturn As ArrayList = RecuperaAllegatiTempTabellaLettore(DBdata, Nothing, Tabella, ChiaveRigaInventario, TipoDocumento)

            Return myReturn
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a list of attachment structures for one inventory row of the current company. The
    ''' list is empty when there are no matches and Nothing on error.
    ''' </summary>
    Public Function RecuperaAllegatiTempTabellaLettore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal ChiaveRigaInventario As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim myReturn As New ArrayList
            Dim sSQL As String

            sSQL = "SELECT * FROM " & Tabella & " WHERE DITTA='" & Login.Azienda & "' AND CHIAVERIGAINVENTARIO=" & ChiaveRigaInventario

            ' A blank or Nothing type adds no filter. The same test is repeated below so that the
            ' placeholder and its parameter are always added together.
            If (TipoDocumento & "").Trim <> "" Then
                ' ODBC placeholders are positional "?" markers. The parameter name given below
                ' does not bind by name, only by order.
                sSQL &= " AND TIPODOCUMENTO=?"
            End If

            Dim cmdExec As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdExec = New OdbcCommand(sSQL, DBdata)
            Else
                cmdExec = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If

            If (TipoDocumento & "").Trim <> "" Then
                cmdExec.Parameters.AddWithValue("@TIPODOCUMENTO", TipoDocumento)
            End If

            Dim DBRead As OdbcDataReader = cmdExec.ExecuteReader
            Do While DBRead.Read
                myReturn.Add(RiempiStrutturaAllegatoTabellaTempInventario(DBRead))
            Loop
            DBRead.Close()

            Return myReturn

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own connection and transaction. It commits only when the insert
    ''' succeeds, and rolls back in the catch otherwise.
    ''' </summary>
    Public Function InserisciAllegatoTempLettore(ByRef Tabella As String, ByVal ChiaveRigaInventario As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String, ByVal PercorsoDocumento As String) As Boolean
        Dim objOdbcCn As New OdbcConnection
        Dim ODBCt As OdbcTransaction = Nothing

        Try

            objOdbcCn.ConnectionString = Login.DBAziendaString
            objOdbcCn.Open()
            ODBCt = objOdbcCn.BeginTransaction()

            If Not InserisciAllegatoTempLettore(objOdbcCn, ODBCt, Tabella, ChiaveRigaInventario, CodiceDocumento, DescrizioneAllegato, TipoDocumento, PercorsoDocumento) Then Throw New Exception("er_InserisciAllegato")

            ODBCt.Commit()

            objOdbcCn.Close()

            Return True

        Catch ex As Exception
            If Not ODBCt Is Nothing Then
                ODBCt.Rollback()
            End If
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If objOdbcCn.State <> ConnectionState.Closed Then objOdbcCn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one attachment row in the caller's transaction. Its key is generated the same way as
    ''' for temporary inventory rows, and it returns True only when exactly one row is affected.
    ''' </summary>
    Public Function InserisciAllegatoTempLettore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Tabella As String, ByVal ChiaveRigaInventario As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String, ByVal PercorsoDocumento As String) As Boolean
        Try
            Dim sSQL As String
            sSQL = "INSERT INTO " & Tabella & " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERIGAINVENTARIO,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO,PERCORSODOCUMENTO)"
            sSQL &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            sSQL &= "'" & Login.Azienda & "','',"
            sSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM " & Tabella & " AS NEWK),"
            ' The row key and the document code are integers and are written without quotes.
            sSQL &= ChiaveRigaInventario & ","
            sSQL &= CodiceDocumento & ","
            sSQL &= "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            sSQL &= "'" & Utility.ValidateString(PercorsoDocumento, TelnoVan.TelnoVan.MatchType.Carattere) & "')"

            Dim cmdExec As New OdbcCommand(sSQL, DBdata, DBdataTran)
            If cmdExec.ExecuteNonQuery() <> 1 Then Throw New Exception("er_inseriscirigaallegato")

            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Chiave is a string that is converted to an integer for the lookup, so a non-numeric value
    ''' ends in the catch and returns False.
    ''' </summary>
    Public Function EliminaAllegatoRigaInventarioTempLettore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal Chiave As String) As Boolean
        Try

            ' The record is read before the delete so that its stored file path is still available
            ' once the row is gone.
            Dim objRecord As AllegatoTabellaTempInventario = RecuperaAllegatoTempTabellaLettore(DBdata, DBdataTran, Tabella, Chiave)
            ' An unfilled structure with a key of zero or less means no attachment matched, and
            ' nothing is deleted.
            If objRecord.Chiave <= 0 Then Throw New Exception("er_Allegato_" & Tabella & "_" & Chiave)

            Dim sWhereKey As New Specialized.StringCollection
            sWhereKey.Add("CHIAVE=" & Chiave)

            ' Unlike the row delete, this check requires at least one affected row.
            If Utility.DeleteRecord(DBdata, DBdataTran, Tabella, sWhereKey, True) <= 0 Then Throw New Exception("er_delte_" & Tabella & "_" & Chiave)

            'Elimino il file sorgente
            Dim TmpFile As String = Utility.DecryptData(objRecord.PercorsoDocumento)
            ' The stored path is encrypted and is decrypted before use. A file that is already
            ' absent is not an error.
            If System.IO.File.Exists(TmpFile) Then
                System.IO.File.Delete(TmpFile)

                ' Checking again after the delete confirms the file is really gone. If it remains,
                ' False is returned, so a caller holding a transaction can roll back the row
                ' deletion.
                If System.IO.File.Exists(TmpFile) Then Throw New Exception("er_DeleteFile_" & objRecord.PercorsoDocumento)
            End If

            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#End Region

#Region "Riga inventario - situazione contabile"

    ''' <summary>
    ''' Reads each field by column name from the enumerator's current element through late binding,
    ''' so it needs a current item that can be indexed by name. Any missing column or failed
    ''' conversion yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRigaInventario_SituazioneContabile(ByVal RigheDati As IEnumerator) As RigaInventario_SituazioneContabile
        Try
            Dim myReturn As RigaInventario_SituazioneContabile
            myReturn = New RigaInventario_SituazioneContabile
            myReturn.Chiave = RigheDati.Current("CHIAVE")
            myReturn.ChiaveInventario = RigheDati.Current("CHIAVEINVENTARIO")
            myReturn.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            myReturn.CodiceMagazzino = RigheDati.Current("CODICEMAGAZZINO")
            myReturn.ChiaveLotto = RigheDati.Current("CHIAVELOTTO")
            myReturn.ChiaveTestataLotto = RigheDati.Current("CHIAVETESTATALOTTO")
            ' Boolean.Parse accepts only "True" or "False" in any case, ignoring surrounding
            ' spaces. Any other text in FITTIZIO makes the whole mapping return Nothing.
            myReturn.Fittizio = Boolean.Parse(RigheDati.Current("FITTIZIO"))
            myReturn.TipoLotto = RigheDati.Current("TIPOLOTTO")
            myReturn.CodiceLottoInterno = RigheDati.Current("CODICELOTTOINTERNO")
            myReturn.CodiceLottoEsterno = RigheDati.Current("CODICELOTTOESTERNO")
            myReturn.DataLotto = RigheDati.Current("DATALOTTO")
            myReturn.DataScadenzaLotto = RigheDati.Current("DATASCADENZALOTTO")
            myReturn.Fornitore = RigheDati.Current("FORNITORE")
            myReturn.Quantita = RigheDati.Current("QUANTITA")
            myReturn.QuantitaReale = RigheDati.Current("QUANTITAREALE")
            myReturn.Differenza = RigheDati.Current("DIFFERENZA")
            myReturn.ChiaviRigheInventario = RigheDati.Current("CHIAVIRIGAINVENTARIO")
            myReturn.Segnalazione = RigheDati.Current("SEGNALAZIONE")
            Return myReturn
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a connection from Login.DBAziendaString and delegates to the overload that takes the
    ''' connection and the key. It returns Nothing when an error is logged.
    ''' </summary>
    Public Function RecuperaRigaInventario_SituazioneContabile(ByVal Chiave As String) As RigaInventario_SituazioneContabile
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim myReturn As RigaInventario_SituazioneContabile = RecuperaRigaInventario_SituazioneContabile(DBdata, Chiave)

            DBdata.Close()
            Return myReturn
        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
