Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Legge le righe della tabella in transito riferite alla lista di chiavi passate
    ''' </summary>
    ''' <param name="DBdata">Connessione da utilizzare</param>
    ''' <param name="DBdataTran">Transazione da utilizzare</param>
    ''' <param name="ListaChiavi">lista delle chiavi delle righe da leggere, separate da virgola</param>
    ''' <param name="RecuperaNote">Indica se leggere anche le note delle righe</param>
    ''' <returns>ArrayList che contiene le righe estratte come strutture riga fattura in transito</returns>
    Public Function RecuperaRigheFatturaFornitoreInTransitoDaListaChiaviRighe(ByRef DBdata As Odbc.OdbcConnection,
                                                                              ByRef DBdataTran As Odbc.OdbcTransaction,
                                                                              ByVal ListaChiavi As String,
                                                                              ByVal RecuperaNote As Boolean,
                                                                              ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                                              Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Dim risultato As New ArrayList

            ' Only digits, commas and spaces are accepted because the list is pasted straight into
            ' IN (...). "12, 15,20" passes. Anything with a letter, quote or semicolon is rejected
            ' before any query runs.
            If ListaChiavi Like "*[!0-9, ]*" Then Throw New Exception("er_ListaChiaviNonValida")
            ' Quotes are also accepted here because TIPORIGA is written as a quoted number by the
            ' insert, so a filter such as '2','3' is valid. A missing or blank filter passes and
            ' adds no condition.
            If FiltroTipoRiga Like "*[!0-9, ']*" Then Throw New Exception("er_FiltroTipoRigaNonValido")

            'Recupero delle righe
            Dim SQLMovRag As String = "SELECT * FROM dt_fatfor_tran WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Utility.ValidateString(Login.Azienda, MatchType.DefaultColumn) & "')"
            If (FiltroTipoRiga & "").Trim <> "" Then SQLMovRag = SQLMovRag & " AND TIPORIGA IN (" & FiltroTipoRiga & ")"
            SQLMovRag = SQLMovRag & " AND CHIAVE IN (" & ListaChiavi & ")"
            Dim cmdRowCRL As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmdRowCRL = New Odbc.OdbcCommand(SQLMovRag, DBdata)
            Else
                cmdRowCRL = New Odbc.OdbcCommand(SQLMovRag, DBdata, DBdataTran)
            End If
            Dim dtrCRL As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(cmdRowCRL)
            Dim dtbCRL As DataTable = New DataTable()
            dtrCRL.Fill(dtbCRL)

            'Scorro le righe lette e le inserisco nell'arraylist
            For Each rowRiga As DataRow In dtbCRL.Rows
                Dim ListaNote As ArrayList = Nothing
                ' Notes cost one extra query per row, on the same connection and transaction, and
                ' are read only when RecuperaNote is set. Otherwise the structure receives Nothing
                ' as its note list.
                If RecuperaNote Then ListaNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, CInt(rowRiga.Item("CHIAVE")))
                risultato.Add(RiempiStrutturaRigaFatturaInTransito(rowRiga, ListaNote))
            Next

            Return risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing means an error that has already been logged. A query matching no rows
            ' returns an empty ArrayList instead, so callers must tell the two apart.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' inserisce una riga nella tabella in transito/d'appoggio delle righe fatture da fornitore
    ''' richiede che sia già inserito il testata fattura
    ''' </summary>
    ''' <param name="NumeroFattura">campo NUMEDOCU e NUMEDOCU4 della tabella dt_tmpri</param>
    ''' <param name="DataFattura">campo DATADOCU e DATADOCU4 della tabella dt_tmpri</param>
    ''' <param name="CausaleFattura">usato solo dalla Gestione Autotrasportatori</param>
    ''' <param name="TipoElemento">Tipo Elemento della riga </param>
    ''' <param name="CodiceElemento">codice del fornitore che ha emesso la fattura XML o PDF (corrisponde a CONTRO di MACONTI e MARIGACLI)</param>
    ''' <param name="Prodotto">codice del prodotto che ha originato la riga della fattura XML o PDF</param>
    ''' <param name="UnitaMisura">Unità di misura utilizzata</param>
    ''' <param name="Quantita">quantità della riga (la quantità dovrà essere importo_riga / prezzo)</param>
    ''' <param name="Prezzo">Prezzo unitario della riga</param>
    ''' <param name="ChiaveDDT">Chiave del DDT di riferimento (0 se non valorizzata; -1 se non valorizzata e non esistente la riga corrispondente in MARIUBI)</param>
    ''' <param name="ChiaveRigaDDT">chiave della riga del DDT di Riferimento (0 se non valorizzata; -1 se non valorizzata e non esistente la riga corrispondente in MARIUBI)</param>
    ''' <param name="DescProdotto">descrizione della riga DDT/Fattura</param>
    ''' <param name="TipoRiga">tipo della riga DDT/Fattura</param>
    ''' <param name="Causale">causale riga (da MARIUBI)</param>
    ''' <param name="VoceDiCosto">voce di costo di MACENCO</param>
    ''' <param name="CentroDiCosto">centro di costo di MACENCO</param>
    ''' <param name="ContoStandard">conto standard della riga di transito calcolato manualmente</param>
    ''' <param name="kkit">riferimento alla chiave della riga padre. Lasciare a vuoto (o = 0) per riga non di dettaglio kit, altrimenti passare la chiave della riga Padre</param>
    ''' <returns>true = esito positivo false altrim</returns>
    Public Function InserisciRigaFatturaFornitoreInTransito(
        ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CausaleFattura As String,
        ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal Prodotto As String, ByVal UnitaMisura As String,
        ByVal Quantita As Double, ByVal Prezzo As Double,
        ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer,
        ByVal DescProdotto As String, ByVal TipoRiga As TipoRigaCicloAttivo,
        ByVal CodiceCommessa As String,
        ByVal Causale As String, ByVal VoceDiCosto As String, ByVal CentroDiCosto As String, ByVal ContoStandard As String,
        ByVal Omaggio As Boolean, ByVal Magazzino As String, ByVal kkit As Integer,
        ByVal CodIva As String,
        ByVal KNotif As Integer, ByVal KRigaXML As Integer, ByVal KRigheManuali As String) As Boolean

        ' The work is split over two connections: db serves reads outside the transaction, and
        ' dbTran carries the writes inside it.
        Dim db As New Odbc.OdbcConnection
        Dim dbTran As New Odbc.OdbcConnection
        Dim tran As Odbc.OdbcTransaction = Nothing
        Try
            ' ----- Apro la connessione
            db.ConnectionString = Login.DBAziendaString
            db.Open()
            dbTran.ConnectionString = Login.DBAziendaString
            dbTran.Open()
            tran = dbTran.BeginTransaction

            ' Writes go through dbTran and tran. db is passed as the read connection, so the
            ' made-in and VAT lookups run outside the transaction and see only committed data. The
            ' callee logs and returns False instead of throwing, so this Throw is what reaches the
            ' rollback.
            If InserisciRigaFatturaFornitoreInTransito(dbTran, tran, db, NumeroFattura, DataFattura, CausaleFattura, TipoElemento, CodiceElemento, Prodotto, UnitaMisura, Quantita, Prezzo, ChiaveDDT, ChiaveRigaDDT, DescProdotto, TipoRiga, Causale, VoceDiCosto, CentroDiCosto, ContoStandard, Omaggio, Magazzino, kkit, CodIva, KNotif, KRigaXML, KRigheManuali) = False Then
                Throw New Exception("er_InserisciRigaFatturaFornitoreInTransito")
            End If


            tran.Commit()

            dbTran.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' --- Rollback della transazione
            If tran IsNot Nothing Then tran.Rollback()

            Return False
        Finally
            ' Closes whichever connection is still open, including on the error path. After a
            ' successful commit dbTran is already closed.
            If dbTran.State <> ConnectionState.Closed Then dbTran.Close()
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try
    End Function

    ''' <summary>
    ''' inserisce una riga nella tabella in transito/d'appoggio delle righe fatture da fornitore
    ''' richiede che sia già inserito il testata fattura
    ''' ordine, causale e commessa vengono ripresi dalla riga del DDT di riferimento
    ''' </summary>
    ''' <param name="NumeroFattura">campo NUMEDOCU e NUMEDOCU4 della tabella dt_tmpri</param>
    ''' <param name="DataFattura">campo DATADOCU e DATADOCU4 della tabella dt_tmpri</param>
    ''' <param name="CausaleFattura">usato solo dalla Gestione Autotrasportatori</param>
    ''' <param name="TipoElemento">Tipo Elemento della riga </param>
    ''' <param name="CodiceElemento">codice del fornitore che ha emesso la fattura XML o PDF (corrisponde a CONTRO di MACONTI e MARIGACLI)</param>
    ''' <param name="Prodotto">codice del prodotto che ha originato la riga della fattura XML o PDF</param>
    ''' <param name="UnitaMisura">Unità di misura utilizzata</param>
    ''' <param name="Quantita">quantità della riga (la quantità dovrà essere importo_riga / prezzo)</param>
    ''' <param name="Prezzo">Prezzo unitario della riga</param>
    ''' <param name="ChiaveDDT">Chiave del DDT di riferimento (0 se non valorizzata; -1 se non valorizzata e non esistente la riga corrispondente in MARIUBI)</param>
    ''' <param name="ChiaveRigaDDT">chiave della riga del DDT di Riferimento (0 se non valorizzata; -1 se non valorizzata e non esistente la riga corrispondente in MARIUBI)</param>
    ''' <param name="DescProdotto">descrizione della riga DDT/Fattura</param>
    ''' <param name="TipoRiga">tipo della riga DDT/Fattura</param>
    ''' <param name="VoceDiCosto">voce di costo di MACENCO</param>
    ''' <param name="CentroDiCosto">centro di costo di MACENCO</param>
    ''' <param name="ContoStandard">conto standard della riga di transito calcolato manualmente</param>
    ''' <param name="kkit">riferimento alla chiave della riga padre. Lasciare a vuoto (o = 0) per riga non di dettaglio kit, altrimenti passare la chiave della riga Padre</param>
    ''' <returns>true = esito positivo false altrimenti</returns>
    Public Function InserisciRigaFatturaFornitoreInTransito(
        ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBdataRead As Odbc.OdbcConnection,
        ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CausaleFattura As String,
        ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal Prodotto As String, ByVal UnitaMisura As String,
        ByVal Quantita As Double, ByVal Prezzo As Double,
        ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer,
        ByVal DescProdotto As String, ByVal TipoRiga As TipoRigaCicloAttivo,
        ByVal Causale As String, ByVal VoceDiCosto As String, ByVal CentroDiCosto As String, ByVal ContoStandard As String,
        ByVal Omaggio As Boolean, ByVal Magazzino As String, ByVal kkit As Integer,
        ByVal CodIva As String,
        ByVal KNotif As Integer, ByVal KRigaXML As Integer, ByVal KRigheManuali As String) As Boolean

        Try
            Dim FunzDDT As New FunzioniDDTFornitore(Login)
            Dim FunzAnag As New FunzioniAnagrafiche(Login)
            Dim FunzPW As New FunzioniPegasoWeb(Login)

            ' --- Recupero la riga del DDT di riferimento
            Dim RigaDDT As FunzioniDDTFornitore.RigaDDT
            RigaDDT = Nothing
            ' The DDT row is read only for a positive key. The 0 and -1 values described in the
            ' parameters skip the lookup.
            If ChiaveRigaDDT > 0 Then RigaDDT = FunzDDT.RecuperaRigaDDTFornitore(DBdata, DBdataTran, ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' --- Made in e origine preferenziale del prodotto
            Dim MadeIn As String = ""
            Dim OriPrefEU As FunzioniProdotti.OriginePreferenziale = FunzioniProdotti.OriginePreferenziale.NonImpostato
            If TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                If Not FunzAnag.RecuperaMadeInOriPrefEU(DBdataRead, Prodotto, MadeIn, OriPrefEU) Then Throw New Exception("er_RecuperaMadeInOriPrefEU_" & Prodotto)
            End If

            ' --- Calcolo dei conti contabili
            If Not FunzPW.CalcolaContiCont(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausale.Acquisto, TipoRiga, ContoStandard, CentroDiCosto, VoceDiCosto, Prodotto, Magazzino, RigaDDT.Causale, Omaggio, False, (CodiceElemento & "").Trim) Then Throw New Exception("er_CalcolaContiContRigatransito")

            ' Order key, order type, order row, commessa and causale all come from RigaDDT, so
            ' they carry data only when ChiaveRigaDDT > 0. CodIva is stored as passed: this
            ' overload has no VAT fallback and copies no notes.
            If Not (InserisciRigaFatturaFornitoreInTransito_Dati(DBdata, DBdataTran, NumeroFattura, DataFattura, CausaleFattura, TipoElemento, CodiceElemento, Prodotto, UnitaMisura, Quantita, Prezzo, ChiaveDDT, ChiaveRigaDDT, RigaDDT.ChiaveOrdine, RigaDDT.TipoOrdine, RigaDDT.ChiaveRigaOrdine, RigaDDT.CodiceCommessa, DescProdotto, TipoRiga, RigaDDT.Causale, VoceDiCosto, CentroDiCosto, ContoStandard, Omaggio, Magazzino, kkit, CodIva, KNotif, KRigaXML, KRigheManuali, MadeIn, OriPrefEU) > 0) Then Throw New Exception("er_InserisciRigaFatturaFornitoreInTransito_Dati")

            ' --- Aggiorno lo stato di registrazione delle righe della fattura elettronica
            If KRigaXML > 0 Then
                If Not AggiornaRegistrazioneRigheFattEle(DBdata, DBdataTran, CStr(KRigaXML), StatoReg.Registrata) Then Throw New Exception("er_AggiornaRegistrazioneRigheFattEle_" & CStr(KRigaXML))
            ElseIf (KRigheManuali & "").Trim <> "" Then
                If Not AggiornaRegistrazioneRigheFattEle(DBdata, DBdataTran, (KRigheManuali & "").Trim, StatoReg.Registrata) Then Throw New Exception("er_AggiornaRegistrazioneRigheFattEle_" & (KRigheManuali & "").Trim)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The caller owns the transaction. This method only logs and returns False, and the
            ' caller must roll back.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' inserisce una riga nella tabella in transito/d'appoggio delle righe fatture da fornitore
    ''' richiede che sia già inserito il testata fattura
    ''' </summary>
    ''' <param name="NumeroFattura">campo NUMEDOCU e NUMEDOCU4 della tabella dt_tmpri</param>
    ''' <param name="DataFattura">campo DATADOCU e DATADOCU4 della tabella dt_tmpri</param>
    ''' <param name="CausaleFattura">usato solo dalla Gestione Autotrasportatori</param>
    ''' <param name="TipoElemento">Tipo Elemento della riga </param>
    ''' <param name="CodiceElemento">codice del fornitore che ha emesso la fattura XML o PDF (corrisponde a CONTRO di MACONTI e MARIGACLI)</param>
    ''' <param name="Prodotto">codice del prodotto che ha originato la riga della fattura XML o PDF</param>
    ''' <param name="UnitaMisura">Unità di misura utilizzata</param>
    ''' <param name="Quantita">quantità della riga (la quantità dovrà essere importo_riga / prezzo)</param>
    ''' <param name="Prezzo">Prezzo unitario della riga</param>
    ''' <param name="ChiaveDDT">Chiave del DDT di riferimento (0 se non valorizzata; -1 se non valorizzata e non esistente la riga corrispondente in MARIUBI)</param>
    ''' <param name="ChiaveRigaDDT">chiave della riga del DDT di Riferimento (0 se non valorizzata; -1 se non valorizzata e non esistente la riga corrispondente in MARIUBI)</param>
    ''' <param name="ChiaveOrdine">numero chiave dell'ordine di acquisto da chiudere (0 se non ipotizzato)</param>
    ''' <param name="ChiaveRigaOrdine">chiave della riga dell'ordine di acquisto da chiudere (0 se non ipotizzato)</param>
    ''' <param name="DescProdotto">descrizione della riga DDT/Fattura</param>
    ''' <param name="TipoRiga">tipo della riga DDT/Fattura</param>
    ''' <param name="CodiceCommessa">Codice della commessa per le righe di addebiti relativi a contoterzisti</param>
    ''' <param name="Causale">causale riga (da MARIUBI)</param>
    ''' <param name="VoceDiCosto">voce di costo di MACENCO</param>
    ''' <param name="CentroDiCosto">centro di costo di MACENCO</param>
    ''' <param name="ContoStandard">conto standard della riga di transito calcolato manualmente</param>
    ''' <param name="kkit">riferimento alla chiave della riga padre. Lasciare a vuoto (o = 0) per riga non di dettaglio kit, altrimenti passare la chiave della riga Padre</param>
    ''' <returns>Int32 = -1 esito negativo,altrimenti chiave dell'inserimento</returns>
    Public Function InserisciRigaFatturaFornitoreInTransito(
        ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBdataRead As Odbc.OdbcConnection,
        ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CausaleFattura As String,
        ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal Prodotto As String, ByVal UnitaMisura As String,
        ByVal Quantita As Double, ByVal Prezzo As Double,
        ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer,
        ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TipoOrdine, ByVal ChiaveRigaOrdine As Integer,
        ByVal DescProdotto As String, ByVal TipoRiga As TipoRigaCicloAttivo,
        ByVal CodiceCommessa As String,
        ByVal Causale As String, ByVal VoceDiCosto As String, ByVal CentroDiCosto As String, ByVal ContoStandard As String,
        ByVal Omaggio As Boolean, ByVal Magazzino As String, ByVal kkit As Integer,
        ByVal CodIva As String,
        ByVal KNotif As Integer, ByVal KRigaXML As Integer, ByVal KRigheManuali As String,
        Optional ByVal StazioneCommessa As Integer = 0,
        Optional ByVal CreaComponenteInCommessa As FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa = FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare) As Integer

        Try
            Dim RigaOrdAcq As New FunzioniOrdiniAcquisto.RigaOrdineAcquisto
            Dim RigaOrdCL As New FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro
            Dim FunzDDT As New FunzioniDDTFornitore(Login)
            Dim FunzOrdCL As New FunzioniOrdiniContoLavoro(Login)
            Dim FunzOrdAcq As New FunzioniOrdiniAcquisto(Login)
            Dim FunzListini As New FunzioniListini(Login)
            Dim FunzAnag As New FunzioniAnagrafiche(Login)
            Dim FunzPW As New FunzioniPegasoWeb(Login)

            ' --- Se il codice iva non è passato lo recupero dall'ordine o dal DDT collegato
            If (CodIva & "").Trim = "" Then
                If ChiaveRigaOrdine > 0 AndAlso TipoOrdine = TipoOrdine.Acquisto Then
                    RigaOrdAcq = FunzOrdAcq.RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If Not (RigaOrdAcq.Chiave > 0) Then Throw New Exception("er_RecuperaRigaOrdineAcquisto")
                    CodIva = RigaOrdAcq.CodiceIVA
                ElseIf ChiaveRigaOrdine > 0 AndAlso TipoOrdine = TipoOrdine.ContoLavoro Then
                    RigaOrdCL = FunzOrdCL.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If Not (RigaOrdCL.Chiave > 0) Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro")
                    CodIva = RigaOrdCL.CodiceIVA
                ElseIf ChiaveRigaDDT > 0 Then
                    Dim RigaDDT As FunzioniDDTFornitore.RigaDDT = FunzDDT.RecuperaRigaDDTFornitore(DBdata, DBdataTran, ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If Not (RigaDDT.Chiave > 0) Then Throw New Exception("er_RecuperaRigaDDTFornitore_" & ChiaveRigaDDT)
                    Dim CodProdotto As String = ""
                    Dim CodAddebito As String = ""
                    ' Product rows look up VAT by product code and CommentoCliente rows by charge
                    ' code. Any other row type passes both codes empty.
                    Select Case RigaDDT.TipoRiga
                        Case TipoRigaCicloAttivo.Prodotto
                            CodProdotto = RigaDDT.Prodotto
                        Case TipoRigaCicloAttivo.CommentoCliente
                            CodAddebito = RigaDDT.Prodotto
                    End Select
                    Dim Assoggettamento As FunzioniAnagrafiche.AssoggettamentoFiscale = FunzListini.RecuperaAssoggettamentoIva(DBdataRead, CodiceElemento, CodProdotto, CodAddebito, 0, False, FunzioniAnagrafiche.TipoCausale.Acquisto)
                    ' An empty code from the fiscal lookup leaves CodIva blank without raising an
                    ' error.
                    CodIva = (Assoggettamento.Codice & "").Trim
                End If
            End If

            ' --- Made in e origine preferenziale del prodotto
            Dim MadeIn As String = ""
            Dim OriPrefEU As FunzioniProdotti.OriginePreferenziale = FunzioniProdotti.OriginePreferenziale.NonImpostato
            ' Made-in and preferential origin are read only for product rows, through the read
            ' connection. A failed lookup abandons the whole insert. Other rows keep "" and
            ' NonImpostato.
            If TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                If Not FunzAnag.RecuperaMadeInOriPrefEU(DBdataRead, Prodotto, MadeIn, OriPrefEU) Then Throw New Exception("er_RecuperaMadeInOriPrefEU_" & Prodotto)
            End If

            ' --- Calcolo dei conti contabili
            If Not FunzPW.CalcolaContiCont(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausale.Acquisto, TipoRiga, ContoStandard, CentroDiCosto, VoceDiCosto, Prodotto, Magazzino, Causale, Omaggio, False, (CodiceElemento & "").Trim) Then Throw New Exception("er_CalcolaContiContRigatransito")

            Dim ChiaveRiga As Integer = InserisciRigaFatturaFornitoreInTransito_Dati(DBdata, DBdataTran, NumeroFattura, DataFattura, CausaleFattura, TipoElemento, CodiceElemento, Prodotto, UnitaMisura, Quantita, Prezzo, ChiaveDDT, ChiaveRigaDDT, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, CodiceCommessa, DescProdotto, TipoRiga, Causale, VoceDiCosto, CentroDiCosto, ContoStandard, Omaggio, Magazzino, kkit, CodIva, KNotif, KRigaXML, KRigheManuali, MadeIn, OriPrefEU, StazioneCommessa, CreaComponenteInCommessa)
            If Not (ChiaveRiga > 0) Then Throw New Exception("er_InserisciRigaFatturaFornitoreInTransito_Dati")

            ' --- Copio le note della riga del DDT o dell'ordine collegato
            If ChiaveRigaDDT > 0 Then
                Dim NoteDDT As ArrayList = FunzDDT.PrelevaNoteRigaDDT(DBdata, DBdataTran, ChiaveRigaDDT, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If NoteDDT.Count > 0 Then
                    For Each NotaRiga As FunzioniCommenti.Nota In NoteDDT
                        If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRiga, NotaRiga.pa, True) Then Throw New Exception("er_InserisciNotaRigaInTransito_Da_KROWDDT" & ChiaveRigaDDT)
                    Next
                End If
            ElseIf ChiaveRigaOrdine > 0 Then
                Select Case TipoOrdine
                    Case TipoOrdine.Acquisto
                        Dim NoteOrdAcq As ArrayList = FunzOrdAcq.RecuperaNoteRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If NoteOrdAcq.Count > 0 Then
                            For Each NotaRiga As FunzioniCommenti.Nota In NoteOrdAcq
                                If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRiga, NotaRiga.pa, True) Then Throw New Exception("er_InserisciNotaRigaInTransito_Da_KROWORAC" & ChiaveRigaOrdine)
                            Next
                        End If
                    Case TipoOrdine.ContoLavoro
                        Dim NoteOrdCL As ArrayList = FunzOrdCL.RecuperaNoteRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If NoteOrdCL.Count > 0 Then
                            For Each NotaRiga As FunzioniCommenti.Nota In NoteOrdCL
                                If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRiga, NotaRiga.pa, True) Then Throw New Exception("er_InserisciNotaRigaInTransito_Da_KROWORTER" & ChiaveRigaOrdine)
                            Next
                        End If
                End Select
            End If

            ' --- Aggiorno lo stato di registrazione delle righe della fattura elettronica
            If KRigaXML > 0 Then
                If Not AggiornaRegistrazioneRigheFattEle(DBdata, DBdataTran, CStr(KRigaXML), StatoReg.Registrata) Then Throw New Exception("er_AggiornaRegistrazioneRigheFattEle_" & CStr(KRigaXML))
            ElseIf (KRigheManuali & "").Trim <> "" Then
                If Not AggiornaRegistrazioneRigheFattEle(DBdata, DBdataTran, (KRigheManuali & "").Trim, StatoReg.Registrata) Then Throw New Exception("er_AggiornaRegistrazioneRigheFattEle_" & (KRigheManuali & "").Trim)
            End If

            Return ChiaveRiga

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 means failure after logging. Nothing is rolled back here, so the caller must roll
            ' back its own transaction.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' inserisce una riga nella tabella in transito/d'appoggio delle righe fatture da fornitore
    ''' richiede che sia già inserito il testata fattura
    ''' </summary>
    ''' <param name="NumeroFattura">campo NUMEDOCU e NUMEDOCU4 della tabella dt_tmpri</param>
    ''' <param name="DataFattura">campo DATADOCU e DATADOCU4 della tabella dt_tmpri</param>
    ''' <param name="CausaleFattura">usato solo dalla Gestione Autotrasportatori</param>
    ''' <param name="TipoElemento">Tipo Elemento della riga </param>
    ''' <param name="CodiceElemento">codice del fornitore che ha emesso la fattura XML o PDF (corrisponde a CONTRO di MACONTI e MARIGACLI)</param>
    ''' <param name="Prodotto">codice del prodotto che ha originato la riga della fattura XML o PDF</param>
    ''' <param name="UnitaMisura">Unità di misura utilizzata</param>
    ''' <param name="Quantita">quantità della riga (la quantità dovrà essere importo_riga / prezzo)</param>
    ''' <param name="Prezzo">Prezzo unitario della riga</param>
    ''' <param name="ChiaveDDT">Chiave del DDT di riferimento (0 se non valorizzata; -1 se non valorizzata e non esistente la riga corrispondente in MARIUBI)</param>
    ''' <param name="ChiaveRigaDDT">chiave della riga del DDT di Riferimento (0 se non valorizzata; -1 se non valorizzata e non esistente la riga corrispondente in MARIUBI)</param>
    ''' <param name="DescProdotto">descrizione della riga DDT/Fattura</param>
    ''' <param name="TipoRiga">tipo della riga DDT/Fattura</param>
    ''' <param name="CodiceCommessa">Codice della commessa per le righe di addebiti relativi a contoterzisti</param>
    ''' <param name="Causale">causale riga (da MARIUBI)</param>
    ''' <param name="VoceDiCosto">voce di costo di MACENCO</param>
    ''' <param name="CentroDiCosto">centro di costo di MACENCO</param>
    ''' <param name="ContoStandard">conto standard della riga di transito calcolato manualmente</param>
    ''' <param name="kkit">riferimento alla chiave della riga padre. Lasciare a vuoto (o = 0) per riga non di dettaglio kit, altrimenti passare la chiave della riga Padre</param>
    ''' <returns>Int32 = -1 esito negativo,altrimenti chiave dell'inserimento</returns>
    Private Function InserisciRigaFatturaFornitoreInTransito_Dati(
        ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
        ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal CausaleFattura As String,
        ByVal TipoElemento As String, ByVal CodiceElemento As String, ByVal Prodotto As String, ByVal UnitaMisura As String,
        ByVal Quantita As Double, ByVal Prezzo As Double,
        ByVal ChiaveDDT As Integer, ByVal ChiaveRigaDDT As Integer,
        ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TipoOrdine, ByVal ChiaveRigaOrdine As Integer,
        ByVal CodiceCommessa As String,
        ByVal DescProdotto As String, ByVal TipoRiga As TipoRigaCicloAttivo,
        ByVal Causale As String, ByVal VoceDiCosto As String, ByVal CentroDiCosto As String, ByVal ContoStandard As String,
        ByVal Omaggio As Boolean, ByVal Magazzino As String, ByVal kkit As Integer,
        ByVal CodIva As String,
        ByVal KNotif As Integer, ByVal KRigaXML As Integer, ByVal KRigheManuali As String,
        ByVal MadeIn As String, ByVal OriPrefEU As FunzioniProdotti.OriginePreferenziale,
        Optional ByVal StazioneCommessa As Integer = 0,
        Optional ByVal CreaComponenteInCommessa As FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa = FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare) As Integer

        Try

            ' ------------------------------------------------------------------------------------------------------------------------------------
            ' Predispongo tutte le variabili nella stringa "values" della query da eseguire
            ' ------------------------------------------------------------------------------------------------------------------------------------
            Dim ChiaveRiga As Integer = 1
            ' --- Reperisco l'ultima chiave utilizzata
            Dim SQLMovRag As String = "SELECT MAX(CHIAVE) FROM dt_fatfor_tran FOR UPDATE"
            Dim cmdRowTmpri As New Odbc.OdbcCommand(SQLMovRag, DBdata, DBdataTran)
            Dim vs As String = cmdRowTmpri.ExecuteScalar & ""
            ' The new key is MAX(CHIAVE) + 1, read inside the caller's transaction. For example, a
            ' highest key of 41 gives 42. On an empty table MAX returns NULL, the concatenation
            ' above turns it into "", and the key stays 1. The read and the INSERT must therefore
            ' share the same connection and transaction.
            If vs <> "" Then ChiaveRiga = Int32.Parse(vs) + 1

            ' -- Reimposto le quantità delle righe 2 e 3 a 1 qualsiasi sia il valore calcolato
            If TipoRiga = TipoRigaCicloAttivo.CommentoCliente OrElse
               TipoRiga = TipoRigaCicloAttivo.ModificaTotaleFattura Then
                Quantita = 1
            End If

            SQLMovRag = "INSERT INTO dt_fatfor_tran " &
                        "(INUSE,USERINUSE,PRGINUSE," &
                        "PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE," &
                        "NUMEROFATTURA,DATAFATTURA,CAUSALEFATTURA,TIPOELEMENTO,CODICEELEMENTO,PRODOTTO,UM,QUANTITA,PREZZO,DATACREAZIONE," &
                        "CHIAVEDDT,CHIAVERIGADDT,CHIAVEORDINE,TIPOORDINE,CHIAVERIGAORDINE,CODICECOMMESSA,DESCPRODOTTO,TIPORIGA," &
                        "CAUSALE,VOCEDICOSTO,CENTRODICOSTO,CONTOSTANDARD," &
                        "OMAGGIO,MAGAZZINO,KKIT,CODICEIVA,KNOTIF,KRIGAXML,KRIGHEMANUALI,MADEIN,ORIPREFEU,CHIAVESTAZIONE,CREACOMPONENTEINCOMMESSA)"

            ' New rows start unlocked, with INUSE 0 and no lock user or program, and with an empty
            ' STATO. They are stamped with the current user, program and company.
            SQLMovRag = SQLMovRag & " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Utility.ValidateString(Login.Utente, MatchType.DefaultColumn) & "','" & Utility.ValidateString(Login.ApplicazioneDelTab, MatchType.DefaultColumn) & "','" & Utility.ValidateString(Login.Azienda, MatchType.DefaultColumn) & "','',"
            SQLMovRag = SQLMovRag & ChiaveRiga & ","
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString(NumeroFattura, MatchType.DefaultColumn) & "',"
            SQLMovRag = SQLMovRag & DataFattura & ","
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString(CausaleFattura, MatchType.DefaultColumn) & "',"
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString(TipoElemento, MatchType.DefaultColumn) & "',"
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString(CodiceElemento, MatchType.DefaultColumn) & "',"
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString(Prodotto, MatchType.DefaultColumn) & "',"
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString(UnitaMisura, MatchType.DefaultColumn) & "',"
            ' Values are rounded to 6 decimals, and a comma decimal separator from the current
            ' culture is replaced with a point for the SQL literal. For example, 12.3456789
            ' formats as "12,345679" under an Italian culture and is written as 12.345679.
            SQLMovRag = SQLMovRag & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            SQLMovRag = SQLMovRag & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            ' DATACREAZIONE is the local day written as an eight-digit yyyyMMdd number. PWDATA
            ' takes the database CURRENT_TIMESTAMP instead.
            SQLMovRag = SQLMovRag & DateTime.Now.ToString("yyyyMMdd") & ","
            SQLMovRag = SQLMovRag & ChiaveDDT & ","
            SQLMovRag = SQLMovRag & ChiaveRigaDDT & ","
            SQLMovRag = SQLMovRag & ChiaveOrdine & ","
            ' The order type is stored as '' for none, 'A' for purchase and 'C' for
            ' subcontracting.
            Select Case TipoOrdine
                Case TipoOrdine.Nessuno
                    SQLMovRag = SQLMovRag & "'',"
                Case TipoOrdine.Acquisto
                    SQLMovRag = SQLMovRag & "'A',"
                Case TipoOrdine.ContoLavoro
                    SQLMovRag = SQLMovRag & "'C',"
            End Select
            SQLMovRag = SQLMovRag & ChiaveRigaOrdine & ","
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString(CodiceCommessa, MatchType.DefaultColumn) & "',"
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString(DescProdotto, MatchType.DefaultColumn) & "',"
            ' The row type is stored as its numeric enum value inside quotes. This is why the read
            ' filter accepts quote characters.
            SQLMovRag = SQLMovRag & "'" & CInt(TipoRiga) & "',"
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString(Causale, MatchType.DefaultColumn) & "',"
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString(VoceDiCosto, MatchType.DefaultColumn) & "',"
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString(CentroDiCosto, MatchType.DefaultColumn) & "',"
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString(ContoStandard, MatchType.DefaultColumn) & "',"
            SQLMovRag = SQLMovRag & Utility.Convert_BooleanToInt(Omaggio) & ","
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString(Magazzino, MatchType.DefaultColumn) & "',"
            SQLMovRag = SQLMovRag & kkit & ","
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString(CodIva, MatchType.DefaultColumn) & "',"
            SQLMovRag = SQLMovRag & KNotif & ","
            SQLMovRag = SQLMovRag & KRigaXML & ","
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString((KRigheManuali & "").Trim, MatchType.DefaultColumn) & "',"
            SQLMovRag = SQLMovRag & "'" & Utility.ValidateString((MadeIn & "").Trim, MatchType.DefaultColumn) & "',"
            SQLMovRag = SQLMovRag & CInt(OriPrefEU) & ","
            SQLMovRag = SQLMovRag & StazioneCommessa & ","
            SQLMovRag = SQLMovRag & CInt(CreaComponenteInCommessa)
            SQLMovRag = SQLMovRag & ")"


            Dim cmdRowRighe As New Odbc.OdbcCommand(SQLMovRag, DBdata, DBdataTran)
            ' Exactly one row must be inserted. Any other count is treated as failure and returns
            ' -1.
            If cmdRowRighe.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciRigaFatturaFornitoreInTransito_Dati")


            Return ChiaveRiga

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' modifica Prezzo, omaggio, quantità e codice iva della riga in transito
    ''' </summary>
    ''' <param name="Chiave">valore della chiave della riga in transito</param>
    ''' <param name="Prezzo">nuovo prezzo</param>
    ''' <param name="Omaggio">flag omaggio</param>
    ''' <returns>true = modificato false altrimenti</returns>
    Public Function ModificaPrezzoRigaFatturaFornitoreInTransito(ByVal Chiave As Integer, ByVal Prezzo As Decimal, ByVal Omaggio As Boolean, ByVal Quantita As Integer, ByVal iva As String) As Boolean
        Dim db As New Odbc.OdbcConnection
        Dim tran As Odbc.OdbcTransaction = Nothing

        Try
            ' ----- Apro la connessione
            db.ConnectionString = Login.DBAziendaString
            db.Open()
            ' The update and its commit share one connection and one transaction.
            tran = db.BeginTransaction

            ' ----- Modifica prezzo
            If Not ModificaPrezzoRigaFatturaFornitoreInTransito(db, tran, Chiave, Prezzo, Omaggio, Quantita, iva) Then Throw New Exception("er_ModificaPrezzoRigaFatturaFornitoreInTransito")

            ' ------- COMMIT DELLA TRANSAZIONE
            tran.Commit()
            db.Close()

            Return True

        Catch ex As Exception
            If tran IsNot Nothing Then tran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If db.State <> ConnectionState.Closed Then db.Close()
        End Try

    End Function

    ''' <summary>
    ''' modifica Prezzo, omaggio, quantità e codice iva della riga in transito
    ''' </summary>
    ''' <param name="DBdata">connessione odbc da utilizzare per la modifica</param>
    ''' <param name="DBdataTran">transazione odbc da utilizzare per la modifica</param>
    ''' <param name="ChiaveRiga">valore della chiave della riga in transito</param>
    ''' <param name="Prezzo">nuovo prezzo</param>
    ''' <param name="Omaggio">flag omaggio</param>
    ''' <returns>true = modificato false altrimenti</returns>
    Private Function ModificaPrezzoRigaFatturaFornitoreInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                                  ByVal ChiaveRiga As Integer, ByVal Prezzo As Decimal, Omaggio As Boolean, ByVal Quantita As Integer, ByVal iva As String) As Boolean
        Try
            ' ------------------------------------------------------------------------------------------------------------------------------------
            ' Costruisco la query di modifica
            ' ------------------------------------------------------------------------------------------------------------------------------------
            Dim SQLMovRag As String = "UPDATE dt_fatfor_tran"
            SQLMovRag = SQLMovRag & " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLMovRag = SQLMovRag & " PWUTENTE='" & Utility.ValidateString(Login.Utente, MatchType.DefaultColumn) & "',"
            SQLMovRag = SQLMovRag & " PWPROGRAMMA='" & Utility.ValidateString(Login.ApplicazioneDelTab, MatchType.DefaultColumn) & "',"
            ' Prezzo is a Decimal, and Math.Round without a mode rounds halves to even. For
            ' example, 1.0000025 becomes 1.000002.
            SQLMovRag = SQLMovRag & " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            SQLMovRag = SQLMovRag & " OMAGGIO=" & Utility.Convert_BooleanToInt(Omaggio) & ","
            ' Quantita is an integer, so rounding leaves it unchanged and the literal is the plain
            ' number. For example, 5 is written as 5.
            SQLMovRag = SQLMovRag & " QUANTITA=" & Math.Round(CDec(Quantita), 6, MidpointRounding.AwayFromZero).ToString.Replace(".", "").Replace(",", ".") & ","
            SQLMovRag = SQLMovRag & " CODICEIVA='" & Utility.ValidateString(iva, MatchType.DefaultColumn) & "'"
            ' Only price, gift flag, quantity, VAT code and the audit stamp change. The row is
            ' located by CHIAVE alone.
            SQLMovRag = SQLMovRag & " WHERE CHIAVE=" & ChiaveRiga
            Dim cmdRow As New Odbc.OdbcCommand(SQLMovRag, DBdata, DBdataTran)
            ' A key that matches no row makes this return False, so the public overload rolls
            ' back.
            If cmdRow.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaPrezzoRigaFatturaFornitoreInTransito")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


End Class
