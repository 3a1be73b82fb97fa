' Works out, for a sales invoice being closed, how much its payable amount shifts when expense
' rows proportioned to order value are rebuilt, and builds the window for applying promotions.
' ControllaBlocchi_ValDaAgg_RiproporzionaSpese loads the invoice rows and measures goods total
' minus payment discount. It then has CalcolaRiproprozionaSpese replace the proportional expense
' rows in that list, measures again, and returns the difference through ByRef.
' CalcolaScontoPagTotaleFattura gives the discount for both measures. The promotion window reads
' the invoice key, action and customer from the request, then nests a header table and a scrolling
' table inside a WebWindow.
Imports System.Data.Odbc
Imports PWKernel
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports ControlliGrafici
Imports TelnoVan

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Returns "" on success and an error code on failure; the result goes to ValoreDaAgg only on
    ''' the success path, so after a failure the caller's value is left as it was.
    ''' </summary>
    Private Function ControllaBlocchi_ValDaAgg_RiproporzionaSpese(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                                  ByVal TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String
        ' in TipiBlocDaAnaliz si passano i tipi blocchi da analizzare in modo da pulire tutta la query e 
        ' fare subito le analisi di quelli che interessano (farlo nella query sarebbe piu lento)
        ' valore da aggiungere al chiudi
        'RIPROPORZIONA SPESE
        Dim DBdataRead As New Odbc.OdbcConnection
        Try
            ' A second connection, separate from the transaction connection, that is handed only
            ' to CalcolaScontoPagTotaleFattura; the Finally block closes it on every path,
            ' including the early return below.
            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            ' The check is a plain substring test for the quoted code, so the caller must pass
            ' block types in quoted form, e.g. "'FATVEN','XYZ'".
            If TipiBlocDaAnaliz.Contains("'FATVEN'") = False Then Return ""

            'recupero oggetto testata fattura vendita
            Dim objFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, CInt(Request("chiavefattura") & ""))
            If objFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita " & Request("chiavefattura") & "")
            Dim ObjCausaleVen As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, objFattura.Causale)
            If (ObjCausaleVen.Codice & "").Trim = "" Then Throw New Exception("er_objCausaleVen")

            'prelevo lista righe fattura per poter ricalcolare i dati COGE
            Dim ListaRigheFat As New List(Of PWKernel.FunzioniFattureVendita.RigaFattura)
            ' Rows are read inside the caller's transaction, so any rows that transaction has not
            ' yet committed are counted as well.
            Dim ListaRigheFattura As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, objFattura.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TestoOriginale, "", "")

            ' The "before" goods total: the sum of VaTotVa over every non-gift row as stored,
            ' including proportional expense rows that are about to be rebuilt.
            Dim TotMerceScontataNoOmaggi As Decimal = 0
            If Not ListaRigheFattura Is Nothing AndAlso ListaRigheFattura.Count > 0 Then
                For Each obj As Object In ListaRigheFattura
                    Dim objRigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura = obj
                    'in questa lista ci saranno anche le righe che verranno aggiunte al chiudi
                    ListaRigheFat.Add(objRigaFattura)
                    If Not objRigaFattura.Omaggio Then
                        TotMerceScontataNoOmaggi += objRigaFattura.VaTotVa
                    End If
                Next
            End If
            'bisogna mettere i valori nella stessa valuta delle righe.
            Dim ScontoPagTestata As Decimal = 0
            ' Aggiungi is False, so only the rows in ListaRigheFat are weighed; this is the
            ' "before" discount that matches TotMerceScontataNoOmaggi.
            If Not CalcolaScontoPagTotaleFattura(DBData, DBDataTran, DBdataRead, ScontoPagTestata, objFattura, ListaRigheFat, False, ObjCausaleVen, objFattura.Cambio, objFattura.ScontoPagamento, objFattura.tipoScontoPag) Then Throw New Exception("er_CalcolaScontoPagTotaleFattura")
            Dim TotMerceScontata As Decimal = 0
            ' Removes every row with a non-zero ProporzionaValoreSuFatt and appends freshly
            ' computed ones, so the list changes in length and content before the second sum.
            If Not CalcolaRiproprozionaSpese(DBData, DBDataTran, ListaRigheFat, objFattura) Then Throw New Exception("er_CalcolaRiproprozionaSpese")
            ' The "after" goods total, taken with the same gift filter as the first sum, so the
            ' two totals can be compared.
            For Each objRigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRigheFat
                If objRigaFattura.Omaggio = False Then
                    TotMerceScontata += objRigaFattura.VaTotVa
                End If
            Next
            Dim ScontoPagTestata2 As Decimal = 0
            ' The discount is computed again on the rebuilt rows, because new expense rows whose
            ' voce di spesa allows it also bear the payment discount.
            If Not CalcolaScontoPagTotaleFattura(DBData, DBDataTran, DBdataRead, ScontoPagTestata2, objFattura, ListaRigheFat, False, ObjCausaleVen, objFattura.Cambio, objFattura.ScontoPagamento, objFattura.tipoScontoPag) Then Throw New Exception("er_CalcolaScontoPagTotaleFattura")

            'se abbiamo modificato valore merce provocando modifica sconto o riproporzione spese 
            '+Le spese che ho abbuonato/addebito durante la fatturazione le diminuisco prima del controlla abbuono sopra.
            ValoreDaAgg = TotMerceScontata - ScontoPagTestata2 - (TotMerceScontataNoOmaggi - ScontoPagTestata)
            ' For a credit-note causale the sign is flipped, so the example above would give +20.
            If ObjCausaleVen.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaCredito Then ValoreDaAgg = -ValoreDaAgg

            'restituisce stringa vuota se va tutto bene
            Return ""
        Catch ex As Exception
            ' Every failure, including those reported as False by the helpers and turned into
            ' exceptions above, is logged and collapsed into one error code.
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi riproporzionaspese"
        Finally
            If DBdataRead.State <> Data.ConnectionState.Closed Then DBdataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the payment discount of the invoice in row currency through ScontoTotaleFattura, and
    ''' returns False after logging if anything fails. When Aggiungi is True, rows already saved for
    ''' the invoice are added to ListaRighe.
    ''' </summary>
    Public Function CalcolaScontoPagTotaleFattura(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByRef ScontoTotaleFattura As Decimal,
                                                  ByVal TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita, ByVal ListaRighe As List(Of PWKernel.FunzioniFattureVendita.RigaFattura),
                                                  ByVal Aggiungi As Boolean, ByVal Causale As PWKernel.FunzioniAnagrafiche.CausaleVendita, ByVal Cambio As Decimal, ByVal ScontoPag As Decimal, ByVal tipoScontoPag As PWKernel.FunzioniModalitaPagamento.tipoScontoPag) As Boolean
        Try
            ' Reset first, so that a zero discount rate or an early failure never leaves the
            ' caller's previous value in place.
            ScontoTotaleFattura = 0
            ' With a zero rate no rows are read and the discount stays 0.
            If ScontoPag = 0 Then Return True
            'recupero lista righe fattura
            Dim ListaRigheFattura As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, TestataFattura.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TestoOriginale, "", "")
            ' Per-row mode: the discount is the sum of each eligible row's share, with no rounding
            ' applied.
            If tipoScontoPag <> FunzioniModalitaPagamento.tipoScontoPag.ImpostoInTestata Then
                If Aggiungi = True Then
                    'prima aggiungo le righe delle fatture
                    For Each objObj As Object In ListaRigheFattura
                        Dim Riga As PWKernel.FunzioniFattureVendita.RigaFattura = objObj
                        ' Saved rows add their stored discount in row currency as it stands, with
                        ' no recomputation.
                        ScontoTotaleFattura += Riga.VaScontoPagVa
                    Next
                End If

                'poi faccio il calcolo delle mie  nuove righe, ovvero sia le già salvate in tabella che quelle appena create per non salvarle
                'NON dovrei toccare le righe che ho acquisito 
                'poichè il secondo parametro è già stato reso valuta
                For Each Riga As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRighe
                    'proseguo solo le righe che non sono omaggi e che non sono ne addebiti ne note per l'applicazione delle spese accessorie
                    If Riga.Omaggio = True OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.TR_AddebitoAbbuono OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.TR_NotaLibera Then Continue For
                    ' Only product and MagVSLav rows always bear the discount; a voce di spesa row
                    ' bears it only if its master record allows it, and any other row type adds
                    ' nothing.
                    Dim ProporzionaSconto As Boolean = False
                    If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.TR_Prodotto OrElse Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.TR_MagVSLav Then
                        ProporzionaSconto = True
                    ElseIf Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.TR_VoceDiSpesa Then
                        ' The voce di spesa record is read on each such row, and a missing code
                        ' throws, so the whole method returns False.
                        Dim ObjAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)
                        Dim ObjVoceSpe As PWKernel.FunzioniAnagrafiche.VoceDiSpesa = ObjAnagrafiche.RecuperaVoceDiSpesa(DBData, DBDataTran, Riga.Prodotto)
                        If (ObjVoceSpe.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaVoceDiSpesa_" & Riga.Prodotto)
                        If ObjVoceSpe.appScontoPag = True Then ProporzionaSconto = True
                    End If
                    Dim ScontoRiga As Decimal = 0
                    If ProporzionaSconto = True Then
                        ' For example, a row with VaTotVa 200 and a rate of 3 gives 200 * 3 / 100
                        ' = 6.
                        ScontoRiga = Riga.VaTotVa * ScontoPag / 100
                    End If
                    ScontoTotaleFattura = ScontoTotaleFattura + ScontoRiga
                Next

            Else
                'nuovo calcolo se ImpostoInTestata

                'creo una lista temporanea con gia addati le righe che voglio gestire
                Dim ListaTemporanea As New ArrayList(ListaRighe)
                ' Header mode: the discount comes from the general accounting routine run over the
                ' new rows plus, when Aggiungi is True, the saved ones.
                If Aggiungi = True Then ListaTemporanea.AddRange(ListaRigheFattura)
                'setto la testata come se dovessi agggiungere le righe
                TestataFattura.tipoScontoPag = tipoScontoPag
                TestataFattura.ScontoPagamento = ScontoPag

                'faccio il calcolo normale
                If FunzioniFattureVendita.calcDatiCOGEFatVen(DBData, DBDataTran, DBDataRead, TestataFattura, ListaTemporanea, Causale, True) = False Then Throw New Exception("er_calcDatiCOGEFatVen")
                ' The header discount is divided by the exchange rate and rounded to 2 places,
                ' half away from zero; e.g. 30 / 1.2 = 25.00. A zero Cambio makes the Decimal
                ' division throw, so the method returns False.
                ScontoTotaleFattura = Math.Round(TestataFattura.vaScontoPag / Cambio, 2, MidpointRounding.AwayFromZero)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the rows whose value is a percentage of order goods. Order rows that still carry a
    ''' percentage and are not settled become invoice rows, worth that percentage of the invoice's
    ''' product and MagVSLav value for the same order.
    ''' </summary>
    Public Function CalcolaRiproprozionaSpese(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef ListaRigheFattura As List(Of PWKernel.FunzioniFattureVendita.RigaFattura), ByVal ObjFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita) As Boolean
        Try
            ' An empty list is treated as success and left unchanged.
            If ListaRigheFattura.Count = 0 Then Return True
            Dim ListaOrdini As New List(Of Integer)
            Dim ProporzionaValoreSuFatt As New Dictionary(Of Integer, List(Of Integer))
            Dim SommaValoreDaRiproporzionare As New Dictionary(Of Integer, Decimal)
            ' Old proportional rows are removed, walking backwards so RemoveAt does not shift
            ' indexes still to be visited. Rows added by an earlier call carry the percentage too,
            ' so calling this twice does not duplicate them.
            Dim killRiproporziona As Integer = ListaRigheFattura.Count - 1
            For x As Integer = killRiproporziona To 0 Step -1
                If ListaRigheFattura(x).ProporzionaValoreSuFatt <> 0 Then ListaRigheFattura.RemoveAt(x)
            Next

            ' Three collections drive the rebuild: ListaOrdini records orders already read,
            ' ProporzionaValoreSuFatt maps an order to its proportional row keys, and
            ' SommaValoreDaRiproporzionare holds the goods value per order.
            Dim ListaRigheOrdine As ArrayList = Nothing
            For Each objRigaFat As PWKernel.FunzioniFattureVendita.RigaFattura In ListaRigheFattura
                ' Rows not linked to an order neither contribute value nor trigger an order read.
                If objRigaFat.ChiaveOrdine <= 0 Then Continue For
                ' Each order's rows are read only once, however many invoice rows point at it.
                If ListaOrdini.Contains(objRigaFat.ChiaveOrdine) = False Then
                    'non ho gia elaborato questo ordine
                    'prelevo la lista delle righe ordine
                    ListaRigheOrdine = FunzioniOrdiniVendita.RecuperaRigheOrdineVendita(DBdata, DBdataTran, objRigaFat.ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TestoOriginale, "", "", "", "", 0, 0)
                    'devo fare una query per prelevare le righe ordine con proporziona valore su fatt = 0 e non saldati
                    If ListaRigheOrdine IsNot Nothing AndAlso ListaRigheOrdine.Count > 0 Then
                        For Each obj As Object In ListaRigheOrdine
                            Dim objRigaOrd As PWKernel.FunzioniOrdiniVendita.RigaOrdine = obj
                            'riproporzioniamo solo se l'ordine e' da completare e se la spese devono essere proporzionate
                            If objRigaOrd.ProporzionaValoreSuFatt <> 0 AndAlso Not objRigaOrd.Saldato Then
                                ' The key test uses the invoice row's order key while Add and the
                                ' update use the order row's own key.
                                If ProporzionaValoreSuFatt.ContainsKey(objRigaFat.ChiaveOrdine) = False Then
                                    Dim NewList As New List(Of Integer) From {objRigaOrd.Chiave}
                                    ProporzionaValoreSuFatt.Add(objRigaOrd.ChiaveOrdine, NewList)
                                Else
                                    ProporzionaValoreSuFatt(objRigaOrd.ChiaveOrdine).Add(objRigaOrd.Chiave)
                                End If
                            End If
                        Next
                    End If
                    ' The order is recorded even when it has no rows, so it is never read again
                    ' within this call.
                    ListaOrdini.Add(objRigaFat.ChiaveOrdine)
                    'se gia li ho aggiunti no, cosi effettuo una sola sommatoria
                End If
                'SommaValoreDaRiproporzionare creo una lista per non ricalcolare per ore, porzionamenti e via dicendo.
                If objRigaFat.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.TR_Prodotto OrElse objRigaFat.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.TR_MagVSLav Then
                    ' Only product and MagVSLav rows form the base, summed in VaTot (not the
                    ' currency field VaTotVa); e.g. two rows of 600 and 400 on order 10 give a
                    ' base of 1000.
                    If SommaValoreDaRiproporzionare.ContainsKey(objRigaFat.ChiaveOrdine) = False Then
                        SommaValoreDaRiproporzionare.Add(objRigaFat.ChiaveOrdine, objRigaFat.VaTot)
                    Else
                        SommaValoreDaRiproporzionare(objRigaFat.ChiaveOrdine) += objRigaFat.VaTot
                    End If
                End If
            Next

            ' With no unsettled proportional order rows, nothing is appended and the list keeps
            ' only the non-proportional rows.
            If ProporzionaValoreSuFatt.Count > 0 Then
                Dim TotMerce As Decimal = 0
                Dim TotMerceScontata As Decimal = 0
                Dim RigaOrdineBase As New PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita
                Dim RigaOrdine As New PWKernel.FunzioniOrdiniVendita.RigaOrdine
                Dim CICTipoImporto As String = ""
                Dim CICSigla As String = ""
                Dim CICCoda As String = ""
                Dim SpeseConIva As Decimal = 0
                Dim CicCodIvA As String = ""
                For Each SingOrdine In ProporzionaValoreSuFatt
                    'mi carico gli elementi per recuperare il cli/res
                    RigaOrdineBase = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBdata, DBdataTran, SingOrdine.Key)
                    ' The order header must exist; a missing one aborts the whole rebuild with
                    ' False.
                    If RigaOrdineBase.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & SingOrdine.Key)
                    For Each SingRiga As Integer In SingOrdine.Value
                        ' Per-row values are cleared at the start of each pass so nothing carries
                        ' over from the previous order row.
                        TotMerceScontata = 0 'nuovo giro
                        CICTipoImporto = ""
                        CICSigla = ""
                        CICCoda = ""
                        CicCodIvA = ""
                        'prelevo la riga per prendermi le percentuali
                        RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBdata, DBdataTran, SingRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.TestoOriginale)
                        If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & SingRiga)

                        ' On a VAT-exempt invoice the VAT code is looked up again from the
                        ' customer, product and exemption; otherwise the order row's own code is
                        ' used.
                        If ObjFattura.EsenzioneIva > 0 Then
                            'se la fattura e' esente iva, in teoria lo è anche l'ordine.
                            CicCodIvA = (FunzioniListini.RecuperaAssoggettamentoIva(DBdata, DBdataTran, ObjFattura.ClienteFatturazione, "", RigaOrdine.Prodotto, ObjFattura.EsenzioneIva, RigaOrdine.Omaggio, PWKernel.FunzioniAnagrafiche.TipoCausale.Vendita).Codice & "").Trim
                        Else
                            CicCodIvA = RigaOrdine.CodiceIva
                        End If

                        ' The lookup assumes the order has a goods base; if no product or MagVSLav
                        ' row of this order is on the invoice, the key is absent, the lookup
                        ' throws and the method returns False. Example: base 1000 at 5 gives 50.
                        SpeseConIva = (SommaValoreDaRiproporzionare(SingOrdine.Key) * RigaOrdine.ProporzionaValoreSuFatt) / 100

                        ' Converted to row currency and rounded to 6 places; e.g. 50 / 1.25 = 40,
                        ' which becomes the VaTotVa the caller sums.
                        Dim TotaleMerceScontataValuta As Decimal = Math.Round(SpeseConIva / ObjFattura.Cambio, 6, MidpointRounding.AwayFromZero)
                        Dim ObjRigaInVen As New PWKernel.FunzioniFattureVendita.RigaFattura
                        ObjRigaInVen.ChiaveRigaOrdine = RigaOrdine.Chiave
                        ObjRigaInVen.TipoRiga = RigaOrdine.TipoRiga
                        ObjRigaInVen.Prodotto = RigaOrdine.Prodotto
                        ObjRigaInVen.VaTot = SpeseConIva
                        ObjRigaInVen.VaTotVa = TotaleMerceScontataValuta
                        ObjRigaInVen.Omaggio = RigaOrdine.Omaggio
                        ObjRigaInVen.CodiceIva = CicCodIvA
                        ObjRigaInVen.ProporzionaValoreSuFatt = RigaOrdine.ProporzionaValoreSuFatt
                        ' New rows are appended at the end and keep their percentage, so a later
                        ' call recognises them and removes them again.
                        ListaRigheFattura.Add(ObjRigaInVen)
                    Next
                Next
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the promotion window and its keyboard handling; errors are only logged, so the page
    ''' may render with part of the window or none of it.
    ''' </summary>
    Private Sub GeneraWindowApplicaPromozione()
        Try
            ' The window is identified by the name "windowapplicapromozione", which must match the
            ' names used in the close script and the keyboard managers below.
            Dim Window As New WebWindow.WebWindow(Login, "windowapplicapromozione", True, Request("container2"))
            Window.Width = 1000
            Window.Height = 400
            ' Each label falls back to its own lookup key when the language dictionary has no
            ' entry, as in all the builders below.
            If Language.ContainsKey("applicapromozione") Then Window.Title = Language("applicapromozione") Else Window.Title = "applicapromozione"

            GeneraWindowApplicaPromozione_Tabella(Window)

            ' On close the script switches off both key lists registered below; the names must
            ' stay in step with the KeyboardManager names.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowapplicapromozione');DeActivateFunctionKeyList('toolwindowapplicapromozione');"

            Me.Controls.Add(Window)
            Dim KeyAction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the element named from this control's ClientID plus the
            ' ButtonConferma ID set in the table builder, so renaming either one breaks the
            ' binding.
            KeyAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardManager As New ControlliGrafici.KeyboardManager(Login, KeyAction, "windowapplicapromozione")
            Me.Controls.Add(KeyboardManager)

            Dim KeyboardManagerFunc As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowapplicapromozione")
            Me.Controls.Add(KeyboardManagerFunc)

            'generazione container4 e container5
            Dim Container As New HtmlGenericControl("DIV")
            ' Two empty DIV containers are added after the window, named Container4 and
            ' Container5.
            Container.ID = "Container4"
            Me.Controls.Add(Container)
            Container = New HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the customer from the invoice or from the request, then fills the window with header,
    ''' table and buttons; it opens and always closes its own connection.
    ''' </summary>
    Private Sub GeneraWindowApplicaPromozione_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim intest As String = ""
            Dim causale As String = ""
            ' The action chooses the data source: the stored invoice header, or intestatario and
            ' causale taken straight from the request. Any other action leaves both empty.
            Select Case (Request("azione") & "").Trim
                Case "applicapromozione"
                    'applico dal bottone del menu laterale in intransito
                    Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, CInt(Request("chiavefattura")))
                    If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))

                    intest = TestataFattura.IntestatarioOriginale
                    causale = TestataFattura.Causale
                Case "applicapromozioneintransito"
                    'applico direttamente dagli intransiti senza richiamare api
                    intest = Request("intestatario")
                    causale = Request("causale")
            End Select

            'recupero l'anagrafica intestatario principale
            Dim ObjAnag As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, intest, FunzioniElementi.ModalitaRecuperoindirizzi.Predefinito, False, False, False, False, False)
            ' An empty customer code aborts the build; it is only logged, so the window stays
            ' without its table.
            If ObjAnag.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & intest)

            'bottoni
            Dim ButtonConferma As New HtmlInputButton
            ' The button ID matches the Enter-key target built in GeneraWindowApplicaPromozione.
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then ButtonConferma.Value = Language("conferma") Else ButtonConferma.Value = "conferma"

            Dim ButtonCheckPromo As New HtmlInputButton
            ButtonCheckPromo.ID = "ButtonCheckPromo"
            ButtonCheckPromo.Attributes.Add("class", "ButtonCheck")

            Dim ButtonUncheckPromo As New HtmlInputButton
            ButtonUncheckPromo.ID = "ButtonUncheckPromo"
            ButtonUncheckPromo.Attributes.Add("class", "ButtonUncheck")

            ' The buttons are created before the heading and the table, because the heading
            ' receives ButtonConferma and the table header receives the check and uncheck buttons.
            GeneraWindowApplicaPromozione_Tabella_Intestazione(Window, ObjAnag, ButtonConferma)

            Dim ScrollTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "containerapplicapromozione", 300, True, 900, True, True)
            Window.Controls.Add(ScrollTable)

            'setto gli url per la conferma dei valori cliccati nella tabella
            Dim url As String = ""
            ' Base query string made of app, page and action. The body builder receives it before
            ' "confermato" is added, so the table's links do not carry the confirmation flag.
            url = "&app=" & Request("app")
            url &= "&page=" & Request("page")
            url &= "&azione=" & Request("azione")
            'setto l'url ChangeMag che mi serve per cliccare sulle cell
            Dim urlCheck As String = ""
            Dim urlUnCheck As String = ""

            ' Header and body are built as separate tables and given to the ScrollTable.
            ScrollTable.Header = GeneraWindowApplicaPromozione_Tabella_Header(ButtonCheckPromo, ButtonUncheckPromo)
            ' urlCheck and urlUnCheck start empty here; whatever they hold after this call becomes
            ' the onclick script of the two header buttons.
            ScrollTable.Body = GeneraWindowApplicaPromozione_Tabella_Dati(DBData, url, urlCheck, urlUnCheck, ObjAnag, causale)

            ' From here on the URL is the confirmation request that the Conferma button posts.
            url &= "&confermato=true"

            ' GeneraUrl gets a different flag pattern for each of the two actions; any other
            ' action adds nothing more to the URL.
            Select Case Request("azione")
                Case "applicapromozione"
                    GeneraUrl(url, True, False, True)
                Case "applicapromozioneintransito"
                    GeneraUrl(url, True, True, False)
            End Select
            ' The container is encoded; the URL sits as it is in the literal, where its fragments run.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowapplicapromozione');DeActivateFunctionKeyList('toolwindowapplicapromozione');AjaxExecute('" & url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowapplicapromozione');")
            ButtonCheckPromo.Attributes.Add("onclick", urlCheck)
            ButtonUncheckPromo.Attributes.Add("onclick", urlUnCheck)
            ' Closed here on success; the Finally check covers the path where an exception skips
            ' this line.
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Builds the one-row header table whose columns line up with the scroll table body; it returns
    ''' Nothing if building fails.
    ''' </summary>
    Private Function GeneraWindowApplicaPromozione_Tabella_Header(ByRef ButtonCheck As HtmlInputButton, ByRef ButtonUncheck As HtmlInputButton) As Table
        Try
            Dim HeadCell As TableHeaderCell
            Dim Lab As New Label
            Dim Cell As New TableCell
            Dim Tabella As New Table
            Tabella.CssClass = "HeaderTable"
            Tabella.Width = Unit.Percentage(100)

            Dim Riga As New TableRow
            Riga.CssClass = "HeaderRow"

            'prodotto
            HeadCell = New TableHeaderCell
            ' Column widths are 20, 10, 35, 15, 15 and 5 percent, which add up to the table's 100
            ' percent width.
            HeadCell.Width = Unit.Percentage(20)
            HeadCell.VerticalAlign = VerticalAlign.Middle
            If Language.ContainsKey("prodotto") Then HeadCell.Text = Language("prodotto") Else HeadCell.Text = "prodotto"
            Riga.Cells.Add(HeadCell)
            'quantita
            HeadCell = New TableHeaderCell
            HeadCell.Width = Unit.Percentage(10)
            HeadCell.VerticalAlign = VerticalAlign.Middle
            If Language.ContainsKey("quantita") Then HeadCell.Text = Language("quantita") Else HeadCell.Text = "quantita"
            Riga.Cells.Add(HeadCell)
            'promozione
            HeadCell = New TableHeaderCell
            HeadCell.Width = Unit.Percentage(35)
            HeadCell.VerticalAlign = VerticalAlign.Middle
            If Language.ContainsKey("promozione") Then HeadCell.Text = Language("promozione") Else HeadCell.Text = "promozione"
            Riga.Cells.Add(HeadCell)
            'sconti
            HeadCell = New TableHeaderCell
            HeadCell.Width = Unit.Percentage(15)
            HeadCell.VerticalAlign = VerticalAlign.Middle
            If Language.ContainsKey("sconti") Then HeadCell.Text = Language("sconti") Else HeadCell.Text = "sconti"
            Riga.Cells.Add(HeadCell)
            'omaggio
            HeadCell = New TableHeaderCell
            HeadCell.Width = Unit.Percentage(15)
            HeadCell.VerticalAlign = VerticalAlign.Middle
            If Language.ContainsKey("omaggi") Then HeadCell.Text = Language("omaggi") Else HeadCell.Text = "omaggi"
            Riga.Cells.Add(HeadCell)

            'check/uncheck all button
            HeadCell = New TableHeaderCell
            ' The narrowest column holds the check-all and uncheck-all buttons made by the caller,
            ' not a text label.
            HeadCell.Width = Unit.Percentage(5)
            HeadCell.VerticalAlign = VerticalAlign.Middle
            HeadCell.Controls.Add(ButtonCheck)
            HeadCell.Controls.Add(ButtonUncheck)
            Riga.Cells.Add(HeadCell)

            Tabella.Rows.Add(Riga)
            ' The finished table goes into ScrollTable.Header; on error Nothing is returned
            ' instead and the cause is logged.
            Return Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
