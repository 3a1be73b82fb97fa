' Reads, inserts and deletes complaint reports (rows of dt_reclami_segn), attaches a document to a
' report, and reads complaint types. Most operations come as a pair: a public overload that opens
' its own connection on Login.DBAziendaString (plus Login.DBArchivioString when documents are
' involved), begins transactions and commits or rolls back, and an overload that works on the
' caller's open connection and transaction. The inner overloads log errors through
' Utility.LogRecord and return a failure value (Nothing, -1, 0 or False) instead of throwing, so
' the outer overload throws on that value to reach its rollback. When UsaDittaNuovo is set, reads,
' updates and deletes also match rows whose DITTA is null, empty or Login.Azienda. Attaching a
' document saves it through FunzioniDocumentale into both databases and then stores the returned
' code in CODICEDOC, which is what the attachment deletion later reads.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniReclami
    ' Class vars

    Public Function RecuperaSegnalazioneReclamo(ByRef DBdata As OdbcConnection, ByVal NumeroSegnalazione As Integer) As SegnalazioneReclamo
        ' Passing Nothing as the transaction makes the inner overload build its command without
        ' one, so this read runs outside any transaction.
        Try
            Return RecuperaSegnalazioneReclamo(DBdata, Nothing, NumeroSegnalazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' DBdata must already be open, since no connection is opened here; DBdataTran may be Nothing.
    ''' </summary>
    Public Function RecuperaSegnalazioneReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroSegnalazione As Integer) As SegnalazioneReclamo
        Try
            ' NumeroSegnalazione is an Integer, so concatenating it cannot break the quoting; the
            ' company name is escaped by doubling its single quotes.
            Dim SQLString As String = "SELECT * FROM dt_reclami_segn WHERE NUMEROSEGNALAZIONE=" & NumeroSegnalazione
            If UsaDittaNuovo Then
                ' A row with a null or empty DITTA matches for any company, not only rows stamped
                ' with Login.Azienda.
                SQLString &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            End If

            Dim DACmd As OdbcCommand = Nothing
            ' ADO.NET refuses to run a command on a connection with a pending local transaction
            ' unless the command carries that transaction, so the transaction is attached whenever
            ' one is given.
            If DBdataTran Is Nothing Then
                DACmd = New OdbcCommand(SQLString, DBdata)
            Else
                DACmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim DA As OdbcDataAdapter = New OdbcDataAdapter(DACmd)
            Dim dt As DataTable = New DataTable

            DA.Fill(dt)

            ' With no matching row Risultato stays Nothing; with several, each is converted in
            ' turn and only the last one is returned.
            Dim RigaDati As IEnumerator(Of DataRow) = dt.Rows.GetEnumerator
            Dim Risultato As SegnalazioneReclamo = Nothing

            While RigaDati.MoveNext
                ' The enumerator itself is passed, positioned on the current row, for the filler
                ' to read its columns.
                Risultato = RiempiStrutturaSegnalazioneReclamo(RigaDati)
            End While

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' DataSegnalazione is an integer later parsed as yyyyMMdd text when a document is attached, so
    ''' it should be stored in that eight-digit form.
    ''' </summary>
    Public Function InserisciSegnalazioneReclamo(ByVal DataSegnalazione As Integer, ByVal CodElemento As String, ByVal PeriodoDa As Integer, ByVal PeriodoA As Integer, ByVal AddebitaCosti As Boolean, ByVal SostituzioneInGaranzia As Boolean, ByVal ValutazionePeriodica As Boolean) As Integer
        Dim DBData As New OdbcConnection, DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim NumeroSegnalazione As Integer = InserisciSegnalazioneReclamo(DBData, DBDataTran, DataSegnalazione, CodElemento, PeriodoDa, PeriodoA, AddebitaCosti, SostituzioneInGaranzia, ValutazionePeriodica)

            ' The inner overload returns -1 on any failure, so only a positive number is
            ' committed; the throw sends control to the Catch, which rolls back.
            If NumeroSegnalazione > 0 Then
                DBDataTran.Commit()

                ' Closing here is harmless for the Finally, which only closes a connection that is
                ' still open.
                DBData.Close()

                Return NumeroSegnalazione
            Else
                Throw New Exception("er_InserisciSegnalazioneReclamo")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing only when opening the connection or beginning the
            ' transaction failed, so there is nothing to roll back.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function InserisciSegnalazioneReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal DataSegnalazione As Integer, ByVal CodElemento As String, ByVal PeriodoDa As Integer, ByVal PeriodoA As Integer, ByVal AddebitaCosti As Boolean, ByVal SostituzioneInGaranzia As Boolean, ByVal ValutazionePeriodica As Boolean) As Integer
        Try
            ' CODICEDOC starts at 0 until SettaCodiceDocSegnalazione sets it; DITTAORIGINE always
            ' receives Login.Azienda, even when DITTA is left empty, and it is the column the
            ' read-back query filters on.
            Dim SQLInsert As String = " INSERT INTO dt_reclami_segn (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,DATASEGNALAZIONE,CODELEMENTO,PERIODODA,PERIODOA,ADDEBITACOSTI,SOSTITUZIONEINGARANZIA,VALUTAZIONEPERIODICA,CODICEDOC,DITTAORIGINE) VALUES "
            ' The row is written unlocked (INUSE 0, empty USERINUSE and PRGINUSE), and PWDATA
            ' takes the database server's clock.
            SQLInsert &= " (0,'','',CURRENT_TIMESTAMP,'" & Replace(Login.Utente, "'", "''") & "','" & Replace(Login.ApplicazioneDelTab, "'", "''") & "','',"
            If UsaDittaNuovo Then
                SQLInsert &= "'" & Replace(Login.Azienda, "'", "''") & "',"
            Else
                SQLInsert &= "'',"
            End If
            SQLInsert &= DataSegnalazione & ","
            ' Appending "" turns a Nothing CodElemento into an empty string before Trim is called.
            SQLInsert &= "'" & Utility.ValidateString((CodElemento & "").Trim, TelnoVan.TelnoVan.MatchType.Numbers_StringNull) & "',"
            SQLInsert &= PeriodoDa & ","
            SQLInsert &= PeriodoA & ","
            ' The three flags are stored as whatever Utility.Convert_BooleanToInt yields for each
            ' Boolean.
            SQLInsert &= Utility.Convert_BooleanToInt(AddebitaCosti) & ","
            SQLInsert &= Utility.Convert_BooleanToInt(SostituzioneInGaranzia) & ","
            SQLInsert &= Utility.Convert_BooleanToInt(ValutazionePeriodica) & ","      '17/01/2019
            SQLInsert &= "0,'" & Replace(Login.Azienda, "'", "''") & "')"                                              '17/01/2019

            Dim DBCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQLInsert, DBdata)
            Else
                DBCmd = New OdbcCommand(SQLInsert, DBdata, DBdataTran)
            End If

            ' Any count other than exactly one inserted row is treated as failure, which the Catch
            ' turns into -1.
            If DBCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciSegnalazioneRichiamo")
            Else
                ' 1 is kept as the result when the read-back query yields nothing that converts to
                ' a non-empty string.
                Dim Segnalazione As Integer = 1

                ' The new report number is read back as the highest NUMEROSEGNALAZIONE among the
                ' rows of this company, user and date, inside the caller's transaction when one
                ' is given.
                SQLInsert = "SELECT MAX(NUMEROSEGNALAZIONE) FROM dt_reclami_segn "
                ' ODBC binds ? placeholders by position, so the three parameters must be added in
                ' this order; their names are ignored.
                SQLInsert &= " WHERE DITTAORIGINE=? AND PWUTENTE=? AND DATASEGNALAZIONE=?"
                If DBdataTran Is Nothing Then
                    DBCmd = New OdbcCommand(SQLInsert, DBdata)
                Else
                    DBCmd = New OdbcCommand(SQLInsert, DBdata, DBdataTran)
                End If
                ' Appending "" makes sure each parameter value is a string even when the login
                ' property is Nothing.
                DBCmd.Parameters.AddWithValue("DITTAORIGINE", Login.Azienda & "")
                DBCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
                DBCmd.Parameters.AddWithValue("DATASEGNALAZIONE", DataSegnalazione)

                Dim MaxStr As String = DBCmd.ExecuteScalar & ""
                If MaxStr.Trim <> "" Then
                    ' Integer.Parse throws on text that is not an integer, and the Catch then
                    ' returns -1.
                    Segnalazione = Integer.Parse(MaxStr)
                End If

                Return Segnalazione
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    Public Function EliminaSegnalazioneReclamo(ByVal NumSegnalazione As Integer) As Boolean
        Dim DBData As New OdbcConnection, DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' Only a True result is committed; False is turned into an exception so the Catch
            ' rolls the company transaction back.
            If EliminaSegnalazioneReclamo(DBData, DBDataTran, NumSegnalazione) Then
                DBDataTran.Commit()

                DBData.Close()

                Return True
            Else
                Throw New Exception("er_EliminaSegnalazioneReclamo")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Opens and commits its own archive transaction, while the company transaction stays with the
    ''' caller; the attachment is removed first, and the archive commit waits until the row delete
    ''' has succeeded.
    ''' </summary>
    Public Function EliminaSegnalazioneReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef NumSegnalazione As Integer) As Boolean
        Dim DBArchivio As New OdbcConnection, DBArchivioTran As OdbcTransaction = Nothing

        Try
            Dim FunzionePegasoWeb As New FunzioniPegasoWeb(Login)

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' This also re-reads the report, so a report number that matches no row fails here
            ' before anything is deleted.
            If Not EliminaAllegatoSegnalazioneReclamo(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NumSegnalazione) Then Throw New Exception("er_EliminaAllegatoSegnalazioneReclamo")

            Dim WC As New System.Collections.Specialized.StringCollection
            WC.Add("NUMEROSEGNALAZIONE=" & NumSegnalazione)
            If UsaDittaNuovo Then
                WC.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')")
            End If
            ' The delete must remove exactly one row; zero or several abort before the archive
            ' commit.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_reclami_segn", WC, True) = 1 Then Throw New Exception("ErrDelete")

            DBArchivioTran.Commit()

            DBArchivio.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Only the archive transaction is rolled back here; the caller decides what happens to
            ' DBdata's transaction after receiving False.
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the code of the new document, or 0 on failure, committing both databases only on
    ''' success.
    ''' </summary>
    Public Function ArchiviaDocSegnalazione(ByVal NumeroSegnalazione As Integer, ByVal IndirizzoFileTemporaneo As String, ByVal OriginalUploadedFile As String) As Integer
        Dim DBData As New OdbcConnection, DBDataTran As OdbcTransaction = Nothing
        Dim DBDati As New OdbcConnection, DBDatiTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBDati.ConnectionString = Login.DBArchivioString
            DBDati.Open()
            DBDatiTran = DBDati.BeginTransaction

            Dim NumeroDocumento As Integer = ArchiviaDocSegnalazione(DBData, DBDataTran, DBDati, DBDatiTran, NumeroSegnalazione, IndirizzoFileTemporaneo, OriginalUploadedFile)

            If NumeroDocumento > 0 Then
                DBDataTran.Commit()
                ' Clearing the reference after the commit keeps the Catch from calling Rollback on
                ' an already committed transaction if the archive commit then fails.
                DBDataTran = Nothing
                DBDatiTran.Commit()

                DBData.Close()
                DBDati.Close()

                Return NumeroDocumento
            Else
                Throw New Exception("er_ArchiviaDocSegnalazione")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            If Not DBDatiTran Is Nothing Then DBDatiTran.Rollback()
            Return 0
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Both connections must be open with their transactions; nothing is committed here, so the
    ''' caller commits or rolls back both.
    ''' </summary>
    Public Function ArchiviaDocSegnalazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal NumeroSegnalazione As Integer, ByVal IndirizzoFileTemporaneo As String, ByVal OriginalUploadedFile As String) As Integer
        Try
            Dim FunzioneDocumenti As New FunzioniDocumentale(Login)
            Dim Segnalazione As SegnalazioneReclamo

            Segnalazione = RecuperaSegnalazioneReclamo(DBdata, DBdataTran, NumeroSegnalazione)
            ' A report number with no matching row must stop the save before any file is written.
            If Not (Segnalazione.NumeroSegnalazione > 0) Then Throw New Exception("er_RecuperaSegnalazioneReclamo_" & NumeroSegnalazione)

            Dim NumeroFile As Integer = 0
            Dim Estensione As String = ""

            Dim NomeFile As String = "Segnalazione_" & Segnalazione.NumeroSegnalazione
            If NumeroFile > 0 Then NomeFile &= "_" & NumeroFile
            If OriginalUploadedFile <> "" Then
                ' The extension is the text after the last dot, e.g. "scan.final.PDF" gives "PDF"
                ' and the name "Segnalazione_12.PDF"; with no dot LastIndexOf is -1, so the whole
                ' name becomes the extension: "scan" gives "Segnalazione_12.scan".
                Estensione = OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf(".") + 1, OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".") - 1)
                NomeFile &= "." & Estensione
            Else
                ' Without an original file name the document is saved as a PDF.
                Estensione = "pdf"
                NomeFile &= ".pdf"
            End If

            Dim Descrizione As String = ""
            ' Only a Lingua of "IT" (in any case) gets the Italian wording; both branches format
            ' the date as dd/MM/yyyy, and a stored date that is not yyyyMMdd makes ParseExact
            ' throw, so the method returns 0.
            If Login.Lingua.ToUpper = "IT" Then
                Descrizione &= "Segnalazione n." & Segnalazione.NumeroSegnalazione & " del " & Date.ParseExact(Segnalazione.DataSegnalazione, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                Descrizione &= "Reporting n." & Segnalazione.NumeroSegnalazione & " del " & Date.ParseExact(Segnalazione.DataSegnalazione, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If

            ' The file name is passed through Utility.ValidateString with MatchType.FileInv before
            ' saving; a returned code of 0 or less means the save failed.
            Dim CodiceDoc As Integer = FunzioneDocumenti.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Utility.ValidateString(NomeFile, TelnoVan.TelnoVan.MatchType.FileInv), IndirizzoFileTemporaneo, Segnalazione.NumeroSegnalazione, Descrizione, "SREC", Segnalazione.NumeroSegnalazione, "SREC", Segnalazione.NumeroSegnalazione, Login.Utente, NumeroFile, Estensione, Segnalazione.DataSegnalazione, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, Segnalazione.CodElemento, 0)
            If Not CodiceDoc > 0 Then Throw New Exception("er_SalvaFile")

            ' Registers the report's CodElemento as a search filter on the new document; the other
            ' filters are left empty or zero.
            If Not FunzioneDocumenti.SettaFiltriRicercaDocumento(DBdata, DBdataTran, CodiceDoc, Segnalazione.CodElemento, "", 0, "", "", "", "", "", "", "", "", "", "", 0, "", 0D, Nothing) Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            ' Writing the code into CODICEDOC links the document to the report, so
            ' EliminaAllegatoSegnalazioneReclamo can find and delete it later.
            If Not SettaCodiceDocSegnalazione(DBdata, DBdataTran, Segnalazione.NumeroSegnalazione, CodiceDoc) Then Throw New Exception("er_SettaCodiceDocSegnalazione_" & NumeroSegnalazione)

            Return CodiceDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return 0
        End Try
    End Function

    Public Function SettaCodiceDocSegnalazione(ByVal NumeroSegnalazione As Integer, ByVal CodiceDoc As Integer) As Boolean
        Dim DBData As New OdbcConnection, DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' Any failure, including an update that does not touch exactly one row, becomes an
            ' exception so the Catch rolls back.
            If Not SettaCodiceDocSegnalazione(DBData, DBDataTran, NumeroSegnalazione, CodiceDoc) Then Throw New Exception("er_SettaCodiceDocSegnalazione")

            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function SettaCodiceDocSegnalazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroSegnalazione As Integer, ByVal CodiceDoc As Integer) As Boolean
        Try
            Dim WC As New System.Collections.Specialized.StringCollection
            WC.Add("NUMEROSEGNALAZIONE=" & NumeroSegnalazione)
            If UsaDittaNuovo Then
                WC.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')")
            End If

            ' Utility.SetFlag writes CodiceDoc into CODICEDOC for the rows matched by WC; exactly
            ' one updated row is required.
            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_reclami_segn", CodiceDoc, "CODICEDOC", WC) = 1 Then Throw New Exception("er_SetFlag")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function EliminaAllegatoSegnalazioneReclamo(ByVal NumeroSegnalazione As Integer) As Boolean
        Dim DBData As New OdbcConnection, DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection, DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not EliminaAllegatoSegnalazioneReclamo(DBData, DBDataTran, DBArchivio, DBArchivioTran, NumeroSegnalazione) Then Throw New Exception("er_EliminaAllegatoSegnalazioneReclamo")

            DBDataTran.Commit()
            ' Clearing the reference after the commit keeps the Catch from rolling back an already
            ' committed transaction if the archive commit fails.
            DBDataTran = Nothing
            DBArchivioTran.Commit()

            DBData.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the document through the report's CODICEDOC and deletes it from both databases
    ''' within the caller's transactions, leaving the commit to the caller.
    ''' </summary>
    Public Function EliminaAllegatoSegnalazioneReclamo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal NumeroSegnalazione As Integer) As Boolean
        Try
            Dim FunzioneDocumenti As New FunzioniDocumentale(Login)
            Dim Segnalazione As SegnalazioneReclamo

            Segnalazione = RecuperaSegnalazioneReclamo(DBdata, DBdataTran, NumeroSegnalazione)
            If Not (Segnalazione.NumeroSegnalazione > 0) Then Throw New Exception("er_RecuperaSegnalazioneReclamo_" & NumeroSegnalazione)

            Dim FileDoc As FunzioniDocumentale.DocumentProperty = FunzioneDocumenti.ProprietaDocumento(DBdata, DBdataTran, Segnalazione.CodiceDocumento)

            ' A report without an attachment, e.g. one still holding the 0 written at insert,
            ' returns True with nothing deleted.
            If FileDoc.Codice > 0 Then
                If Not FunzioneDocumenti.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, FileDoc.Codice) Then Throw New Exception("er_EliminaFile")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each assignment reads a column through late binding on the non-generic enumerator, so a
    ''' value that cannot convert to its field's type throws and the method returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTipoReclamo(ByVal RigheDati As IEnumerator, ByVal DescrizioniInLingua As ArrayList) As TipologiaReclamo
        Try
            Dim Tipo As New TipologiaReclamo

            Tipo.Chiave = RigheDati.Current("CHIAVE")               'Integer
            Tipo.Descrizione = RigheDati.Current("DESCRIZIONE")     'String
            Tipo.TipoSezione = RigheDati.Current("TIPO")            'SezioneTipoReclamo 16/08/2018
            Tipo.KCausaleMaga = RigheDati.Current("KCAUSALEMAGA")   'String
            Tipo.KMaga = RigheDati.Current("KMAGA")                 'String
            Tipo.UserNotificaComm = RigheDati.Current("USERNOTIFICACOMM") 'String
            Tipo.SendMailComm = RigheDati.Current("SENDMAILCOMM")   'SendMail
            Tipo.UserNotificaMaga = RigheDati.Current("USERNOTIFICAMAGA") 'String
            Tipo.SendMailMaga = RigheDati.Current("SENDMAILMAGA")   'SendMail
            Tipo.UserNotificaQual = RigheDati.Current("USERNOTIFICAQUAL") 'String
            Tipo.SendMailQual = RigheDati.Current("SENDMAILQUAL")   'SendMail
            Tipo.UserNotificaAmmi = RigheDati.Current("USERNOTIFICAAMMI") 'String
            Tipo.SendMailAmmi = RigheDati.Current("SENDMAILAMMI")   'SendMail
            Tipo.UserNotificaClose = RigheDati.Current("USERNOTIFICACLOSE") 'String
            Tipo.SendMailClose = RigheDati.Current("SENDMAILCLOSE") 'SendMail
            Tipo.UserNotificaMsg = RigheDati.Current("USERNOTIFICAMSG") 'String
            Tipo.SendMailMsg = RigheDati.Current("SENDMAILMSG")     'SendMail
            Tipo.CostoFisso = RigheDati.Current("COSTOFISSO")       'Decimal
            Tipo.CostoOrario = RigheDati.Current("COSTOORARIO")     'Decimal
            Tipo.Motivi = RigheDati.Current("MOTIVI")               'String
            Tipo.DisabilitaChiusura = RigheDati.Current("DISABILITACHIUSURA") 'Boolean

            If DescrizioniInLingua IsNot Nothing Then
                ' ArrayList.Clone is a shallow copy: the type gets its own list, but the elements
                ' are shared with the caller's list.
                Tipo.DescrizioniInLingua = DescrizioniInLingua.Clone
            End If

            Return Tipo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and reads without a transaction.
    ''' </summary>
    Public Function RecuperaTipologiaReclamo(ByVal Chiave As Integer, ByVal DescMultilingua As Boolean) As TipologiaReclamo
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Tipo As TipologiaReclamo = RecuperaTipologiaReclamo(DBData, Nothing, Chiave, DescMultilingua)

            ' The Finally closes the connection only if it is still open, so closing here first is
            ' harmless.
            DBData.Close()

            Return Tipo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves the connection open.
    ''' </summary>
    Public Function RecuperaTipologiaReclamo(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal DescMultilingua As Boolean) As TipologiaReclamo
        Try
            Dim Tipo As TipologiaReclamo = RecuperaTipologiaReclamo(DBdata, Nothing, Chiave, DescMultilingua)

            Return Tipo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
