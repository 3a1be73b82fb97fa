' Updates the quantity of a preparation row (and, depending on the method, its weight, prices,
' discounts, packing type or totals) in one of three row tables, then shifts the product's "in
' preparation" stock from the old quantity to the new one. Each public entry point comes as a
' pair. The overload without a connection opens its own connection and transaction, delegates to
' the overload that takes DBdata and DBdataTran, and commits only if that call returns True. Inner
' overloads log failures and return False without rolling back, so whoever owns the transaction
' must roll back. All writes share one transaction, so a failure in any step undoes every earlier
' step.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAllestimentiVendita

#Region "Modifica minima"
    ''' <summary>
    ''' Funzione che modifica solo la quantità di una riga di allestimento
    ''' </summary>
    Public Function ModificaQuantitaRigaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaAllestimento As Integer,
                                                     ByVal Quantita As Decimal, ByVal AggiornaTestataAllestimento As Boolean, ByVal aggFlagStampato As Boolean,
                                                     ByVal QuantitaVendita As Decimal, ByVal Prezzo As Decimal, ByVal PrezzoVendita As Decimal) As Boolean
        Dim DBdatamodifica As New OdbcConnection

        Try
            DBdatamodifica.ConnectionString = Login.DBAziendaString
            DBdatamodifica.Open()

            Dim objProdotti As New FunzioniProdotti(Login)
            Dim objListini As FunzioniListini = New FunzioniListini(Login)

            ' Read through the caller's transaction, so changes already made earlier in the same
            ' transaction are visible. The fetched row keeps the old Quantita, which the stock
            ' swap and the header refresh compare against after the UPDATE.
            Dim RigaAllestimento As RigaAllestimento = RecuperaRigaAllestimentoVendita(DBdata, DBdataTran, ChiaveRigaAllestimento, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means the row was not found. Throwing here jumps to the Catch,
            ' which logs the error and returns False before anything is written.
            If RigaAllestimento.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita")

            Dim TestataAllestimento As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, RigaAllestimento.ChiaveAllestimento)
            If TestataAllestimento.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita " & RigaAllestimento.ChiaveAllestimento)

            ' The net sale price applies the row's nine stored discounts to the PrezzoVendita
            ' passed in. Only the price comes from the caller; the discounts are not changed by
            ' this method.
            Dim PrezzoNettoVendita As Decimal = objListini.CalcolaPrezzoScontatoListino(PrezzoVendita, RigaAllestimento.Sconto1, RigaAllestimento.Sconto2, RigaAllestimento.Sconto3, RigaAllestimento.Sconto4,
                                                                                  RigaAllestimento.Sconto5, RigaAllestimento.Sconto6, RigaAllestimento.Sconto7, RigaAllestimento.Sconto8, RigaAllestimento.Sconto9)

            ' Free-of-charge rows get a net price of zero, so both totals computed below are also
            ' zero.
            If RigaAllestimento.Omaggio Then
                PrezzoNettoVendita = 0
            End If

            ' cambio starts at 1 and is handed to CambioValuta. The price is converted only when
            ' the row's currency differs from the company currency; otherwise the currency total
            ' equals the company total.
            Dim cambio As Decimal = 1
            Dim PrezzoNettoVendita_val As Decimal = PrezzoNettoVendita
            If Login.ValutaAzienda <> RigaAllestimento.Valuta Then PrezzoNettoVendita_val = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, RigaAllestimento.Valuta, TestataAllestimento.Chiave, PrezzoNettoVendita, cambio)

            ' Both totals use QuantitaVendita, not Quantita, and round to 2 decimals with
            ' midpoints away from zero. Example: a net price of 1.235 times 3 gives 3.705, stored
            ' as 3.71; the default to-even rounding would give 3.70.
            Dim ImportoTotRighe As Decimal = Math.Round(PrezzoNettoVendita * QuantitaVendita, 2, MidpointRounding.AwayFromZero)
            Dim ImportoTotRigheValuta As Decimal = Math.Round(PrezzoNettoVendita_val * QuantitaVendita, 2, MidpointRounding.AwayFromZero)

            ' Only product rows get a weight; every other row type stores PESO = 0.
            Dim PesoRiga As Decimal = 0
            Select Case RigaAllestimento.TipoRiga
                Case TipoRigaCicloAttivo.Prodotto
                    ' If the row's sale unit is found in an_unitmisurapeso, the weight is the sale
                    ' quantity converted directly. Otherwise it is the product's unit weight,
                    ' converted, times Quantita. Example: a converted unit weight of 0.5 and a
                    ' Quantita of 4 gives a weight of 2. ConversionePesoProdotti signals failure
                    ' with -1.
                    If (Utility.GetCodeValue(Login.DBAziendaString, "an_unitmisurapeso", RigaAllestimento.UMVendita, "CODICE", "CODICE", True, Nothing, "") & "").trim <> "" Then
                        Dim pesoRigaAllestimento As Decimal = Utility.ConversionePesoProdotti(DBdata, DBdataTran, RigaAllestimento.UMVendita, QuantitaVendita)
                        If pesoRigaAllestimento = -1 Then Throw New Exception("er_ ConversionePesoProdotti")
                        PesoRiga = pesoRigaAllestimento
                    Else
                        Dim DettaglioProdotto As FunzioniProdotti.Prodotto = objProdotti.PrelevaProdotto(DBdata, DBdataTran, RigaAllestimento.Prodotto, False, False)
                        If (DettaglioProdotto.Codice + "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaAllestimento.Prodotto)

                        Dim pesoProdotto As Decimal = Utility.ConversionePesoProdotti(DBdata, DBdataTran, DettaglioProdotto.UnitaMisuraPeso, DettaglioProdotto.Peso)
                        If pesoProdotto = -1 Then Throw New Exception("er_ ConversionePesoProdotti")
                        PesoRiga = Quantita * pesoProdotto
                    End If
            End Select

            ' Values are concatenated into the SQL text. Decimal.ToString follows the current
            ' culture, so commas are replaced with dots to keep the literal valid. For example,
            ' "12,5" becomes "12.5".
            Dim sql As String = ""

            sql = "UPDATE dt_allven_rows"

            sql = sql + " SET PWDATA=CURRENT_TIMESTAMP,"
            ' Only PWUTENTE and PWPROGRAMMA are bound as ODBC "?" markers. ODBC binds these by
            ' position and ignores the parameter names, so the AddWithValue calls must stay in the
            ' same order as the markers.
            sql = sql + " PWUTENTE=?,"
            sql = sql + " PWPROGRAMMA=?,"
            sql = sql + " QUANTITA=" & Quantita.ToString.Replace(",", ".") & ","
            sql = sql + " PESO=" & PesoRiga.ToString.Replace(",", ".") & ","
            sql = sql + " QTAVEN=" & QuantitaVendita.ToString.Replace(",", ".") & ","
            sql = sql + " PREZZO=" & Prezzo.ToString.Replace(",", ".") & ","
            sql = sql + " PRZVEN=" & PrezzoVendita.ToString.Replace(",", ".") & ","
            sql = sql + " VATOT=" & ImportoTotRighe.ToString.Replace(",", ".") & ","
            sql = sql + " VATOTVA=" & ImportoTotRigheValuta.ToString.Replace(",", ".")

            sql = sql + " WHERE CHIAVE=" & RigaAllestimento.Chiave

            Dim ComDatamodifica As New OdbcCommand(sql, DBdata, DBdataTran)
            ComDatamodifica.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            ComDatamodifica.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one row must be affected. Zero rows (key deleted meanwhile) or more than one
            ' aborts the whole operation.
            If ComDatamodifica.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_dt_allestimentirighe")
            End If

            ' This block always runs. It deletes every packing component of the row one by one,
            ' then recalculates the row's packing group. The deletion must come first so the
            ' recalculation starts from an empty set.
            If (True) Then
                Dim RRA As ArrayList = RecuperaImballiRigaAllestimento(DBdata, DBdataTran, RigaAllestimento.Chiave)

                For Each riga As ImballoRigaAllestimento In RRA
                    If EliminaComponenteImballoRigaAllestimento(DBdata, DBdataTran, riga.Chiave) = False Then Throw New Exception("er_EliminaComponenteImballoRigaAllestimento")
                Next

                If RicalcolaGruppoImballiRigaAllestimento(DBdata, DBdataTran, RigaAllestimento.Chiave, True, False) = False Then Throw New Exception("er_RicalcolaGruppoImballiRigaAllestimento")
            End If

            ' Order progress is refreshed only for rows linked to an order line, meaning a key
            ' greater than zero.
            If Not RigaAllestimento.ChiaveRigaOrdine <= 0 Then
                Dim FunzioniOV As FunzioniOrdiniVendita = New FunzioniOrdiniVendita(Login)
                If Not FunzioniOV.aggAvanzAllestRigaOrdVen(DBdata, DBdataTran, RigaAllestimento.ChiaveRigaOrdine, True) Then Throw New Exception("er_aggAvanzAllestRigaOrdVen_" & RigaAllestimento.ChiaveRigaOrdine)
            End If

            ' The in-preparation stock is moved by removing the old quantity and then adding the
            ' new one. Example: old 10 and new 7 gives -10 then +7, a net change of -3. Both calls
            ' run in the same transaction, so a failure in the second call also undoes the first
            ' once the caller rolls back.
            If RigaAllestimento.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                Dim objMagazzino As FunzioniMagazzino = New FunzioniMagazzino(Login)
                If Not objMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, RigaAllestimento.Magazzino, RigaAllestimento.Prodotto, -RigaAllestimento.Quantita, FunzioniMagazzino.TipologiaGiacenza.InAllestimento, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                If Not objMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, RigaAllestimento.Magazzino, RigaAllestimento.Prodotto, Quantita, FunzioniMagazzino.TipologiaGiacenza.InAllestimento, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            End If

            ' The last argument is True only when the quantity actually changed. The header can
            ' use it to tell a quantity edit apart from a price-only edit.
            If (AggiornaTestataAllestimento) Then
                If Not AggiornaTestataAllestimentoVendita(DBdata, DBdataTran, RigaAllestimento.ChiaveAllestimento, aggFlagStampato, True, (RigaAllestimento.Quantita <> Quantita)) Then
                    Throw New Exception("er_AggiornaTestataAllestimentoVendita")
                End If
            End If

            DBdatamodifica.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdatamodifica.State = ConnectionState.Closed Then DBdatamodifica.Close()
        End Try
    End Function

    ''' <summary>
    ''' This overload owns its connection and transaction. It commits only when the inner overload
    ''' succeeds; any failure, including Open or BeginTransaction, ends in rollback, logging and a
    ''' False result.
    ''' </summary>
    Public Function ModificaQuantitaRigaAllestimentoInTransitoNoOrd(ByVal ChiaveRigaAllestimentoTran As Integer, ByVal Quantita As Decimal, ByVal Prezzo As Decimal,
                                   ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal,
                                   ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNc As Decimal, ByVal TipoConfezione As TipoConfezione) As Boolean


        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If (ModificaQuantitaRigaAllestimentoInTransitoNoOrd(DBdata, DBdataTran, ChiaveRigaAllestimentoTran, Quantita, Prezzo,
                                                       Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNc, TipoConfezione) = False) Then
                Throw New Exception("er_ModificaQuantitaRigaAllestimentoInTransitoNoOrd")
            End If
            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, in which case there
            ' is nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every failure path. On success it has already been closed
            ' after the commit.
            If Not (DBdata.State = ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates a row in elrelin_allven_tran. Unlike the other overloads, it writes new discounts
    ''' and a packing type, and sets QTAVEN and PRZVEN equal to Quantita and Prezzo. It computes no
    ''' totals and touches neither packing, order progress nor the header.
    ''' </summary>
    Public Function ModificaQuantitaRigaAllestimentoInTransitoNoOrd(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaAllestimentoTran As Integer,
                                        ByVal Quantita As Decimal, ByVal Prezzo As Decimal, _
                                   ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal,
                                   ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNc As Decimal, ByVal TipoConfezione As TipoConfezione) As Boolean
        Try
            Dim RigaAllestimento As RigaAllestimentoInTransito = RecuperaRigaAllestimentoInTransito(DBdata, DBdataTran, ChiaveRigaAllestimentoTran, True)
            If RigaAllestimento.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaAllestimentoInTransito_" & ChiaveRigaAllestimentoTran)
            End If

            Dim PesoRiga As Decimal = 0
            Dim objProdotti As New FunzioniProdotti(Login)
            ' Here the weight always comes from the product's unit weight times Quantita; there is
            ' no sale-unit branch.
            If RigaAllestimento.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                Dim DettaglioProdotto As FunzioniProdotti.Prodotto = objProdotti.PrelevaProdotto(DBdata, DBdataTran, RigaAllestimento.Prodotto, False, False)
                If (DettaglioProdotto.Codice + "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaAllestimento.Prodotto)
                Dim pesoProdotto As Decimal = Utility.ConversionePesoProdotti(DBdata, DBdataTran, DettaglioProdotto.UnitaMisuraPeso, DettaglioProdotto.Peso)
                If pesoProdotto = -1 Then Throw New Exception("er_ ConversionePesoProdotti")
                PesoRiga = Quantita * pesoProdotto
            End If

            Dim sql As String = ""

            sql = "UPDATE elrelin_allven_tran"

            sql = sql + " SET PWDATA=CURRENT_TIMESTAMP,"
            sql = sql + " PWUTENTE=?,"
            sql = sql + " PWPROGRAMMA=?,"
            ' Each value is rounded to 6 decimals using the default to-even rounding. For example,
            ' 1.0000005 becomes 1.000000. The comma is then replaced with a dot as in the other
            ' UPDATEs.
            sql = sql + " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            sql = sql + " PESO=" & Math.Round(PesoRiga, 6).ToString.Replace(",", ".") & ","
            sql = sql + " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            sql = sql + " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            sql = sql + " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            sql = sql + " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            sql = sql + " SCONTO4=" & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            sql = sql + " SCONTO5=" & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            sql = sql + " SCONTO6=" & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            sql = sql + " SCONTO7=" & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            sql = sql + " SCONTO8=" & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            sql = sql + " SCONTO9=" & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            sql = sql + " SCONTONC=" & Math.Round(ScontoNc, 6).ToString.Replace(",", ".") & ","
            sql = sql + " QTAVEN=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            sql = sql + " PRZVEN=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            ' The enum is concatenated with VB's string conversion, so its underlying numeric
            ' value is written into the SQL.
            sql = sql + " TIPOCONFEZIONE=" & TipoConfezione
            sql = sql + " WHERE CHIAVE=" & RigaAllestimento.Chiave

            Dim com As OdbcCommand = New OdbcCommand(sql, DBdata, DBdataTran)
            com.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            com.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one row must match the key; any other count aborts the operation.
            If com.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_dt_allestimentirighe")
            End If


            ' The same stock swap as in the other overloads: remove the stored quantity, then add
            ' the new one under the in-preparation stock type.
            If RigaAllestimento.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                Dim objMagazzino As New FunzioniMagazzino(Login)
                If Not objMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, RigaAllestimento.Magazzino, RigaAllestimento.Prodotto, -RigaAllestimento.Quantita, FunzioniMagazzino.TipologiaGiacenza.InAllestimento, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                If Not objMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, RigaAllestimento.Magazzino, RigaAllestimento.Prodotto, Quantita, FunzioniMagazzino.TipologiaGiacenza.InAllestimento, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the in-transit overload below in its own connection and transaction, committing on
    ''' success and rolling back on any failure.
    ''' </summary>
    Public Function ModificaQuantitaRigaAllestimentoInTransito(ByVal ChiaveRigaAllestimentoTran As Integer, ByVal Quantita As Decimal, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal QuantitaVendita As Decimal, ByVal Prezzo As Decimal, ByVal PrezzoVendita As Decimal) As Boolean
        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If ModificaQuantitaRigaAllestimentoInTransito(DBdata, DBdataTran, ChiaveRigaAllestimentoTran, Quantita, AggiornaAvanzamentoTestataOrdine, QuantitaVendita, Prezzo, PrezzoVendita) = False Then
                Throw New Exception("er_ModificaQuantitaRigaAllestimentoInTransito")
            End If
            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not (DBdata.State = ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates a row in dt_allven_tran. Quantity, weight, sale quantity and both prices are
    ''' rewritten, but no totals. Stock is then swapped from the old quantity to the new one, and
    ''' order progress is refreshed only when AggiornaAvanzamentoTestataOrdine is True.
    ''' </summary>
    Public Function ModificaQuantitaRigaAllestimentoInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaAllestimentoTran As Integer, ByVal Quantita As Decimal, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal QuantitaVendita As Decimal, ByVal Prezzo As Decimal, ByVal PrezzoVendita As Decimal) As Boolean
        Try
            Dim FP As New FunzioniProdotti(Login)
            Dim FO As New FunzioniOrdiniVendita(Login)
            ' The stored row is read before the UPDATE so that its Quantita still holds the old
            ' value needed for the stock swap.
            Dim RigaAllestimento As RigaAllestimentoInTransito = RecuperaRigaAllestimentoInTransito(DBdata, DBdataTran, ChiaveRigaAllestimentoTran, False)
            If RigaAllestimento.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaAllestimentoInTransito_" & ChiaveRigaAllestimentoTran)
            End If

            Dim PesoRiga As Decimal = 0
            ' Prod = 1
            If RigaAllestimento.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                ' The weight rule is the same as for ordinary rows. A sale unit that is a weight
                ' unit converts QuantitaVendita directly; otherwise the converted unit weight is
                ' multiplied by Quantita.
                If (Utility.GetCodeValue(Login.DBAziendaString, "an_unitmisurapeso", RigaAllestimento.UMVendita, "CODICE", "CODICE", True, Nothing, "") & "").trim <> "" Then
                    Dim pesoRigaAllestimento As Decimal = Utility.ConversionePesoProdotti(DBdata, DBdataTran, RigaAllestimento.UMVendita, QuantitaVendita)
                    If pesoRigaAllestimento = -1 Then Throw New Exception("er_ ConversionePesoProdotti")
                    PesoRiga = pesoRigaAllestimento
                Else
                    Dim DettaglioProdotto As FunzioniProdotti.Prodotto = FP.PrelevaProdotto(DBdata, DBdataTran, RigaAllestimento.Prodotto, False, False)
                    If (DettaglioProdotto.Codice + "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaAllestimento.Prodotto)
                    Dim pesoProdotto As Decimal = Utility.ConversionePesoProdotti(DBdata, DBdataTran, DettaglioProdotto.UnitaMisuraPeso, DettaglioProdotto.Peso)
                    If pesoProdotto = -1 Then Throw New Exception("er_ ConversiosnePesoProdotti")
                    PesoRiga = Quantita * pesoProdotto
                End If
            End If

            Dim sql As String = ""

            sql = "UPDATE dt_allven_tran"

            sql = sql + " SET PWDATA=CURRENT_TIMESTAMP,"
            sql = sql + " PWUTENTE=?,"
            sql = sql + " PWPROGRAMMA=?,"
            sql = sql + " QUANTITA=" & Quantita.ToString.Replace(",", ".") & ","
            sql = sql + " PESO=" & PesoRiga.ToString.Replace(",", ".") & ","
            sql = sql + " QTAVEN=" & QuantitaVendita.ToString.Replace(",", ".") & ","
            sql = sql + " PREZZO=" & Prezzo.ToString.Replace(",", ".") & ","
            sql = sql + " PRZVEN=" & PrezzoVendita.ToString.Replace(",", ".")

            ' The WHERE clause uses the key read back from the database, which matches
            ' ChiaveRigaAllestimentoTran once the lookup has succeeded.
            sql = sql + " WHERE CHIAVE=" & RigaAllestimento.Chiave

            Dim com As OdbcCommand = New OdbcCommand(sql, DBdata, DBdataTran)
            com.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            com.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Anything other than exactly one affected row raises an error naming the table, which
            ' ends up in the log.
            If com.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_UPDATE dt_allven_tran")
            End If

            ' Only product rows touch stock; the old quantity is released and the new one is
            ' reserved in the same transaction.
            If RigaAllestimento.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                Dim objMagazzino As New FunzioniMagazzino(Login)
                If Not objMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, RigaAllestimento.Magazzino, RigaAllestimento.Prodotto, -RigaAllestimento.Quantita, FunzioniMagazzino.TipologiaGiacenza.InAllestimento, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                If Not objMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, RigaAllestimento.Magazzino, RigaAllestimento.Prodotto, Quantita, FunzioniMagazzino.TipologiaGiacenza.InAllestimento, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
            End If

            ' The flag both gates this call and is passed through as its last argument, so the
            ' order routine always receives True here.
            If AggiornaAvanzamentoTestataOrdine Then
                If Not FO.aggAvanzAllestRigaOrdVen(DBdata, DBdataTran, RigaAllestimento.ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine) Then Throw New Exception("er_aggAvanzAllestRigaOrdVen_" & RigaAllestimento.ChiaveRigaOrdine)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection and transaction and forwards every argument to the overload of the
    ''' same name that takes DBdata and DBdataTran. It commits on True; otherwise it rolls back,
    ''' logs and returns False.
    ''' </summary>
    Public Function ModificaQuantitaRigaAllestimentoNoOrd(ByVal ChiaveRigaAllestimento As Integer, _
                                                          ByVal Quantita As Decimal, _
                                                          ByVal Prezzo As Decimal, _
                                                          ByVal Sconto1 As Decimal, _
                                                          ByVal Sconto2 As Decimal, _
                                                          ByVal Sconto3 As Decimal, _
                                                          ByVal Sconto4 As Decimal, _
                                                          ByVal Sconto5 As Decimal, _
                                                          ByVal Sconto6 As Decimal, _
                                                          ByVal Sconto7 As Decimal, _
                                                          ByVal Sconto8 As Decimal, _
                                                          ByVal Sconto9 As Decimal, _
                                                          ByVal ScontoNc As Decimal, _
                                                          ByVal TipoConfezione As TipoConfezione,
                                                          ByVal AggiornaTestataAllestimento As Boolean, ByVal aggFlagStampato As Boolean, ByVal QuantitaVendita As Decimal) As Boolean

        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' "<> True" is equivalent to "= False" for the Boolean result; either way, any
            ' non-success result becomes an exception so the rollback path runs.
            If (ModificaQuantitaRigaAllestimentoNoOrd(DBdata, DBdataTran, ChiaveRigaAllestimento, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6,
                                                      Sconto7, Sconto8, Sconto9, ScontoNc, TipoConfezione, AggiornaTestataAllestimento, aggFlagStampato, QuantitaVendita) <> True) Then
                Throw New Exception("er_ModificaQuantitaRigaAllestimentoNoOrd")
            End If
            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            ' Rolls back every write the inner call made, including any stock changes, whenever
            ' the transaction was started.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Ensures the connection is closed on failure paths, since the Close after Commit runs
            ' only on success.
            If Not (DBdata.State = ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function

#End Region


End Class
