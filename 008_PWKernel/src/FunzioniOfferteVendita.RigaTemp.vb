' Reads temporary sales-offer rows from table tm_offven_rows into row objects and turns one such
' row into a real offer line. Reading comes in two parallel families, one returning RigaOffertaTmp
' and one returning JALNENEX_RigaOffertaTmp, each with three overloads: one opens and closes its
' own connection, one takes an open connection, and one runs the query, optionally inside a
' transaction. Insertion runs from the key-based overload, which opens a transactional write
' connection and a separate read connection, through a loader that validates the offer head, temp
' row, customer and product, down to the overload that prices and inserts the line, committing
' only when every step succeeded. Each method catches its own exceptions, logs them with
' Login.Utente and returns Nothing or False instead of throwing.
Imports System.Data.Odbc

Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.GestioneCodificaConversione

Partial Public Class FunzioniOfferteVendita

    ''' <summary>
    ''' Expects an enumerator already advanced onto a DataRow, as the loop in
    ''' JALNENEX_recuperaRigaTemp provides; Current is read late-bound by column name. A missing
    ''' column, or a value that cannot be converted to its property, raises an exception, so the
    ''' partly built object is discarded and Nothing is returned after logging.
    ''' </summary>
    Public Function RiempiStrutturaJALNENEXRigaTmp(RigheDati As IEnumerator) As JALNENEX_RigaOffertaTmp
        Try
            'carica le informazioni sull'elemento
            RiempiStrutturaJALNENEXRigaTmp = New JALNENEX_RigaOffertaTmp With {
                .Chiave = RigheDati.Current("CHIAVE"),
                .KOfferta = RigheDati.Current("KOFFERTA"),
                .KImport = RigheDati.Current("KIMPORT"),
                .Prodotto = RigheDati.Current("CODICEARTICOLO"),
                .prodPart1 = RigheDati.Current("COD_PART1"),
                .prodPart2 = RigheDati.Current("COD_PART2"),
                .prodPart3 = RigheDati.Current("COD_PART3"),
                .prodPart4 = RigheDati.Current("COD_PART4"),
                .DescrizioneProdotto = RigheDati.Current("DESCRIZIONE"),
                .Quantita = RigheDati.Current("QUANTITA"),
                .soggListino = RigheDati.Current("SOGGETTOALISTINO"),
                .Prezzo = RigheDati.Current("PREZZO"),
                .Sconto1 = RigheDati.Current("SCONTO1"),
                .Sconto2 = RigheDati.Current("SCONTO2"),
                .Sconto3 = RigheDati.Current("SCONTO3"),
                .Omaggio = RigheDati.Current("OMAGGIO"),
                .Note = RigheDati.Current("NOTE"),
                .Riferimenti = RigheDati.Current("RIFERIMENTICLIENTE"),
                .dimensLun = RigheDati.Current("DIMENSLUN"),
                .dimensLar = RigheDati.Current("DIMENSLAR"),
                .dimensAlt = RigheDati.Current("DIMENSALT"),
                .dimensioni = RigheDati.Current("DIMENSIONI"),
                .volume = RigheDati.Current("VOLUME"),
                .Soggetto = RigheDati.Current("SOGGETTO"),
                .Reparto = RigheDati.Current("REPARTO"),
                .CostoAggCate1 = RigheDati.Current("CODCOSTOAGGCATE1"),
                .ValAggCate1 = RigheDati.Current("VALCOSTOAGGCATE1"),
                .DescAggCate1 = RigheDati.Current("DESCCOSTOAGGCATE1"),
                .CostoAggCate2 = RigheDati.Current("CODCOSTOAGGCATE2"),
                .ValAggCate2 = RigheDati.Current("VALCOSTOAGGCATE2"),
                .DescAggCate2 = RigheDati.Current("DESCCOSTOAGGCATE2"),
                .CostoAggCate3 = RigheDati.Current("CODCOSTOAGGCATE3"),
                .ValAggCate3 = RigheDati.Current("VALCOSTOAGGCATE3"),
                .DescAggCate3 = RigheDati.Current("DESCCOSTOAGGCATE3"),
                .CostoAggCate4 = RigheDati.Current("CODCOSTOAGGCATE4"),
                .ValAggCate4 = RigheDati.Current("VALCOSTOAGGCATE4"),
                .DescAggCate4 = RigheDati.Current("DESCCOSTOAGGCATE4"),
                .Esito = RigheDati.Current("ESITO")
            }
        Catch ex As Exception
            ' Callers get Nothing rather than an exception, so they must test the result before
            ' using it.
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaJALNENEXRigaTmp = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload: owns the connection's whole lifetime, opening it from
    ''' Login.DBAziendaString and delegating to the transaction-aware overload with no transaction.
    ''' </summary>
    Public Function recuperaRigaTemp(Chiave As Integer) As RigaOffertaTmp

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The inner overload catches its own errors, so a failed query comes back here as
            ' Nothing, not as an exception.
            recuperaRigaTemp = recuperaRigaTemp(DBData, Nothing, Chiave)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            recuperaRigaTemp = Nothing

        Finally
            ' Reached on the error path too, so the connection is closed even when Open or the
            ' query fails; on success it is already closed and this is skipped.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection; this overload neither opens nor closes it.
    ''' </summary>
    Public Function recuperaRigaTemp(ByRef DBdata As OdbcConnection, Chiave As Integer) As RigaOffertaTmp
        Try
            recuperaRigaTemp = recuperaRigaTemp(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            recuperaRigaTemp = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Core reader: starts from a new empty RigaOffertaTmp, so when no row matches, the caller gets
    ''' that empty object rather than Nothing and must check its Chiave.
    ''' </summary>
    Public Function recuperaRigaTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As RigaOffertaTmp
        Try

            recuperaRigaTemp = New RigaOffertaTmp

            ' Rows whose DITTA is NULL or blank match for every company, besides those of the
            ' logged-in one.
            Dim Stm As String = "SELECT * " &
                                "FROM tm_offven_rows " &
                                "WHERE " &
                                "(DITTA IS NULL OR DITTA='' OR DITTA=?) " &
                                "AND CHIAVE=?"

            Dim ODBCCmd As OdbcCommand = Nothing
            ' A command on a connection with a pending local transaction must be given that
            ' transaction, or ADO.NET refuses to execute it.
            If DBdataTran Is Nothing Then
                ODBCCmd = New OdbcCommand(Stm, DBdata)
            Else
                ODBCCmd = New OdbcCommand(Stm, DBdata, DBdataTran)
            End If
            ' ODBC placeholders are positional, so these parameters must be added in the order of
            ' the ? marks; the names are ignored. A Nothing Login.Azienda becomes an empty string,
            ' which then matches only shared rows.
            ODBCCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ODBCCmd.Parameters.AddWithValue("@CHIAVE", Chiave)
            Dim adapter As New OdbcDataAdapter(ODBCCmd)

            Dim dbRecord As New DataTable
            adapter.Fill(dbRecord)

            ' If several rows share the key, each overwrites the result and the last one read is
            ' returned.
            Dim righe As IEnumerator = dbRecord.Rows.GetEnumerator
            While righe.MoveNext
                'carica le informazioni sull'elemento
                recuperaRigaTemp = RiempiStrutturaRigaTmp(righe)
            End While

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            recuperaRigaTemp = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same connection-owning wrapper as recuperaRigaTemp, but it fills the JALNENEX_RigaOffertaTmp
    ''' structure.
    ''' </summary>
    Public Function JALNENEX_recuperaRigaTemp(Chiave As Integer) As JALNENEX_RigaOffertaTmp

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            JALNENEX_recuperaRigaTemp = JALNENEX_recuperaRigaTemp(DBData, Nothing, Chiave)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            JALNENEX_recuperaRigaTemp = Nothing

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction; closing it stays the caller's job.
    ''' </summary>
    Public Function JALNENEX_recuperaRigaTemp(ByRef DBdata As OdbcConnection, Chiave As Integer) As JALNENEX_RigaOffertaTmp
        Try
            JALNENEX_recuperaRigaTemp = JALNENEX_recuperaRigaTemp(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            JALNENEX_recuperaRigaTemp = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same query and lookup rules as the RigaOffertaTmp reader; only the filling routine and the
    ''' result type differ.
    ''' </summary>
    Public Function JALNENEX_recuperaRigaTemp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As JALNENEX_RigaOffertaTmp
        Try

            JALNENEX_recuperaRigaTemp = New JALNENEX_RigaOffertaTmp

            Dim Stm As String = "SELECT * " &
                                "FROM tm_offven_rows " &
                                "WHERE " &
                                "(DITTA IS NULL OR DITTA='' OR DITTA=?) " &
                                "AND CHIAVE=?"

            Dim ODBCCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ODBCCmd = New OdbcCommand(Stm, DBdata)
            Else
                ODBCCmd = New OdbcCommand(Stm, DBdata, DBdataTran)
            End If
            ODBCCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ODBCCmd.Parameters.AddWithValue("@CHIAVE", Chiave)
            Dim adapter As New OdbcDataAdapter(ODBCCmd)

            Dim dbRecord As New DataTable
            adapter.Fill(dbRecord)

            ' As in the other reader, the last matching row wins and no match leaves the empty new
            ' object.
            Dim righe As IEnumerator = dbRecord.Rows.GetEnumerator
            While righe.MoveNext
                'carica le informazioni sull'elemento
                JALNENEX_recuperaRigaTemp = RiempiStrutturaJALNENEXRigaTmp(righe)
            End While

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            JALNENEX_recuperaRigaTemp = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Top-level entry: all writes share one transaction on DBData, while lookups run on a second
    ''' connection, DBDataRead, outside it.
    ''' </summary>
    Public Function inserisciRigaDaTemp(kOffVen As Integer, KRowTmp As Integer) As Boolean
        Const NomeFunzione = "inserisciRigaDaTemp(kOffVen,KRowTmp)"
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBDataRead As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            ' A False result is turned into an exception so that the single catch block rolls back
            ' everything written so far.
            If inserisciRigaDaTemp(DBData, DBDataTran, DBDataRead, kOffVen, KRowTmp) = False Then
                Throw New Exception("er_inserisciRigaDaTemp_" & kOffVen)
            End If

            ' The commit comes only after the whole chain has returned True; closing before the
            ' Finally keeps the normal path explicit.
            DBDataTran.Commit()
            DBData.Close()
            DBDataRead.Close()

            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so there is nothing
            ' to roll back in that case.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads and checks every input the pricing overload needs, throwing a coded message that names
    ''' the first missing piece.
    ''' </summary>
    Public Function inserisciRigaDaTemp(ByRef DBData As OdbcConnection, DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, kOffVen As Integer, KRowTmp As Integer) As Boolean
        Const NomeFunzione = "inserisciRigaDaTemp(DBData,DBDataTran,DBDataRead,kOffVen,KRowTmp)"
        Try
            Dim myFunzioniElementi As New FunzioniElementi(Login)
            Dim myFunzioniProdotti As New FunzioniProdotti(Login)


            ' The offer head is read on the read connection; a Chiave of zero or less means no
            ' offer was found.
            Dim objOffVen As TestataOffertaVendita = RecuperaTestataOffertaVendita(DBDataRead, kOffVen)
            If objOffVen.Chiave <= 0 Then Throw New Exception("er_OffVen_" & kOffVen)
            ' The temp row is read on the transactional connection. If the read fails it returns
            ' Nothing, and the Chiave test below then throws, which still ends in the catch.
            Dim objRigaTmp As RigaOffertaTmp = recuperaRigaTemp(DBData, DBDataTran, KRowTmp)
            If objRigaTmp.Chiave <= 0 Then Throw New Exception("er_objRigaTmp_" & KRowTmp)
            ' The customer is fetched from the offer's original holder (IntestatarioOriginale); a
            ' blank Codice means it does not exist.
            Dim ObjElemento As FunzioniElementi.AnagraficaElementi = myFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, objOffVen.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If If(ObjElemento.Codice, "").Trim = "" Then Throw New Exception("er_ObjElemento_" & objOffVen.IntestatarioOriginale)
            ' The product code comes from the temp row; the error message carries both the code
            ' and the temp-row key.
            Dim ObjProdotto As FunzioniProdotti.Prodotto = myFunzioniProdotti.PrelevaProdotto(DBDataRead, objRigaTmp.Prodotto, False, False)
            If If(ObjProdotto.Codice, "").Trim = "" Then Throw New Exception("er_ObjProdotto_" & objRigaTmp.Prodotto & "_" & objRigaTmp.Chiave)

            If inserisciRigaDaTemp(DBData, DBDataTran, DBDataRead, objOffVen, objRigaTmp, ObjElemento, ObjProdotto) = False Then
                Throw New Exception("er_inserisciRigaDaTemp_" & kOffVen)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds price, discounts, commissions, description and VAT code for one temp row, then writes
    ''' the offer line inside the caller's transaction.
    ''' </summary>
    Public Function inserisciRigaDaTemp(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal objOffVen As TestataOffertaVendita, ByVal objRigaTmp As RigaOffertaTmp, ByVal ObjElemento As FunzioniElementi.AnagraficaElementi, ByVal ObjProdotto As FunzioniProdotti.Prodotto) As Boolean
        Const NomeFunzione = "inserisciRigaDaTemp(DBData,DBDataTran,DBDataRead,ByVal objOffVen,ByVal objRigaTmp,ByVal ObjElemento,ByVal ObjProdotto)"
        Try
            Dim myFunzioniListini As New FunzioniListini(Login)
            Dim myFunzioniProdotti As New FunzioniProdotti(Login)


            ' The starting values come from the temp row; discounts 4 to 9 and ScontoNC stay zero
            ' unless a price list replaces them below.
            Dim ObjScaglione As FunzioniListini.Scaglione = Nothing
            Dim Prezzo As Decimal = objRigaTmp.Prezzo
            Dim PrezzoOriginale As Decimal = objRigaTmp.Prezzo
            Dim Sconto1 As Decimal = objRigaTmp.Sconto1
            Dim Sconto2 As Decimal = objRigaTmp.Sconto2
            Dim Sconto3 As Decimal = objRigaTmp.Sconto3
            Dim Sconto4 As Decimal = 0
            Dim Sconto5 As Decimal = 0
            Dim Sconto6 As Decimal = 0
            Dim Sconto7 As Decimal = 0
            Dim Sconto8 As Decimal = 0
            Dim Sconto9 As Decimal = 0
            Dim ScontoNC As Decimal = 0
            Dim Quantita As Decimal = objRigaTmp.Quantita
            Dim QuantitaOriginale As Decimal = objRigaTmp.Quantita
            Dim UM As String = objRigaTmp.UM

            Dim objListinoDettagliato As FunzioniListini.ListinoDettagliato

            ' A customer-specific list is passed only when the financial attributes exist (Codice
            ' above zero) and name a non-blank list.
            Dim ListinoVend As String = ""
            If ObjElemento.AttributiFinanziari.Codice > 0 AndAlso If(ObjElemento.AttributiFinanziari.ListinoVendita, "").Trim <> "" Then
                ListinoVend = ObjElemento.AttributiFinanziari.ListinoVendita
            End If
            ' The bracket is looked up for today's date, written as a yyyyMMdd integer, and for
            ' the row quantity, company currency, customer hierarchy, offer warehouse and offer
            ' price-list key.
            ObjScaglione = myFunzioniListini.RecuperaScaglioneValiditaAl(DBData, DBDataTran, If(objRigaTmp.Prodotto, "").Trim, Integer.Parse(Date.Now.ToString("yyyyMMdd")), Quantita, Login.ValutaAzienda,
                                                             ObjElemento.Tipo, TipoOrdine.OffertaVendita, ObjElemento.Codice, ObjElemento.ClienteFatturazione,
                                                             ObjElemento.CategoriaAppartenenza, ObjElemento.Consorzio, ObjElemento.Associazione,
                                                             "", False, ListinoVend, objOffVen.Magazzino, "", objOffVen.ChiaveListino)
            ' With no valid bracket, the temp row's own price and three discounts are kept.
            If ObjScaglione.Chiave > 0 Then
                objListinoDettagliato = myFunzioniListini.CalcolaListinoDettagliato(ObjScaglione)
                ' fai override dei valori della riga tmp importata
                If objRigaTmp.soggListino Then
                    Prezzo = objListinoDettagliato.Prezzo
                    PrezzoOriginale = objListinoDettagliato.Prezzo
                    Sconto1 = objListinoDettagliato.Sconto1
                    Sconto2 = objListinoDettagliato.Sconto2
                    Sconto3 = objListinoDettagliato.Sconto3
                    Sconto4 = objListinoDettagliato.Sconto4
                    Sconto5 = objListinoDettagliato.Sconto5
                    Sconto6 = objListinoDettagliato.Sconto6
                    Sconto7 = objListinoDettagliato.Sconto7
                    Sconto8 = objListinoDettagliato.Sconto8
                    Sconto9 = objListinoDettagliato.Sconto9
                    ScontoNC = objListinoDettagliato.ScontoNC
                End If
            End If


            ' The parameter applies only when present, non-blank and parsing as true; text that
            ' Boolean.Parse rejects, such as "1", throws and makes the whole insert return False.
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso ((Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").Trim <> "" AndAlso Boolean.Parse(CStr(Login.ParametriAziendali("UTILIZZAUMVENDITA")))) Then
                Dim MyUMProdotto As FunzioniProdotti.UMProdotto = myFunzioniProdotti.RecuperaUMProdottoDaProdUM(DBDataRead, objRigaTmp.Prodotto, UM, True, 0)
                If MyUMProdotto.Chiave <= 0 Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & objRigaTmp.Prodotto & "_" & UM)
                ' Converts into the product's own unit. For example, Quantita 12 with Valore 6
                ' gives 2, and Prezzo 5 gives 30, so the total stays 60. A Valore of zero throws a
                ' division error, which ends in the catch.
                QuantitaOriginale = Quantita / MyUMProdotto.Valore
                PrezzoOriginale = Prezzo * MyUMProdotto.Valore
            End If


            ' Discounts are applied to Prezzo in the row's unit, not to the converted
            ' PrezzoOriginale.
            Dim PrezzoDopoSconti As Decimal = CalcolaPrezzoScontatoRigaOfferta(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, objRigaTmp.Omaggio)

            Dim myCambio As Decimal = 1
            Dim PrezzoVal As Decimal = PrezzoDopoSconti
            ' Conversion runs only when the offer currency differs from the company currency,
            ' using the offer date; otherwise the rate stays 1.
            If Login.ValutaAzienda <> objOffVen.Valuta Then
                PrezzoVal = Utility.CambioValuta(DBData, DBDataTran, Login.ValutaAzienda, objOffVen.Valuta, objOffVen.DataOfferta, PrezzoDopoSconti, myCambio)
            End If

            Dim PrezzoTotale As Decimal = PrezzoVal * Quantita

            ' Commissions start from the customer's zone head, agent and shop with zero
            ' percentages; a False from CalcolaProvvigioni aborts the insert.
            Dim Capozona As String = ObjElemento.Capozona
            Dim PercCapoZona As Decimal = 0
            Dim Agente As String = ObjElemento.Agente
            Dim PercAgente As Decimal = 0
            Dim Negozio As String = ObjElemento.Negozio
            Dim PercNegozio As Decimal = 0
            If myFunzioniListini.CalcolaProvvigioni(DBData, DBDataTran, ObjScaglione, ObjElemento, ObjElemento.AttributiFinanziari, Capozona, PercCapoZona, Agente, PercAgente, Negozio, PercNegozio) = False Then
                Throw New Exception("er_CalcolaProvvigioni_" & objRigaTmp.Chiave)
            End If

            Dim DescrizioneProdotto As String = ""
            ' A description on the temp row wins; otherwise the product's active-cycle description
            ' is looked up, and the value er_description counts as a failed lookup.
            If If(objRigaTmp.DescrizioneProdotto, "").Trim <> "" Then
                DescrizioneProdotto = objRigaTmp.DescrizioneProdotto
            Else
                DescrizioneProdotto = myFunzioniProdotti.RecuperaDescrizioneProdotto(DBData, DBDataTran, ObjProdotto.Codice, ObjElemento, FunzioniProdotti.TipoDesc.CicloAttivo)
                If DescrizioneProdotto = "er_description" Then Throw New Exception("er_description")
            End If
            ' Dimensions and any extra description are appended, each after a single space, in
            ' that order.
            If If(objRigaTmp.dimensioni, "").Trim <> "" Then DescrizioneProdotto = DescrizioneProdotto & " " & objRigaTmp.dimensioni
            If If(objRigaTmp.DescProdAgg, "").Trim <> "" Then DescrizioneProdotto = DescrizioneProdotto & " " & objRigaTmp.DescProdAgg

            ' The VAT treatment depends on the billing client, the product and the gift flag; a
            ' blank code stops the insert before anything is written.
            Dim myAssoggettamentoFiscale As FunzioniAnagrafiche.AssoggettamentoFiscale = myFunzioniListini.RecuperaAssoggettamentoIva(DBData, DBDataTran, objOffVen.ClienteFatturazione, ObjProdotto.Codice, "", 0, objRigaTmp.Omaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
            If If(myAssoggettamentoFiscale.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaAssoggettamentoIva_KRowTemp_" & objRigaTmp.Chiave)

            ' The converted quantity and price travel with ObjProdotto.UnitaMisura, while the
            ' untouched Quantita and Prezzo travel with the row's UM. A returned key of zero or
            ' less is treated as a failed insert.
            If InserisciRigaOffertaVendita(DBData, DBDataTran, objOffVen.Chiave,
                                           objOffVen.NumeroOfferta, objOffVen.RevisioneOfferta, objOffVen.DataOfferta,
                                           objOffVen.IntestatarioOriginale, objOffVen.ClienteFatturazione,
                                           objRigaTmp.DataConsegnaRichiesta,
                                           objOffVen.Causale, objOffVen.Magazzino, objOffVen.Valuta,
                                           ObjProdotto.TipoProdotto, TipoRigaCicloAttivo.Normale, objRigaTmp.Prodotto, ObjProdotto.UnitaMisura,
                                           QuantitaOriginale, PrezzoOriginale, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC,
                                           objRigaTmp.Riferimenti, objRigaTmp.DataRiferimenti, objRigaTmp.Note, True, myAssoggettamentoFiscale.Codice,
                                           Capozona, PercCapoZona, Agente, PercAgente, Negozio, PercNegozio, 0, "", objRigaTmp.Omaggio, False, False, DescrizioneProdotto, ObjElemento.Consorzio, ObjElemento.Associazione, ObjElemento.AreaManager,
                                           objRigaTmp.dimensLun, objRigaTmp.dimensLar, objRigaTmp.dimensAlt, objRigaTmp.dimensioni, objRigaTmp.volume, 0, UM, Quantita, Prezzo, True, "", 0, 0, True, objListinoDettagliato.ValoreFinaleReale) <= 0 Then Throw New Exception("er_inserisciRigaDaTemp_" & objRigaTmp.Chiave & "_KO_" & objOffVen.Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
