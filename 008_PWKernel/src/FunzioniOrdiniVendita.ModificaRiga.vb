Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO.Directory

Imports System.Data.OleDb
Imports System.Data




Partial Public Class FunzioniOrdiniVendita


#Region "Funzioni Private"


#End Region

    ''' <summary>
    ''' Loads the row by key inside the caller's connection and transaction, then prices it with the
    ''' row-based overload. A missing row is signalled by a key of 0 or less and is turned into an
    ''' exception.
    ''' </summary>
    Public Overloads Function CalcolaPrezzoScontatoRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOrdine As Integer) As Decimal
        Dim RigaOrdine As RigaOrdine = Nothing
        Try
            RigaOrdine = Me.RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaOrdine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRigaOrdine)
            End If
            Return Me.CalcolaPrezzoScontatoRigaOrdine(RigaOrdine)
        Catch ex As Exception
            ' No Return follows the log call, so after any failure the function ends with
            ' Decimal's default value, 0, the same result a gift line gives.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Prices the row from its PrezzoVendita, not from its Prezzo field, together with Sconto1 to
    ''' Sconto9 and the gift flag. ScontoNC is not part of this price.
    ''' </summary>
    Public Overloads Function CalcolaPrezzoScontatoRigaOrdine(ByVal RigaOrdine As RigaOrdine) As Decimal
        Try
            Return CalcolaPrezzoScontatoRigaOrdine(RigaOrdine.PrezzoVendita, RigaOrdine.Sconto1, _
                    RigaOrdine.Sconto2, RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5, RigaOrdine.Sconto6, _
                    RigaOrdine.Sconto7, RigaOrdine.Sconto8, RigaOrdine.Sconto9, RigaOrdine.Omaggio)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' A gift line costs 0 whatever its price and discounts. Every other line is priced by
    ''' FunzioniListini.CalcolaPrezzoScontatoListino, so sales rows use the same discount rule as
    ''' the price lists.
    ''' </summary>
    Public Overloads Function CalcolaPrezzoScontatoRigaOrdine(ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, _
     ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, _
     ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal omaggio As Boolean) As Decimal
        Try
            If omaggio = True Then
                Return 0
            Else
                ' A new FunzioniListini is built on each call from the current Login. In a loop
                ' over many rows, one instance is created per row.
                Dim objFunzioniListini As FunzioniListini = New FunzioniListini(Login)
                Return objFunzioniListini.CalcolaPrezzoScontatoListino(Prezzo, Sconto1, _
                Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, _
                Sconto7, Sconto8, Sconto9)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

#Region "Gestione Righe Ordine di Vendita"

    ''' <summary>
    ''' Opens its own connection to the company database and runs the total with no transaction.
    ''' DBdataTran stays Nothing, so the rows are read outside any pending edit.
    ''' </summary>
    Public Function CalcolaTotaleRigheOrdineVendita(ByVal ChiaveOrdine As Integer) As Decimal
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Totale As Decimal = CalcolaTotaleRigheOrdineVendita(DBdata, DBdataTran, ChiaveOrdine)
            DBdata.Close()
            Return Totale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Uses a connection the caller has already opened but passes no transaction. Uncommitted
    ''' changes made under a transaction on that connection are therefore not part of the read.
    ''' </summary>
    Public Function CalcolaTotaleRigheOrdineVendita(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As Decimal
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            Return CalcolaTotaleRigheOrdineVendita(DBdata, DBdataTran, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Gets every row of the order through RecuperaRigheOrdineVendita and prices each row with the
    ''' row-based overload. The sum covers every row that call returns, with no filter on line type.
    ''' </summary>
    Public Function CalcolaTotaleRigheOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Decimal
        Try
            Dim Totale As Decimal = 0
            Dim ArrRigheOrdine As ArrayList = RecuperaRigheOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "", "", "", 0, 0)
            For Each RigaOrdine As RigaOrdine In ArrRigheOrdine
                ' Each line adds QuantitaVendita × discounted sale price without rounding, e.g. 3 ×
                ' 12.50 = 37.50; gift lines add 0. An empty order and a failure both give 0.
                Totale += RigaOrdine.QuantitaVendita * Me.CalcolaPrezzoScontatoRigaOrdine(RigaOrdine)
            Next
            Return Totale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Modifica una riga ordine. 
    ''' </summary>
    ''' <returns>
    ''' - Riferimenti e Data Riferimenti possono essere stringa vuota e 0 rispettivamente
    ''' </returns>
    ''' <remarks>
    ''' Parametro commessa impostare sempre "", la gestione delle commesse in questo contesto non è del tutto corretta.
    ''' </remarks>
    Public Function ModificaRigaOrdineVendita(ByVal ChiaveRiga As Integer, ByVal CodiceProdotto As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal UM As String, ByVal Quantita As Decimal, _
    ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, _
    ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal CodiceIva As String, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, _
    ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, _
    ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal Magazzino As String, ByVal Sollecito As Integer, ByVal Omaggio As Boolean, _
    ByVal MemorizzaDistintaElos As Boolean, ByVal RicalcolaAutoImballiRiga As Boolean, ByVal AggiornaTestata As Boolean, ByVal DataAcquisizione As Integer, ByVal DescProdotto As String, ByVal Promozione As Integer, ByVal RicalcoloPrzNetto As Boolean, ByVal DataConsegnaStampa As Integer, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, _
     ByVal PrezzoVendita As Decimal, ByVal Commessa As String, ByVal Valuta As String, ByVal PrezzoNettoListino As Decimal, Optional ByVal ForzaCambio As Decimal = 0) As Boolean
        ' Wrapper that gives the core overload a fresh connection and a transaction. Every
        ' database change made through DBdata is then committed together or rolled back together.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction must be started before the core call, because every change the core
            ' makes through DBdata and DBdataTran depends on it.
            DBdataTran = DBdata.BeginTransaction()
            If Not Me.ModificaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRiga, CodiceProdotto, DataConsegnaRichiesta, DataConsegnaConfermata, UM, Quantita, _
                    Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, CodiceIva, Riferimenti, DataRiferimenti, _
                    Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, Magazzino, Sollecito, _
                    Omaggio, MemorizzaDistintaElos, RicalcolaAutoImballiRiga, AggiornaTestata, DataAcquisizione, DescProdotto, Promozione, RicalcoloPrzNetto, DataConsegnaStampa, UMVendita, QuantitaVendita, PrezzoVendita, Commessa, Valuta, PrezzoNettoListino, ForzaCambio) Then
                ' A False result from the core is turned into an exception. Both kinds of failure
                ' then share the same log and rollback path, and the caller gets False.
                Throw New Exception("er_ModificaRigaOrdineVendita")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if the connection failed to open or the transaction
            ' failed to start, so there is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Closes the connection on every path, including after a rollback. The Close in the
            ' success branch makes this a no-op in that case.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifica una riga ordine. 
    ''' </summary>
    ''' <returns>
    ''' - Riferimenti e Data Riferimenti possono essere stringa vuota e 0 rispettivamente
    ''' </returns>
    ''' <remarks>
    ''' Parametro commessa impostare sempre "", la gestione delle commesse in questo contesto non è del tutto corretta.
    ''' </remarks>
    Public Function ModificaRigaOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal CodiceProdotto As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal UM As String, ByVal Quantita As Decimal, _
    ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, _
    ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal CodiceIva As String, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, _
    ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, _
    ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal Magazzino As String, ByVal Sollecito As Integer, ByVal Omaggio As Boolean, _
    ByVal MemorizzaDistintaElos As Boolean, ByVal RicalcolaAutoImballiRiga As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal DataAcquisizione As Integer, ByVal DescProdotto As String, ByVal Promozione As Integer, ByVal RicalcoloPrzNetto As Boolean, ByVal DataConsegnaStampa As Integer, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, _
    ByVal PrezzoVendita As Decimal, ByVal Commessa As String, ByVal Valuta As String, ByVal PrezzoNettoListino As Decimal, Optional ByVal ForzaCambio As Decimal = 0) As Boolean
        ' Core edit. It compares the stored row with the new values and applies only the side
        ' effects whose inputs changed. Any failed sub-step throws, and the method returns False.
        ' It does not commit or roll back DBdata. That is left to the caller that owns DBdataTran.
        Dim DBdata_Commesse As New OdbcConnection 'costruisco una connessione specifica in quanto dovró aggiornare solo i dati delle commesse
        Try
            Dim Prodotti As New FunzioniProdotti(Login)
            Dim Logistica As New FunzioniLogistica(Login)
            DBdata_Commesse.ConnectionString = Login.DBAziendaString
            DBdata_Commesse.Open()

            ' The row is read before anything is written. Its old quantity, amount, project,
            ' warehouse and dates drive every comparison below, so this read must stay ahead of
            ' ModificaRigaOrdineVendita_Dati.
            Dim objRiga As RigaOrdine = Me.RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If objRiga.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRiga)
            End If

            'Blocco riga linea commessa (finito in modo da avere a video la occupata aggiornata)
            If Not Logistica.AggiornaCapacitaUtilizzataLineaComm(DBdata_Commesse, DBdata, DBdataTran, objRiga.Chiave, False) Then
                Throw New Exception("er_AggiornaCapacitaUtilizzataLineaComm_" & objRiga.Chiave)
            End If

            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objCausaleVenOri As FunzioniAnagrafiche.CausaleVendita = objFunzioniAnagrafiche.RecuperaCausaleVendita(DBdata_Commesse, objRiga.CausaleVendita)
            ' The row's sales reason code must resolve. Its TipoCausale is checked later to decide
            ' whether the sales programme is updated. A blank code aborts the edit.
            If Trim(objCausaleVenOri.Codice) = "" Then
                Throw New Exception("er_objCausaleVenOri_" & objRiga.CausaleVendita)
            End If

            'Calcolo e modifico i campi imponibili e con iva della riga
            Dim PrezzoVendita_Sconti As Decimal = CalcolaPrezzoScontatoRigaOrdine(PrezzoVendita, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, _
                                                  Sconto7, Sconto8, Sconto9, Omaggio)

            'calcolo il cambio e converto l'imponibile in valuta aziendale
            Dim Cambio As Decimal = objRiga.cambio
            ' The company-currency unit price starts equal to the discounted price. Only a forced
            ' rate with different currencies or the CambioValuta call changes it.
            Dim PreUniVaTr As Decimal = PrezzoVendita_Sconti
            ' A forced rate replaces the stored rate. The price is divided only when the row's
            ' stored currency differs from the company currency. For example, 110 at rate 1.1
            ' gives 100, and with equal currencies it stays 110.
            If ForzaCambio > 0 Then
                Cambio = ForzaCambio
                If Login.ValutaAzienda <> objRiga.Valuta Then
                    PreUniVaTr = PrezzoVendita_Sconti / Cambio
                End If
            Else
                ' Without a forced rate, the conversion from Valuta to the company currency is
                ' done by Utility.CambioValuta as of the order date, starting from the rate stored
                ' on the row.
                PreUniVaTr = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, Valuta, objRiga.DataOrdine, PrezzoVendita_Sconti, Cambio)
            End If


            ' Both taxable amounts are rounded to 2 decimals with midpoints away from zero. For
            ' example, 2.345 × 1 gives 2.35, where banker's rounding would give 2.34.
            Dim ImponibileRiga As Decimal = Math.Round(PrezzoVendita_Sconti * QuantitaVendita, 2, MidpointRounding.AwayFromZero)
            Dim ImponibileRigaAz As Decimal = Math.Round(PreUniVaTr * QuantitaVendita, 2, MidpointRounding.AwayFromZero)

            Dim DataDispR As Integer = objRiga.dataDispR
            Dim DataDispO As Integer = objRiga.dataDispO
            Dim QuantitaProgramma As Decimal = objRiga.Quantita
            ' Only a quantity increase over the stored Quantita clears both availability dates to
            ' 0. Equal or smaller quantities keep the stored dates. The resulting dates, the
            ' rounded amounts, the rate and the stored Consorzio, Associazione and AreaManager all
            ' go to the data write.
            If Quantita > QuantitaProgramma Then
                DataDispR = 0
                DataDispO = 0
            End If

            'Modifico i dati dipendenti dal listino della riga ordine...
            If Not Me.ModificaRigaOrdineVendita_Dati(DBdata, DBdataTran, ChiaveRiga, objRiga.TipoRiga, CodiceProdotto, DataConsegnaRichiesta, DataConsegnaConfermata, UM, Quantita, _
                    Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, CodiceIva, Riferimenti, DataRiferimenti, _
                    Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, Magazzino, Sollecito, _
                    Omaggio, DataAcquisizione, DescProdotto, objRiga.Consorzio, objRiga.Associazione, objRiga.AreaManager, ImponibileRiga, _
                    Cambio, ImponibileRigaAz, Promozione, RicalcoloPrzNetto, DataDispR, DataDispO, DataConsegnaStampa, UMVendita, QuantitaVendita, PrezzoVendita, Commessa, Valuta, PrezzoNettoListino) Then
                Throw New Exception("er_ModificaRigaOrdineAcquisto_Dati")
            End If

            'Se è cambiata la commessa, la quantità o l'imponibile aggiorno l'informazione di guadagno previsto sulla commessa che può essere cambiata
            If objRiga.Quantita = QuantitaVendita AndAlso objRiga.VaTotVA = ImponibileRigaAz AndAlso objRiga.Commessa = Commessa Then
            Else
                Dim objFunzioniCommessa As New FunzioniCommessa(Login)
                ' When the project changes, the old project loses the row's old amount and the new
                ' project gains the new amount. Moving a row worth 200, now 250, from A to B takes
                ' A from 1000 to 800 and B from 500 to 750. A blank code on either side skips that
                ' side.
                If objRiga.Commessa <> Commessa Then
                    If objRiga.Commessa <> "" Then
                        Dim objTesComOri As FunzioniCommessa.TestataCommessa = objFunzioniCommessa.RecuperaTestataCommessa(DBdata_Commesse, objRiga.Commessa, False)
                        If Trim(objTesComOri.Codice) = "" Then
                            Throw New Exception("er_RecuperaTestataCommessa_" & objRiga.Commessa)
                        End If
                        If Not (objFunzioniCommessa.ModificaGuadagnoPrevistoCommessa(DBdata, DBdataTran, objTesComOri.Codice, objTesComOri.GuadagnoPrevisto - objRiga.VaTotVA)) Then
                            Throw New Exception("er_ModificaGuadagnoPrevistoCommessa_" & objTesComOri.Codice)
                        End If
                    End If
                    If Commessa <> "" Then
                        Dim objTesComNew As FunzioniCommessa.TestataCommessa = objFunzioniCommessa.RecuperaTestataCommessa(DBdata_Commesse, Commessa, False)
                        If Trim(objTesComNew.Codice) = "" Then
                            Throw New Exception("er_RecuperaTestataCommessa_" & Commessa)
                        End If
                        If Not (objFunzioniCommessa.ModificaGuadagnoPrevistoCommessa(DBdata, DBdataTran, objTesComNew.Codice, objTesComNew.GuadagnoPrevisto + ImponibileRigaAz)) Then
                            Throw New Exception("er_ModificaGuadagnoPrevistoCommessa_" & objTesComNew.Codice)
                        End If
                    End If
                Else 'se non è cambiata commessa
                    If objRiga.Commessa <> "" Then
                        ' Same project: the profit shifts by the difference, old profit minus old
                        ' amount plus new amount. For example, 1000 − 200 + 250 gives 1050. A row
                        ' with no project skips this.
                        Dim objTesComOri As FunzioniCommessa.TestataCommessa = objFunzioniCommessa.RecuperaTestataCommessa(DBdata_Commesse, Commessa, False)
                        If Trim(objTesComOri.Codice) = "" Then
                            Throw New Exception("er_RecuperaTestataCommessa_" & Commessa)
                        End If
                        If Not (objFunzioniCommessa.ModificaGuadagnoPrevistoCommessa(DBdata, DBdataTran, objTesComOri.Codice, objTesComOri.GuadagnoPrevisto - CType(objRiga.VaTotVA, Double) + CType(ImponibileRigaAz, Double))) Then
                            Throw New Exception("er_ModificaGuadagnoPrevistoCommessa_" & objTesComOri.Codice)
                        End If
                    End If
                End If
            End If

            ' Bill of materials, supply requests and packaging apply only to product lines. Other
            ' line types skip this whole block.
            If objRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then

                ' The row's stored bill of materials is rebuilt only when the caller asks for it
                ' and the quantity changed. Old children are deleted before new ones are inserted,
                ' so no stale component survives.
                If MemorizzaDistintaElos AndAlso objRiga.Quantita <> Quantita Then
                    If Not Me.EliminaRigaOrdine_Distinta(DBdata, DBdataTran, ChiaveRiga) Then
                        Throw New Exception("er_EliminaRigaOrdine_Distinta_" & ChiaveRiga)
                    End If
                    Dim objFunzioniDistintaBase As New FunzioniDistintaBase(Login)
                    ' Children are read for the new product code as of the order date, and each
                    ' child's Coefficiente is stored on the row. A product with no children leaves
                    ' the row with an empty bill of materials.
                    Dim ArrFigli As ArrayList = objFunzioniDistintaBase.RecuperaFigli(DBdata, DBdataTran, CodiceProdotto, objRiga.DataOrdine, "", 1D, False)
                    If ArrFigli.Count > 0 Then
                        For Each objFiglio As FunzioniDistintaBase.DistintaBase In ArrFigli
                            If Not Me.InserisciRigaOrdineVendita_Distinta(DBdata, DBdataTran, ChiaveRiga, objFiglio.Codice, objFiglio.Coefficiente) Then
                                Throw New Exception("er_InserisciRigaOrdine_Distinta")
                            End If
                        Next
                    End If
                End If

                'Modifico la data consegna della richiesta di approvvigionamento relativa alla riga
                If objRiga.Quantita <> Quantita OrElse objRiga.DataConsegnaRichiesta <> DataConsegnaRichiesta OrElse Not objRiga.DataConsegnaConfermata = DataConsegnaConfermata Then
                    ' The supply date is the confirmed delivery date if it is a valid date,
                    ' otherwise the requested one. If neither is valid, the edit fails.
                    Dim DataCons As Integer = 0
                    If Utility.IsDate(DataConsegnaConfermata) Then
                        DataCons = DataConsegnaConfermata
                    ElseIf Utility.IsDate(DataConsegnaRichiesta) Then
                        DataCons = DataConsegnaRichiesta
                    Else
                        Throw New Exception("er_datanoninserita")
                    End If

                    Dim objFunzioniRichieste As New FunzioniRichieste(Login)
                    Dim arrRich As ArrayList = objFunzioniRichieste.RecuperaRichiesteDaChiaveRigaOrdineRichiesta(DBdata, DBdataTran, _
                     TelnoVan.TelnoVan.TipoOrdine.VENDITA, objRiga.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    ' If exactly one supply request is linked to the row, it is updated in place
                    ' with the new quantity and date, keeping its unit and production line.
                    If arrRich.Count = 1 Then
                        Dim objRich As FunzioniRichieste.Richiesta = CType(arrRich.Item(0), FunzioniRichieste.Richiesta)
                        If objRich.Chiave <= 0 Then
                            Throw New Exception("er_RichiestaOrigine")
                        Else
                            'modifico data consegna richiesta di approvvigionamento
                            If Not objFunzioniRichieste.ModificaRichiesta(DBdata, DBdataTran, objRich.Chiave, objRich.UnitaMisura, Quantita, "", objRich.LineaProduzione, DataCons) Then
                                Throw New Exception("er_ModificaRichiesta")
                            End If
                        End If
                    Else
                        'ripulisco completamente
                        Dim objProdottoN As FunzioniProdotti.Prodotto = Prodotti.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
                        If Trim(objProdottoN.Codice) = "" Then
                            Throw New Exception("er_PrelevaProdotto")
                        End If
                        ' Deletion passes True, which also removes purchase or production orders
                        ' linked to each request.
                        For Each objrich As FunzioniRichieste.Richiesta In arrRich
                            'cancella le richieste collegate da ordine di acquisto o ordine di produzione
                            If Not objFunzioniRichieste.EliminaRichiesta(DBdata, DBdataTran, objrich.Chiave, True) Then
                                Throw New Exception("er_ModificaRichiesta")
                            End If
                        Next
                        'prendo il prodotto nuovo e metto l'approvvigionamento standard
                        Dim ArrApprovigionamentiProdottoN As ArrayList = Prodotti.RecuperaApprovigionamentiProdotto(DBdata, DBdataTran, CodiceProdotto)
                        If ArrApprovigionamentiProdottoN IsNot Nothing Then
                            If ArrApprovigionamentiProdottoN.Count > 0 Then
                                ' Only the first supply setting of the product is used. If it has
                                ' a key of 0 or less, the edit fails. With no settings, no request
                                ' is created.
                                Dim ApprovigionamentoProdotto As FunzioniProdotti.ApprovigionamentoProdotto = ArrApprovigionamentiProdottoN.Item(0)

                                If ApprovigionamentoProdotto.Chiave <= 0 Then
                                    Throw New Exception("er_ApprovigionamentoStandard")
                                Else
                                    ' Purchase, external production and internal production all
                                    ' create the same request on the setting's production line.
                                    ' Any other supply type creates none. A returned key of 0 or
                                    ' less fails the edit.
                                    If ApprovigionamentoProdotto.TipoApprovigionamento = FunzioniProdotti.TipologiaApprovigionamentoProdotto.Acquisto Then
                                        If objFunzioniRichieste.InserisciRichiestaPerOrdineVendita(DBdata, DBdataTran, CodiceProdotto, objProdottoN.UnitaMisura, Quantita, _
                                         objRiga.ChiaveOrdine, objRiga.Chiave, objRiga.CodiceCliente, "", ApprovigionamentoProdotto.LineaProduzione, DataCons) <= 0 Then
                                            Throw New Exception("er_InserisciRichiesta")
                                        End If
                                    ElseIf ApprovigionamentoProdotto.TipoApprovigionamento = FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneEsterna Then
                                        If objFunzioniRichieste.InserisciRichiestaPerOrdineVendita(DBdata, DBdataTran, CodiceProdotto, objProdottoN.UnitaMisura, Quantita, _
                                         objRiga.ChiaveOrdine, objRiga.Chiave, objRiga.CodiceCliente, "", ApprovigionamentoProdotto.LineaProduzione, DataCons) <= 0 Then
                                            Throw New Exception("er_InserisciRichiesta")
                                        End If
                                    ElseIf ApprovigionamentoProdotto.TipoApprovigionamento = FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneInterna Then
                                        If objFunzioniRichieste.InserisciRichiestaPerOrdineVendita(DBdata, DBdataTran, CodiceProdotto, objProdottoN.UnitaMisura, Quantita, _
                                         objRiga.ChiaveOrdine, objRiga.Chiave, objRiga.CodiceCliente, "", ApprovigionamentoProdotto.LineaProduzione, DataCons) <= 0 Then
                                            Throw New Exception("er_InserisciRichiesta")
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    End If
                    'Ora ricalcolo la data prevista consegna dei componenti associati alla riga 
                    If objRiga.Quantita <> Quantita AndAlso RicalcolaAutoImballiRiga Then
                        Dim arrImballiRiga As ArrayList = RecuperaImballiRigaOrdine(DBdata, DBdataTran, ChiaveRiga)
                        For Each ImballoRiga As ImballoRigaOrdine In arrImballiRiga
                            If Not Me.EliminaComponenteImballoRigaOrdine(DBdata, DBdataTran, ImballoRiga.Chiave) Then
                                Throw New Exception("er_EliminaComponenteImballoRigaOrdine")
                            End If
                        Next
                        If Not Me.RicalcolaGruppoImballiRigaOrdine(DBdata, DBdataTran, ChiaveRiga) Then
                            Throw New Exception("er_RicalcolaGruppoImballiRigaOrdine")
                        End If
                    Else
                        If Not Me.ModificaDataFabbisognoImballoRigaOrdine(DBdata, DBdataTran, objRiga.Chiave, DataCons) Then
                            Throw New Exception("er_ModificaDataFabbisognoImballoRigaOrdine_" & objRiga.Chiave)
                        End If
                    End If
                End If

            End If

            'vado a vedere se quel prodotto è già stato inserito nel programma  vendite
            If objRiga.ChiaveRigaPrgOri > 0 Then
                If Not Me.AggiornaQuantitaProgrammaDaOrdine(DBdata, DBdataTran, objRiga.ChiaveRigaPrgOri, 0) Then
                    Throw New Exception("er_AggiornaQuantitaProgrammaDaOrdine")
                End If
            ElseIf objCausaleVenOri.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite Then
                If Not Me.AggiornaQuantitaProgrammaDaOrdine(DBdata, DBdataTran, objRiga.Chiave, 0) Then
                    Throw New Exception("er_AggiornaQuantitaProgrammaDaOrdine")
                End If
            End If

            If objRiga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                ' se sono cambiati magazzino o qta occorre rinfrescare le giacenze e impegni
                If objRiga.Magazzino <> Magazzino OrElse objRiga.Quantita <> Quantita Then
                    Dim objFunzioniMagazzino As New FunzioniMagazzino(Login)
                    If Not objFunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(DBdata, DBdataTran, objRiga.Prodotto, objRiga.Magazzino) Then
                        Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdVen_" & objRiga.Magazzino & "_" & objRiga.Prodotto)
                    End If
                    ' After a warehouse move, the new warehouse is recomputed too, so both sides
                    ' reflect the moved commitment.
                    If objRiga.Magazzino <> Magazzino Then
                        If Not objFunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OrdVen(DBdata, DBdataTran, objRiga.Prodotto, Magazzino) Then
                            Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OrdVen_" & Magazzino & "_" & objRiga.Prodotto)
                        End If
                    End If
                End If
            End If

            ' The order header is refreshed only on request. When the flag is False, the header is
            ' left as it was after the row change.
            If AggiornaTestataOrdine Then
                If Not Me.AggiornaTestataOrdineVendita(DBdata, DBdataTran, objRiga.ChiaveOrdine, True) Then
                    Throw New Exception("er_AggiornaTestataOrdineVendita")
                End If
            End If

            ' Second capacity call, with True, after all row changes. It pairs with the call made
            ' before the edit, which used False.
            If Not Logistica.AggiornaCapacitaUtilizzataLineaComm(DBdata_Commesse, DBdata, DBdataTran, ChiaveRiga, True) Then
                Throw New Exception("er_AggiornaCapacitaUtilizzataLineaComm_" & ChiaveRiga)
            End If

            ' On the failure path, the Finally block closes the separate connection instead.
            DBdata_Commesse.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' False tells the caller to roll back. The wrapper overload does this itself.
            Return False
        Finally
            If DBdata_Commesse.State <> ConnectionState.Closed Then DBdata_Commesse.Close()
        End Try
    End Function

#End Region

End Class
