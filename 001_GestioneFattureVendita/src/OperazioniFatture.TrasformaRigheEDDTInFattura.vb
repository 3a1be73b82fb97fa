' Turns a sales invoice's pending rows in the transit area, or one delivery note (DDT) picked by
' key, into a new sales invoice, then pushes that invoice through the configured print and archive
' steps. Each entry point opens its own ODBC connections to the company database: one write
' connection that carries a transaction and a separate read connection. The DDT path also opens a
' transacted connection to the archive database. Every invoice header field is read from the
' request and passed to the PWKernel invoice functions. Transactions are committed before the PDF
' is generated and printed, and failures are logged, then reported through a -1 return or a page
' redirect carrying an error code.
Imports System.Data.Odbc
Imports PWKernel.FunzioniFattureVendita
Imports System.Globalization
Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Used only after a print configuration in StampaStampa or StampaGeneraInviaMail mode has been
    ''' met, to put the archived invoice document into the documents transit area.
    ''' </summary>
    Private FunzioniInvioDocumenti As PWKernel.FunzioniInvioDocumenti


    ''' <summary>
    ''' Runs the worker overload inside a transaction, commits it, then reloads the new invoice and
    ''' runs the print and archive configurations for it. Returns the new invoice key, or -1 on any
    ''' failure, including failures after the commit.
    ''' </summary>
    Private Function TrasformaRigheFatturaInTransito(EseguiScript As Boolean) As Integer
        Dim dbdata As New OdbcConnection
        Dim dbdatatran As OdbcTransaction = Nothing
        ' Separate connection outside the transaction, passed to the worker for lookups such as
        ' the sale reason and the numbering configuration.
        Dim dbdataread As New OdbcConnection
        Try
            dbdata.ConnectionString = Login.DBAziendaString
            dbdata.Open()
            dbdatatran = dbdata.BeginTransaction
            dbdataread.ConnectionString = Login.DBAziendaString
            dbdataread.Open()

            ' The worker catches its own errors and returns -1. It returns 0 when the request
            ' action is not "trasformarighefatturaintransito". Both cases fall under <= 0 here and
            ' become an exception, so the transaction is rolled back in the catch.
            Dim intChiave As Integer = TrasformaRigheFatturaInTransito(dbdata, dbdatatran, dbdataread, EseguiScript)
            If intChiave <= 0 Then Throw New Exception("er_TrasformaRigheFatturaInTransito_" & Request("azione"))
            ' After Commit the variable is set to Nothing, so a later failure in the print steps
            ' skips the Rollback in the catch. The invoice stays saved, but the method still
            ' returns -1.
            If Not dbdatatran Is Nothing Then
                dbdatatran.Commit()
                dbdatatran = Nothing

                Dim esito As Boolean = False
                ' Reloads the committed header from the company connection, now outside any
                ' transaction, to get the sale reason and the original holder used to select print
                ' configurations.
                Dim Fattura As TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(dbdata, intChiave)
                If Not Fattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & intChiave)

                ' The holder's registry record supplies the nation used to match print
                ' configurations. An empty Codice means the holder was not found.
                Dim anaFatt As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(dbdata, Fattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinitoperelemento, False, False, False, False, False)
                If (anaFatt.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Fattura.IntestatarioOriginale)

                ' Fetches the print configurations for sales invoices that match this sale reason,
                ' nation, holder and the logged-in user.
                Dim listPar As System.Collections.ArrayList = FunzioniStampe.RecuperaConfigurazioni(dbdata, PWKernel.FunzioniStampe.Tipologia.FattureVendita,
                                                                                         Fattura.Causale, "",
                                                                                         anaFatt.Nazione,
                                                                                         Fattura.IntestatarioOriginale,
                                                                                         Login.Utente, "", "")
                Dim pdfFattura As String
                ' With no matching configuration, no PDF is generated and nothing is archived or
                ' printed; the invoice key is still returned.
                If Not listPar Is Nothing AndAlso listPar.Count > 0 Then
                    pdfFattura = GeneraPdfFattura(Fattura.Chiave, True, ListaParametri, False)
                    If (pdfFattura & "").Trim <> "" Then
                        Dim ChiaveArchiviazione As Integer = 0
                        Dim FlgArchiviato As Boolean = False

                        ' Works on each configuration in list order. The archive key produced by
                        ' the first archiving configuration is reused by all later ones.
                        For Each conf As PWKernel.FunzioniStampe.ConfigurazioneStampa In listPar
                            ' The Not(...) part is true when AutoStampa is StampaGeneraStampa or
                            ' StampaStampa, so archiving happens once, at the first configuration
                            ' in one of those two modes or in StampaGeneraInviaMail. Example: for
                            ' [StampaSenzaGenerare, StampaStampa], nothing is archived on the
                            ' first pass and the second pass archives.
                            If FlgArchiviato = False AndAlso (Not (conf.AutoStampa <> FunzioniStampe.EnumAutoStampa.StampaGeneraStampa AndAlso conf.AutoStampa <> FunzioniStampe.EnumAutoStampa.StampaStampa) OrElse conf.AutoStampa = FunzioniStampe.EnumAutoStampa.StampaGeneraInviaMail) Then
                                ' The PDF string is decrypted before archiving. A non-positive
                                ' archive key aborts the whole operation through the catch.
                                ChiaveArchiviazione = FunzioniFattureVendita.ArchiviaDocFatturaVendita(Fattura.Chiave, Utility.DecryptData(pdfFattura), False, False, "")
                                If Not ChiaveArchiviazione > 0 Then Throw New Exception("er_ArchiviaDocFatturaVendita_" & Fattura.Chiave)
                                FlgArchiviato = True
                            End If
                            ' These two modes ask for the document to be placed in the transit
                            ' area once the loop ends.
                            If conf.AutoStampa = FunzioniStampe.EnumAutoStampa.StampaStampa OrElse conf.AutoStampa = FunzioniStampe.EnumAutoStampa.StampaGeneraInviaMail Then
                                esito = True
                            End If

                            ' These modes queue a print job that points to the archived document
                            ' by its key, with empty content. Archiving happened earlier in the
                            ' same pass, so the key is already positive here.
                            If conf.AutoStampa = FunzioniStampe.EnumAutoStampa.StampaGeneraStampa OrElse conf.AutoStampa = FunzioniStampe.EnumAutoStampa.StampaStampa Then
                                If Not FunzioniStampe.InserisciDocumentoDaStampare("", conf.Stampante, "", ChiaveArchiviazione, PWKernel.FunzioniStampe.Tipologia.FattureVendita, 1, 0, conf.Chiave, 0, 0, conf.CodaStampa, conf.IncrementaEtich, "") Then Throw New Exception("er_InserisciDocumentoDaStampare_" & Fattura.Chiave)
                            Else
                                ' This mode sends the decrypted PDF content itself to the print
                                ' queue, with archive key 0, and never archives.
                                If conf.AutoStampa = FunzioniStampe.EnumAutoStampa.StampaSenzaGenerare Then
                                    If Not FunzioniStampe.InserisciDocumentoDaStampare(Utility.DecryptData(pdfFattura), conf.Stampante, "", 0, PWKernel.FunzioniStampe.Tipologia.FattureVendita, 1, 0, conf.Chiave, 0, 0, conf.CodaStampa, conf.IncrementaEtich, "") Then Throw New Exception("er_InserisciDocumentoDaStampare_" & Fattura.Chiave)
                                End If
                            End If
                        Next
                        ' esito is only set by modes that also trigger archiving, so
                        ' ChiaveArchiviazione is positive whenever this branch runs.
                        If esito Then
                            If Not FunzioniInvioDocumenti.InserisciInDocumentiInAreaDiTransito(ChiaveArchiviazione) Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
                        End If
                    End If
                End If
            End If
            ' Explicit close on the success path. The Finally block closes again only connections
            ' whose state is not Closed (value 0).
            dbdata.Close()
            dbdataread.Close()

            Return intChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Only a transaction still pending is rolled back. A transaction already committed was
            ' cleared to Nothing above.
            If Not dbdatatran Is Nothing Then dbdatatran.Rollback()
            Return -1
        Finally
            If dbdata.State <> 0 Then dbdata.Close()
            If dbdataread.State <> 0 Then dbdataread.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads every header field from the request, checks the sale reason and numbering
    ''' configuration, then acts only when the action is "trasformarighefatturaintransito". If
    ''' transit rows exist for the holder, it builds the invoice from them. Otherwise it creates an
    ''' empty header and advances the invoice number counter. It never commits or rolls back; the
    ''' caller owns DBDataTran. On error it returns -1.
    ''' </summary>
    Private Function TrasformaRigheFatturaInTransito(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, EseguiScript As Boolean) As Integer
        Try
            Dim ChiaveFattura As Integer = 0

            Dim DistintaPerBaseMellalia As Boolean = False

            ' Boolean.Parse throws on any text other than True or False, which ends the method
            ' with -1.
            If ListaParametri.ContainsKey("DISTINTABASEELOS") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) Then
                DistintaPerBaseMellalia = True
            End If

            Dim indirizzocliefatt As Integer = 0
            ' Missing or blank numeric fields stay 0. Non-numeric text makes CInt throw, and the
            ' method returns -1.
            If (Request("indirizzocliefatt") & "").Trim() <> "" Then
                indirizzocliefatt = CInt(Request("indirizzocliefatt"))
            End If

            ' A missing rifcliesped becomes an empty string.
            Dim rifcliesped As String = If(Request("rifcliesped"), "")
            Dim indirizzocliesped As Integer = 0
            If (Request("indirizzocliesped") & "").Trim() <> "" Then
                indirizzocliesped = CInt(Request("indirizzocliesped"))
            End If

            Dim esenzioneiva As Integer = 0
            If Request("esenzioneiva") & "" <> "" Then
                esenzioneiva = Integer.Parse(If(Request("esenzioneiva"), ""))
            End If
            Dim contattoriffatturazione As Integer = 0
            If (Request("contattoriffatturazione") & "").Trim() <> "" Then
                contattoriffatturazione = CInt(Request("contattoriffatturazione"))
            End If
            Dim contattorifspedizione As Integer = 0
            If (Request("contattorifspedizione") & "").Trim() <> "" Then
                contattorifspedizione = CInt(Request("contattorifspedizione"))
            End If
            Dim scontopagamento As Decimal = 0
            If (Request("scontopagamento") & "").Trim() <> "" Then
                ' The comma is replaced with a dot before parsing with FormatoDecimali, so "2,5"
                ' and "2.5" reach the parser in the same form.
                scontopagamento = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            End If
            Dim tipoSconto As PWKernel.FunzioniModalitaPagamento.tipoScontoPag = PWKernel.FunzioniModalitaPagamento.tipoScontoPag.NonDefinito
            If (Request("tiposcontopagamento") & "").Trim() <> "" Then
                ' The integer from the request is converted straight to the tipoScontoPag enum.
                ' With no value it stays NonDefinito.
                tipoSconto = CInt(Request("tiposcontopagamento"))
            End If
            Dim contattorifintestatario As Integer = 0
            If (Request("contattorifintestatario") & "").Trim() <> "" Then
                contattorifintestatario = CInt(Request("contattorifintestatario"))
            End If
            Dim indirizzointestatario As Integer = 0
            If (Request("indirizzointestatario") & "").Trim() <> "" Then
                indirizzointestatario = CInt(Request("indirizzointestatario"))
            End If
            Dim CausaleVendita As String = Request("causale") & ""
            Dim causale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(dbDataRead, CausaleVendita)
            ' An empty Codice means the requested sale reason does not exist, which aborts before
            ' anything is written.
            If (causale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita")

            ' causalefinta only filters which transit rows are fetched. The
            ' NONFILTRAREPERCAUSALEVENDITA parameter empties it so rows are taken regardless of
            ' sale reason, while the real sale reason still goes on the invoice.
            Dim causalefinta As String = CausaleVendita
            If ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri("NONFILTRAREPERCAUSALEVENDITA")) Then
                causalefinta = ""
            End If

            Dim prefattura As Boolean = False
            If (Request("prefattura") & "").Trim <> "" Then prefattura = Boolean.Parse(Request("prefattura"))

            Dim codiceConfig As String = "FATVEN"
            ' Pre-invoices use the PREFAT numbering configuration instead of FATVEN.
            If prefattura Then codiceConfig = "PREFAT"
            ' Only the first value of the returned collection is used, cast to an ArrayList. An
            ' empty list aborts.
            Dim NumDocconfig As ArrayList = CType(FunzioniPegasoWeb.recuperaConfNumDocDaCausale(dbDataRead, codiceConfig, FunzioniAnagrafiche.TipoCausale.Vendita, causale.TipoCausale, causale.Codice).Values(0), ArrayList)
            If NumDocconfig.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_" & codiceConfig)

            Dim numerofattura As String = Request("numerofattura")

            Dim raggrupparighe As PWKernel.FunzioniFattureVendita.RaggrupaRighe = 0
            ' Row grouping from the request is honoured only when the company parameter
            ' DDTASSOCIATE is set; otherwise it stays 0.
            If CBool(Login.ParametriAziendali.ContainsKey("DDTASSOCIATE") AndAlso Login.ParametriAziendali("DDTASSOCIATE")) Then
                If (Request("raggrupparighe") & "").Trim() <> "" Then
                    raggrupparighe = Integer.Parse((Request("raggrupparighe") & "").Trim)
                End If
            End If

            Dim ftdaemettere As Boolean = False
            If (Request("ftdaemettere") & "").Trim <> "" Then ftdaemettere = Boolean.Parse(Request("ftdaemettere"))

            Dim DataDdtRiferimento As Integer = 0
            If (Request("dataddtriferimento") & "").Trim <> "" Then DataDdtRiferimento = Integer.Parse(Request("dataddtriferimento"))

            Dim cambio As Decimal = 0
            If (Request("cambio") & "").Trim <> "" Then cambio = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)
            Dim dtfattdaemettere As Integer = 0
            ' The date is kept only when Utility.IsDate accepts it, and is then stored as an
            ' integer. Otherwise it stays 0.
            If Utility.IsDate((Request("dtfattdaemettere") & "").Trim) Then dtfattdaemettere = CInt((Request("dtfattdaemettere") & "").Trim)

            If Request("azione") & "" = "trasformarighefatturaintransito" Then
                If ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri("NONFILTRAREPERCAUSALEVENDITA")) Then
                    causalefinta = ""
                End If
                ' Reads the pending rows inside the write transaction, for the requested holder
                ' and the causalefinta filter.
                Dim Lista As ArrayList = FunzioniFattureVendita.RecuperaRigheFattureVenditaInTransito(DBData, DBDataTran, Request("intestatario"), causalefinta, True, 0, "")

                ' Rows present: one call builds header and rows from the list. No rows: only a
                ' header is created, and the number counter is set separately below.
                If Lista.Count > 0 Then
                    ' datafattura and datadecorrenza go through CInt without a date check, so a
                    ' missing or non-numeric value throws and ends with -1.
                    ChiaveFattura = FunzioniFattureVendita.CreaNuovaFatturaVenditaDaRigheInTransito(DBData, DBDataTran, dbDataRead, numerofattura, CInt(Request("datafattura")), Request("intestatario"), Request("cliefatt"),
                                                                                       indirizzocliefatt, rifcliesped, indirizzocliesped, If(Request("valuta"), ""), If(Request("causale"), ""),
                                                                                       If(Request("descrizione"), ""), If(Request("modalitapagamento"), ""),
                                                                                       If(Request("aspettoesterioredeibeni1"), ""),
                                                                                       If(Request("aspettoesterioredeibeni2"), ""), If(Request("modalitaconsegna"), ""),
                                                                                       If(Request("modalitaspedizione"), ""), If(Request("vettore"), ""), If(Request("vettore2"), ""),
                                                                                       Lista, DistintaPerBaseMellalia, DistintaPerBaseMellalia, esenzioneiva, contattoriffatturazione,
                                                                                       contattorifspedizione, If(Request("bancaappoggio"), ""), If(Request("originemerce"), ""),
                                                                                       scontopagamento, tipoSconto, contattorifintestatario, indirizzointestatario, (Request("bancacliente") & "").Trim, CInt((Request("datadecorrenza") & "").Trim), prefattura, cambio,
                                                                                       raggrupparighe, "", (Request("riferimentifatture") & "").Trim, (Request("riferimentiddt") & "").Trim, DataDdtRiferimento, (Request("motivazionedoc") & "").Trim, (Request("riffattele") & "").Trim, ftdaemettere, dtfattdaemettere)
                    If ChiaveFattura <= 0 Then Throw New Exception("er_TrasformaRigheOrdineInTransito")
                Else
                    ' Unlike the rows branch, this call receives the real sale reason
                    ' CausaleVendita rather than causalefinta.
                    ChiaveFattura = FunzioniFattureVendita.CreaTestataFatturaVendita(DBData, DBDataTran, dbDataRead, numerofattura, CInt(Request("datafattura")), Request("intestatario"), Request("cliefatt"), indirizzocliefatt, rifcliesped, indirizzocliesped,
                                                                           CausaleVendita, If(Request("modalitapagamento"), ""), If(Request("valuta"), ""),
                                                                           If(Request("aspettoesterioredeibeni1"), ""),
                                                                           If(Request("aspettoesterioredeibeni2"), ""), If(Request("modalitaconsegna"), ""),
                                                                           If(Request("modalitaspedizione"), ""), If(Request("vettore"), ""), If(Request("vettore2"), ""),
                                                                           esenzioneiva, contattoriffatturazione,
                                                                           contattorifspedizione, If(Request("bancaappoggio"), ""), If(Request("originemerce"), ""),
                                                                           scontopagamento, tipoSconto, contattorifintestatario, indirizzointestatario, (Request("bancacliente") & "").Trim, True, False, CInt((Request("datadecorrenza") & "").Trim), prefattura,
                                                                           raggrupparighe, "", (Request("riferimentifatture") & "").Trim, (Request("riferimentiddt") & "").Trim, DataDdtRiferimento, (Request("motivazionedoc") & "").Trim, cambio, False, (Request("riffattele") & "").Trim, ftdaemettere, dtfattdaemettere)
                    If ChiaveFattura <= 0 Then Throw New Exception("er_CreaTestataFatturaVendita")

                    ' The year passed to the counter is the first four characters of datafattura.
                    ' The counter update uses the numbering configuration chosen above (FATVEN or
                    ' PREFAT).
                    If Not FunzioniFattureVendita.SettaContatoreNumeroFatturaVendita(DBData, DBDataTran, numerofattura, CInt(Request("datafattura").ToString.Substring(0, 4)), NumDocconfig) Then Throw New Exception("ER_SettaContatoreNumeroFatturaVendita")
                End If
            End If
            ' The new-invoice window script is produced here, before the wrapper overload commits.
            If EseguiScript Then
                GeneraWindowRichiestaPassaggioAScheda_NuovaFattura(ChiaveFattura)
            End If
            Return ChiaveFattura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Only in script mode is the user sent back to the transit rows area with the error
            ' code. Otherwise the -1 return alone reports the failure.
            If EseguiScript Then
                VaiAreaTransitoRigheFattura("er_TrasformaRigheFatturaInTransito")
            End If
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Creates an invoice from the delivery note whose key is in chiaveddt, using two transactions:
    ''' one on the company database and one on the archive database. After committing both, it runs
    ''' the same print and archive configuration steps as the transit path and opens the new
    ''' invoice. On error it rolls back whatever is still open and redirects to the DDT card.
    ''' </summary>
    Private Sub TrasformaDDTInFattura()
        Dim dbdata As New OdbcConnection
        Dim dbdatatran As OdbcTransaction = Nothing

        ' Archive database connection, with its own transaction that is passed to
        ' CreaFatturaDaDDTVendita together with the company one.
        Dim dbDataDoc As New OdbcConnection
        Dim dbDataDocTran As OdbcTransaction = Nothing

        ' Read-only company connection with no transaction, used for lookups.
        Dim dbdataread As New OdbcConnection

        Try
            dbdata.ConnectionString = Login.DBAziendaString
            dbdata.Open()
            dbdatatran = dbdata.BeginTransaction

            dbDataDoc.ConnectionString = Login.DBArchivioString
            dbDataDoc.Open()
            dbDataDocTran = dbDataDoc.BeginTransaction

            dbdataread.ConnectionString = Login.DBAziendaString
            dbdataread.Open()
            ' Same request parsing as the transit path. Here any exception rolls back both
            ' transactions and redirects to the DDT card.
            Dim DistintaPerBaseMellalia As Boolean = False

            If ListaParametri.ContainsKey("DISTINTABASEELOS") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) Then
                DistintaPerBaseMellalia = True
            End If

            Dim indirizzocliefatt As Integer = 0
            If (Request("indirizzocliefatt") & "").Trim() <> "" Then
                indirizzocliefatt = CInt(Request("indirizzocliefatt"))
            End If

            Dim rifcliesped As String = If(Request("rifcliesped"), "")
            Dim indirizzocliesped As Integer = 0
            If (Request("indirizzocliesped") & "").Trim() <> "" Then
                indirizzocliesped = CInt(Request("indirizzocliesped"))
            End If

            Dim esenzioneiva As Integer = 0
            If Request("esenzioneiva") & "" <> "" Then
                esenzioneiva = Integer.Parse(If(Request("esenzioneiva"), ""))
            End If
            Dim contattoriffatturazione As Integer = 0
            If (Request("contattoriffatturazione") & "").Trim() <> "" Then
                contattoriffatturazione = CInt(Request("contattoriffatturazione"))
            End If
            Dim contattorifspedizione As Integer = 0
            If (Request("contattorifspedizione") & "").Trim() <> "" Then
                contattorifspedizione = CInt(Request("contattorifspedizione"))
            End If
            Dim scontopagamento As Decimal = 0
            If (Request("scontopagamento") & "").Trim() <> "" Then
                scontopagamento = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            End If
            Dim tipoSconto As PWKernel.FunzioniModalitaPagamento.tipoScontoPag = PWKernel.FunzioniModalitaPagamento.tipoScontoPag.NonDefinito
            If (Request("tiposcontopagamento") & "").Trim() <> "" Then
                tipoSconto = CInt(Request("tiposcontopagamento"))
            End If
            Dim contattorifintestatario As Integer = 0
            If (Request("contattorifintestatario") & "").Trim() <> "" Then
                contattorifintestatario = CInt(Request("contattorifintestatario"))
            End If
            Dim indirizzointestatario As Integer = 0
            If (Request("indirizzointestatario") & "").Trim() <> "" Then
                indirizzointestatario = CInt(Request("indirizzointestatario"))
            End If
            Dim CausaleVendita As String = Request("causale") & ""
            Dim causale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(dbdataread, CausaleVendita)
            ' An unknown sale reason aborts before any write is attempted on either database.
            If (causale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita")

            Dim causalefinta As String = CausaleVendita
            ' As in the transit path, the parameter empties only the filtering value.
            ' causale.Codice is still passed separately.
            If ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri("NONFILTRAREPERCAUSALEVENDITA")) Then
                causalefinta = ""
            End If

            Dim NumeroFattura As String = Request("numerofattura")
            Dim DataFattura As Integer = 0

            ' Unlike the transit path, an invalid or missing date is not an error here;
            ' DataFattura stays 0 and is passed on as 0.
            If Utility.IsDate((Request("datafattura") & "").Trim) Then DataFattura = CInt(Request("datafattura"))

            Dim prefattura As Boolean = False
            If (Request("prefattura") & "").Trim <> "" Then prefattura = Boolean.Parse(Request("prefattura"))

            ' Text fields are trimmed, and missing ones become empty strings before the call.
            Dim descrizione As String = (Request("descrizione") & "").Trim
            Dim intestatario As String = (Request("intestatario") & "").Trim
            Dim cliefatt As String = (Request("cliefatt") & "").Trim
            Dim modalitapagamento As String = (Request("modalitapagamento") & "").Trim
            Dim modalitaspedizione As String = (Request("modalitaspedizione") & "").Trim
            Dim modalitaconsegna As String = (Request("modalitaconsegna") & "").Trim
            Dim valuta As String = (Request("valuta") & "").Trim
            Dim aspettodeibeni1 As String = (Request("aspettoesterioredeibeni1") & "").Trim
            Dim aspettodeibeni2 As String = (Request("aspettoesterioredeibeni2") & "").Trim
            Dim vettore As String = (Request("vettore") & "").Trim
            Dim vettore2 As String = (Request("vettore2") & "").Trim
            Dim bancaAppoggio As String = (Request("bancaappoggio") & "").Trim
            Dim bancaCliente As String = (Request("bancacliente") & "").Trim
            Dim originemerce As String = (Request("originemerce") & "").Trim

            Dim DataInizioPrestazione As Integer = 0
            ' datadecorrenza likewise falls back to 0 when Utility.IsDate rejects it.
            If Utility.IsDate((Request("datadecorrenza") & "").Trim) Then DataInizioPrestazione = CInt(Request("datadecorrenza"))
            Dim raggrupparighe As PWKernel.FunzioniFattureVendita.RaggrupaRighe = 0
            ' Grouping is honoured only with the DDTASSOCIATE company parameter, as in the transit
            ' path.
            If CBool(Login.ParametriAziendali.ContainsKey("DDTASSOCIATE") AndAlso Login.ParametriAziendali("DDTASSOCIATE")) Then
                If (Request("raggrupparighe") & "").Trim() <> "" Then
                    raggrupparighe = Integer.Parse((Request("raggrupparighe") & "").Trim)
                End If
            End If
            Dim riferimentiddt As String = (Request("riferimentiddt") & "").Trim
            Dim DataDdtRiferimento As Integer = 0
            If Utility.IsDate((Request("dataddtriferimento") & "").Trim) Then DataDdtRiferimento = CInt(Request("dataddtriferimento"))

            Dim ftdaemettere As Boolean = False
            If (Request("ftdaemettere") & "").Trim <> "" Then ftdaemettere = Boolean.Parse(Request("ftdaemettere"))

            Dim dtfattdaemettere As Integer = 0
            If Utility.IsDate((Request("dtfattdaemettere") & "").Trim) Then dtfattdaemettere = CInt((Request("dtfattdaemettere") & "").Trim)

            Dim cambio As Decimal = 0
            If (Request("cambio") & "").Trim <> "" Then cambio = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)

            ' chiaveddt goes through CInt unchecked, so a missing key throws and leads to the
            ' error redirect.
            Dim ChiaveFattura As Integer = FunzioniFattureVendita.CreaFatturaDaDDTVendita(dbdata, dbdatatran, dbDataDoc, dbDataDocTran, dbdataread, CInt(Request("chiaveddt")), prefattura, NumeroFattura,
                                                                                          DataFattura, causale.Codice, causalefinta, descrizione, intestatario, cliefatt, indirizzocliefatt, rifcliesped, indirizzocliesped,
                                                                                          valuta, modalitapagamento, modalitaspedizione, modalitaconsegna, aspettodeibeni1, aspettodeibeni2,
                                                                                          vettore, vettore2, DistintaPerBaseMellalia, esenzioneiva, contattoriffatturazione, contattorifspedizione,
                                                                                          bancaAppoggio, bancaCliente, originemerce, scontopagamento, tipoSconto, contattorifintestatario, indirizzointestatario, DataInizioPrestazione, cambio, raggrupparighe, "", riferimentiddt, DataDdtRiferimento, (Request("riffattele") & "").Trim, ftdaemettere, dtfattdaemettere)

            ' A non-positive key triggers rollback of both transactions in the catch.
            If ChiaveFattura <= 0 Then Throw New Exception("er_CreaFatturaDaDDTVendita_" & Request("chiaveddt"))

            ' The archive transaction is committed first, then the company one. Each is set to
            ' Nothing once committed, so the catch rolls back only what is still open.
            If Not dbdatatran Is Nothing Then
                dbDataDocTran.Commit()
                dbDataDocTran = Nothing
                dbdatatran.Commit()
                dbdatatran = Nothing

                ' The holder comes from the request value, not from a reloaded header, and
                ' supplies the nation for matching print configurations.
                Dim anaFatt As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(dbdata, intestatario, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Predefinitoperelemento, False, False, False, False, False)
                If (anaFatt.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & intestatario)

                Dim esito As Boolean = False
                Dim listPar As System.Collections.ArrayList = FunzioniStampe.RecuperaConfigurazioni(dbdata, PWKernel.FunzioniStampe.Tipologia.FattureVendita,
                                                                                         causale.Codice, "",
                                                                                         anaFatt.Nazione,
                                                                                         intestatario,
                                                                                         Login.Utente, "", "")
                Dim pdfFattura As String
                If Not listPar Is Nothing AndAlso listPar.Count > 0 Then
                    ' The steps below match the transit path: archive once at the first
                    ' StampaGeneraStampa, StampaStampa or StampaGeneraInviaMail configuration,
                    ' queue print jobs by archive key or by raw PDF, and use the transit area when
                    ' esito is set.
                    pdfFattura = GeneraPdfFattura(ChiaveFattura, True, ListaParametri, False)
                    If (pdfFattura & "").Trim <> "" Then
                        Dim ChiaveArchiviazione As Integer = 0
                        Dim FlgArchiviato As Boolean = False

                        For Each conf As PWKernel.FunzioniStampe.ConfigurazioneStampa In listPar
                            ' True for StampaGeneraStampa, StampaStampa or StampaGeneraInviaMail,
                            ' and only while nothing has been archived yet.
                            If FlgArchiviato = False AndAlso (Not (conf.AutoStampa <> FunzioniStampe.EnumAutoStampa.StampaGeneraStampa AndAlso conf.AutoStampa <> FunzioniStampe.EnumAutoStampa.StampaStampa) OrElse conf.AutoStampa = FunzioniStampe.EnumAutoStampa.StampaGeneraInviaMail) Then
                                ChiaveArchiviazione = FunzioniFattureVendita.ArchiviaDocFatturaVendita(ChiaveFattura, Utility.DecryptData(pdfFattura), False, False, "")
                                If Not ChiaveArchiviazione > 0 Then Throw New Exception("er_ArchiviaDocFatturaVendita_" & ChiaveFattura)
                                FlgArchiviato = True
                            End If
                            If conf.AutoStampa = FunzioniStampe.EnumAutoStampa.StampaStampa OrElse conf.AutoStampa = FunzioniStampe.EnumAutoStampa.StampaGeneraInviaMail Then
                                esito = True
                            End If

                            ' The print job refers to the archived copy through
                            ' ChiaveArchiviazione, which archiving set earlier in this same pass.
                            If conf.AutoStampa = FunzioniStampe.EnumAutoStampa.StampaGeneraStampa OrElse conf.AutoStampa = FunzioniStampe.EnumAutoStampa.StampaStampa Then
                                If Not FunzioniStampe.InserisciDocumentoDaStampare("", conf.Stampante, "", ChiaveArchiviazione, PWKernel.FunzioniStampe.Tipologia.FattureVendita, 1, 0, conf.Chiave, 0, 0, conf.CodaStampa, conf.IncrementaEtich, "") Then Throw New Exception("er_InserisciDocumentoDaStampare_" & ChiaveFattura)
                            Else
                                If conf.AutoStampa = FunzioniStampe.EnumAutoStampa.StampaSenzaGenerare Then
                                    ' StampaSenzaGenerare sends the decrypted PDF content
                                    ' directly, with archive key 0.
                                    If Not FunzioniStampe.InserisciDocumentoDaStampare(Utility.DecryptData(pdfFattura), conf.Stampante, "", 0, PWKernel.FunzioniStampe.Tipologia.FattureVendita, 1, 0, conf.Chiave, 0, 0, conf.CodaStampa, conf.IncrementaEtich, "") Then Throw New Exception("er_InserisciDocumentoDaStampare_" & ChiaveFattura)
                                End If
                            End If
                        Next
                        If esito Then
                            ' A failure here happens after commit, so the invoice stays saved, yet
                            ' the user is still redirected with the error code.
                            If Not FunzioniInvioDocumenti.InserisciInDocumentiInAreaDiTransito(ChiaveArchiviazione) Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
                        End If
                    End If
                End If
            End If


            ' All three connections are closed before the new-invoice window is requested. Finally
            ' repeats the close only for connections that are still open.
            dbDataDoc.Close()
            dbdata.Close()
            dbdataread.Close()

            ' Reached only when creation, commit and all print steps succeeded.
            GeneraWindowRichiestaPassaggioAScheda_NuovaFattura(ChiaveFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not dbDataDocTran Is Nothing Then dbDataDocTran.Rollback()
            If Not dbdatatran Is Nothing Then dbdatatran.Rollback()
            ' Any failure sends the user back to the DDT card with the er_creafattura code.
            VaiSchedaDDT("er_creafattura")
        Finally
            If dbDataDoc.State <> 0 Then dbDataDoc.Close()
            If dbdata.State <> 0 Then dbdata.Close()
            If dbdataread.State <> 0 Then dbdataread.Close()
        End Try
    End Sub

End Class
