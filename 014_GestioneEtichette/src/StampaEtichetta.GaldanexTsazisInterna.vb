' Builds a packing label as a new section of a Siberix report, laid out as a table with a caption
' cell and a value cell in each row. The method first reads the product, an optional lot header
' and the sales document row that the label points to: a preparation row, a delivery note row, an
' invoice row, or a packing-list row that leads to a delivery note or preparation row. That
' document row supplies the date shown on the label and the packaging whose weight is added to the
' gross weight. The customer code comes from a reference on the row, or from a product reference
' looked up by the document date. Only after all these lookups does it touch Report, so the report
' layout at the end depends on values gathered in the first half.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class StampaEtichetta

#Region "Stampa etichette Packing"

    ''' <summary>
    ''' Adds exactly one section to Report when every lookup succeeds. DBData and Report are passed
    ''' ByRef but never reassigned here; Report is changed only through AddSection.
    ''' IndirizzoCartellaFont is used only to build the path of the barcode font file.
    ''' </summary>
    Private Sub Stampa_GALDANEX_TSAZIS_INTERNA(ByRef DBData As OdbcConnection, ByRef Report As Siberix.Report.Report,
                                            ByVal Etichetta As PWKernel.FunzioniEtichette.Etichetta, ByVal IndirizzoCartellaFont As String)
        ' Any failure, including the er_ exceptions thrown below, is logged with the current user
        ' and rethrown, so the caller knows that the label was skipped. Every record
        ' lookup and its check runs before the section is added, so a failed lookup adds nothing
        ' to Report.
        Try
            ' The element record is read with every optional part turned off (no address mode and
            ' all flags False).
            Dim EtichettaStampaDestinatario As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Etichetta.Elemento, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False)

            ' Default date for the product reference lookup further down, as an eight-digit
            ' yyyyMMdd integer built from today. The string is converted to Integer implicitly.
            ' Each document branch below replaces it with the document's own date, so today's date
            ' is used only when no branch runs.
            Dim DataStampa As Integer = CStr(Date.Now.ToString("yyyyMMdd"))

            ' Starts as an empty header, so that when the label has no lot key the BATCH cell
            ' still has an object to read and prints just the trailing space.
            Dim TestataLotto As New PWKernel.FunzioniControlloQualita.TestataLotto()
            ' A key of zero or less means the label has no lot. A positive key that returns a
            ' header with Chiave <= 0 counts as a failed lookup and aborts the label.
            If Etichetta.ChiaveTestataLotto > 0 Then
                TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
                If TestataLotto.Chiave <= 0 Then Throw New Exception("er_TestataLotto")
            End If

            ' A product whose Codice is blank after trimming counts as not found. The & "" turns a
            ' Nothing code into an empty string, so Trim cannot fail on it.
            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, Etichetta.CodiceProdotto, False, False)
            If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
            ' Kept for the MATERIAL row; & "" makes a Nothing material print as an empty cell.
            Dim MaterialeProdotto As String = Prodotto.Materiale & ""

            ' Document date as yyyyMMdd; it stays 0 when the reference type matches no branch, or
            ' when a packing-list row links to neither a delivery note nor a preparation row.
            Dim DataANX As Integer = 0
            ' Filled by each branch but not printed in this layout.
            Dim Riferimenti As String = ""

            ' Weight of a single packaging component, added once to the gross weight whatever the
            ' quantity. It stays 0 when the document row has no usable packaging.
            Dim PesoAccessorio As Decimal = 0

            ' Each branch loads its document row, fails if the row is missing, takes the row's
            ' date and then picks packaging with the same rule. A reference type not listed here
            ' leaves the date, the references and the packaging weight at their defaults.
            Select Case Etichetta.TipoRiferimento
                Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaAllestimento

                    ' A local instance built from the current Login; it exists only inside this
                    ' Case block.
                    Dim FunzioniAllestimentiVendita As New PWKernel.FunzioniAllestimentiVendita(Login)
                    Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    If RigaAllestimento.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita")
                    Riferimenti = RigaAllestimento.Riferimenti
                    DataANX = RigaAllestimento.DataAllestimento
                    ' From here on the reference lookup uses the preparation date instead of
                    ' today.
                    DataStampa = DataANX
                    'carico principale e accessorio
                    Dim ImballoAllestimentoPrincipale As New PWKernel.FunzioniAllestimentiVendita.ImballoRigaAllestimento
                    Dim ImballoAllestimentoAccessorio As New PWKernel.FunzioniAllestimentiVendita.ImballoRigaAllestimento
                    Dim ChiaveImballoPrecAll As Integer = 0
                    ' Packaging rows are read in the order the call returns them.
                    ' ChiaveImballoPrecAll holds the packaging key of the previous row, so the
                    ' loop stops at the first change of key and only the first run of rows with
                    ' the same key is inspected. Example: keys 5 (secondary), 5 (other), 7
                    ' (principal content) give an accessory from the first row and stop before the
                    ' key-7 row, so no principal is found.
                    For Each Imballo As PWKernel.FunzioniAllestimentiVendita.ImballoRigaAllestimento In FunzioniAllestimentiVendita.RecuperaImballiRigaAllestimento(DBData, RigaAllestimento.Chiave)
                        If ChiaveImballoPrecAll <> 0 AndAlso ChiaveImballoPrecAll <> Imballo.ChiaveImballo Then Exit For
                        ' Only the first secondary packaging row is kept; a later one in the same
                        ' group is skipped because the accessory already has Chiave > 0.
                        If Imballo.TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.ImballoSecondario AndAlso ImballoAllestimentoAccessorio.Chiave <= 0 Then
                            ImballoAllestimentoAccessorio = Imballo
                        ElseIf Imballo.TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.ContenutoImballoPrincipale Then
                            ImballoAllestimentoPrincipale = Imballo
                            Exit For
                        End If
                        ChiaveImballoPrecAll = Imballo.ChiaveImballo
                    Next

                    ' The principal content takes precedence over the accessory. When neither has
                    ' a positive key, PesoAccessorio keeps 0 and the gross weight is just quantity
                    ' times unit weight.
                    If ImballoAllestimentoPrincipale.Chiave > 0 Then
                        ' The weight comes from the component's product record, not from the
                        ' packaging row itself, so a missing component product aborts the label.
                        Dim ImballoPrincipale As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, ImballoAllestimentoPrincipale.CodiceComponente, False, False)
                        If (ImballoPrincipale.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                        ' The product's weight and its weight unit both go to the shared
                        ' conversion helper, which is also used for the main product further down,
                        ' so both values reach the total through the same conversion.
                        Dim PesoImballoPrincipale As Decimal = Utility.ConversionePesoProdotti(DBData, ImballoPrincipale.UnitaMisuraPeso, ImballoPrincipale.Peso)

                        PesoAccessorio = PesoImballoPrincipale
                    ElseIf ImballoAllestimentoAccessorio.Chiave > 0 Then
                        Dim ImballoAccessorio As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, ImballoAllestimentoAccessorio.CodiceComponente, False, False)
                        If (ImballoAccessorio.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                        Dim PesoImballoAccessorio As Decimal = Utility.ConversionePesoProdotti(DBData, ImballoAccessorio.UnitaMisuraPeso, ImballoAccessorio.Peso)

                        PesoAccessorio = PesoImballoAccessorio
                    End If

                Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDT

                    Dim FunzioniDDTVendita As New PWKernel.FunzioniDDTVendita(Login)
                    ' Same steps as the preparation branch, reading delivery note rows and their
                    ' packaging.
                    Dim RigaDDT As PWKernel.FunzioniDDTVendita.RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")
                    Riferimenti = RigaDDT.Riferimenti
                    DataANX = RigaDDT.DataDDT
                    ' The delivery note date becomes the lookup date and the date printed on the
                    ' label.
                    DataStampa = DataANX
                    'carico principale e accessorio
                    Dim ImballoDDTPrincipale As New PWKernel.FunzioniDDTVendita.ImballoRigaDDT
                    Dim ImballoDDTAccessorio As New PWKernel.FunzioniDDTVendita.ImballoRigaDDT
                    Dim ChiaveImballoPrecDDT As Integer = 0
                    ' Same first-group rule: the loop stops at the first change of ChiaveImballo,
                    ' and a principal-content row ends it at once.
                    For Each ImballoDDT As PWKernel.FunzioniDDTVendita.ImballoRigaDDT In FunzioniDDTVendita.RecuperaImballiRigaDDT(DBData, RigaDDT.Chiave)
                        If ChiaveImballoPrecDDT <> 0 AndAlso ChiaveImballoPrecDDT <> ImballoDDT.ChiaveImballo Then Exit For
                        If ImballoDDT.TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.ImballoSecondario AndAlso ImballoDDTAccessorio.Chiave <= 0 Then
                            ImballoDDTAccessorio = ImballoDDT
                        ElseIf ImballoDDT.TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.ContenutoImballoPrincipale Then
                            ImballoDDTPrincipale = ImballoDDT
                            Exit For
                        End If
                        ChiaveImballoPrecDDT = ImballoDDT.ChiaveImballo
                    Next

                    ' Principal content first, secondary packaging otherwise, zero weight if
                    ' neither was found.
                    If ImballoDDTPrincipale.Chiave > 0 Then
                        Dim ImballoPrincipale As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, ImballoDDTPrincipale.CodiceComponente, False, False)
                        If (ImballoPrincipale.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                        Dim PesoImballoPrincipale As Decimal = Utility.ConversionePesoProdotti(DBData, ImballoPrincipale.UnitaMisuraPeso, ImballoPrincipale.Peso)

                        PesoAccessorio = PesoImballoPrincipale
                    ElseIf ImballoDDTAccessorio.Chiave > 0 Then
                        Dim ImballoAccessorio As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, ImballoDDTAccessorio.CodiceComponente, False, False)
                        If (ImballoAccessorio.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                        Dim PesoImballoAccessorio As Decimal = Utility.ConversionePesoProdotti(DBData, ImballoAccessorio.UnitaMisuraPeso, ImballoAccessorio.Peso)

                        PesoAccessorio = PesoImballoAccessorio
                    End If

                Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaFattura

                    Dim FunzioniFattureVendita As New PWKernel.FunzioniFattureVendita(Login)
                    ' Same steps again for an invoice row; here the invoice date drives both the
                    ' printed date and the product reference lookup.
                    Dim RigaFatturaVendita As PWKernel.FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    If RigaFatturaVendita.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita")
                    Riferimenti = RigaFatturaVendita.Riferimenti
                    DataANX = RigaFatturaVendita.DataFattura
                    DataStampa = DataANX
                    'carico principale e accessorio
                    Dim ImballoFatturaPrincipale As New PWKernel.FunzioniFattureVendita.ImballoRigaFattura
                    Dim ImballoFatturaAccessorio As New PWKernel.FunzioniFattureVendita.ImballoRigaFattura
                    Dim ChiaveImballoPrecFat As Integer = 0
                    ' First-group packaging scan as in the branches above.
                    For Each ImballoFattura As PWKernel.FunzioniFattureVendita.ImballoRigaFattura In FunzioniFattureVendita.RecuperaImballiRigaFattura(DBData, RigaFatturaVendita.Chiave)
                        If ChiaveImballoPrecFat <> 0 AndAlso ChiaveImballoPrecFat <> ImballoFattura.ChiaveImballo Then Exit For
                        If ImballoFattura.TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.ImballoSecondario AndAlso ImballoFatturaAccessorio.Chiave <= 0 Then
                            ImballoFatturaAccessorio = ImballoFattura
                        ElseIf ImballoFattura.TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.ContenutoImballoPrincipale Then
                            ImballoFatturaPrincipale = ImballoFattura
                            Exit For
                        End If
                        ChiaveImballoPrecFat = ImballoFattura.ChiaveImballo
                    Next

                    ' Principal content first, secondary packaging otherwise.
                    If ImballoFatturaPrincipale.Chiave > 0 Then
                        Dim ImballoPrincipale As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, ImballoFatturaPrincipale.CodiceComponente, False, False)
                        If (ImballoPrincipale.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                        Dim PesoImballoPrincipale As Decimal = Utility.ConversionePesoProdotti(DBData, ImballoPrincipale.UnitaMisuraPeso, ImballoPrincipale.Peso)

                        PesoAccessorio = PesoImballoPrincipale
                    ElseIf ImballoFatturaAccessorio.Chiave > 0 Then
                        Dim ImballoAccessorio As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, ImballoFatturaAccessorio.CodiceComponente, False, False)
                        If (ImballoAccessorio.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                        Dim PesoImballoAccessorio As Decimal = Utility.ConversionePesoProdotti(DBData, ImballoAccessorio.UnitaMisuraPeso, ImballoAccessorio.Peso)

                        PesoAccessorio = PesoImballoAccessorio
                    End If

                Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaPackingList

                    Dim FunzioniPackingList As New PWKernel.FunzioniPackingList(Login)
                    ' The packing-list row itself is not checked for a positive key. It only
                    ' serves to reach a linked delivery note or preparation row.
                    Dim RigaPackingList As PWKernel.FunzioniPackingList.RigaPackingList = FunzioniPackingList.RecuperaRigaPackingList(DBData, Etichetta.ChiaveRigaRiferimento)

                    ' When the packing-list row links to both, the delivery note is used and the
                    ' preparation link is ignored.
                    If RigaPackingList.ChiaveRigaDDT > 0 Then

                        Dim FunzioniDDTVendita As New PWKernel.FunzioniDDTVendita(Login)
                        ' The linked delivery note row is read with its own key, not the label's,
                        ' and handled as in the delivery note branch.
                        Dim RigaDDT As PWKernel.FunzioniDDTVendita.RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(DBData, RigaPackingList.ChiaveRigaDDT, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                        If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")
                        Riferimenti = RigaDDT.Riferimenti
                        DataANX = RigaDDT.DataDDT
                        DataStampa = DataANX
                        'carico principale e accessorio
                        Dim ImballoDDTPrincipale As New PWKernel.FunzioniDDTVendita.ImballoRigaDDT
                        Dim ImballoDDTAccessorio As New PWKernel.FunzioniDDTVendita.ImballoRigaDDT
                        Dim ChiaveImballoPrecDDT As Integer = 0
                        ' First-group packaging scan, as above.
                        For Each ImballoDDT As PWKernel.FunzioniDDTVendita.ImballoRigaDDT In FunzioniDDTVendita.RecuperaImballiRigaDDT(DBData, RigaDDT.Chiave)
                            If ChiaveImballoPrecDDT <> 0 AndAlso ChiaveImballoPrecDDT <> ImballoDDT.ChiaveImballo Then Exit For
                            If ImballoDDT.TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.ImballoSecondario AndAlso ImballoDDTAccessorio.Chiave <= 0 Then
                                ImballoDDTAccessorio = ImballoDDT
                            ElseIf ImballoDDT.TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.ContenutoImballoPrincipale Then
                                ImballoDDTPrincipale = ImballoDDT
                                Exit For
                            End If
                            ChiaveImballoPrecDDT = ImballoDDT.ChiaveImballo
                        Next

                        ' Principal content first, secondary packaging otherwise.
                        If ImballoDDTPrincipale.Chiave > 0 Then
                            Dim ImballoPrincipale As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, ImballoDDTPrincipale.CodiceComponente, False, False)
                            If (ImballoPrincipale.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                            Dim PesoImballoPrincipale As Decimal = Utility.ConversionePesoProdotti(DBData, ImballoPrincipale.UnitaMisuraPeso, ImballoPrincipale.Peso)

                            PesoAccessorio = PesoImballoPrincipale
                        ElseIf ImballoDDTAccessorio.Chiave > 0 Then
                            Dim ImballoAccessorio As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, ImballoDDTAccessorio.CodiceComponente, False, False)
                            If (ImballoAccessorio.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                            Dim PesoImballoAccessorio As Decimal = Utility.ConversionePesoProdotti(DBData, ImballoAccessorio.UnitaMisuraPeso, ImballoAccessorio.Peso)

                            PesoAccessorio = PesoImballoAccessorio
                        End If

                    ElseIf RigaPackingList.ChiaveRigaAllestimento > 0 Then

                        Dim FunzioniAllestimentiVendita As New PWKernel.FunzioniAllestimentiVendita(Login)
                        ' The linked preparation row is handled as in the preparation branch.
                        Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, RigaPackingList.ChiaveRigaAllestimento, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                        If RigaAllestimento.Chiave <= 0 Then Throw New Exception("er_RigaAllestimento")
                        Riferimenti = RigaAllestimento.Riferimenti
                        DataANX = RigaAllestimento.DataAllestimento
                        DataStampa = DataANX
                        'carico principale e accessorio
                        Dim ImballoAllestimentoPrincipale As New PWKernel.FunzioniAllestimentiVendita.ImballoRigaAllestimento
                        Dim ImballoAllestimentoAccessorio As New PWKernel.FunzioniAllestimentiVendita.ImballoRigaAllestimento
                        Dim ChiaveImballoPrecAll As Integer = 0
                        ' First-group packaging scan, as above.
                        For Each Imballo As PWKernel.FunzioniAllestimentiVendita.ImballoRigaAllestimento In FunzioniAllestimentiVendita.RecuperaImballiRigaAllestimento(DBData, RigaAllestimento.Chiave)
                            If ChiaveImballoPrecAll <> 0 AndAlso ChiaveImballoPrecAll <> Imballo.ChiaveImballo Then Exit For
                            If Imballo.TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.ImballoSecondario AndAlso ImballoAllestimentoAccessorio.Chiave <= 0 Then
                                ImballoAllestimentoAccessorio = Imballo
                            ElseIf Imballo.TipoComponente = PWKernel.FunzioniAnagrafiche.TipoComponenteGruppoImballi.ContenutoImballoPrincipale Then
                                ImballoAllestimentoPrincipale = Imballo
                                Exit For
                            End If
                            ChiaveImballoPrecAll = Imballo.ChiaveImballo
                        Next

                        ' Principal content first, secondary packaging otherwise.
                        If ImballoAllestimentoPrincipale.Chiave > 0 Then
                            Dim ImballoPrincipale As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, ImballoAllestimentoPrincipale.CodiceComponente, False, False)
                            If (ImballoPrincipale.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                            Dim PesoImballoPrincipale As Decimal = Utility.ConversionePesoProdotti(DBData, ImballoPrincipale.UnitaMisuraPeso, ImballoPrincipale.Peso)

                            PesoAccessorio = PesoImballoPrincipale
                        ElseIf ImballoAllestimentoAccessorio.Chiave > 0 Then
                            Dim ImballoAccessorio As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, ImballoAllestimentoAccessorio.CodiceComponente, False, False)
                            If (ImballoAccessorio.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                            Dim PesoImballoAccessorio As Decimal = Utility.ConversionePesoProdotti(DBData, ImballoAccessorio.UnitaMisuraPeso, ImballoAccessorio.Peso)

                            PesoAccessorio = PesoImballoAccessorio
                        End If

                    End If

            End Select

            ' Stays blank when no reference is found, and the cell then shows a single space.
            Dim CustomerCode As String = ""
            Dim Dimensioni As String = ""
            ' A direct preparation or delivery note label takes its customer code from a row
            ' reference. Every other case, including invoice and packing-list labels, falls
            ' through to the product reference.
            If Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.RigaAllestimento AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then

                ' The preparation row is read a second time here. A missing row puts its key into
                ' the message, so key 42 would throw "er_RecuperaRigaAllestimentoVendita_42".
                Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBData, Etichetta.ChiaveRigaRiferimento, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                If RigaAllestimento.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita_" & CStr(Etichetta.ChiaveRigaRiferimento))

                ' The reference belongs to the sales order row that the preparation row came from.
                ' Without an order row the customer code stays blank.
                If RigaAllestimento.ChiaveRigaOrdine > 0 Then
                    Dim ReferenzaInfo As PWKernel.FunzioniOrdiniVendita.ReferenzaRiga = FunzioniOrdiniVendita.RecuperaReferenzaRiga(DBData, RigaAllestimento.ChiaveRigaOrdine)
                    If ReferenzaInfo.Chiave > 0 Then
                        CustomerCode = ReferenzaInfo.CodiceReferenza
                        Dimensioni = ReferenzaInfo.DescrizioneReferenza
                    End If
                End If
            ElseIf Etichetta.TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDT AndAlso Etichetta.ChiaveRigaRiferimento > 0 Then
                ' For delivery notes the reference is looked up directly by the label's row key. A
                ' result with Chiave <= 0 leaves the code blank without raising an error.
                Dim ReferenzaInfo As PWKernel.FunzioniDDTVendita.ReferenzaRiga = FunzioniDDTVendita.RecuperaReferenzaRiga(DBData, Etichetta.ChiaveRigaRiferimento)
                If ReferenzaInfo.Chiave > 0 Then
                    CustomerCode = ReferenzaInfo.CodiceReferenza
                    Dimensioni = ReferenzaInfo.DescrizioneReferenza
                End If
            Else
                ' Looked up by product, element and DataStampa. For invoice and packing-list
                ' labels that is the document date; for a packing-list row with no links it is
                ' today.
                Dim ReferenzaProdotto As PWKernel.FunzioniProdotti.ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(DBData, Etichetta.CodiceProdotto, Etichetta.Elemento, DataStampa)
                If ReferenzaProdotto.Chiave > 0 Then
                    CustomerCode = ReferenzaProdotto.CodiceReferenzaProdotto
                    Dimensioni = ReferenzaProdotto.DescrizioneReferenzaProdotto
                End If
            End If

            'TSA ZIS INTERNA
            Dim SectionTSAZis As Siberix.Report.Section.ISection = Report.AddSection()
            ' The label page is 200 wide by 130 high in the library's page units, so it lies in
            ' landscape.
            SectionTSAZis.PageSize.Height = 130
            SectionTSAZis.PageSize.Width = 200
            ' The font file path is the given folder joined to the file name with a forward slash.
            Dim stBarcode39 As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("IDAutomationHC39M", 11, IndirizzoCartellaFont & "/IDAutomationHC39M.ttf"), Siberix.Graphics.Brushes.Black)
            ' This one bold Arial style is used by every caption and every value below.
            Dim stConstant As New Siberix.Report.Text.Style(New Siberix.Graphics.Font("Arial", 10, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)

            'TABELLA
            Dim TableTSAZis As Siberix.Report.Table.ITable = SectionTSAZis.AddTable()
            ' The table fills the whole section, so the height of each row depends on how many
            ' rows are added. The optional dimensions row changes that count.
            TableTSAZis.Width = New Siberix.Report.RelativeWidth(100)
            TableTSAZis.Height = New Siberix.Report.RelativeHeight(100)
            Dim RowTSAZis As Siberix.Report.Table.IRow
            Dim CellTSAZis As Siberix.Report.Table.ICell
            Dim TextTSAZis As Siberix.Report.Text.IText

            ' Each of these rows splits 40/60 between caption and value. The caption cell has
            ' padding on all sides, but the value cell has only vertical padding, so values start
            ' flush with the cell's left edge.
            RowTSAZis = TableTSAZis.AddRow()
            CellTSAZis = RowTSAZis.AddCell()
            CellTSAZis.Width = New Siberix.Report.RelativeWidth(40)
            CellTSAZis.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellTSAZis.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellTSAZis.Paddings.All = 3
            TextTSAZis = CellTSAZis.AddText()
            TextTSAZis.Style = stConstant
            TextTSAZis.Alignment = Siberix.Report.TextAlignment.Left
            TextTSAZis.AddContent("CUST.CODE")
            CellTSAZis = RowTSAZis.AddCell()
            CellTSAZis.Width = New Siberix.Report.RelativeWidth(60)
            CellTSAZis.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellTSAZis.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellTSAZis.Paddings.Vertical = 3
            TextTSAZis = CellTSAZis.AddText()
            TextTSAZis.Style = stConstant
            TextTSAZis.Alignment = Siberix.Report.TextAlignment.Left
            ' The trailing space gives the cell content even when no customer code was found.
            TextTSAZis.AddContent(CustomerCode & " ")

            ' The dimensions come from the product record, not from the reference text looked up
            ' above. This row appears only when they are not blank, and it is split 20/80 with a
            ' blank caption so the longer text has more room.
            If (Prodotto.Dimensioni & "").Trim <> "" Then
                RowTSAZis = TableTSAZis.AddRow()
                CellTSAZis = RowTSAZis.AddCell()
                CellTSAZis.Width = New Siberix.Report.RelativeWidth(20)
                CellTSAZis.Alignment.Vertical = Siberix.Report.Alignment.Middle
                CellTSAZis.Alignment.Horizontal = Siberix.Report.Alignment.Left
                CellTSAZis.Paddings.All = 3
                TextTSAZis = CellTSAZis.AddText()
                TextTSAZis.Style = stConstant
                TextTSAZis.Alignment = Siberix.Report.TextAlignment.Left
                ' A single space keeps the caption cell from being empty.
                TextTSAZis.AddContent(" ")
                CellTSAZis = RowTSAZis.AddCell()
                CellTSAZis.Width = New Siberix.Report.RelativeWidth(80)
                CellTSAZis.Alignment.Vertical = Siberix.Report.Alignment.Middle
                CellTSAZis.Alignment.Horizontal = Siberix.Report.Alignment.Left
                CellTSAZis.Paddings.Vertical = 3
                TextTSAZis = CellTSAZis.AddText()
                TextTSAZis.Style = stConstant
                TextTSAZis.Alignment = Siberix.Report.TextAlignment.Left
                TextTSAZis.AddContent(Prodotto.Dimensioni)
            End If

            RowTSAZis = TableTSAZis.AddRow()
            CellTSAZis = RowTSAZis.AddCell()
            CellTSAZis.Width = New Siberix.Report.RelativeWidth(40)
            CellTSAZis.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellTSAZis.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellTSAZis.Paddings.All = 3
            TextTSAZis = CellTSAZis.AddText()
            TextTSAZis.Style = stConstant
            TextTSAZis.Alignment = Siberix.Report.TextAlignment.Left
            TextTSAZis.AddContent("MATERIAL")
            CellTSAZis = RowTSAZis.AddCell()
            CellTSAZis.Width = New Siberix.Report.RelativeWidth(60)
            CellTSAZis.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellTSAZis.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellTSAZis.Paddings.Vertical = 3
            TextTSAZis = CellTSAZis.AddText()
            TextTSAZis.Style = stConstant
            TextTSAZis.Alignment = Siberix.Report.TextAlignment.Left
            ' Comes from the product record read at the start; it is blank when the product has no
            ' material.
            TextTSAZis.AddContent(MaterialeProdotto)

            RowTSAZis = TableTSAZis.AddRow()
            CellTSAZis = RowTSAZis.AddCell()
            CellTSAZis.Width = New Siberix.Report.RelativeWidth(40)
            CellTSAZis.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellTSAZis.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellTSAZis.Paddings.All = 3
            TextTSAZis = CellTSAZis.AddText()
            TextTSAZis.Style = stConstant
            TextTSAZis.Alignment = Siberix.Report.TextAlignment.Left
            TextTSAZis.AddContent("QTY")
            CellTSAZis = RowTSAZis.AddCell()
            CellTSAZis.Width = New Siberix.Report.RelativeWidth(60)
            CellTSAZis.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellTSAZis.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellTSAZis.Paddings.Vertical = 3
            TextTSAZis = CellTSAZis.AddText()
            TextTSAZis.Style = stConstant
            TextTSAZis.Alignment = Siberix.Report.TextAlignment.Left
            ' N0 rounds to a whole number and adds group separators from the current culture; with
            ' comma grouping, 12500 prints as "12,500".
            TextTSAZis.AddContent(Etichetta.Quantita.ToString("N0"))

            RowTSAZis = TableTSAZis.AddRow()
            CellTSAZis = RowTSAZis.AddCell()
            CellTSAZis.Width = New Siberix.Report.RelativeWidth(40)
            CellTSAZis.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellTSAZis.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellTSAZis.Paddings.All = 3
            TextTSAZis = CellTSAZis.AddText()
            TextTSAZis.Style = stConstant
            TextTSAZis.Alignment = Siberix.Report.TextAlignment.Left
            TextTSAZis.AddContent("BATCH")
            CellTSAZis = RowTSAZis.AddCell()
            CellTSAZis.Width = New Siberix.Report.RelativeWidth(60)
            CellTSAZis.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellTSAZis.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellTSAZis.Paddings.Vertical = 3
            TextTSAZis = CellTSAZis.AddText()
            TextTSAZis.Style = stConstant
            TextTSAZis.Alignment = Siberix.Report.TextAlignment.Left
            ' Blank apart from the space when the label has no lot, because TestataLotto is then
            ' still the empty default.
            TextTSAZis.AddContent(TestataLotto.LottoInterno & " ")

            RowTSAZis = TableTSAZis.AddRow()
            CellTSAZis = RowTSAZis.AddCell()
            CellTSAZis.Width = New Siberix.Report.RelativeWidth(40)
            CellTSAZis.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellTSAZis.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellTSAZis.Paddings.All = 3
            TextTSAZis = CellTSAZis.AddText()
            TextTSAZis.Style = stConstant
            TextTSAZis.Alignment = Siberix.Report.TextAlignment.Left
            TextTSAZis.AddContent("DATE")
            CellTSAZis = RowTSAZis.AddCell()
            CellTSAZis.Width = New Siberix.Report.RelativeWidth(60)
            CellTSAZis.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellTSAZis.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellTSAZis.Paddings.Vertical = 3
            TextTSAZis = CellTSAZis.AddText()
            TextTSAZis.Style = stConstant
            TextTSAZis.Alignment = Siberix.Report.TextAlignment.Left
            ' A period set on the label takes precedence over the document date. When it is blank
            ' and DataANX does not pass Utility.IsDate, the value cell is left with no text at
            ' all.
            If (Etichetta.Periodo & "").Trim <> "" Then
                TextTSAZis.AddContent(Etichetta.Periodo)
            ElseIf Utility.IsDate(CStr(DataANX)) Then
                ' A newly constructed DateTimeFormatInfo carries invariant settings, so parsing
                ' does not depend on the user's culture settings.
                Dim provider As System.Globalization.DateTimeFormatInfo = New System.Globalization.DateTimeFormatInfo()
                Dim myDate As Date = Date.ParseExact(CStr(DataANX), "yyyyMMdd", provider)
                ' Only the month and four-digit year of the document date are shown, separated by
                ' a slash.
                TextTSAZis.AddContent(myDate.ToString("MM/yyyy"))
            End If

            RowTSAZis = TableTSAZis.AddRow()
            CellTSAZis = RowTSAZis.AddCell()
            CellTSAZis.Width = New Siberix.Report.RelativeWidth(40)
            CellTSAZis.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellTSAZis.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellTSAZis.Paddings.All = 3
            TextTSAZis = CellTSAZis.AddText()
            TextTSAZis.Style = stConstant
            TextTSAZis.Alignment = Siberix.Report.TextAlignment.Left
            TextTSAZis.AddContent("GROSS WEIGHT")
            CellTSAZis = RowTSAZis.AddCell()
            CellTSAZis.Width = New Siberix.Report.RelativeWidth(60)
            CellTSAZis.Alignment.Vertical = Siberix.Report.Alignment.Middle
            CellTSAZis.Alignment.Horizontal = Siberix.Report.Alignment.Left
            CellTSAZis.Paddings.Vertical = 3
            TextTSAZis = CellTSAZis.AddText()
            TextTSAZis.Style = stConstant
            TextTSAZis.Alignment = Siberix.Report.TextAlignment.Left
            ' The weight of one unit of the labelled product, converted by the same helper used
            ' for the packaging weights.
            Dim PesoSigolo As Decimal = Utility.ConversionePesoProdotti(DBData, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
            ' The packaging weight is added once, not per unit. Example: quantity 100, unit weight
            ' 0.25 and packaging 1.5 give 26.5, printed by N2 as "26.50 KG".
            Dim PesoTotale As Decimal = (Etichetta.Quantita * PesoSigolo) + PesoAccessorio
            TextTSAZis.AddContent(PesoTotale.ToString("N2") & " KG")

        Catch ex As Exception
            ' Logging happens before the rethrow, so the record exists even if the caller swallows
            ' the exception.
            Utility.LogRecord(ex, Login.Utente)
            ' A bare Throw rethrows the same exception with its original stack trace intact.
            Throw
        End Try
    End Sub

#End Region

End Class
