' Archives sale delivery notes (DDT) into the document store and sets flags on their header rows
' in dt_ddtven_head. Each public operation comes in two overloads. One opens its own ODBC
' connection on Login's company database, plus the archive database where files are involved,
' begins a transaction, calls the overload that takes connection and transaction, then commits or
' rolls back. The inner overload works inside the caller's transaction and reports failure by
' logging and returning False or 0. Archiving reads the header, retires any earlier document,
' saves the new file, sets search filters and flags, queues or states sending, optionally links an
' attachment row and writes the note's addresses.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Math
Imports System.IO
Imports Ionic.Zip

Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTVendita

#Region "Calcolo costi"

    ''' <summary>
    ''' Self-contained version with its own connection and transaction on the company database. It
    ''' returns True only when the inner overload updated the header and the commit succeeded;
    ''' otherwise it logs, rolls back and returns False.
    ''' </summary>
    Public Function AggiornaCalcoloVettore(ByVal KDDT As Integer, ByVal VettoreCalcolato As TelnoVan.TelnoVan.VettoreCalcolato) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The inner overload already logs its own error; throwing here sends control to the
            ' Catch so the transaction is rolled back.
            If AggiornaCalcoloVettore(DBData, DBDataTran, KDDT, VettoreCalcolato) = False Then
                Throw New Exception("er_AggiornaCalcoloVettore_" & KDDT & "_" & VettoreCalcolato)
            End If

            DBDataTran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if opening the connection failed, so the check avoids a
            ' null reference inside the handler.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' Closes the connection when an exception left it open; after a successful path it is
            ' already closed and this does nothing.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Transaction-bound version: writes the carrier-calculated flag and the audit columns
    ''' (timestamp, user, program) on one sale delivery note header without committing. The caller
    ''' owns DBData and DBDataTran and decides commit or rollback from the returned Boolean.
    ''' </summary>
    Public Function AggiornaCalcoloVettore(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KDDT As Integer, ByVal VettoreCalcolato As TelnoVan.TelnoVan.VettoreCalcolato) As Boolean

        Try

            'Solo attivo....
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            Dim strSQL As String = "UPDATE dt_ddtven_head "
            strSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            ' ODBC placeholders are positional, so the two parameters added below must stay in the
            ' same order as these two question marks; their names are ignored.
            strSQL += " PWUTENTE=?,"
            strSQL += " PWPROGRAMMA=?,"
            ' VETTCALC receives the integer produced by Utility.Convert_BooleanToInt, concatenated
            ' into the SQL text rather than passed as a parameter; CHIAVE is concatenated the same
            ' way.
            strSQL += " VETTCALC=" & Utility.Convert_BooleanToInt(VettoreCalcolato)
            strSQL += " WHERE CHIAVE=" & KDDT

            Dim DBCmd As OdbcCommand = New OdbcCommand(strSQL, DBData, DBDataTran)
            ' A Nothing user or program name is sent as an empty string instead of a null
            ' parameter.
            DBCmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DBCmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

            ' Exactly one header must match the key; zero rows (unknown key) or more than one
            ' counts as failure, and the caller then rolls back.
            If DBCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AggiornaCalcoloVettore_" & KDDT)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Archiviazione DDT Vendita"

    ''' <summary>
    ''' Self-contained archive: opens the company and archive databases, each with its own
    ''' transaction, and runs the transaction-bound overload. It commits both only when that
    ''' overload returns a positive file key; any failure logs, rolls back both and returns 0.
    ''' </summary>
    Public Function ArchiviaDocDDTVendita(ByVal ChiaveDDT As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsInAreaTransitoInvioMail As Boolean, _
                                          ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String) As Integer

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            Dim ChiaveInseritaFile As Integer = ArchiviaDocDDTVendita(DBData, _
                                                                      DBDataTran, _
                                                                      DBArchivio, _
                                                                      DBArchivioTran, _
                                                                      ChiaveDDT, _
                                                                      IndirizzoFileTemporaneo, _
                                                                      InsInAreaTransitoInvioMail, _
                                                                      InsertAllegato, _
                                                                      OriginalUploadedFile)

            ' The inner overload returns 0 on any failure, so a non-positive key means nothing may
            ' be committed.
            If ChiaveInseritaFile <= 0 Then
                Throw New Exception("er_ArchiviaDocDDTVendita")
            End If

            DBDataTran.Commit()
            ' Clearing the reference after the company commit keeps the Catch from rolling back an
            ' already committed transaction if the archive commit then fails.
            DBDataTran = Nothing
            DBArchivioTran.Commit()

            DBData.Close()
            DBArchivio.Close()

            Return ChiaveInseritaFile

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Only transactions still pending are rolled back; either may be Nothing if the
            ' failure happened before it was begun.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Return 0
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Transaction-bound archive of one sale delivery note. It retires any existing document for
    ''' the note and stores the temporary file as a new document version. It then updates everything
    ''' tied to that document on both databases. Returns the new document key (&gt;0), or 0 after
    ''' logging; commits nothing.
    ''' </summary>
    Public Function ArchiviaDocDDTVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveDDT As String, _
                                          ByVal IndirizzoFileTemporaneo As String, ByVal InsInAreaTransitoInvioMail As Boolean, ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String) As Integer

        'Ritorno >0 --> Chiave inserita documento per richiamo file se necessario   

        Try

            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            Dim FunzioniDocumentoEInvio As New FunzioniInvioDocumenti(Login)

            ' ChiaveDDT arrives as text and is converted with CInt; non-numeric text throws and
            ' the method returns 0.
            Dim TestataDDTVendita As TestataDDTVendita = RecuperaTestataDDTVendita(DBdata, DBdataTran, CInt(ChiaveDDT))
            If TestataDDTVendita.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTVendita")
            End If

            ' Looks up the document already archived for this header under type "DDTVENDITA"; a
            ' Codice of 0 or less means none exists yet.
            Dim DocProperty As FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, TestataDDTVendita.Chiave, "DDTVENDITA")
            If DocProperty.Codice > 0 Then
                ' A document at version -1 is removed outright through EliminaFile. Any other
                ' existing version is kept but withdrawn from the mail send area and from the
                ' transit area.
                If DocProperty.Versione = -1 Then
                    If Not FunzioniDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DocProperty) Then Throw New Exception("er_EliminaFile_" & DocProperty.Codice)
                Else
                    If Not FunzioniDocumentoEInvio.EliminaListaDocumentiDaAreaDiInvioMail(DBdata, DBdataTran, DocProperty.Codice, False) Then
                        Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & DocProperty.Codice)
                    End If
                    If Not FunzioniDocumentoEInvio.EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, DocProperty.Codice, False) Then
                        Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & DocProperty.Codice)
                    End If
                End If
            End If

            'Setto le variabili per il nuovo file da salvare
            Dim NuovaVersione As Integer = 0
            ' Version numbering: no previous document gives 0; an existing version 2 gives 3; a
            ' removed version -1 gives 0 again.
            If DocProperty.Codice > 0 Then NuovaVersione = DocProperty.Versione + 1

            Dim strNomeFileSuDisco As String = ""
            Dim TipoFileDocumento As String = ""
            strNomeFileSuDisco = "DDT_" & TestataDDTVendita.NumeroDDT

            ' Version 0 gets no suffix: for note 300/A the base is "DDT_300/A", and version 3
            ' becomes "DDT_300/A_3". The name passes through Utility.ValidateString before saving.
            If NuovaVersione > 0 Then strNomeFileSuDisco = strNomeFileSuDisco & "_" & NuovaVersione

            ' For an uploaded attachment the extension is everything after the last dot of the
            ' original name, e.g. "scan.v2.jpg" gives "jpg". A name with no dot makes LastIndexOf
            ' return -1, so the whole name is taken as the extension. Otherwise the file is named
            ' as a PDF.
            If InsertAllegato AndAlso If(OriginalUploadedFile, "") <> "" Then
                'Ricavare estensione dal file originale
                TipoFileDocumento = OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf(".") + 1, OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".") - 1)
                strNomeFileSuDisco = strNomeFileSuDisco & "." & TipoFileDocumento
            Else
                'Scrivere del .pdf quindi
                TipoFileDocumento = "pdf"
                strNomeFileSuDisco = strNomeFileSuDisco & ".pdf"
            End If

            'TitoloDocumento
            Dim TitoloDDT As String = ""
            ' The title is Italian when no language is set or it is "IT" in any letter case, and
            ' English for every other language. DataDDT must be in yyyyMMdd form: "20100120"
            ' becomes "20/01/2010". Any other form makes ParseExact throw and the archive fails.
            If Login.Lingua Is Nothing OrElse Login.Lingua.ToUpper = "IT" Then
                'Italiano
                TitoloDDT = "DDT " & _
                            TestataDDTVendita.NumeroDDT & _
                            " del " & _
                            Date.ParseExact(TestataDDTVendita.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                'Inglese (es. Delivery note 300/A date 20/01/2010)
                TitoloDDT = "Delivery note " & _
                            TestataDDTVendita.NumeroDDT & _
                            " date " & _
                            Date.ParseExact(TestataDDTVendita.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If

            'Recupero il tipo doc dall'impostazione causale
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)

            ' The note's sale reason must exist. Its code and type select the document type for
            ' "DDTVEN", and an empty result stops the archive.
            Dim CausaleVendita As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, TestataDDTVendita.Causale)

            If CausaleVendita.Codice = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & TestataDDTVendita.Causale)
            End If

            Dim TipoDocumentoDDT As String = FunzioniDocumentale.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "DDTVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CStr(CausaleVendita.TipoCausale), CausaleVendita.Codice)
            If TipoDocumentoDDT Is Nothing OrElse TipoDocumentoDDT = "" Then Throw New Exception("Er_RecuperaTipoDoc_DaCausale_DDTVEN_" & TestataDDTVendita.Causale)

            Dim TipoDocumento As String = "DDTVENDITA"

            ' SalvaFile receives both connections and both transactions, so the file record and
            ' the archive content are written inside the same pending transactions. A key of 0 or
            ' less is a failure.
            Dim ChiaveInseritaFile As Integer = FunzioniDocumentale.SalvaFile(DBdata, _
                                                                              DBdataTran, _
                                                                              DBArchivio, _
                                                                              DBArchivioTran, _
                                                                              Utility.ValidateString(strNomeFileSuDisco, TelnoVan.TelnoVan.MatchType.File), _
                                                                              IndirizzoFileTemporaneo, _
                                                                              TestataDDTVendita.Chiave, _
                                                                              TitoloDDT, _
                                                                              TipoDocumentoDDT, _
                                                                              TestataDDTVendita.NumeroDDT, _
                                                                              TipoDocumento, _
                                                                              TestataDDTVendita.Chiave, _
                                                                              Login.Utente, _
                                                                              NuovaVersione, _
                                                                              "pdf", _
                                                                              TestataDDTVendita.DataDDT, _
                                                                              FunzioniDocumentale.TipoPercorso.PWArchivio, , TestataDDTVendita.IntestatarioOriginale)
            If ChiaveInseritaFile <= 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            ' Registers search filters for the new document from the header: the original holder,
            ' the billing customer and the reason code. The blank positions leave those optional
            ' arguments at their defaults.
            If Not FunzioniDocumentale.SettaFiltriRicercaDocumento(DBdata, _
                                                                   DBdataTran, _
                                                                   ChiaveInseritaFile, _
                                                                   TestataDDTVendita.IntestatarioOriginale, _
                                                                   , _
                                                                   , _
                                                                   , _
                                                                   TestataDDTVendita.ClienteFatturazione, TestataDDTVendita.IntestatarioOriginale, , , , , _
                                                                   TestataDDTVendita.Causale) Then
                Throw New Exception("er_SettaFiltriRicercaDocumento")
            End If

            ' Only a later version (1 or more) has predecessors to mark obsolete; the new document
            ' key is passed alongside the header key.
            If NuovaVersione > 0 Then
                If Not FunzioniDocumentale.SettaObsoletoXNewVersione(DBdata, _
                                                                     DBdataTran, _
                                                                     TipoDocumento, _
                                                                     TestataDDTVendita.Chiave, _
                                                                     ChiaveInseritaFile) Then
                    Throw New Exception("er_SettaObsoletoXNewVersione_" & ChiaveInseritaFile)
                End If
            End If

            ' Sets the header's printed flag to true whenever the version is not negative, which
            ' includes a first archive at version 0.
            If NuovaVersione > -1 Then
                If Not SettaFlagStampatoTestataDDTVendita(DBdata, _
                                                          DBdataTran, _
                                                          CInt(ChiaveDDT), True) Then
                    Throw New Exception("er_SettaFlagStampatoTestataDDTVendita")
                End If
            End If

            ' Either the new document is placed in the transit area, or its send state is computed
            ' from stored data and written on it.
            If InsInAreaTransitoInvioMail Then
                If Not FunzioniDocumentoEInvio.InserisciInDocumentiInAreaDiTransito(DBdata, _
                                                                                    DBdataTran, _
                                                                                    ChiaveInseritaFile) Then
                    Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
                End If
            Else
                'Una nuova versione solo perchè stiamo allestendo e non è ancora stato scaricato dall'agente e il documento precedente era già stata CARICATO e inviato...
                If NuovaVersione > -1 Then
                    Dim StatoInvioDocumento As FunzioniDocumentale.StatoInvioDocumento = FunzioniDocumentale.CalcolaStatoInvioDocumento(DBdata, DBdataTran, ChiaveInseritaFile)
                    If Not FunzioniDocumentale.SettaStatoInvioDocumento(DBdata, _
                                                                        DBdataTran, _
                                                                        ChiaveInseritaFile, _
                                                                        StatoInvioDocumento) Then
                        Throw New Exception("er_SettaStatoInvioDocumento")
                    End If
                End If
            End If

            'associo il documento alla riga allegato
            If InsertAllegato Then
                ' Links the stored document to the header as an attachment row; a result of 0 or
                ' less fails the whole archive.
                If InserisciRigaAllegato(DBdata, _
                                         DBdataTran, _
                                         TestataDDTVendita.Chiave, _
                                         ChiaveInseritaFile, _
                                         TitoloDDT, _
                                         "DDTVENDITA") <= 0 Then
                    Throw New Exception("er_InserisciRigaAllegato")
                End If
            End If

            ' Writes the note's addresses: updates them when rows already exist for the header,
            ' inserts them otherwise.
            If ControllaPresenzaIndirizzo(DBdata, DBdataTran, TestataDDTVendita.Chiave) Then
                If Not ModificaIndirizziDDTVendita(DBdata, DBdataTran, TestataDDTVendita.Chiave) Then
                    Throw New Exception("er_modificaindirizziddtvendita_" & TestataDDTVendita.Chiave)
                End If
            Else
                If Not InserisciIndirizziDDTVendita(DBdata, DBdataTran, TestataDDTVendita.Chiave) Then
                    Throw New Exception("er_InserisciIndirizzi_" & TestataDDTVendita.Chiave)
                End If
            End If

            Return ChiaveInseritaFile

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Self-contained version that sets the printed flag in its own transaction; on any failure it
    ''' rolls back, logs and returns False.
    ''' </summary>
    Public Function SettaFlagStampatoTestataDDTVendita(ByVal ChiaveDDT As Integer, ByVal NewStato As Boolean) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not SettaFlagStampatoTestataDDTVendita(DBData, DBDataTran, ChiaveDDT, NewStato) Then
                Throw New Exception("er_SettaFlagStampatoTestataDDTVendita")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            ' Here the rollback runs before logging, the reverse of the other wrappers; the result
            ' is the same.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sets STAMPATO on the one header with the given key, sending the value as the lower-case text
    ''' "true" or "false". Utility.SetFlag must report exactly one affected row, otherwise the
    ''' method returns False.
    ''' </summary>
    Public Function SettaFlagStampatoTestataDDTVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal NewStato As Boolean) As Boolean

        Try

            Dim strRiferimento As New StringCollection
            strRiferimento.Add("CHIAVE=" & ChiaveDDT)

            If Utility.SetFlag(DBdata, DBdataTran, "dt_ddtven_head", NewStato.ToString.ToLower, "STAMPATO", strRiferimento) <> 1 Then
                Throw New Exception("er_SetFlag")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Self-contained version that sets the sent-to-carrier document flag in its own transaction.
    ''' </summary>
    Public Function SettaFlagInviatoDocVettore(ByVal ChiaveDDT As Integer, ByVal NewStato As Boolean) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not SettaFlagInviatoDocVettore(DBData, DBDataTran, ChiaveDDT, NewStato) Then
                Throw New Exception("er_SettaFlagInviatoDocVettore")
            End If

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
    ''' Works like the printed flag, but INVIATODOCVETTORE receives the Boolean itself rather than
    ''' its lower-case text; again exactly one row must be affected.
    ''' </summary>
    Public Function SettaFlagInviatoDocVettore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal NewStato As Boolean) As Boolean

        Try

            Dim strRiferimento As New StringCollection
            strRiferimento.Add("CHIAVE=" & ChiaveDDT)

            If Utility.SetFlag(DBdata, DBdataTran, "dt_ddtven_head", NewStato, "INVIATODOCVETTORE", strRiferimento) <> 1 Then
                Throw New Exception("er_SetFlag")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes a sale delivery note through the transaction-bound overload, passing
    ''' IfRiapriAllestimento through unchanged. It uses three connections: company and archive, each
    ''' with a transaction, plus a second company connection with no transaction.
    ''' </summary>
    Public Function EliminaDDTVendita(ByVal ChiaveDDT As Integer, ByVal IfRiapriAllestimento As Boolean) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Dim DBDataSottoScorta As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' This extra connection is opened without a transaction, so its work is not covered by
            ' the rollbacks below. It is passed to the inner overload as its first argument.
            DBDataSottoScorta.ConnectionString = Login.DBAziendaString
            DBDataSottoScorta.Open()

            If Not EliminaDDTVendita(DBDataSottoScorta, _
                                     DBData, _
                                     DBDataTran, _
                                     DBArchivio, _
                                     DBArchivioTran, _
                                     ChiaveDDT, _
                                     IfRiapriAllestimento) Then
                Throw New Exception("er_EliminaDDTVendita")
            End If

            ' The company transaction commits first and is then cleared, so a failure in the
            ' archive commit rolls back only the archive work.
            DBDataTran.Commit()
            DBDataTran = Nothing
            DBData.Close()

            DBArchivioTran.Commit()
            DBArchivio.Close()

            DBDataSottoScorta.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()

            ' Each of the three connections is closed here if an exception left it open.
            If DBDataSottoScorta.State <> ConnectionState.Closed Then DBDataSottoScorta.Close()
        End Try

    End Function

#End Region

End Class
