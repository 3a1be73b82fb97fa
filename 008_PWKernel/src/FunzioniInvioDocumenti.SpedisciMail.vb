' Builds and sends document notification emails and records what was sent. InviaMail_GeneraMail
' picks a mail template by code and recipient language, works out the values for each placeholder
' the subject or body contains, and hands them to GeneraOggettoCorpoMail. SpedisciMail reserves
' the next send key from dt_arch_docinv inside the caller's transaction and sends through
' Utility.SendMail with the SMTP settings of Login. InserisciDocumentiInInviati writes one
' dt_arch_docinv row per document under a send key and marks each document as sent. Every method
' logs its failure and reports it through its return value rather than throwing.
Imports System.IO
Imports System.Web
Imports System.Runtime.Serialization.Formatters.Binary

Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniDocumentale

Imports System.Net.Mail
Imports Ionic.Zip
Imports TelnoVan.TelnoVan
Imports System.Globalization
Imports System.Web.Hosting

Partial Public Class FunzioniInvioDocumenti

    ''' <summary>
    ''' Returns True only when a template was found and GeneraOggettoCorpoMail succeeded. Any
    ''' exception, including one from an empty ArrayDocumenti or a badly formatted document date, is
    ''' logged and gives False. OggettoMail and corpoMail are assigned only near the end, so on an
    ''' early failure the caller keeps its own values.
    ''' </summary>
    Public Function InviaMail_GeneraMail(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, codeModello As String, CodiceIntestatario As String, ArrayDocumenti As ArrayList, ByRef corpoMail As Object, ByRef OggettoMail As String, ByRef Mittente As String, UsaCorpoDefault As Boolean, UsaOggettoDefault As Boolean) As Boolean

        Try


            Dim FunzioniModuli As New FunzioniPagineSito(Me.Login)
            Dim FunzioniElementi As New FunzioniElementi(Me.Login)
            Dim FunzioniDocumentale As New FunzioniDocumentale(Me.Login)

            ' A blank template code is rejected before any database work.
            If If(codeModello, "").Trim = "" Then Throw New Exception("er_codemodelloMail_" & codeModello)

            Dim lingua As String = ""
            'recupero il modello, con Lingua Intestatario e Attuale 
            Dim ListaModelliMail As ArrayList = FunzioniModuli.RecuperaListaModelliMailDaCodiceModello(DBdata, DBdataTran, codeModello)
            Dim ModelloMail As FunzioniPagineSito.ModelloMail = Nothing

            ' The recipient's record is only loaded when a recipient code is given. Its language,
            ' defaulting to "IT" when blank, drives the first template choice.
            Dim Anagraficaintestatario As FunzioniElementi.AnagraficaElementi = Nothing
            If If(CodiceIntestatario, "").Trim <> "" Then
                Anagraficaintestatario = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceIntestatario, ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
                ' A record that comes back without a Codice counts as a failed lookup and aborts
                ' the whole method.
                If If(Anagraficaintestatario.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
                lingua = Anagraficaintestatario.Lingua
                If lingua = "" Then lingua = "IT"
                For Each mod1 As FunzioniPagineSito.ModelloMail In ListaModelliMail
                    If mod1.Att_Temp = FunzioniPagineSito.Att_Temp.Attuale AndAlso mod1.Lingua = lingua Then
                        ModelloMail = mod1
                        Exit For
                    End If
                Next

                ' A chiave of zero or less is taken to mean that no template has been chosen yet.
                ' The second pass retries with "IT" when the recipient's Nazione is 82 and with
                ' "EN" for any other value.
                If ModelloMail.chiave <= 0 Then
                    If Anagraficaintestatario.Nazione = 82 Then
                        lingua = "IT"
                    Else
                        lingua = "EN"
                    End If
                    For Each mod1 As FunzioniPagineSito.ModelloMail In ListaModelliMail
                        If mod1.Att_Temp = FunzioniPagineSito.Att_Temp.Attuale AndAlso mod1.Lingua = lingua Then
                            ModelloMail = mod1
                            Exit For
                        End If
                    Next
                End If
            End If

            ' The last resort is the first current template in any language. Without a recipient
            ' this is the only pass that runs.
            If ModelloMail.chiave <= 0 Then
                For Each mod1 As FunzioniPagineSito.ModelloMail In ListaModelliMail
                    If mod1.Att_Temp = FunzioniPagineSito.Att_Temp.Attuale Then
                        ModelloMail = mod1
                        Exit For
                    End If
                Next
            End If
            If ModelloMail.chiave <= 0 Then Throw New Exception("er_modelloMail_" & codeModello)

            ' Appending a space means the text is never Nothing, even when the template or the
            ' caller gives none, so the IndexOf checks below always have a string.
            Dim testomail As String = ModelloMail.CorpoMail & " "
            Dim testoOggetto As String = ModelloMail.OggettoMail & " "
            Mittente = If(ModelloMail.mailSender, "")

            ' When the default is not used, the caller's body and subject replace the template's,
            ' but the template still supplies the sender, Css and Lingua.
            If UsaCorpoDefault = False Then
                testomail = corpoMail & " "
            End If

            If UsaOggettoDefault = False Then
                testoOggetto = OggettoMail & " "
            End If

            ' Each placeholder below is resolved only when its %CODE% token appears in the body or
            ' the subject. The collected values go to GeneraOggettoCorpoMail together.
            Dim ArrayValoriDinamici As New ArrayList

            If If(testomail, "").ToString.Trim.IndexOf("%DV_INTRAG%") <> -1 OrElse _
             If(testoOggetto, "").ToString.Trim.IndexOf("%DV_INTRAG%") <> -1 Then
                Dim vd As New FunzioniPagineSito.ValoreDinamico
                vd.Codice = "DV_INTRAG"
                vd.Valore = If(Anagraficaintestatario.RagioneSociale Is Nothing, "", Anagraficaintestatario.RagioneSociale)
                ArrayValoriDinamici.Add(vd)
            End If

            If If(testomail, "").ToString.Trim.IndexOf("%DV_INTIND%") <> -1 OrElse _
             If(testoOggetto, "").ToString.Trim.IndexOf("%DV_INTIND%") <> -1 Then
                Dim vd As New FunzioniPagineSito.ValoreDinamico
                vd.Codice = "DV_INTIND"
                ' The value stays unset when the recipient has no addresses or when the first
                ' address has a Codice of zero or less. The parts are joined by single spaces in
                ' the order Via, Civico, Localita, CAP, Provincia.
                If Anagraficaintestatario.Indirizzi IsNot Nothing AndAlso Anagraficaintestatario.Indirizzi.Count > 0 Then
                    Dim ai As FunzioniElementi.AnagraficaIndirizzo = Anagraficaintestatario.Indirizzi(0)
                    If ai.Codice > 0 Then
                        vd.Valore = ai.Via & " " & ai.Civico & " " & ai.Localita & " " & ai.CAP & " " & ai.Provincia
                    End If
                End If
                ArrayValoriDinamici.Add(vd)
            End If

            If If(testomail, "").ToString.Trim.IndexOf("%DV_LPRIVA%") <> -1 OrElse _
             If(testoOggetto, "").ToString.Trim.IndexOf("%DV_LPRIVA%") <> -1 Then
                Dim vd As New FunzioniPagineSito.ValoreDinamico
                vd.Codice = "DV_LPRIVA"
                ' The link is built on Login.AliasWeb and points at the site's privacy section.
                vd.Valore = "<a href='" & Me.Login.AliasWeb & "/Default.aspx?lang=&sez=privacy'>privacy</a>"
                ArrayValoriDinamici.Add(vd)
            End If

            If If(testomail, "").ToString.Trim.IndexOf("%DV_DOCDET%") <> -1 OrElse _
             If(testoOggetto, "").ToString.Trim.IndexOf("%DV_DOCDET%") <> -1 Then
                Dim vd As New FunzioniPagineSito.ValoreDinamico
                vd.Codice = "DV_DOCDET"
                vd.Valore = "<UL>"
                ' Each document's Data must be in yyyyMMdd form. ParseExact throws on anything
                ' else, which sends the method to its catch and gives False. The output is one
                ' list item per document, in the order of ArrayDocumenti.
                For Each itm As FunzioniDocumentale.DocumentProperty In ArrayDocumenti
                    vd.Valore &= "<LI>N. " & itm.Numero & " del " & Date.ParseExact(itm.Data, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "</LI>"
                Next
                vd.Valore &= "</UL>"
                ArrayValoriDinamici.Add(vd)
            End If

            If If(testomail, "").ToString.Trim.IndexOf("%DV_DOCDRA%") <> -1 OrElse _
             If(testoOggetto, "").ToString.Trim.IndexOf("%DV_DOCDRA%") <> -1 Then
                Dim vd As New FunzioniPagineSito.ValoreDinamico
                vd.Codice = "DV_DOCDRA"
                vd.Valore = "<UL>"
                For Each itm As FunzioniDocumentale.DocumentProperty In ArrayDocumenti
                    vd.Valore &= "<LI>N. " & itm.Numero & " del " & Date.ParseExact(itm.Data, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    ' Unlike DV_DOCDET, each item is followed by the recipient's RagioneSociale,
                    ' but only when a recipient record was loaded.
                    If If(Anagraficaintestatario.Codice, "").Trim <> "" Then
                        vd.Valore &= " " & Anagraficaintestatario.RagioneSociale
                    End If
                    vd.Valore &= "</LI>"
                Next
                vd.Valore &= "</UL>"
                ArrayValoriDinamici.Add(vd)
            End If


            If If(testomail, "").ToString.Trim.IndexOf("%DV_DOCKEY%") <> -1 OrElse _
             If(testoOggetto, "").ToString.Trim.IndexOf("%DV_DOCKEY%") <> -1 Then
                Dim vd As New FunzioniPagineSito.ValoreDinamico
                vd.Codice = "DV_DOCKEY"
                ' DV_DOCKEY, DV_DOCNUM, DV_DOCYYY, DV_DOCTIP and DV_LOMBAR read only the first
                ' document, so an empty ArrayDocumenti makes Item(0) throw.
                Dim it As FunzioniDocumentale.DocumentProperty = ArrayDocumenti.Item(0)
                vd.Valore = it.Codice
                ArrayValoriDinamici.Add(vd)
            End If

            If If(testomail, "").ToString.Trim.IndexOf("%DV_DOCNUM%") <> -1 OrElse _
             If(testoOggetto, "").ToString.Trim.IndexOf("%DV_DOCNUM%") <> -1 Then
                Dim vd As New FunzioniPagineSito.ValoreDinamico
                vd.Codice = "DV_DOCNUM"
                Dim it As FunzioniDocumentale.DocumentProperty = ArrayDocumenti.Item(0)
                vd.Valore = it.Numero
                ArrayValoriDinamici.Add(vd)
            End If

            If If(testomail, "").ToString.Trim.IndexOf("%DV_DOCYYY%") <> -1 OrElse _
             If(testoOggetto, "").ToString.Trim.IndexOf("%DV_DOCYYY%") <> -1 Then
                Dim vd As New FunzioniPagineSito.ValoreDinamico
                vd.Codice = "DV_DOCYYY"
                Dim it As FunzioniDocumentale.DocumentProperty = ArrayDocumenti.Item(0)
                ' Remove(4, 4) drops the month and day from a yyyyMMdd value, leaving its first
                ' four digits, the year.
                vd.Valore = it.Data.ToString.Remove(4, 4)
                ArrayValoriDinamici.Add(vd)
            End If

            If If(testomail, "").ToString.Trim.IndexOf("%DV_DOCTIP%") <> -1 OrElse _
             If(testoOggetto, "").ToString.Trim.IndexOf("%DV_DOCTIP%") <> -1 Then
                Dim vd As New FunzioniPagineSito.ValoreDinamico
                vd.Codice = "DV_DOCTIP"
                Dim it As FunzioniDocumentale.DocumentProperty = ArrayDocumenti.Item(0)
                Dim tpdoc As String = it.TipoDocumento
                Dim desctpdoc As String = ""
                ' The description stays empty when the lookup returns a record without a Codice.
                Dim tpcom As FunzioniDocumentale.TipoGruppoDoc = FunzioniDocumentale.RecuperaTipoGruppoDoc(DBdata, DBdataTran, tpdoc, True)
                If If(tpcom.Codice, "").Trim <> "" Then
                    desctpdoc = tpcom.Descrizione
                End If
                vd.Valore = desctpdoc
                ArrayValoriDinamici.Add(vd)
            End If

            If If(testomail, "").ToString.Trim.IndexOf("%DV_DATA%") <> -1 OrElse _
             If(testoOggetto, "").ToString.Trim.IndexOf("%DV_DATA%") <> -1 Then
                Dim vd As New FunzioniPagineSito.ValoreDinamico
                vd.Codice = "DV_DATA"
                ' The date uses the server's local clock at the moment of generation.
                vd.Valore = Date.Now.ToString("dd/MM/yyyy")
                ArrayValoriDinamici.Add(vd)
            End If

            ' DV_DAYN+1 is searched for only in the body, so the token in a subject alone gets no
            ' value.
            If If(testomail, "").ToString.Trim.IndexOf("%DV_DAYN+1%") <> -1 Then
                Dim vd As New FunzioniPagineSito.ValoreDinamico
                vd.Codice = "DV_DAYN+1"
                ' On Friday the next day is Monday, three days ahead, and on Saturday it is
                ' Monday, two days ahead. Every other day, Sunday included, gets the following
                ' calendar day.
                If Date.Now.DayOfWeek = DayOfWeek.Friday Then
                    vd.Valore = Date.Now.AddDays(3).ToString("dd/MM/yyyy")
                ElseIf Date.Now.DayOfWeek = DayOfWeek.Saturday Then
                    vd.Valore = Date.Now.AddDays(2).ToString("dd/MM/yyyy")
                Else
                    vd.Valore = Date.Now.AddDays(1).ToString("dd/MM/yyyy")
                End If
                ArrayValoriDinamici.Add(vd)
            End If

            ' Body only, like DV_DAYN+1. The first document's Numero is placed in the query string
            ' of a fixed tracking link.
            If If(testomail, "").ToString.Trim.IndexOf("%DV_LOMBAR%") <> -1 Then
                Dim vd As New FunzioniPagineSito.ValoreDinamico
                vd.Codice = "DV_LOMBAR"
                Dim it As FunzioniDocumentale.DocumentProperty = ArrayDocumenti.Item(0)
                vd.Valore = "<a link href='http://as777.bartolini.it/vas/sped_RicDocMit_load.hsm?docmit=" & it.Numero & "&ksu=KSU_CODE&lang=it'>Cliccare sul link seguente</a>"
                ArrayValoriDinamici.Add(vd)
            End If

            If If(testomail, "").ToString.Trim.IndexOf("%DV_VALIST%") <> -1 OrElse _
             If(testoOggetto, "").ToString.Trim.IndexOf("%DV_VALIST%") <> -1 Then
                Dim vd As New FunzioniPagineSito.ValoreDinamico
                vd.Codice = "DV_VALIST"
                ' For every document whose search filter holds a valid PeriodoA date, that date is
                ' appended in bold with no separator between dates. Documents without one add
                ' nothing, and the value stays unset when none qualify.
                For Each itm As FunzioniDocumentale.DocumentProperty In ArrayDocumenti
                    Dim itFIlter = FunzioniDocumentale.RecuperaFiltriRicercaDocumento(itm.Codice)
                    If Utility.IsDate(itFIlter.PeriodoA) Then
                        vd.Valore &= "<b>" & Date.ParseExact(itFIlter.PeriodoA, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy") & "</b>"

                    End If
                Next
                ArrayValoriDinamici.Add(vd)
            End If

            OggettoMail = testoOggetto
            corpoMail = testomail
            ' The chosen subject and body go to GeneraOggettoCorpoMail with the template's Css and
            ' Lingua and the collected values. A False result is turned into an exception that
            ' names the template's chiave.
            If Me.GeneraOggettoCorpoMail(DBdata, DBdataTran, OggettoMail, corpoMail, ModelloMail.Css, ModelloMail.Lingua, ArrayValoriDinamici, Nothing) = False Then
                Throw New Exception("er_GeneraOggettoCorpoMail_" & ModelloMail.chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Returns the send key used, or 0 on any failure. The key is not stored here, and the caller's
    ''' transaction holds the lock taken by the query.
    ''' </summary>
    Public Function SpedisciMail(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, mailSender As String, mailTo As String, OggettoMail As String, TestoMail As Object, ArrayAllegati As ArrayList, FeedBack As Boolean, Optional mailCC As String = Nothing, Optional mailCCN As String = Nothing, Optional ConfermaLettura As Boolean = False) As Integer

        Try
            Dim ChiaveInviomail As Integer = 1
            ' FOR UPDATE locks the company's rows until the caller's transaction ends, so two
            ' sends in parallel transactions do not read the same maximum. The next key is MAX +
            ' 1: with a maximum of 41 the key is 42, and with no rows it stays 1.
            Dim sqlc As String = "SELECT MAX(CHIAVEINVIO) FROM dt_arch_docinv WHERE DITTA=? FOR UPDATE"
            Dim comm As New Odbc.OdbcCommand(sqlc, DBdata, DBdataTran)
            comm.Parameters.AddWithValue("@DITTA", Me.Login.Azienda)
            Dim MaxChiaveInOk As Object = comm.ExecuteScalar
            If MaxChiaveInOk IsNot Nothing AndAlso MaxChiaveInOk IsNot DBNull.Value Then
                ChiaveInviomail = Integer.Parse(MaxChiaveInOk) + 1
            End If

            ' With FeedBack set, the key is appended to the subject, so a subject "Invoice"
            ' becomes "Invoice [IDMAIL:42]".
            If FeedBack Then
                OggettoMail = OggettoMail & " [IDMAIL:" & ChiaveInviomail & "]"
            End If

            ' All SMTP host, credential, port and SSL settings come from Login. A False result
            ' from SendMail becomes an exception, so the caller gets 0 and not a key.
            If Utility.SendMail(mailSender, mailTo, mailCC, mailCCN, Me.Login.SMTP, Me.Login.SMTPUser, Me.Login.SMTPPassword, Me.Login.SMTPPort, Me.Login.SMTPSSL, TestoMail, True, OggettoMail, ArrayAllegati, False, ConfermaLettura) = False Then
                Throw New Exception("er_SendMail")
            End If
            Return ChiaveInviomail
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' A standalone overload that opens its own connection and transaction, delegates to the
    ''' overload below, and commits only when every row and status update succeeded.
    ''' </summary>
    Public Function InserisciDocumentiInInviati(ChiaveInvio As Integer, ArrayDocumenti As ArrayList, IndirizzoInvio As String, Intestatario As String, TipoDestinatario As String,
                                                Destinatario As String, ContattoDestinatario As String, IndirizzoDestinatario As String, modelloMail As String, kInvio As Integer,
                                                codeComunicazione As Integer) As Boolean


        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            ' The company database is named by Login.DBAziendaString.
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If InserisciDocumentiInInviati(DBdata, DBdataTran, ChiaveInvio, ArrayDocumenti, IndirizzoInvio, Intestatario, TipoDestinatario, Destinatario, ContattoDestinatario, IndirizzoDestinatario, modelloMail, kInvio, codeComunicazione) = False Then
                Throw New Exception("er_InserisciDocumentiInInviati")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' The transaction is Nothing when the failure came before BeginTransaction, so nothing
            ' is rolled back in that case.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            ' The connection is closed here on every failure path, and after a successful commit
            ' it is already closed.
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction and neither commits nor rolls back. On a False result
    ''' the caller must roll back to discard any rows already inserted for earlier documents. Every
    ''' document gets a row with the same ChiaveInvio.
    ''' </summary>
    Public Function InserisciDocumentiInInviati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveInvio As Integer, ArrayDocumenti As ArrayList, IndirizzoInvio As String, Intestatario As String, TipoDestinatario As String, Destinatario As String, ContattoDestinatario As String, IndirizzoDestinatario As String, modelloMail As String, kInvio As Integer, codeComunicazione As Integer) As Boolean

        Try
            For Each itm As FunzioniDocumentale.DocumentProperty In ArrayDocumenti
                Dim SqlIns As String = "INSERT INTO dt_arch_docinv (INUSE,USERINUSE,PRGINUSE,STATO,DITTA,CHIAVEINVIO,CODICE,TIPO,TIPOINVIO,DATAORAINVIO,TIPOINTESTATARIO,INTESTATARIO,INDIRIZZOINTESTATARIO,TIPODESTINATARIO,DESTINATARIO,CONTATTODESTINATARIO,INDIRIZZODESTINATARIO,MODELLOMAIL,KINVIO,COMUNICAZIONE)"
                SqlIns &= " VALUES(0,'','','',?,"
                ' Numeric values are written straight into the SQL text. String values pass
                ' through Utility.ValidateString with MatchType.Sql, and only DITTA is bound as a
                ' parameter.
                SqlIns &= ChiaveInvio & ","
                SqlIns &= itm.Codice & ","
                SqlIns &= "'" & Me.Utility.ValidateString(itm.TipoDocumento, TelnoVan.TelnoVan.MatchType.Sql) & "',"
                SqlIns &= "'MAIL',"
                ' The invariant culture keeps the timestamp format the same whatever the server's
                ' culture is.
                SqlIns &= "'" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
                SqlIns &= "'',"
                ' IndirizzoInvio is stored in INDIRIZZOINTESTATARIO, and TIPOINTESTATARIO is
                ' always written empty.
                SqlIns &= "'" & Me.Utility.ValidateString(If(Intestatario, ""), TelnoVan.TelnoVan.MatchType.Sql) & "',"
                SqlIns &= "'" & Me.Utility.ValidateString(If(IndirizzoInvio, ""), TelnoVan.TelnoVan.MatchType.Sql) & "',"
                SqlIns &= "'" & Me.Utility.ValidateString(If(TipoDestinatario, ""), TelnoVan.TelnoVan.MatchType.Sql) & "',"
                SqlIns &= "'" & Me.Utility.ValidateString(If(Destinatario, ""), TelnoVan.TelnoVan.MatchType.Sql) & "',"
                SqlIns &= "'" & Me.Utility.ValidateString(If(ContattoDestinatario, ""), TelnoVan.TelnoVan.MatchType.Sql) & "',"
                SqlIns &= "'" & Me.Utility.ValidateString(If(IndirizzoDestinatario, ""), TelnoVan.TelnoVan.MatchType.Sql) & "',"
                SqlIns &= "'" & Me.Utility.ValidateString(If(modelloMail, ""), TelnoVan.TelnoVan.MatchType.Sql) & "',"
                SqlIns &= kInvio & ","
                SqlIns &= codeComunicazione & ")"

                Dim commXInvio As New Odbc.OdbcCommand(SqlIns, DBdata, DBdataTran)
                commXInvio.Parameters.AddWithValue("@DITTA", Me.Login.Azienda)
                ' An insert that affects no rows counts as a failure for the whole batch.
                If commXInvio.ExecuteNonQuery <= 0 Then
                    Throw New Exception("er_inseriscidocumentiinviati")
                End If

                Dim FunzioniDocumentale As New FunzioniDocumentale(Me.Login)
                ' A failed or throwing status update does not stop the send. The document is
                ' logged as a warning and queued so it can be marked as sent later. Only a failure
                ' to queue it aborts the method.
                Try
                    If (FunzioniDocumentale.SettaStatoInvioDocumento(DBdata, DBdataTran, itm, FunzioniDocumentale.StatoInvioDocumento.Inviato) = False) Then
                        Throw New Exception("er_SettaStatoInvioDocumento")
                    End If
                Catch ex As Exception
                    Me.Utility.LogRecord("SettaStatoInvioDocumento", "Chiave Inserita nella coda documenti da settare come inviati COD doc dt_arch " & itm.Codice, TelnoVan.TelnoVan.LogLevel.Warning, "PWNET")
                    If (FunzioniDocumentale.InserisciInCodaXSettaStatoInvioDocumento(DBdata, DBdataTran, itm.Codice, FunzioniDocumentale.StatoInvioDocumento.Inviato) = False) Then
                        Throw New Exception("er_InserisciInCodaXSettaStatoInvioDocumento_KDOC_" & itm.Codice)
                    End If
                End Try

            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function

End Class
