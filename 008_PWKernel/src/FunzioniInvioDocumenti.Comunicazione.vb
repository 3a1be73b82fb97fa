' Reads, creates, updates and deletes communication records in the dt_comunicazioni table of the
' company database, and stores each record's image through FunzioniDocumentale, which spans both
' the company and the archive database. Most operations come in pairs: a public overload opens its
' own connections and transactions, calls the overload that takes open connections and
' transactions, then commits on success or rolls back on failure. The inner overloads log every
' exception and report failure only through their return value (Nothing, 0 or False). The outer
' overloads turn that value back into an exception so that the rollback path runs. Every query is
' scoped to Login.Azienda, and text values are concatenated into the SQL after passing through
' Utility.ValidateString.
Imports System.Data.Odbc

Imports Siberix.ReportWriter

Partial Public Class FunzioniInvioDocumenti

#Region "Variabili"
#End Region

#Region "GESTIONE COMUNICAZIONI"
    ''' <summary>
    ''' Maps the reader's current row onto a new Comunicazione, so the caller must already have
    ''' called Read. A missing column, or a DBNull in a field converted with CInt, CStr, CBool or
    ''' CDec, raises an exception; that exception is logged and the method returns Nothing, not a
    ''' partly filled object.
    ''' </summary>
    Private Function RiempiStrutturaComunicazione(ByRef DBRead As OdbcDataReader) As Comunicazione
        Try
            Dim StrutturaRitorno As New Comunicazione
            StrutturaRitorno.Codice = CInt(DBRead("CODICE"))
            StrutturaRitorno.Descrizione = CStr(DBRead("DESCRIZIONE"))
            StrutturaRitorno.ValiditaDa = CInt(DBRead("VALIDITADA"))
            StrutturaRitorno.ValiditaA = CInt(DBRead("VALIDITAA"))
            StrutturaRitorno.Tipologia = CStr(DBRead("TIPOLOGIA"))
            StrutturaRitorno.Oggetto = CStr(DBRead("OGGETTO"))
            StrutturaRitorno.ListeDiInvioAssegnate = CStr(DBRead("LISTEDIINVIOASSEGNATE"))
            StrutturaRitorno.ElementiAggiunti = CStr(DBRead("ELEMENTIAGGIUNTI"))
            StrutturaRitorno.ElementiEsclusi = CStr(DBRead("ELEMENTIESCLUSI"))
            StrutturaRitorno.Immagine = CInt(DBRead("IMMAGINE"))
            ' Appending "" turns DBNull into an empty string, so a NULL or empty PUBBLICATA
            ' becomes False. Otherwise Boolean.Parse needs "true" or "false" in any letter case,
            ' which is the form the insert writes; a value such as "1" throws and the whole row
            ' yields Nothing.
            If (DBRead("PUBBLICATA") & "") <> "" Then StrutturaRitorno.Pubblicata = Boolean.Parse(CStr(DBRead("PUBBLICATA"))) Else StrutturaRitorno.Pubblicata = False
            If (DBRead("GENERATA") & "") <> "" Then StrutturaRitorno.Generata = Boolean.Parse(CStr(DBRead("GENERATA"))) Else StrutturaRitorno.Generata = False
            ' PERIODO is the only plain text column made null-tolerant with & "", so a NULL period
            ' becomes an empty string instead of failing the mapping.
            StrutturaRitorno.Periodo = CStr(DBRead("PERIODO") & "")
            StrutturaRitorno.DataPubblicazione = CInt(DBRead("DATAPUBBLICAZIONE"))
            StrutturaRitorno.ImmaginiAllegate = CStr(DBRead("IMMAGINIALLEGATE"))
            StrutturaRitorno.MailDiInvio = CStr(DBRead("MAILDIINVIO"))
            StrutturaRitorno.MailCc = CStr(DBRead("MAILCC"))
            StrutturaRitorno.MailCcn = CStr(DBRead("MAILCCN"))
            ' CBool is used here rather than Boolean.Parse because CONFERMALETTURA and AUTOSEND
            ' are written as integers by Utility.Convert_BooleanToInt, so 0 maps to False and any
            ' non-zero value maps to True.
            StrutturaRitorno.Confermalettura = CBool(DBRead("CONFERMALETTURA"))
            StrutturaRitorno.NMaxDailyMail = CInt(DBRead("NMAXDAILYMAIL"))
            StrutturaRitorno.OraMinInvMail = CDec(DBRead("ORAMININVMAIL"))
            StrutturaRitorno.AutoSend = CBool(DBRead("AUTOSEND"))
            ' Stored without conversion, so corpoMail can hold DBNull or whatever object type the
            ' driver returns; the insert and update code reduce it back to text with
            ' CStr(corpoMail & "").
            StrutturaRitorno.corpoMail = DBRead("CORPOMAIL")
            ' The stored integer is cast straight to TipoInvioComunicazione. The insert always
            ' writes 0, so a new record starts with whichever member has value 0.
            StrutturaRitorno.TipoInvioMail = CType(CInt(DBRead("TIPOINVIOMAIL")), TipoInvioComunicazione)
            Return StrutturaRitorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the connection-based overload with its own short-lived company connection and no
    ''' transaction. It returns Nothing on any failure.
    ''' </summary>
    Public Function RecuperaInformazioniComunicazione(ByVal Codice As Integer) As Comunicazione
        Dim DBData As New OdbcConnection
        ' This initial instance is always replaced, either by the call below or by the Nothing
        ' returned from the catch.
        Dim StrutturaRitorno As New Comunicazione
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            StrutturaRitorno = RecuperaInformazioniComunicazione(DBData, Codice)
            DBData.Close()
            Return StrutturaRitorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection when an exception leaves it open; on the normal path it is
            ' already closed and nothing happens.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload that passes Nothing as the transaction, so the query runs outside any
    ''' transaction on the given open connection.
    ''' </summary>
    Public Function RecuperaInformazioniComunicazione(ByRef DBData As OdbcConnection, ByVal Codice As Integer) As Comunicazione
        Try
            Return RecuperaInformazioniComunicazione(DBData, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up one communication by CODICE. A row matches if it belongs to the current company or
    ''' has no company (NULL or empty DITTA), so shared records are visible as well.
    ''' </summary>
    Public Function RecuperaInformazioniComunicazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As Integer) As Comunicazione
        Try
            Dim StrutturaRitorno As New Comunicazione
            Dim Sql As String = "SELECT * FROM dt_comunicazioni WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CODICE=" & Codice
            Dim DBCommand As OdbcCommand = Nothing
            ' An OdbcCommand must be enlisted in the connection's active transaction when one
            ' exists, so the constructor is chosen by whether a transaction was passed.
            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(Sql, DBData)
            Else
                DBCommand = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Dim DBRead As OdbcDataReader = DBCommand.ExecuteReader
            ' The loop keeps the last row read. If both a shared row and a company row share the
            ' code, whichever the database returns last wins. If no row matches, the caller gets
            ' the empty Comunicazione created above, not Nothing.
            While DBRead.Read
                StrutturaRitorno = RiempiStrutturaComunicazione(DBRead)
            End While
            DBRead.Close()
            Return StrutturaRitorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Public entry point for creating a communication. It opens a transaction on both the company
    ''' and the archive database, because saving the image writes to both, and returns the new code
    ''' or 0 on failure.
    ''' </summary>
    Public Function InserisciComunicazione(ByVal ValiditaDa As Integer, _
                                           ByVal ValiditaA As Integer, _
                                           ByVal Tipologia As String, _
                                           ByVal Descrizione As String, _
                                           ByVal Periodo As String, _
                                           ByVal PercorsoImmagineTemporaneo As String, _
                                           ByVal EstensioneImmagine As String, _
                                           ByVal MailCc As String, _
                                           ByVal MailCcn As String, _
                                           ByVal ConfermaLettura As Boolean, _
                                           ByVal NmaxDailyMail As Integer, _
                                           ByVal OraMinInvMail As Decimal, _
                                           ByVal Autosend As Boolean, ByVal oggettoMail As String, ByVal corpoMail As Object, ByVal mailSender As String) As Integer
        Dim DBDataAzienda As New OdbcConnection
        ' The transactions start as Nothing so that the catch block can tell which of them were
        ' actually begun before an error.
        Dim DBDataAziendaTran As OdbcTransaction = Nothing
        Dim DBDataArchivio As New OdbcConnection
        Dim DBDataArchivioTran As OdbcTransaction = Nothing
        Try
            DBDataAzienda.ConnectionString = Login.DBAziendaString
            DBDataAzienda.Open()
            DBDataAziendaTran = DBDataAzienda.BeginTransaction

            DBDataArchivio.ConnectionString = Login.DBArchivioString
            DBDataArchivio.Open()
            DBDataArchivioTran = DBDataArchivio.BeginTransaction

            Dim ProgressivoComunicazione As Integer = InserisciComunicazione(DBDataAzienda, DBDataAziendaTran, _
                                                                             DBDataArchivio, DBDataArchivioTran, _
                                                                             ValiditaDa, ValiditaA, Tipologia, _
                                                                             Descrizione, Periodo, _
                                                                             PercorsoImmagineTemporaneo, _
                                                                             EstensioneImmagine, MailCc, MailCcn, ConfermaLettura, _
                                                                             NmaxDailyMail, OraMinInvMail, Autosend, oggettoMail, corpoMail, mailSender)

            ' The inner overload signals failure by returning 0 instead of throwing, so this turns
            ' the failure into an exception to reach the rollback in the catch.
            If ProgressivoComunicazione <= 0 Then Throw New Exception("er_InserisciComunicazione")

            DBDataAziendaTran.Commit()
            ' Cleared right after the commit so that, if the archive commit then fails, the catch
            ' does not try to roll back a transaction that is already committed.
            DBDataAziendaTran = Nothing
            DBDataArchivioTran.Commit()
            DBDataAzienda.Close()
            DBDataArchivio.Close()
            Return ProgressivoComunicazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataAziendaTran IsNot Nothing Then DBDataAziendaTran.Rollback()
            If DBDataArchivioTran IsNot Nothing Then DBDataArchivioTran.Rollback()
            Return 0
        Finally
            ' Both connections are closed here on every path, including when Open or
            ' BeginTransaction failed partway through.
            If DBDataAzienda.State <> ConnectionState.Closed Then DBDataAzienda.Close()
            If DBDataArchivio.State <> ConnectionState.Closed Then DBDataArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one row inside the caller's transactions and returns its new CODICE, or 0 on any
    ''' error. The caller owns both transactions and must commit or roll them back; this method does
    ''' neither.
    ''' </summary>
    Public Function InserisciComunicazione(ByRef DBData As OdbcConnection, _
                                           ByRef DBDataTran As OdbcTransaction, _
                                           ByRef DBArchivio As OdbcConnection, _
                                           ByRef DBArchivioTran As OdbcTransaction, _
                                           ByVal ValiditaDa As Integer, _
                                           ByVal ValiditaA As Integer, _
                                           ByVal Tipologia As String, _
                                           ByVal Descrizione As String, _
                                           ByVal Periodo As String, _
                                           ByVal PercorsoImmagineTemporaneo As String, _
                                           ByVal EstensioneImmagine As String, _
                                           ByVal MailCc As String, _
                                           ByVal MailCcn As String, _
                                           ByVal ConfermaLettura As Boolean, _
                                           ByVal NmaxDailyMail As Integer, _
                                           ByVal OraMinInvMail As Decimal, ByVal Autosend As Boolean, ByVal oggettoMail As String, ByVal corpoMail As Object, ByVal mailSender As String) As Integer
        Try
            ' The code is taken as the current company's highest CODICE plus one. Example: MAX
            ' returns 7, so the new code is 8. With no company rows MAX gives DBNull, and a
            ' maximum of 0 or less also leaves the code at 1. Shared rows with an empty DITTA are
            ' not counted.
            Dim ProgressivoComunicazione As Integer = 1
            Dim Sql As String = "SELECT MAX(CODICE) FROM dt_comunicazioni WHERE DITTA='" & Login.Azienda & "'"
            Dim DBCommand As New OdbcCommand(Sql, DBData, DBDataTran)
            Dim Ris As Object = DBCommand.ExecuteScalar
            ' Integer.Parse receives the scalar object as a string through late conversion; a
            ' non-numeric result throws, is logged, and the method returns 0.
            If Ris IsNot Nothing AndAlso Ris IsNot System.DBNull.Value Then If Integer.Parse(Ris) > 0 Then ProgressivoComunicazione = Integer.Parse(Ris) + 1
            Sql = "INSERT INTO dt_comunicazioni (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,VALIDITADA,VALIDITAA,TIPOLOGIA,DESCRIZIONE,OGGETTO,LISTEDIINVIOASSEGNATE,ELEMENTIAGGIUNTI,ELEMENTIESCLUSI,IMMAGINE,PUBBLICATA,GENERATA,PERIODO,DATAPUBBLICAZIONE,IMMAGINIALLEGATE,MAILDIINVIO,"
            Sql &= "MAILCC,MAILCCN,CONFERMALETTURA,NMAXDAILYMAIL,ORAMININVMAIL,AUTOSEND,CORPOMAIL,TIPOINVIOMAIL)"
            ' The new row starts with INUSE 0 and with an empty lock user and program; the audit
            ' columns take the database's current timestamp, the user and
            ' Login.ApplicazioneDelTab.
            Sql &= " VALUES(0,'','',"
            Sql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Sql &= "'" & Login.Azienda & "','',"
            Sql &= ProgressivoComunicazione & ","
            Sql &= ValiditaDa & ","
            Sql &= ValiditaA & ","
            Sql &= "'" & Utility.ValidateString(Tipologia, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= "'" & Utility.ValidateString(Descrizione, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= "'" & Utility.ValidateString(If(oggettoMail, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            ' Recipient lists and the added and excluded elements start empty, IMMAGINE starts at
            ' 0 (no image), and PUBBLICATA and GENERATA are stored as the text 'false' that
            ' RiempiStrutturaComunicazione parses back with Boolean.Parse.
            Sql &= "'','','',0,'false','false',"
            ' DATAPUBBLICAZIONE starts at 0 and IMMAGINIALLEGATE starts empty; after PERIODO these
            ' are the next two columns in the column list.
            Sql &= "'" & Utility.ValidateString(Periodo, CType(4, TelnoVan.TelnoVan.MatchType)) & "',0,'',"
            Sql &= "'" & Utility.ValidateString(If(mailSender, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= "'" & Utility.ValidateString(If(MailCc, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= "'" & Utility.ValidateString(If(MailCcn, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= Utility.Convert_BooleanToInt(ConfermaLettura) & ","
            Sql &= NmaxDailyMail & ","
            ' Rounds to two decimals and swaps a comma decimal separator for a dot, so that the
            ' SQL literal does not depend on the culture. Example: 8.456 becomes 8.46, which an
            ' Italian culture prints as "8,46", and that becomes "8.46".
            Sql &= Math.Round(OraMinInvMail, 2).ToString.Replace(",", ".") & ","
            Sql &= Utility.Convert_BooleanToInt(Autosend) & ","
            Sql &= "'" & Utility.ValidateString(CStr(corpoMail & ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            ' TIPOINVIOMAIL is always 0 on insert; this method has no parameter for it.
            Sql &= "0)"
            DBCommand = New OdbcCommand(Sql, DBData, DBDataTran)
            ' Exactly one inserted row is accepted; any other count is treated as a failure.
            If DBCommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_inseriscicomunicazione")

            ' The image step runs only when both the path and the extension are non-null and
            ' non-empty. It passes 0 as the old image code because a new row has no image to
            ' replace. If saving the image fails, the method returns 0, and the public overload
            ' rolls back the insert as well.
            If PercorsoImmagineTemporaneo IsNot Nothing AndAlso EstensioneImmagine IsNot Nothing Then
                If PercorsoImmagineTemporaneo <> "" AndAlso EstensioneImmagine <> "" Then
                    If Not (ModificaComunicazione_Immagine(DBData, DBDataTran, DBArchivio, DBArchivioTran, ProgressivoComunicazione, 0, PercorsoImmagineTemporaneo, EstensioneImmagine)) Then Throw New Exception("er_ModificaComunicazione_Immagine")
                End If
            End If
            Return ProgressivoComunicazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Public entry point for deletion. It accepts the code as a string and coordinates both
    ''' databases, because the record's attached files live in the archive.
    ''' </summary>
    Public Function EliminaComunicazione(ByVal CodiceComunicazione As String) As Boolean
        Dim DBDataAzienda As New OdbcConnection
        Dim DBDataAziendaTran As OdbcTransaction = Nothing
        Dim DBDataArchivio As New OdbcConnection
        Dim DBDataArchivioTran As OdbcTransaction = Nothing
        Try
            DBDataAzienda.ConnectionString = Login.DBAziendaString
            DBDataAzienda.Open()
            DBDataAziendaTran = DBDataAzienda.BeginTransaction

            DBDataArchivio.ConnectionString = Login.DBArchivioString
            DBDataArchivio.Open()
            DBDataArchivioTran = DBDataArchivio.BeginTransaction

            Dim Risultato As Boolean

            Risultato = EliminaComunicazione(DBDataAzienda, DBDataAziendaTran, DBDataArchivio, DBDataArchivioTran, CodiceComunicazione)

            If Risultato = False Then Throw New Exception("er_EliminaComunicazione")

            ' Commits the archive first and then the company database, the reverse of the insert
            ' order. The archive transaction is cleared at once so that a failing company commit
            ' rolls back only the transaction that is still open.
            DBDataArchivioTran.Commit()
            DBDataArchivioTran = Nothing
            DBDataAziendaTran.Commit()
            DBDataAzienda.Close()
            DBDataArchivio.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataAziendaTran IsNot Nothing Then DBDataAziendaTran.Rollback()
            If DBDataArchivioTran IsNot Nothing Then DBDataArchivioTran.Rollback()
            Return False
        Finally
            If DBDataAzienda.State <> ConnectionState.Closed Then DBDataAzienda.Close()
            If DBDataArchivio.State <> ConnectionState.Closed Then DBDataArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the communication row and then every attached file, inside the caller's
    ''' transactions. The first failure makes it return False without touching the remaining
    ''' attachments, so the caller must roll back.
    ''' </summary>
    Public Function EliminaComunicazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                         ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, _
                                         ByVal CodiceComunicazione As String) As Boolean
        Try
            ' CInt rejects a non-numeric code with an exception, which ends as a False return.
            Dim CodiceNumerico As Integer = CInt(CodiceComunicazione)
            Dim Comunicazione As Comunicazione = RecuperaInformazioniComunicazione(DBData, DBDataTran, CodiceNumerico)

            Dim Condizioni As New Specialized.StringCollection
            Condizioni.Add("DITTA='" & Login.Azienda & "'")
            ' Formatting with the invariant culture keeps the number free of group separators in
            ' the condition text.
            Condizioni.Add("CODICE=" & CodiceNumerico.ToString(Globalization.CultureInfo.InvariantCulture))
            ' Unlike the lookup, the delete is limited to rows whose DITTA is exactly the current
            ' company, so shared rows with an empty DITTA are never removed here. A result of zero
            ' rows counts as a failure.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_comunicazioni", Condizioni, True) <= 0 Then Throw New Exception("er_eliminacomunicazione")

            'elimino gli allegati
            Dim FunzioneDocumentale As New FunzioniDocumentale(Login)
            ' The attachments are fetched after the row is deleted but within the same
            ' transaction, so they are still resolved by the numeric code. Each item must be a
            ' FunzioniDocumentale.DocumentProperty, or the loop throws.
            Dim ArraySelectParameters As ArrayList = RecuperaAllegatiComunicazione(DBData, DBDataTran, CodiceNumerico, Nothing)
            For Each Item As FunzioniDocumentale.DocumentProperty In ArraySelectParameters
                If Not FunzioneDocumentale.EliminaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, Item.Codice) Then Throw New Exception("er_EliminaFile")
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Public entry point for editing a communication's details. It opens both databases in
    ''' transactions to match the inner signature, and returns False after rolling back if the inner
    ''' call fails.
    ''' </summary>
    Public Function ModificaComunicazione_Dati(ByVal Codice As Integer, _
                                               ByVal ValiditaDa As Integer, _
                                               ByVal ValiditaA As Integer, _
                                               ByVal Tipologia As String, _
                                               ByVal Descrizione As String, _
                                               ByVal Periodo As String, _
                                               ByVal MailCc As String, _
                                               ByVal MailCcn As String, _
                                               ByVal ConfermaLettura As Boolean, _
                                               ByVal NmaxDailyMail As Integer, _
                                               ByVal OraMinInvMail As Decimal, _
                                               ByVal Autosend As Boolean, _
                                               ByVal oggettoMail As String, ByVal corpoMail As Object, ByVal mailSender As String) As Boolean
        Dim DBDataAzienda As New OdbcConnection
        Dim DBDataAziendaTran As OdbcTransaction = Nothing
        Dim DBDataArchivio As New OdbcConnection
        Dim DBDataArchivioTran As OdbcTransaction = Nothing
        Try
            DBDataAzienda.ConnectionString = Login.DBAziendaString
            DBDataAzienda.Open()
            DBDataAziendaTran = DBDataAzienda.BeginTransaction

            DBDataArchivio.ConnectionString = Login.DBArchivioString
            DBDataArchivio.Open()
            DBDataArchivioTran = DBDataArchivio.BeginTransaction

            ' The code is added to the exception message so the log shows which record failed.
            If Not ModificaComunicazione_Dati(DBDataAzienda, DBDataAziendaTran, _
                                              DBDataArchivio, DBDataArchivioTran, _
                                              Codice, ValiditaDa, ValiditaA, Tipologia, _
                                              Descrizione, Periodo, _
                                              MailCc, MailCcn, ConfermaLettura, _
                                              NmaxDailyMail, OraMinInvMail, Autosend, oggettoMail, corpoMail, mailSender) Then Throw New Exception("er_ModificaComunicazione_Dati_" & Codice)

            DBDataAziendaTran.Commit()
            ' Cleared after the commit so that a failing archive commit does not try to roll back
            ' the already committed company transaction.
            DBDataAziendaTran = Nothing
            DBDataArchivioTran.Commit()
            DBDataAzienda.Close()
            DBDataArchivio.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataAziendaTran IsNot Nothing Then DBDataAziendaTran.Rollback()
            If DBDataArchivioTran IsNot Nothing Then DBDataArchivioTran.Rollback()
            Return False
        Finally
            If DBDataAzienda.State <> ConnectionState.Closed Then DBDataAzienda.Close()
            If DBDataArchivio.State <> ConnectionState.Closed Then DBDataArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every detail and mail field, but not the recipient lists or the image. The row is
    ''' matched on the current company's DITTA and CODICE. If no row is updated, the method throws and returns
    ''' False.
    ''' </summary>
    Public Function ModificaComunicazione_Dati(ByRef DBData As OdbcConnection, _
                                               ByRef DBDataTran As OdbcTransaction, _
                                               ByRef DBArchivio As OdbcConnection, _
                                               ByRef DBArchivioTran As OdbcTransaction, _
                                               ByVal Codice As Integer, _
                                               ByVal ValiditaDa As Integer, _
                                               ByVal ValiditaA As Integer, _
                                               ByVal Tipologia As String, _
                                               ByVal Descrizione As String, _
                                               ByVal Periodo As String, _
                                               ByVal MailCc As String, _
                                               ByVal MailCcn As String, _
                                               ByVal ConfermaLettura As Boolean, _
                                               ByVal NmaxDailyMail As Integer, _
                                               ByVal OraMinInvMail As Decimal, _
                                               ByVal Autosend As Boolean, _
                                               ByVal oggettoMail As String, ByVal corpoMail As Object, ByVal mailSender As String) As Boolean
        Try

            Dim VecchiaComunicazione As Comunicazione = RecuperaInformazioniComunicazione(DBData, DBDataTran, Codice)

            ' Every clause is built with a trailing comma, so adding or dropping a field only
            ' needs that line changed.
            Dim Sql As String = "UPDATE dt_comunicazioni SET "
            Sql &= " TIPOLOGIA='" & Utility.ValidateString(Tipologia, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= " OGGETTO='" & Utility.ValidateString(If(oggettoMail, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= " VALIDITADA=" & ValiditaDa & ","
            Sql &= " VALIDITAA=" & ValiditaA & ","
            Sql &= " PERIODO='" & Utility.ValidateString(Periodo, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            ' Unlike the insert, mailSender is not guarded with If(..., ""), so a Nothing sender
            ' goes into ValidateString as it is.
            Sql &= " MAILDIINVIO='" & Utility.ValidateString(mailSender, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= " MAILCC='" & Utility.ValidateString(If(MailCc, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= " MAILCCN='" & Utility.ValidateString(If(MailCcn, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= " CONFERMALETTURA=" & Utility.Convert_BooleanToInt(ConfermaLettura) & ","
            Sql &= " AUTOSEND=" & Utility.Convert_BooleanToInt(Autosend) & ","
            Sql &= " NMAXDAILYMAIL=" & NmaxDailyMail & ","
            ' Same culture-independent formatting as the insert: for example 9.5 gives "9.5", even
            ' where the culture prints a comma.
            Sql &= " ORAMININVMAIL=" & Math.Round(OraMinInvMail, 2).ToString.Replace(",", ".") & ","
            Sql &= " CORPOMAIL='" & Utility.ValidateString(CStr(corpoMail & ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            ' Strips the comma left by the last SET clause before WHERE is appended.
            If Sql.EndsWith(",") Then Sql = Sql.Remove(Sql.Length - 1, 1)
            Sql &= " WHERE DITTA='" & Login.Azienda & "'"
            Sql &= " AND CODICE=" & Codice


            Dim DBCommand As New OdbcCommand(Sql, DBData, DBDataTran)
            If DBCommand.ExecuteNonQuery <= 0 Then Throw New Exception("er_modificacomunicazione")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces a communication's image inside the caller's transactions: it deletes the old file
    ''' if there is one, saves the new file through FunzioniDocumentale, and writes the new document
    ''' code into IMMAGINE. It returns False on any failure and leaves the rollback to the caller.
    ''' </summary>
    Private Function ModificaComunicazione_Immagine(ByRef DBData As OdbcConnection, _
                                                     ByRef DBDataTran As OdbcTransaction, _
                                                     ByRef DBArchivio As OdbcConnection, _
                                                     ByRef DBArchivioTran As OdbcTransaction, _
                                                     ByVal CodiceComunicazione As Integer, _
                                                     ByVal VecchioCodiceImmagine As Integer, _
                                                     ByVal PercorsoImmagineTemporaneo As String, _
                                                     ByVal EstensioneFile As String)
        Try
            ' In Visual Basic, comparing with "" treats Nothing as empty, so a null path or
            ' extension also falls through to the parameter error below.
            If PercorsoImmagineTemporaneo <> "" AndAlso EstensioneFile <> "" Then
                Dim FunzionaliDocumentale As New FunzioniDocumentale(Login)
                'se ho un immagine vecchia da eliminare prima la elimino
                If VecchioCodiceImmagine <> 0 Then
                    If Not FunzionaliDocumentale.EliminaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, VecchioCodiceImmagine) Then Throw New Exception("er_ModificaComunicazione_Immagine_EliminaFile")
                End If


                ' The file name is derived from the communication code. Example: code 12 with
                ' extension "png" gives the path from Utility.CreatePath followed by
                ' "ImmagineComunicazione_12.png", so each new image for a communication gets the
                ' same name.
                Dim Percorso As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.Documenti, "IMMAGINECOMUNICAZIONE", "COMUNICAZIONE", CodiceComunicazione, -1, "") & "ImmagineComunicazione_" & CodiceComunicazione & "." & EstensioneFile
                Dim CodiceImmagine As Integer = FunzionaliDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, Percorso, PercorsoImmagineTemporaneo, _
                                                                                0, "Immagine Comunicazione", "IMMAGINECOMUNICAZIONE", _
                                                                                "1", "COMUNICAZIONE", CodiceComunicazione, Login.Utente, 0, _
                                                                                EstensioneFile, CInt(Date.Now.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.Relativo, 0, "", 0)
                ' SalvaFile returns the new document code; 0 is treated as a failed save.
                If CodiceImmagine = 0 Then Throw New Exception("er_ModificaComunicazione_Immagine_salvafile")
                Dim CondizioniComunicazione As New Specialized.StringCollection
                CondizioniComunicazione.Add("DITTA='" & Login.Azienda & "'")
                CondizioniComunicazione.Add("CODICE=" & CodiceComunicazione)

                ' Writes the document code into the IMMAGINE column of the row matched by company
                ' and code, and requires exactly one row to change.
                If Utility.SetFlag(DBData, DBDataTran, "dt_comunicazioni", CodiceImmagine, "IMMAGINE", CondizioniComunicazione) <> 1 Then Throw New Exception("er_ModificaComunicazione_Immagine_CodiceImmagine")
            Else
                Throw New Exception("er_ModificaComunicazione_Immagine_Parametri")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Public entry point for updating recipients. Only the company database is involved, so it
    ''' opens a single connection and a single transaction.
    ''' </summary>
    Public Function ModificaComunicazione_Destinatari(ByVal Codice As Integer, ByVal ListeDiInvioAssegnate As String, ByVal ElementiAggiunti As String, ByVal ElementiEsclusi As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The inner call returns False instead of throwing, so its result is passed back to
            ' the caller rather than sent to the catch.
            Dim Risultato As Boolean = ModificaComunicazione_Destinatari(DBData, DBDataTran, _
                                                                         Codice, ListeDiInvioAssegnate, _
                                                                         ElementiAggiunti, ElementiEsclusi)
            DBDataTran.Commit()
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the three recipient fields of the row matched by the current company's DITTA and
    ''' the code; all three are written together, so the caller must pass their full new values.
    ''' </summary>
    Public Function ModificaComunicazione_Destinatari(ByRef DBData As OdbcConnection, _
                                                        ByRef DBDataTran As OdbcTransaction, _
                                                     ByVal Codice As Integer, ByVal ListeDiInvioAssegnate As String, ByVal ElementiAggiunti As String, ByVal ElementiEsclusi As String) As Boolean
        Try
            Dim Sql As String = "UPDATE dt_comunicazioni SET "
            Sql &= " LISTEDIINVIOASSEGNATE='" & Utility.ValidateString(ListeDiInvioAssegnate, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            Sql &= " ELEMENTIAGGIUNTI='" & Utility.ValidateString(ElementiAggiunti, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            ' The last SET clause is written without a trailing comma, so, unlike
            ' ModificaComunicazione_Dati, nothing needs stripping before WHERE.
            Sql &= " ELEMENTIESCLUSI='" & Utility.ValidateString(ElementiEsclusi, CType(4, TelnoVan.TelnoVan.MatchType)) & "'"

            Sql &= " WHERE DITTA='" & Login.Azienda & "'"
            Sql &= " AND CODICE=" & Codice
            Dim DBCommand As New OdbcCommand(Sql, DBData, DBDataTran)
            ' An update that matches no row (wrong code, or a shared row with an empty DITTA) is
            ' reported as a failure.
            If DBCommand.ExecuteNonQuery <= 0 Then Throw New Exception("er_modificacomunicazione")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
