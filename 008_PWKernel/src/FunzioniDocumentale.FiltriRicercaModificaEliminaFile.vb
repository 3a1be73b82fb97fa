' Functions in this partial class update and delete the search-filter row of an archived document
' in dt_arch_filt, and remove a whole document from the archive. Deletion goes through layered
' EliminaFile overloads. The outer ones open the company and archive connections, start a
' transaction on each, and then commit or roll back. The inner ones work inside the caller's
' transactions and remove, in order, any ticket, the filter row, the dt_arch row, the stored
' content, and the email and transit list entries, and then repoint the version chain. Each method
' catches its own exceptions, logs them with Utility.LogRecord and returns False, so every caller
' must test the return value.
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports System.IO
Imports System.Net.Mail
Imports VB = Microsoft.VisualBasic
Imports TelnoVan
Imports TelnoVan.TelnoVan.MatchType

Partial Public Class FunzioniDocumentale

    ''' <summary>
    ''' Builds and runs one UPDATE on the dt_arch_filt row of CodiceDocumento. The fixed columns
    ''' come first: the text columns are bound as "?" parameters, while LOTTO, DATAPROTOCOLLO and
    ''' IMPORTO are written into the SQL text. Extra columns from HashPArchSost are appended after
    ''' them. Configured fields for TipoDoc are formatted by their TipologiaCampo, and any remaining
    ''' hashtable keys are formatted by the runtime type of their value.
    ''' </summary>
    Private Function SettaFiltriRicercaDocumento_Modifica(ByRef DBdata As OdbcConnection, _
                                                          ByRef DBdataTran As OdbcTransaction, _
                                                          ByVal CodiceDocumento As Integer, _
                                                          ByVal TipoDoc As String, _
                                                          ByVal EleIntestatario As String, _
                                                          ByVal Prodotto As String, _
                                                          ByVal Lotto As Integer, _
                                                          ByVal Commessa As String, _
                                                          ByVal ClieFatt As String, _
                                                          ByVal rifClieSped As String, _
                                                          ByVal Agente As String, _
                                                          ByVal Capozona As String, _
                                                          ByVal Consorzio As String, _
                                                          ByVal Associazione As String, _
                                                          ByVal CausaleVenditaTrasporto As String, _
                                                          ByVal CausaleAcquistoRicezione As String, _
                                                          ByVal Protocollo As String, _
                                                          ByVal DataProtocollo As Integer, _
                                                          ByVal Valuta As String, _
                                                          ByVal Importo As Decimal, _
                                                          Optional ByVal HashPArchSost As Hashtable = Nothing)
        Try

            ' strFIELDS collects the upper-cased column names already emitted, so the second loop
            ' can skip them. strValueFIELDS collects ",NAME=value" fragments. ValoriFIELDS holds
            ' the values for the "?" fragments, in the same order those placeholders appear.
            Dim strFIELDS As String = ""
            Dim strValueFIELDS As String = ""
            Dim ValoriFIELDS As New ArrayList
            ' A Nothing result means the configuration read failed and the update is abandoned. An
            ' empty list is valid and sends every extra key through the generic loop below.
            Dim ListaConfigPArch As ArrayList = RecuperaListaConfPAggDoc(DBdata, DBdataTran, TipoDoc, False)
            If ListaConfigPArch Is Nothing Then Throw New Exception("er_RecuperaListaConfPAggDoc_" & TipoDoc)
            If Not HashPArchSost Is Nothing AndAlso HashPArchSost.Count > 0 Then
                Dim ObjConf As ConfigPAggDoc
                If ListaConfigPArch.Count > 0 Then
                    For Each objConf In ListaConfigPArch
                        ' Configured names are matched as trimmed upper-case text against the
                        ' hashtable's default case-sensitive keys. A key stored in another case
                        ' therefore misses here and is handled by the type-based loop instead.
                        If (objConf.Campo & "").Trim <> "" AndAlso HashPArchSost.ContainsKey((objConf.Campo & "").Trim.ToUpper) Then
                            strFIELDS &= "," & (objConf.Campo & "").Trim.ToUpper
                            Select Case objConf.TipologiaCampo
                                Case TelnoVan.TelnoVan.TipologiaCampo.Boolean
                                    ' A Boolean column is written as an integer. A Boolean value
                                    ' goes through Convert_BooleanToInt, and an Integer value is
                                    ' written as it is. A String is written directly when it
                                    ' parses as an integer (e.g. "1"). Otherwise it goes through
                                    ' Boolean.Parse, so "true" becomes the converted True, while
                                    ' any other text throws and the method returns False.
                                    strValueFIELDS &= "," & (objConf.Campo & "").Trim & "="
                                    Dim TipoCampo As Object = HashPArchSost(((objConf.Campo & "").Trim.ToUpper)).GetType
                                    If TipoCampo Is GetType(Boolean) Then
                                        'Controllo per Boolean
                                        strValueFIELDS &= Utility.Convert_BooleanToInt(CBool(HashPArchSost((objConf.Campo & "").Trim.ToUpper)))
                                    ElseIf TipoCampo Is GetType(Integer) Then
                                        'Controllo per Integer
                                        strValueFIELDS &= HashPArchSost((objConf.Campo & "").Trim.ToUpper)
                                    ElseIf TipoCampo Is GetType(String) Then
                                        'Controllo per String   
                                        Dim ValoreCampo As String = HashPArchSost((objConf.Campo & "").Trim.ToUpper)
                                        Dim ValoreCampoIntero As Integer = 0
                                        If Integer.TryParse(ValoreCampo, ValoreCampoIntero) Then
                                            strValueFIELDS &= HashPArchSost((objConf.Campo & "").Trim.ToUpper)
                                        Else
                                            strValueFIELDS &= Utility.Convert_BooleanToInt(Boolean.Parse(CStr(HashPArchSost((objConf.Campo & "").Trim.ToUpper))))
                                        End If
                                    End If
                                Case TelnoVan.TelnoVan.TipologiaCampo.Numeric
                                    Dim appoc As String = HashPArchSost((objConf.Campo & "").Trim.ToUpper)
                                    Dim appoconv As Decimal = 0
                                    ' An unparsable value is rejected if the field is mandatory.
                                    ' Otherwise the configured default is written, or 0 when there
                                    ' is no default. When parsing succeeds, the parsed number goes
                                    ' into the statement with a dot separator.
                                    If Not Decimal.TryParse(appoc, appoconv) Then
                                        If objConf.Obbligatorio Then Throw New Exception("er_OBBLIGATORIO_" & (objConf.Campo))
                                        If (objConf.ValorDefault & "").Trim <> "" Then
                                            strValueFIELDS &= "," & (objConf.Campo & "").Trim & "=" & (objConf.ValorDefault & "").Trim
                                        Else
                                            strValueFIELDS &= "," & (objConf.Campo & "").Trim & "=0"
                                        End If
                                    Else
                                        strValueFIELDS &= "," & (objConf.Campo & "").Trim & "=" & appoconv.ToString(System.Globalization.CultureInfo.InvariantCulture)
                                    End If
                                ' Integer fields follow the same rules as Numeric ones: an
                                ' unparsable mandatory value throws, an optional one gets the
                                ' trimmed default text or 0. On success the hashtable value itself
                                ' is written, not the parsed number.
                                Case TelnoVan.TelnoVan.TipologiaCampo.Intero
                                    Dim appoc As String = HashPArchSost((objConf.Campo & "").Trim.ToUpper)
                                    Dim appoconv As Integer = 0
                                    If Not Integer.TryParse(appoc, appoconv) Then
                                        If objConf.Obbligatorio Then Throw New Exception("er_OBBLIGATORIO_" & (objConf.Campo))
                                        If (objConf.ValorDefault & "").Trim <> "" Then
                                            strValueFIELDS &= "," & (objConf.Campo & "").Trim & "=" & (objConf.ValorDefault & "").Trim
                                        Else
                                            strValueFIELDS &= "," & (objConf.Campo & "").Trim & "=0"
                                        End If
                                    Else
                                        strValueFIELDS &= "," & (objConf.Campo & "").Trim & "=" & HashPArchSost((objConf.Campo & "").Trim.ToUpper)
                                    End If
                                ' Every other field type is bound as a parameter, with the value
                                ' turned into a string. A Nothing value is bound as an empty
                                ' string.
                                Case Else
                                    strValueFIELDS &= "," & (objConf.Campo & "").Trim & "=?"
                                    ValoriFIELDS.Add(CStr(HashPArchSost((objConf.Campo & "").Trim.ToUpper) & ""))
                            End Select
                        End If
                    Next
                End If
                ' The builder is used only to quote column names in the style of the connected
                ' ODBC driver. The quoted name appears in the SET fragment, while strFIELDS keeps
                ' the bare name.
                Dim cb As New OdbcCommandBuilder
                For Each itemdic As DictionaryEntry In HashPArchSost
                    ' strFIELDS starts with a comma, so its first split element is empty. The raw
                    ' key is compared with the upper-cased names, so a key already emitted by the
                    ' configured loop is not written twice.
                    If Not strFIELDS.Split(",").Contains(CStr(itemdic.Key)) Then
                        strFIELDS &= "," & ((itemdic.Key & "").Trim.ToUpper)
                        Dim NomeCampo As String = cb.QuoteIdentifier(CStr(itemdic.Key & "").Trim.ToUpper, DBdata)
                        ' Boolean values become 0/1. Integer and Decimal values are rounded to six
                        ' decimals, and any comma is turned into a dot, so an Italian-culture
                        ' "3,5" is written as 3.5. Anything else is bound as a string parameter.
                        Select Case itemdic.Value.GetType
                            Case GetType(Boolean)
                                strValueFIELDS &= "," & NomeCampo & "=" & Utility.Convert_BooleanToInt(CBool(itemdic.Value))
                            Case GetType(Integer)
                                strValueFIELDS &= "," & NomeCampo & "=" & Math.Round(itemdic.Value, 6).ToString.Replace(",", ".")
                            Case GetType(Decimal)
                                strValueFIELDS &= "," & NomeCampo & "=" & Math.Round(itemdic.Value, 6).ToString.Replace(",", ".")
                            Case Else
                                strValueFIELDS &= "," & NomeCampo & "=?"
                                ValoriFIELDS.Add(CStr(itemdic.Value & ""))
                        End Select
                    End If
                Next
            End If
            ' The audit columns are set from the server clock and the current login. Thirteen "?"
            ' placeholders follow, and the order of the parameters added below must match them
            ' exactly.
            Dim CmStringaAppoggio As String
            CmStringaAppoggio = "UPDATE dt_arch_filt"
            CmStringaAppoggio += " SET PWDATA=CURRENT_TIMESTAMP,"
            CmStringaAppoggio += " PWUTENTE='" & Login.Utente & "',"
            CmStringaAppoggio += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            CmStringaAppoggio += " ELEINTESTATARIO=?,"
            CmStringaAppoggio += " PRODOTTO=?,"
            CmStringaAppoggio += " LOTTO=" & Lotto & ","
            CmStringaAppoggio += " COMMESSA=?,"
            CmStringaAppoggio += " CLIEFATT=?,"
            CmStringaAppoggio += " RIFCLIESPED=?,"
            CmStringaAppoggio += " AGENTE=?,"
            CmStringaAppoggio += " CAPOZONA=?,"
            CmStringaAppoggio += " CONSORZIO=?,"
            CmStringaAppoggio += " ASSOCIAZIONE=?,"
            CmStringaAppoggio += " CAUSALEVENDITATRASPORTO=?,"
            CmStringaAppoggio += " CAUSALEACQUISTORICEZIONE=?,"
            CmStringaAppoggio += " PROTOCOLLO=?,"
            CmStringaAppoggio += " DATAPROTOCOLLO=" & DataProtocollo & ","
            CmStringaAppoggio += " VALUTA=?,"
            ' Example: an Importo of 12.3456789 rounds to 12.345679. A comma-decimal culture
            ' prints that as "12,345679", and the replacement turns it into "12.345679" for the
            ' SQL text.
            CmStringaAppoggio += " IMPORTO=" & Math.Round(Importo, 6).ToString.Replace(",", ".")
            ' Each extra fragment begins with its own comma, so it follows the IMPORTO assignment
            ' directly and comes before the WHERE clause.
            If (strValueFIELDS & "").Trim <> "" Then CmStringaAppoggio += strValueFIELDS
            CmStringaAppoggio += " WHERE CODICEDOCUMENTO=" & CodiceDocumento
            ' ODBC binds parameters by position, not by name. The "?" names are placeholders only,
            ' and the sequence of AddWithValue calls is what matters.
            Dim cm As New OdbcCommand(CmStringaAppoggio, DBdata, DBdataTran)
            cm.Parameters.AddWithValue("?", EleIntestatario & "")
            cm.Parameters.AddWithValue("?", Prodotto & "")
            cm.Parameters.AddWithValue("?", Commessa & "")
            cm.Parameters.AddWithValue("?", ClieFatt & "")
            cm.Parameters.AddWithValue("?", rifClieSped & "")
            cm.Parameters.AddWithValue("?", Agente & "")
            cm.Parameters.AddWithValue("?", Capozona & "")
            cm.Parameters.AddWithValue("?", Consorzio & "")
            cm.Parameters.AddWithValue("?", Associazione & "")
            cm.Parameters.AddWithValue("?", CausaleVenditaTrasporto & "")
            cm.Parameters.AddWithValue("?", CausaleAcquistoRicezione & "")
            cm.Parameters.AddWithValue("?", Protocollo & "")
            cm.Parameters.AddWithValue("?", Valuta & "")
            ' The extra values are added last because their placeholders sit after all the fixed
            ' ones in the SET list.
            For Each ValoreCampo As String In ValoriFIELDS
                cm.Parameters.AddWithValue("?", ValoreCampo)
            Next
            ' Exactly one row must change. A document with no filter row, or with several, makes
            ' the method log the error and return False.
            If cm.ExecuteNonQuery <> 1 Then Throw New Exception("er_update_dt_archiviodocumentale_filtri")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A standalone overload. It opens the company database, runs the transactional overload inside
    ''' a new transaction and commits. On failure it rolls back, and the Finally block closes the
    ''' connection in every case.
    ''' </summary>
    Private Function EliminaFiltriRicercaDocumento(ByVal CodiceDocumento As Integer)
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaFiltriRicercaDocumento(DBdata, DBdataTran, CodiceDocumento) Then Throw New Exception("er_EliminaFiltriRicercaDocumento")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the filter row by CODICEDOCUMENTO inside the caller's transaction. Exactly one
    ''' deleted row is required, so callers check that the row exists first.
    ''' </summary>
    Private Function EliminaFiltriRicercaDocumento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDocumento As Integer)
        Try
            Dim collection As New StringCollection
            collection.Add("CODICEDOCUMENTO=" & CodiceDocumento)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_arch_filt", collection, True) <> 1 Then Throw New Exception("er_delete_dt_archiviodocumentale_filtri")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina un documento dall'archivio, eliminandone performance dati, filtri di ricerca e file.
    ''' </summary>
    ''' <param name="CodiceDocumento">Codice del documento</param>
    Public Function EliminaFile(ByVal CodiceDocumento As Long) As Boolean
        ' Entry point with its own resources. It opens one connection and one transaction on the
        ' company database and another pair on the archive database, then delegates the work to
        ' the overload that takes both transactions.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()
            ' CInt throws an OverflowException for codes outside the Integer range. The exception
            ' is caught, so such a call just logs and returns False.
            If Not EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, CInt(CodiceDocumento)) Then Throw New Exception("er_EliminaFile_" & CodiceDocumento)
            DBdataTran.Commit()
            ' Once committed, the company transaction is cleared. If the archive commit then
            ' fails, the handler skips the rollback that would throw on an already committed
            ' transaction, and only the archive side is rolled back.
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina un documento dall'archivio, eliminandone performance dati, filtri di ricerca e file
    ''' </summary>
    ''' <param name="DBdata">Connessione aperta al DB Dati in cui gestire il record</param>
    ''' <param name="DBdataTran">Transazione corrente</param>
    ''' <param name="CodiceDocumento">Codice del documento</param>
    Public Function EliminaFile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceDocumento As Integer) As Boolean
        ' Works inside the caller's company transaction but opens its own archive connection. The
        ' archive transaction is committed here, while the company transaction stays open for the
        ' caller to commit or roll back.
        Dim DBdata2 As New OdbcConnection
        Dim DBdataTran2 As OdbcTransaction = Nothing
        Try
            DBdata2.ConnectionString = Login.DBArchivioString
            DBdata2.Open()
            DBdataTran2 = DBdata2.BeginTransaction()
            If Not EliminaFile(DBdata, DBdataTran, DBdata2, DBdataTran2, CodiceDocumento) Then Throw New Exception("er_EliminaFile_" & CodiceDocumento)
            DBdataTran2.Commit()
            DBdata2.Close()
            Return True
        Catch ex As Exception
            If DBdataTran2 IsNot Nothing Then DBdataTran2.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata2.State <> ConnectionState.Closed Then DBdata2.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina un documento dall'archivio, eliminandone performance dati, filtri di ricerca e file
    ''' </summary>
    Public Function EliminaFile(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal CodiceDocumento As Integer) As Boolean
        Try

            ' A Codice of zero or less is taken to mean the document was not found.
            Dim DocOri As DocumentProperty = ProprietaDocumento(DBData, DBDataTran, CodiceDocumento)
            If DocOri.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento_" & CodiceDocumento)
            If Not EliminaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, DocOri) Then Throw New Exception("er_EliminaFile_" & CodiceDocumento)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina un documento dall'archivio, eliminandone performance dati, filtri di ricerca e file
    ''' </summary>
    Public Function EliminaFile(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal DocOri As DocumentProperty) As Boolean
        Try


            ' Errore aborts the deletion. Eseguito means the document is under substitutive
            ' archiving: it is only unlinked from its key document, and the method returns True
            ' without deleting anything else. Any other result goes on to the full deletion.
            Dim tmp As TelnoVan.TelnoVan.stResult = CheckDocumentoInArchiviazioneSostitutiva(DBData, DBDataTran, DocOri.Codice)
            If tmp = TelnoVan.TelnoVan.stResult.Errore Then Throw New Exception("er_CheckDocumentoInArchiviazioneSostitutiva_" & DocOri.Codice)
            If tmp = TelnoVan.TelnoVan.stResult.Eseguito Then
                If Not SlegaDocumentoDaChiaveDoc(DBData, DBDataTran, DocOri.Codice) Then Throw New Exception("er_EliminaFile_SlegaDocumentoDaChiaveDoc_" & DocOri.Codice)
                Return True
            End If

            ' USADITTA from the GestioneTicket parameters defaults to True when it is missing or
            ' empty. A value that is not "True"/"False" makes Boolean.Parse throw. EliminaTicket
            ' reports an error by returning non-empty text.
            If DocOri.ChiaveTicket > 0 Then
                Dim dicPar = Utility.GetParameters("GestioneTicket", "", True)
                Dim doc_ditt As Boolean = True
                If dicPar.ContainsKey("USADITTA") AndAlso dicPar("USADITTA") <> "" Then doc_ditt = Boolean.Parse(dicPar("USADITTA"))

                Dim Fun As New FunzioniTicket(Login, doc_ditt)
                Dim Messaggio As String = Fun.EliminaTicket(DBData, DBDataTran, DocOri.ChiaveTicket, DocOri.Codice)
                If CStr(Messaggio & "").Trim <> "" Then Throw New Exception("er_EliminaTicket_" & DocOri.ChiaveTicket & ":" & Messaggio)

            End If

            ' The filter row is deleted only when it exists, because the delete overload fails
            ' unless exactly one row is removed.
            Dim FiltriDoc As FiltriRicercaDocumento = RecuperaFiltriRicercaDocumento(DBData, DBDataTran, DocOri.Codice)
            If FiltriDoc.CodiceDocumento > 0 Then
                If Not EliminaFiltriRicercaDocumento(DBData, DBDataTran, DocOri.Codice) Then Throw New Exception("er_EliminaFiltriRicercaDocumento_" & DocOri.Codice)
            End If
            ' Removes the main dt_arch record. It must be present, otherwise the deletion fails.
            If Not EliminaFile_dati(DBData, DBDataTran, DocOri.Codice) Then Throw New Exception("er_EliminaFile_dati_" & DocOri.Codice)
            ' Content kept in the database is deleted through the archive transaction. For other
            ' storage types a path is built: Assoluto uses File as it is, and Relativo joins it
            ' under RootPath, so "Fatture\doc.pdf" under "D:\Docs" gives
            ' "D:\Docs\Fatture\doc.pdf". Arxivar, and any other value, yields no path.
            If DocOri.TipoPercorso = TipoPercorso.Database Then
                If Not DeleteFileFromDatabase(DBArchivio, DBArchivioTran, DocOri.Codice) Then Throw New Exception("er_DeleteFileFromDatabase_" & DocOri.Codice)
            Else
                Dim filedest As String = ""
                Select Case DocOri.TipoPercorso
                    Case TipoPercorso.Assoluto
                        filedest = DocOri.File
                    Case TipoPercorso.Relativo
                        filedest = Login.RootPath & "\" & DocOri.File
                    Case TipoPercorso.Arxivar
                        filedest = ""
                    Case TipoPercorso.PWArchivio
                        filedest = Login.PWArchivioPath & "\" & DocOri.File
                End Select
                ' A file that is already missing is skipped rather than treated as an error.
                If filedest <> "" AndAlso IO.File.Exists(filedest) Then
                    If Not DeleteFile(filedest) Then Throw New Exception("er_DeleteFile_" & filedest)
                End If
            End If
            ''cancellazione del documento dalla lista in area di invio email 
            Dim filefile As New FunzioniInvioDocumenti(Login)
            ' The document is also removed from the email-sending list and the transit list.
            ' Either step failing aborts the deletion.
            If Not filefile.EliminaListaDocumentiDaAreaDiInvioMail(DBData, DBDataTran, DocOri.Codice, False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & DocOri.Codice)
            If Not filefile.EliminaListaDocumentiDaAreaDiTransito(DBData, DBDataTran, DocOri.Codice, False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & DocOri.Codice)


            ' Documents whose CODICEVERSIONEATT points to the deleted code are repointed to the
            ' highest CODICE among them. Example: deleting 10 when rows 11 and 12 hold '10' sets
            ' both to '12'. A NULL result concatenates to an empty string, and then no update
            ' runs.
            If DocOri.Versione > 0 Then
                Dim sqls As String = "SELECT MAX(CODICE) FROM dt_arch WHERE CODICEVERSIONEATT='" & DocOri.Codice & "'"
                Dim cmd As New OdbcCommand(sqls, DBData, DBDataTran)
                Dim codeVersioneNuova As String = ""
                codeVersioneNuova &= cmd.ExecuteScalar
                If codeVersioneNuova <> "" Then
                    sqls = "UPDATE dt_arch SET CODICEVERSIONEATT='" & codeVersioneNuova & "' WHERE CODICEVERSIONEATT='" & DocOri.Codice & "'"
                    cmd = New OdbcCommand(sqls, DBData, DBDataTran)
                    If cmd.ExecuteNonQuery <= 0 Then Throw New Exception("Er_AggiornaVersioniPrecedenti_" & DocOri.Codice)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the dt_arch row with CODICE equal to codeDoc inside the caller's transaction. A
    ''' result of zero affected rows is treated as a failure.
    ''' </summary>
    Public Function EliminaFile_dati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal codeDoc As Integer) As Boolean
        Try
            Dim sqldoc As String = "DELETE FROM dt_arch WHERE CODICE=" & codeDoc
            Dim cmd As New OdbcCommand(sqldoc, DBData, DBDataTran)
            If cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_dt_arch_" & codeDoc)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
