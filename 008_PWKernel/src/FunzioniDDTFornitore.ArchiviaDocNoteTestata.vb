' Supplier delivery note (DDT) header operations: recomputing invoicing progress and the invoiced
' total from the note's lines, archiving a printed or uploaded document for the note with
' versioning, setting the picking progress flag, and reading, adding and editing header notes.
' Most operations come as a pair. The public overload without a connection opens the company
' database (and, for archiving, the archive database), begins a transaction, calls the overload
' that takes connection and transaction, then commits, or rolls back if anything threw. The inner
' overloads log errors and return False, 0 or Nothing instead of throwing, so each wrapper turns a
' failure result into an exception to reach its rollback. All of them share the Login object for
' connection strings, user name and language.
Imports System.Data.Odbc

Partial Public Class FunzioniDDTFornitore


    ''' <summary>
    ''' Works inside the caller's transaction and never commits or rolls back. It loads the note's
    ''' lines, updates dt_ddtfor_head with the billing state and total, then pushes per-commessa
    ''' invoiced amounts to FunzioniCommessa. On any failure it logs and returns False, leaving the
    ''' writes already done for the caller to roll back.
    ''' </summary>
    Public Function AggiornaAvanzamentoFatturazioneTestataDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean
        Try
            Dim TotaleFatturato As Double = 0
            Dim RigheParziali As Integer = 0
            Dim RigheDaNonFatturare As Integer = 0
            Dim RigheCompleate As Integer = 0
            ' Keyed by commessa code; each value is the running sum of ValoreFatturato for the
            ' counted lines carrying that code.
            Dim TotaleRicavoPerCommessa As Hashtable = New Hashtable

            'recupero le righe del ddt
            Dim righeDDT As ArrayList = RecuperaRigheDDTFornitore(DBdata, DBdataTran, ChiaveDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, True, "", "", "", "")
            'verifico lo stato delle righe
            For Each Riga As RigaDDT In righeDDT
                ' Only Normale and Forfettaria lines count; lines of any other type affect neither
                ' the total, the state nor the per-commessa sums.
                If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale OrElse _
                    Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Forfettaria Then

                    TotaleFatturato += Riga.ValoreFatturato
                    ' A counted line whose progress is none of these three values still adds to
                    ' the total, but it does not change any counter.
                    Select Case Riga.AvanzamentoFatturazione
                        Case AvanzamentoDDTFornitore.Completata
                            RigheCompleate += 1
                        Case AvanzamentoDDTFornitore.Parziale
                            RigheParziali += 1
                        Case AvanzamentoDDTFornitore.NonIniziata
                            RigheDaNonFatturare += 1
                    End Select

                    'carico l'importo totale fatturato per commessa
                    If (Riga.CodiceCommessa & "").Trim <> "" Then
                        ' Keys are the untrimmed codes, and string keys in a default Hashtable
                        ' match exactly, so codes differing in case or spacing become separate
                        ' entries.
                        If TotaleRicavoPerCommessa.ContainsKey(Riga.CodiceCommessa) Then
                            TotaleRicavoPerCommessa(Riga.CodiceCommessa) += Riga.ValoreFatturato
                        Else
                            TotaleRicavoPerCommessa.Add(Riga.CodiceCommessa, Riga.ValoreFatturato)
                        End If
                    End If
                End If
            Next

            'definisco l'esito della fatturazione
            Dim AvanzamentoFatturazione As AvanzamentoDDTFornitore = AvanzamentoDDTFornitore.Completata
            ' Decision table: 3 complete, 0 partial, 0 not started gives C; 0, 0, 2 gives N; no
            ' counted lines at all (0, 0, 0) also gives N; any mix, e.g. 2 complete and 1 not
            ' started, or only partial lines, gives P.
            If RigheCompleate > 0 AndAlso RigheParziali = 0 AndAlso RigheDaNonFatturare = 0 Then
                AvanzamentoFatturazione = AvanzamentoDDTFornitore.Completata
            ElseIf RigheCompleate = 0 AndAlso RigheParziali = 0 AndAlso RigheDaNonFatturare > 0 Then
                AvanzamentoFatturazione = AvanzamentoDDTFornitore.NonIniziata
            ElseIf RigheCompleate = 0 AndAlso RigheParziali = 0 AndAlso RigheDaNonFatturare = 0 Then
                AvanzamentoFatturazione = AvanzamentoDDTFornitore.NonIniziata
            Else
                AvanzamentoFatturazione = AvanzamentoDDTFornitore.Parziale
            End If

            'aggiorno l'esito della fatturazione
            Dim SQL As String = "UPDATE dt_ddtfor_head"
            ' PWDATA comes from the database clock, while user and program are bound as positional
            ' ODBC "?" markers. ODBC ignores parameter names, so the two AddWithValue calls below
            ' must stay in this same order.
            SQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE=?,"
            SQL &= " PWPROGRAMMA=?,"
            ' The state always holds one of these three values, so the SET list always gets this
            ' column and its trailing comma before TOTALEFATTURATO.
            Select Case AvanzamentoFatturazione
                Case AvanzamentoDDTFornitore.Completata
                    SQL &= " AVANZAMENTOFATTURAZIONE='C',"

                Case AvanzamentoDDTFornitore.Parziale
                    SQL &= " AVANZAMENTOFATTURAZIONE='P',"

                Case AvanzamentoDDTFornitore.NonIniziata
                    SQL &= " AVANZAMENTOFATTURAZIONE='N',"

            End Select
            ' The total is rounded to 4 decimals and formatted with the current culture, so a
            ' comma decimal separator is swapped for a dot to make a valid SQL literal. For
            ' example, 1234.56789 rounds to 1234.5679, which prints as "1234,5679" under Italian
            ' settings and is sent as "1234.5679".
            SQL &= " TOTALEFATTURATO=" & (Math.Round(TotaleFatturato, 4)).ToString.Replace(",", ".")
            SQL &= " WHERE CHIAVE=" & ChiaveDDT

            Dim Comando As New OdbcCommand(SQL, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Dim Aggiornate As Integer = Comando.ExecuteNonQuery()
            ' Exactly one header row must match the key; zero or several rows raise an error, so
            ' the method returns False.
            If Aggiornate <> 1 Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataDDTFornitore")

            'verifico e se necessario aggiorno il tabellone del Ricavo/Costo per commessa di ogni commessa presente in tabella
            If TotaleRicavoPerCommessa.Count > 0 Then
                Dim GestioneCommessa As New FunzioniCommessa(Login)
                For Each Chiave As DictionaryEntry In TotaleRicavoPerCommessa
                    ' For each commessa this passes the DDT key, the DDTFornitore key type, the
                    ' commessa code and its summed invoiced amount as the Fatturato cost. The
                    ' first failure stops the loop.
                    If Not GestioneCommessa.AggiornaTotaleCostiPerCommessa(DBdata, DBdataTran, ChiaveDDT, FunzioniCommessa.TipoChiaveTotaleCostiPerCommessa.DDTFornitore, Chiave.Key, FunzioniCommessa.TipoCostoTotaleCostiPerCommessa.Fatturato, Chiave.Value) Then
                        Throw New Exception("er_AggiornaTotaleCostiPerCommessa")
                    End If
                Next
            End If


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs one archive operation across two databases, each with its own transaction, and returns
    ''' the new document code, or 0 on failure.
    ''' </summary>
    Public Function ArchiviaDocDDTFornitore(ByVal ChiaveDDT As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            'apro le connessioni
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' The inner overload returns the saved document's code; a value of 0 or below means it
            ' failed and has already logged the error.
            Dim ChiavePnt As Integer = ArchiviaDocDDTFornitore(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveDDT, IndirizzoFileTemporaneo, InsertAllegato, OriginalUploadedFile)
            If ChiavePnt <= 0 Then Throw New Exception("er_ArchiviaDocOrdineAcquisto")

            'committo la transazione
            DBdataTran.Commit()
            ' Clearing the reference after the company commit keeps the catch from rolling back an
            ' already committed transaction. If the archive commit then throws, only the archive
            ' transaction is rolled back and the company changes stay committed.
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()
            Return ChiavePnt
        Catch ex As Exception
            ' Each transaction is rolled back only if it was started, which covers failures while
            ' opening either connection.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            ' Closes whatever is still open on every path; after the normal closes above, both
            ' states are Closed and nothing is done twice.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sequence: load the header; handle any previously archived document; pick the next version;
    ''' build the file name, extension and localized description; resolve the document type from the
    ''' purchase causale. It then saves the file into the archive, sets search indexes, retires
    ''' older versions and marks the note as printed. When an attachment was uploaded, it also
    ''' records an attachment row. It returns the new document code, or 0 after logging.
    ''' </summary>
    Public Function ArchiviaDocDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String) As Integer
        Try
            Dim FunzioniInterneDocumentale As New FunzioniDocumentale(Login)
            Dim GestioneInvioDocumenti As New FunzioniInvioDocumenti(Login)


            'PRELEVO I DATI DEL NUOVO DDT
            Dim DatiDDT As TestataDDTFornitore = RecuperaTestataDDTFornitore(DBdata, DBdataTran, CInt(ChiaveDDT))
            ' A key of 0 or below means no header was found. CInt also throws on a non-numeric key
            ' string, which ends in the catch and returns 0.
            If DatiDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTFornitore")

            'SE ESISTE UN DOCUMENTO PRECEDENTEMENTE ARCHIVIATO ELIMINO IL VECCHIO FILE
            Dim DocAttuale As FunzioniDocumentale.DocumentProperty = FunzioniInterneDocumentale.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, DatiDDT.Chiave, "DDTFORNITORE")
            ' A code above 0 means a document is already archived for this DDT under the
            ' DDTFORNITORE tag.
            If DocAttuale.Codice > 0 Then
                ' A stored version of -1 has its file deleted through both connections. Any other
                ' version keeps its file, but the document is removed from the mail sending area
                ' and from the transit area.
                If DocAttuale.Versione = -1 Then
                    If Not FunzioniInterneDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DocAttuale) Then Throw New Exception("er_EliminaFile_" & DocAttuale.Codice)
                Else
                    If Not GestioneInvioDocumenti.EliminaListaDocumentiDaAreaDiInvioMail(DBdata, DBdataTran, DocAttuale.Codice, False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & DocAttuale.Codice)

                    'Elimino tutte le righe relative al documento archiviato e lo ritorno in area documenti all'importazione
                    If Not GestioneInvioDocumenti.EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, DocAttuale.Codice, False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & DocAttuale.Codice)
                End If
            End If

            'DETERMINO LA NUOVA VERSIONE
            Dim NuovaVersione As Integer = 0
            If DocAttuale.Codice > 0 Then
                ' Examples: a prior version of -1 gives 0, so the name gets no suffix; a prior
                ' version of 0 gives 1; 2 gives 3. When no previous document exists, the version
                ' is 0.
                NuovaVersione = DocAttuale.Versione + 1
            Else
                NuovaVersione = 0
            End If

            'COMPONGO IL NOME DEL FILE
            Dim Extension As String = ""
            Dim NomeFile As String = ""


            Dim ClasseCausale As New FunzioniAnagrafiche(Login)
            Dim Causale As FunzioniAnagrafiche.CausaleAcquisto = ClasseCausale.RecuperaCausaleAcquisto(DBdata, DBdataTran, DatiDDT.Causale)
            If Causale.Codice = "" Then Throw New Exception("Er_Causale_" & DatiDDT.Causale)

            ' Receipts from a customer and customer returns get the DDTC_ prefix; every other
            ' causale type gets DDTF_.
            If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente OrElse Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente Then
                NomeFile = "DDTC_" & DatiDDT.NumeroDDT
            Else
                NomeFile = "DDTF_" & DatiDDT.NumeroDDT
            End If

            'Modifica apportata inserimento del numero di revisione
            If NuovaVersione > 0 Then
                ' For example, note number 125 at version 2 becomes "DDTF_125_2" before the
                ' extension is added.
                NomeFile = NomeFile & "_" & NuovaVersione
            End If

            'determino l'estensione
            If InsertAllegato = True AndAlso OriginalUploadedFile <> "" Then
                ' The extension is the text after the last dot of the uploaded name, e.g.
                ' "scan.final.JPG" gives "JPG". If there is no dot, LastIndexOf returns -1 and the
                ' whole name becomes the extension.
                Extension = OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf(".") + 1, OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".") - 1)
                NomeFile = NomeFile & "." & Extension
            Else
                ' Without an uploaded attachment the archived file is taken to be a generated PDF.
                Extension = "pdf"
                NomeFile = NomeFile & ".pdf"
            End If

            'COMPONGO LA DESCRIZIONE--------------------------
            Dim Descrizione As String = ""
            ' Only a language code of IT (in any case) gets Italian text; every other language
            ' gets English. DataDDT must be in yyyyMMdd form and is shown as dd/MM/yyyy; a value
            ' that does not parse throws, and the method returns 0.
            If Login.Lingua.ToUpper = "IT" Then

                If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente OrElse Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente Then
                    Descrizione = "DDT Cliente " & DatiDDT.NumeroDDT & " del " & Date.ParseExact(DatiDDT.DataDDT, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                Else
                    Descrizione = "DDT Fornitore " & DatiDDT.NumeroDDT & " del " & Date.ParseExact(DatiDDT.DataDDT, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
            Else

                If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente OrElse Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente Then
                    Descrizione = "Customer delivery note " & DatiDDT.NumeroDDT & " date " & Date.ParseExact(DatiDDT.DataDDT, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                Else
                    Descrizione = "Supplier delivery note " & DatiDDT.NumeroDDT & " date " & Date.ParseExact(DatiDDT.DataDDT, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                End If
            End If


            'DETERMINO IL TIPO DI DOCUMENTO
            Dim TipoDocumentoDDTFornitore As String = FunzioniInterneDocumentale.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "DDTFOR", FunzioniAnagrafiche.TipoCausale.Acquisto, Causale.TipoCausale, Causale.Codice)
            ' An unresolved type (Nothing or empty) for this causale aborts the archive before any
            ' file is saved.
            If TipoDocumentoDDTFornitore Is Nothing OrElse TipoDocumentoDDTFornitore = "" Then
                Throw New Exception("Er_RecuperaTipoDoc_DaCausale_DDTFOR_" & Causale.Codice)
            End If

            'SALVO IL FILE--------------------------------------------------------------------------------
            Dim CodiceDocumento As Integer = FunzioniInterneDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Utility.ValidateString(NomeFile, TelnoVan.TelnoVan.MatchType.NoS), IndirizzoFileTemporaneo, DatiDDT.Chiave, Descrizione, TipoDocumentoDDTFornitore, DatiDDT.NumeroDDT, "DDTFORNITORE", DatiDDT.Chiave, Login.Utente, NuovaVersione, Extension, DatiDDT.DataDDT, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, DatiDDT.Fornitore, 0)
            If CodiceDocumento <= 0 Then Throw New Exception("er_SalvaFile")

            'SETTO GLI INDICI ASSOCIATI AL FILE
            If Not FunzioniInterneDocumentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, CodiceDocumento, DatiDDT.Fornitore, "", 0, "", "", "", "", "", "", "", "", DatiDDT.Causale, "", 0, "", 0, Nothing) Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            ' From version 1 upward, earlier documents of this DDT are marked obsolete so that the
            ' new code is the current one.
            If NuovaVersione > 0 Then
                If Not FunzioniInterneDocumentale.SettaObsoletoXNewVersione(DBdata, DBdataTran, "DDTFORNITORE", DatiDDT.Chiave, CodiceDocumento) Then Throw New Exception("er_SettaObsoletoXNewVersione_" & CodiceDocumento)
            End If

            'SE SI TRATTA DELLA STAMPA DEL FILE
            If NuovaVersione > -1 Then
                'setta il ddt come gia stampato
                If Not SettaFlagStampatoTestataDDTFornitore(DBdata, DBdataTran, CInt(ChiaveDDT), True) Then Throw New Exception("er_SettaFlagStampatoTestataDDTFornitore")
            End If

            'SE DEVO CARICARE L'IMMAGINE TRACCO IL FATTO CHE CONTIENE L'ALLEGATO
            If InsertAllegato = True Then
                ' The attachment row links the DDT key to the new document code and description; a
                ' key of 0 or below counts as failure.
                Dim ChiaveAllegato As Integer = InserisciRigaAllegato(DBdata, DBdataTran, DatiDDT.Chiave, CodiceDocumento, Descrizione, "DDTFORNITORE")
                If ChiaveAllegato <= 0 Then Throw New Exception("er_InserisciRigaAllegato")
            End If

            ' Returned to the wrapper, which commits both transactions only when this value is
            ' above 0.
            Return CodiceDocumento
        Catch ex As Exception
            ' Errors are logged and 0 is returned; rolling back the file and row changes is left
            ' to whoever owns the transactions.
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Sets the picking progress of one note in its own company transaction, committing only if
    ''' exactly one header row was updated.
    ''' </summary>
    Public Function SettaAvanzamentoPrelievoDDTFornitore(ByVal ChiaveDDT As Integer, ByVal StatoPrev As FunzioniMagazzino.AvanzPrelievo) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not SettaAvanzamentoPrelievoDDTFornitore(DBdata, DBdataTran, ChiaveDDT, StatoPrev) Then Throw New Exception("er_SettaAvanzamentoPrelievoDDTFornitore_" & ChiaveDDT)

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

    Public Function SettaAvanzamentoPrelievoDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal StatoPrev As FunzioniMagazzino.AvanzPrelievo) As Boolean
        Try
            Dim Filter As New Specialized.StringCollection
            ' A single equality condition built from the integer key, so only that header can
            ' match.
            Filter.Add("CHIAVE=" & ChiaveDDT)

            ' Utility.SetFlag writes StatoPrev into AVANZPRELIEVO of dt_ddtfor_head for the rows
            ' matching the filter. Any row count other than 1 is treated as a failure.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ddtfor_head", StatoPrev, "AVANZPRELIEVO", Filter) <> 1 Then Throw New Exception("er_SettaAvanzamentoPrelievoDDTFornitore_" & ChiaveDDT)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection with no transaction and returns Nothing on failure. Callers must
    ''' therefore tell Nothing apart from an empty list.
    ''' </summary>
    Public Function RecuperaNoteTestataDDTFornitore(ByVal ChiaveDDT As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim NoteSaved As ArrayList = RecuperaNoteTestataDDTFornitore(DBdata, Nothing, ChiaveDDT, ModalitaRestituzione, NoteDaRecuperare)

            DBdata.Close()

            Return NoteSaved
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction; by default it returns all notes as
    ''' Html.
    ''' </summary>
    Public Function RecuperaNoteTestataDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveDDT As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList

        Try
            Dim NoteSaved As ArrayList = RecuperaNoteTestataDDTFornitore(DBdata, Nothing, ChiaveDDT, ModalitaRestituzione, NoteDaRecuperare)
            Return NoteSaved
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the filter for the notes of one DDT in dt_ddtfor_head_note and delegates the read and
    ''' formatting to FunzioniCommenti.PrelevaNote, inside the given transaction if there is one.
    ''' </summary>
    Public Function RecuperaNoteTestataDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
        Try
            'dichiaro la classe dei commenti
            Dim GestioneCommenti As New FunzioniCommenti(Login)

            'PRELEVO LE NOTE
            Dim FiltriPerNote As New System.Collections.Specialized.StringCollection
            FiltriPerNote.Add("CHIAVEDDT=" & (ChiaveDDT))
            ' Normali excludes commercial notes and Commerciali keeps only them, both by comparing
            ' TIPONOTA with that enum's numeric value. Tutte, or any other value, adds no type
            ' condition.
            Select Case NoteDaRecuperare
                Case FunzioniCommenti.NoteDaRecuperare.Normali
                    FiltriPerNote.Add("TIPONOTA<>" & FunzioniCommenti.TipoNota.Commerciale)
                Case FunzioniCommenti.NoteDaRecuperare.Commerciali
                    FiltriPerNote.Add("TIPONOTA=" & FunzioniCommenti.TipoNota.Commerciale)
            End Select

            Dim FiltriDaNonPrelevarePerNote As New System.Collections.Specialized.StringCollection
            FiltriDaNonPrelevarePerNote.Add("CHIAVEDDT")
            FiltriDaNonPrelevarePerNote.Add("POSIZIONE")
            FiltriDaNonPrelevarePerNote.Add("TIPONOTA")
            FiltriDaNonPrelevarePerNote.Add("ARGOMENTONOTA")
            FiltriDaNonPrelevarePerNote.Add("DATACREAZIONE")
            FiltriDaNonPrelevarePerNote.Add("UTENTECREAZIONE")
            FiltriDaNonPrelevarePerNote.Add("DATASCADENZA")
            ' This list also names the DDT column, which the single-note read below leaves out of
            ' its own list.
            FiltriDaNonPrelevarePerNote.Add("DDT")

            Dim NoteSaved As ArrayList = GestioneCommenti.PrelevaNote(DBdata, DBdataTran, "dt_ddtfor_head_note", ModalitaRestituzione, FiltriPerNote, FiltriDaNonPrelevarePerNote, True, "", "")
            Return NoteSaved

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaNotaTestataDDTFornitore(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim NotaRecuperata As FunzioniCommenti.Nota = RecuperaNotaTestataDDTFornitore(DBdata, ChiaveNota, ModalitaRestituzione)
            DBdata.Close()

            Return NotaRecuperata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    Public Function RecuperaNotaTestataDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

        Try
            Dim GestioneCommenti As New FunzioniCommenti(Login)

            'PRELEVO LA NOTA
            Dim FiltriPerNote As New System.Collections.Specialized.StringCollection
            ' Filters on the note's own key, not on the DDT key, so at most that note is read.
            FiltriPerNote.Add("CHIAVE=" & (ChiaveNota))

            Dim FiltriDaNonPrelevarePerNote As New System.Collections.Specialized.StringCollection
            FiltriDaNonPrelevarePerNote.Add("CHIAVEDDT")
            FiltriDaNonPrelevarePerNote.Add("POSIZIONE")
            FiltriDaNonPrelevarePerNote.Add("TIPONOTA")
            FiltriDaNonPrelevarePerNote.Add("ARGOMENTONOTA")
            FiltriDaNonPrelevarePerNote.Add("DATACREAZIONE")
            FiltriDaNonPrelevarePerNote.Add("UTENTECREAZIONE")
            FiltriDaNonPrelevarePerNote.Add("DATASCADENZA")

            ' Unlike the list read, PrelevaNota is given no transaction, so it cannot see
            ' uncommitted changes made in another transaction.
            Dim NotaRecuperata As FunzioniCommenti.Nota = GestioneCommenti.PrelevaNota(DBdata, "dt_ddtfor_head_note", ModalitaRestituzione, FiltriPerNote, FiltriDaNonPrelevarePerNote, True, Nothing)
            Return NotaRecuperata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds one header note in its own transaction, committing only if the inner insert reports
    ''' success.
    ''' </summary>
    Public Function InserisciNotaTestataDDTFornitore(ByVal ChiaveTestata As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal TipoNota As FunzioniCommenti.TipoNota) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim InsRiuscito As Boolean = InserisciNotaTestataDDTFornitore(DBdata, DBdataTran, ChiaveTestata, Nota, Posizione, ArgomentoNota, DataScadenza, TipoNota)

            If Not InsRiuscito Then Throw New Exception("er_InserisciNotaTestataDDTFornitore")

            DBdataTran.Commit()
            DBdata.Close()

            Return InsRiuscito
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds a column-to-value map for the new row in dt_ddtfor_head_note and lets
    ''' FunzioniCommenti insert it together with the note text. It runs in the caller's transaction.
    ''' </summary>
    Public Function InserisciNotaTestataDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveTestata As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer, ByVal TipoNota As FunzioniCommenti.TipoNota) As Boolean
        Try
            Dim GestioneCommenti As New FunzioniCommenti(Login)

            'INSERISCO LA RIGA
            Dim CommentHash As New Hashtable
            CommentHash.Add("CHIAVEDDT", ChiaveTestata)
            CommentHash.Add("DDT", "true")
            CommentHash.Add("POSIZIONE", Posizione)
            ' The note type enum is stored as its integer value, matching the numeric TIPONOTA
            ' comparisons used when reading.
            CommentHash.Add("TIPONOTA", Integer.Parse(TipoNota))
            CommentHash.Add("ARGOMENTONOTA", ArgomentoNota)
            CommentHash.Add("UTENTECREAZIONE", Login.Utente)
            CommentHash.Add("DATASCADENZA", DataScadenza)
            ' Local time is formatted with the invariant culture, so the timestamp text is the
            ' same whatever the user's regional settings.
            CommentHash.Add("DATACREAZIONE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))

            ' The insert returns the new row's key; a value of 0 or below counts as failure.
            If GestioneCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_ddtfor_head_note", CommentHash, Nota, True, "", False, "", False) <= 0 Then Throw New Exception("er_InserisciNuovoCommento")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Edits position, topic, due date and text of one note in its own transaction. Note type and
    ''' creation fields are not touched.
    ''' </summary>
    Public Function ModificaNotaTestataDDTFornitore(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim ModRiuscito As Boolean = ModificaNotaTestataDDTFornitore(DBdata, DBdataTran, ChiaveNota, Nota, Posizione, ArgomentoNota, DataScadenza)
            If Not ModRiuscito Then Throw New Exception("er_ModificaNotaTestataDDTFornitore")

            DBdataTran.Commit()
            DBdata.Close()

            Return ModRiuscito
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' No return type is declared, so under VB rules this returns an Object holding True or False,
    ''' which the public wrapper uses as a Boolean.
    ''' </summary>
    Private Function ModificaNotaTestataDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal ArgomentoNota As String, ByVal DataScadenza As Integer)
        Try
            Dim GestioneCommenti As New FunzioniCommenti(Login)
            Dim FieldToUpdate As New Specialized.StringCollection
            ' Text values are embedded directly as SQL literals, so single quotes are doubled and
            ' Nothing becomes an empty string. The due date is an integer and goes in unquoted.
            FieldToUpdate.Add("POSIZIONE='" & (Posizione & "").Replace("'", "''") & "'")
            FieldToUpdate.Add("ARGOMENTONOTA='" & (ArgomentoNota & "").Replace("'", "''") & "'")
            FieldToUpdate.Add("DATASCADENZA=" & DataScadenza)


            ' The note text is passed apart from the extra column assignments, and the change
            ' applies only to the row with this note key.
            Dim ModRiuscito As Boolean = GestioneCommenti.ModificaCommento(DBdata, DBdataTran, "dt_ddtfor_head_note", ChiaveNota, Nota, FieldToUpdate, False, True)

            If Not ModRiuscito Then Throw New Exception("er_ModificaCommento")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


End Class
