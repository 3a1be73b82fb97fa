' Clears supplementary e-invoice data, loads invoice XML files and turns their detail lines into
' stored rows. Each deletion overload that takes only a key opens its own connection and
' transaction on the company database. It then calls the matching overload that takes a connection
' and transaction, and commits or rolls back depending on its Boolean result. The inner overloads
' never commit: they throw, log and return False, so the caller that owns the transaction decides
' what happens. AnalizzaFile_RIGHE reads an XPathNavigator from CreaNavigatorXML and inserts one
' row per invoice line. ControllaCorrispondenzaFileXmlScadModPag finds the notification's XML file
' and hands a navigator to its other overload.
Imports TelnoVan.Utility
Imports System.IO
Imports Ionic.Zip
Imports System.Math
Imports System.Web.HttpContext

Partial Public Class FunzioniFattureFornitore


    ''' <summary>
    ''' Deletes the due-date rows of a notification within the caller's transaction. Any failure is
    ''' logged and reported as False, and nothing is committed here.
    ''' </summary>
    Public Function EliminaScadenzeFattEle(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, KNotif As Integer) As Boolean

        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim campiWhere As New System.Collections.Specialized.StringCollection

            ' Rows with a null or empty DITTA match as well as rows of the current company. Single
            ' quotes in the company code are doubled so the SQL literal stays valid.
            campiWhere.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "')")
            campiWhere.Add("KNOTIF = " & KNotif)

            ' Only a negative count counts as failure, so a notification with no due-date rows
            ' still returns True.
            If Utility.DeleteRecord(DBData, DBDataTran, "tm_fattele_suppl_scad", campiWhere, True) < 0 Then Throw New Exception("er_Utility.DeleteRecord tm_fattele_suppl_scad KNOTIF:" & KNotif)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone wrapper: the whole deletion runs in a private transaction that is committed only
    ''' when the inner overload succeeds.
    ''' </summary>
    Public Function EliminaSuddivisioneIvaFattEle(Chiave As Integer) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            ' The inner overload swallows its own exception and returns False, so this throw is
            ' what routes that case to the rollback below.
            If Not EliminaSuddivisioneIvaFattEle(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaSuddivisioneIvaFattEle_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' Closes the connection on every failure path; on success it was already closed after
            ' the commit.
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes one VAT split row by key. Anything other than exactly one deleted row is an error,
    ''' including zero when the row is already gone, so the caller rolls back.
    ''' </summary>
    Public Function EliminaSuddivisioneIvaFattEle(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Chiave As Integer) As Boolean

        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim campiWhere As New System.Collections.Specialized.StringCollection

            campiWhere.Add("CHIAVE = " & Chiave)

            If Utility.DeleteRecord(DBData, DBDataTran, "tm_fattele_suppl_iva", campiWhere, True) <> 1 Then Throw New Exception("er_Utility.DeleteRecord tm_fattele_suppl_iva CHIAVE:" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same private-transaction wrapper as above, applied to every VAT split row of a notification.
    ''' </summary>
    Public Function EliminaSuddivisioniIvaFattEle(KNotif As Integer) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not EliminaSuddivisioniIvaFattEle(DBData, DBDataTran, KNotif) Then Throw New Exception("er_EliminaSuddivisioniIvaFattEle_" & KNotif)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> System.Data.ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Unlike the single-key delete, zero deleted rows is accepted here; only a negative count
    ''' fails.
    ''' </summary>
    Public Function EliminaSuddivisioniIvaFattEle(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, KNotif As Integer) As Boolean

        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim campiWhere As New System.Collections.Specialized.StringCollection

            campiWhere.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "')")
            campiWhere.Add("KNOTIF = " & KNotif)

            If Utility.DeleteRecord(DBData, DBDataTran, "tm_fattele_suppl_iva", campiWhere, True) < 0 Then Throw New Exception("er_Utility.DeleteRecord tm_fattele_suppl_iva KNOTIF:" & KNotif)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#Region "Carica File XML Fatture Elettroniche"

    ''' <summary>
    ''' Returns Nothing when the file does not exist or cannot be parsed, and the parse error is
    ''' logged.
    ''' </summary>
    Public Function CreaNavigatorXML(Percorso As String) As System.Xml.XPath.XPathNavigator
        Try
            If IO.File.Exists(Percorso) Then
                Dim settings As New System.Xml.XmlReaderSettings
                ' DTD processing is prohibited and no resolver is set, so no external entity is
                ' fetched. A file with a DOCTYPE fails to load and yields Nothing.
                settings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
                settings.XmlResolver = Nothing
                Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(Percorso, settings)
                    ' The XPathDocument holds the whole tree in memory, so the navigator stays
                    ' usable after the reader is disposed.
                    Dim doc As New System.Xml.XPath.XPathDocument(reader)
                    Return doc.CreateNavigator
                End Using
            End If

            Return Nothing
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses every DettaglioLinee element into a RigaFattEleSuppl and inserts it. Lookups use
    ''' DBDataRead, while inserts go through DBData, one transaction per row. When a row fails, only
    ''' that row's transaction is rolled back; earlier rows stay committed and the method returns
    ''' False.
    ''' </summary>
    Public Function AnalizzaFile_RIGHE(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataRead As Odbc.OdbcConnection, nav As System.Xml.XPath.XPathNavigator, ObjConfig As FunzioniPegasoWeb.ConfigFattEleSuppl, ObjNotif As NotificaFattEleSuppl, ObjForn As FunzioniElementi.AnagraficaElementi) As Boolean
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            Dim FunzAnag As New FunzioniAnagrafiche(Login)
            Dim rigaDoc As New RigaFattEleSuppl
            Dim confProd As New FunzioniPegasoWeb.ConfigProdotto
            Dim scontoMaggior As New ScontoFattEle
            Dim assogIva As New FunzioniAnagrafiche.AssoggettamentoFiscale
            Dim assogIvaFornitore As New FunzioniAnagrafiche.AssoggettamentoFiscale
            Dim nodeListCol As System.Xml.XPath.XPathNodeIterator
            Dim collIva As New Hashtable

            'recupero assoggettamento fornitore per considerare le righe senza iva
            If ObjForn.AttributiFinanziari.Codice > 0 AndAlso Trim(ObjForn.AttributiFinanziari.AssoggettamentoFiscale) <> "" Then
                ' The supplier's own tax regime is put into the cache first, under the key of its
                ' rate and nature. Lines with that rate and nature then get the supplier's code
                ' instead of a lookup by percentage.
                assogIva = FunzAnag.RecuperaAssoggettamentoFiscale(DBDataRead, Trim(ObjForn.AttributiFinanziari.AssoggettamentoFiscale))
                ' A configured regime that cannot be found aborts the analysis before any row is
                ' inserted.
                If assogIva.Codice Is Nothing OrElse assogIva.Codice.Trim = "" Then Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & Trim(ObjForn.AttributiFinanziari.AssoggettamentoFiscale))
                collIva.Add(assogIva.Aliquota & "#" & If(assogIva.CodNatura IsNot Nothing, assogIva.CodNatura.Trim, ""), assogIva)
            End If

            Dim collScontoMagg As ArrayList = Nothing

            ' The descendant axis collects line elements at any depth, so every body in the file
            ' contributes its lines.
            nodeListCol = nav.Select("//DettaglioLinee")
            For Each currentNode As System.Xml.XPath.XPathNavigator In nodeListCol

                ' A fresh row and a fresh discount list for each line keep values from the
                ' previous line from leaking in.
                rigaDoc = New RigaFattEleSuppl
                rigaDoc.KNotif = ObjNotif.Chiave
                collScontoMagg = New ArrayList

                ' Children are matched by name and unknown ones are ignored. A repeated element
                ' overwrites the earlier value, except ScontoMaggiorazione, which accumulates.
                For Each attrib As System.Xml.XPath.XPathNavigator In currentNode.SelectChildren(System.Xml.XPath.XPathNodeType.Element)
                    Select Case attrib.Name.Trim
                        Case "NumeroLinea"
                            ' ValueAsInt and ValueAsDouble throw on non-numeric text, which stops
                            ' the whole analysis.
                            rigaDoc.NumLinea = attrib.ValueAsInt

                        Case "TipoCessionePrestazione"
                            rigaDoc.TipoCessione = attrib.Value.Trim

                        Case "CodiceArticolo"
                            confProd = New FunzioniPegasoWeb.ConfigProdotto
                            For Each child As System.Xml.XPath.XPathNavigator In attrib.SelectChildren(System.Xml.XPath.XPathNodeType.Element)
                                Select Case child.Name.Trim
                                    Case "CodiceTipo"
                                        ' The type code is matched against every configured
                                        ' product. If several entries share the value, the last
                                        ' one wins; no match leaves Prodotto at 0.
                                        For Each tmpConfProd As FunzioniPegasoWeb.ConfigProdotto In ObjConfig.Prodotti
                                            If Trim(tmpConfProd.Valore) = child.Value.Trim Then confProd.Prodotto = tmpConfProd.Prodotto
                                        Next
                                    Case "CodiceValore"
                                        confProd.Valore = child.Value.Trim
                                End Select
                            Next
                            ' The code is stored only when its type was recognised and a value is
                            ' present. Otherwise the article code is dropped.
                            If confProd.Prodotto > 0 AndAlso Trim(confProd.Valore) <> "" Then
                                Select Case confProd.Prodotto
                                    Case FunzioniPegasoWeb.TipoProdotto.Pegaso
                                        rigaDoc.ProdPegaso = Trim(confProd.Valore)
                                    Case FunzioniPegasoWeb.TipoProdotto.Ean
                                        rigaDoc.ProdEAN = Trim(confProd.Valore)
                                    Case FunzioniPegasoWeb.TipoProdotto.RiferimentoCliente
                                        rigaDoc.ProdRiferim = Trim(confProd.Valore)
                                End Select
                            End If

                        Case "Descrizione"
                            rigaDoc.Descrizione = attrib.Value.Trim

                        Case "Quantita"
                            rigaDoc.Quantita = attrib.ValueAsDouble

                        Case "PrezzoUnitario"
                            rigaDoc.Prezzo = attrib.ValueAsDouble

                        Case "ScontoMaggiorazione"
                            ' Each ScontoMaggiorazione block becomes a separate entry, and its
                            ' Tipo is uppercased.
                            scontoMaggior = New ScontoFattEle
                            For Each scontoMag As System.Xml.XPath.XPathNavigator In attrib.SelectChildren(System.Xml.XPath.XPathNodeType.Element)
                                Select Case scontoMag.Name.Trim
                                    Case "Tipo"
                                        scontoMaggior.Tipo = scontoMag.Value.Trim.ToUpper
                                    Case "Percentuale"
                                        scontoMaggior.Percentuale = scontoMag.ValueAsDouble
                                    Case "Importo"
                                        scontoMaggior.Importo = scontoMag.ValueAsDouble
                                End Select
                            Next
                            ' Entries without a type, or with both percentage and amount at zero,
                            ' are discarded.
                            If Trim(scontoMaggior.Tipo) <> "" AndAlso (scontoMaggior.Percentuale <> 0 OrElse scontoMaggior.Importo <> 0) Then collScontoMagg.Add(scontoMaggior)

                        Case "AliquotaIVA"
                            rigaDoc.Iva = attrib.ValueAsDouble

                        Case "Natura"
                            rigaDoc.Natura = attrib.Value.Trim
                    End Select
                Next

                ' The unit price is replaced by the result computed from the collected entries,
                ' and the undiscounted price is not kept.
                rigaDoc.Prezzo = CalcolaPrezzoScontatoRigaFatturaEle(rigaDoc.Prezzo, collScontoMagg)

                ' A line whose resulting price is zero is skipped before the VAT lookup and the
                ' insert.
                If rigaDoc.Prezzo = 0 Then Continue For

                ' Descriptions are limited to 255 characters after trimming, and the cut is
                ' trimmed again.
                If Trim(rigaDoc.Descrizione).Length > 255 Then rigaDoc.Descrizione = Trim(rigaDoc.Descrizione).Substring(0, 255).Trim

                ' Cache key is rate, then "#", then trimmed nature; for example, rate 10 with no
                ' nature gives "10#".
                If collIva.ContainsKey(rigaDoc.Iva & "#" & Trim(rigaDoc.Natura)) Then
                    assogIvaFornitore = collIva(rigaDoc.Iva & "#" & Trim(rigaDoc.Natura))
                Else
                    assogIvaFornitore = FunzAnag.RecuperaAssoggettamentoFiscaleDaPercentuale(DBDataRead, rigaDoc.Iva, Trim(rigaDoc.Natura), "")
                    ' Only successful lookups are cached, so an unresolved combination is looked
                    ' up again on every line that uses it. In that case CodIvaPW stays unset.
                    If Trim(assogIvaFornitore.Codice) <> "" Then collIva.Add(rigaDoc.Iva & "#" & Trim(rigaDoc.Natura), assogIvaFornitore)
                End If
                If Trim(assogIvaFornitore.Codice) <> "" Then rigaDoc.CodIvaPW = Trim(assogIvaFornitore.Codice)

                If rigaDoc.Quantita = 0 AndAlso rigaDoc.Prezzo = 0 Then Continue For
                ' A priced line with no quantity is treated as one unit; for example, price 15.5
                ' and quantity 0 become quantity 1.
                If rigaDoc.Quantita = 0 AndAlso rigaDoc.Prezzo <> 0 Then rigaDoc.Quantita = 1

                If ObjConfig.DDT Then
                    Dim trovato As Boolean = False
                    Dim numDDT As Boolean = False
                    For Each attrib As System.Xml.XPath.XPathNavigator In nav.Select("//DatiDDT")
                        For Each child As System.Xml.XPath.XPathNavigator In attrib.SelectChildren(System.Xml.XPath.XPathNodeType.Element)
                            Select Case child.Name.Trim
                                Case "NumeroDDT"
                                    rigaDoc.NumDDT = child.Value.Trim
                                Case "DataDDT"
                                    ' Text in yyyy-MM-dd form becomes an integer in yyyyMMdd form;
                                    ' any other format throws and aborts the analysis.
                                    rigaDoc.DataDDT = Integer.Parse(Date.ParseExact(child.Value.Trim, "yyyy-MM-dd", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd"))
                                Case "RiferimentoNumeroLinea"
                                    numDDT = True
                                    If rigaDoc.NumLinea = child.ValueAsInt Then trovato = True
                            End Select
                            ' Stops reading the block once number, valid date and matching line
                            ' are all known.
                            If Trim(rigaDoc.NumDDT) <> "" AndAlso Utility.IsDate(rigaDoc.DataDDT) AndAlso trovato Then Exit For
                        Next
                        If trovato OrElse Not numDDT Then Exit For
                        rigaDoc.NumDDT = ""
                        rigaDoc.DataDDT = 0
                    Next
                End If
                ' Same block-matching rule as for the DDT data. RifOrdini decides whether
                ' IdDocumento and Data fill the NS fields or the Loro fields; any other nonzero
                ' value reads the blocks but sets neither.
                If ObjConfig.RifOrdini <> 0 Then
                    Dim trovato As Boolean = False
                    Dim numord As Boolean = False
                    For Each attrib As System.Xml.XPath.XPathNavigator In nav.Select("//DatiOrdineAcquisto")
                        For Each child As System.Xml.XPath.XPathNavigator In attrib.SelectChildren(System.Xml.XPath.XPathNodeType.Element)
                            Select Case child.Name.Trim
                                Case "IdDocumento"
                                    Select Case ObjConfig.RifOrdini
                                        Case FunzioniPegasoWeb.RifOrdini.ConfermaPegaso
                                            rigaDoc.NumOrdNS = child.Value.Trim
                                        Case FunzioniPegasoWeb.RifOrdini.OrdineCliente
                                            rigaDoc.NumOrdLoro = child.Value.Trim
                                    End Select
                                Case "Data"
                                    Select Case ObjConfig.RifOrdini
                                        Case FunzioniPegasoWeb.RifOrdini.ConfermaPegaso
                                            rigaDoc.DataOrdNS = Integer.Parse(Date.ParseExact(child.Value.Trim, "yyyy-MM-dd", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd"))
                                        Case FunzioniPegasoWeb.RifOrdini.OrdineCliente
                                            rigaDoc.DataOrdLoro = Integer.Parse(Date.ParseExact(child.Value.Trim, "yyyy-MM-dd", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd"))
                                    End Select
                                Case "RiferimentoNumeroLinea"
                                    numord = True
                                    If rigaDoc.NumLinea = child.ValueAsInt Then trovato = True
                            End Select
                            Select Case ObjConfig.RifOrdini
                                Case FunzioniPegasoWeb.RifOrdini.ConfermaPegaso
                                    If Trim(rigaDoc.NumOrdNS) <> "" AndAlso Utility.IsDate(rigaDoc.DataOrdNS) AndAlso trovato Then Exit For
                                Case FunzioniPegasoWeb.RifOrdini.OrdineCliente
                                    If Trim(rigaDoc.NumOrdLoro) <> "" AndAlso Utility.IsDate(rigaDoc.DataOrdLoro) AndAlso trovato Then Exit For
                            End Select
                        Next
                        ' A matched block, or one without line references, is kept; otherwise all
                        ' four order fields are cleared before the next block.
                        If trovato OrElse Not numord Then Exit For
                        rigaDoc.NumOrdNS = ""
                        rigaDoc.NumOrdLoro = ""
                        rigaDoc.DataOrdNS = 0
                        rigaDoc.DataOrdLoro = 0
                    Next
                End If

                ' Each row commits on its own. Resetting DBDataTran to Nothing keeps the Catch
                ' from rolling back a transaction that is already committed.
                DBDataTran = DBData.BeginTransaction
                If Not InserisciRigaFattEle(DBData, DBDataTran, rigaDoc) Then Throw New Exception("er_InserisciRigaFattEle NUMRIGA:" & rigaDoc.NumLinea)
                DBDataTran.Commit()
                DBDataTran = Nothing

            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        End Try
    End Function
#End Region

#Region "Verifica File XML Fatture Elettroniche"

    ''' <summary>
    ''' Loads the notification, plus the supplier and invoice header when a code or key is given. It
    ''' then finds the XML file, builds a navigator and delegates to the overload that takes it. An
    ''' empty supplier code or a key of zero or less passes empty objects instead.
    ''' </summary>
    Public Function ControllaCorrispondenzaFileXmlScadModPag(ByRef DBData As Odbc.OdbcConnection, KNotifica As Integer, CodiceFornitore As String, KFattura As Integer) As Boolean
        Try
            Dim FunzElem As New FunzioniElementi(Login)
            Dim FunzDocumentale As New FunzioniDocumentale(Login)
            Dim urlDoc As String = ""

            Dim ObjNotif As NotificaFattEleSuppl = RecuperaNotificaSuppl(DBData, KNotifica)
            If Not ObjNotif.Chiave > 0 Then Throw New Exception("er_RecuperaNotificaSuppl_" & KNotifica)

            Dim objForn As New FunzioniElementi.AnagraficaElementi
            If (CodiceFornitore IsNot Nothing AndAlso CodiceFornitore.Trim <> "") Then
                objForn = FunzElem.PrelevaAnagraficaElementi(DBData, CodiceFornitore.Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If Trim(objForn.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceFornitore.Trim)
            End If

            Dim ObjFattura As New TestataFatturaFornitore
            If KFattura > 0 Then
                ObjFattura = RecuperaTestataFatturaFornitore(DBData, KFattura)
                If Not ObjFattura.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & KFattura)
            End If

            ' An archived document takes precedence over the stored file path, and a notification
            ' with neither is an error.
            If ObjNotif.KDocXml > 0 Then
                Dim ObjDocProp As FunzioniDocumentale.DocumentProperty = FunzDocumentale.ProprietaDocumento(DBData, ObjNotif.KDocXml)
                If Not ObjDocProp.Codice > 0 Then Throw New Exception("er_ProprietaDocumento_" & ObjNotif.KDocXml)
                urlDoc = GeneraUrlFile(DBData, ObjDocProp)
                If Trim(urlDoc) = "" Then Throw New Exception("er_GeneraUrlFile_" & ObjDocProp.Codice)
            Else
                If Trim(ObjNotif.XmlFilePath) <> "" Then
                    urlDoc = Trim(ObjNotif.XmlFilePath)
                Else
                    Throw New Exception("er_RecuperaFileNotifica_" & ObjNotif.Chiave)
                End If
            End If

            ' CreaNavigatorXML checks the location with File.Exists. A location that is not a
            ' reachable file, or a file that fails to parse, ends here as False.
            Dim nav As System.Xml.XPath.XPathNavigator = CreaNavigatorXML(urlDoc)
            If nav Is Nothing Then Throw New Exception("er_CreaNavigatorXML_" & urlDoc)

            Return ControllaCorrispondenzaFileXmlScadModPag(DBData, nav, ObjNotif, objForn, ObjFattura)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
