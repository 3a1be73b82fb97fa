Partial Public Class FunzioniOfferteVendita

    'Scrive la riga in dt_offven_tran (colonne lette da RiempiStrutturaRigaOffertaInTransito) e l'eventuale nota utente; restituisce la chiave, -1 su errore.
    Private Function InserisciRigaOffertaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CausaleVendita As String, ByVal Elemento As String, ByVal ClienteFatturazione As String,
            ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal TipoProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal CodiceProdotto As String, ByVal UM As String,
            ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal,
            ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal Nota As String,
            ByVal RiportaNotaSuOfferta As Boolean, ByVal CodiceIva As String, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal,
            ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal Promozione As Integer, ByVal DistintaBase As String, ByVal Omaggio As Boolean, ByVal DescProdotto As String,
            ByVal DimensLun As Decimal, ByVal DimensLar As Decimal, ByVal DimensAlt As Decimal, ByVal Dimensioni As String, ByVal Volume As Decimal, ByVal KKit As Integer, ByVal UMVendita As String,
            ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal Commessa As String, ByVal DataConsegnaPrevista As Integer, ByVal ChiaveListino As Integer, ByVal PrezzoNettoListino As Decimal) As Integer
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim Chiave As Integer = CInt(New OdbcCommand("SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_offven_tran", DBdata, DBdataTran).ExecuteScalar())
            Dim Campi As String = "CHIAVE,TIPOPRODOTTO,ELEMENTO,CLIENTEFATTURAZIONE,VALUTA,CAUSALE,TIPORIGA,DATACONSEGNARICHIESTA,DATACREAZIONERIGA,CODICEARTICOLO,DESCRIZIONEARTICOLO,UM,QUANTITA,PREZZO," &
                "SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,SCONTONC,RIFERIMENTICLIENTE,DATARIFERIMENTICLIENTE,CODICEIVA,CAPOZONA,PROVVIGIONECAPOZONA,AGENTE,PROVVIGIONEAGENTE," &
                "NEGOZIO,PROVVIGIONENEGOZIO,PROMOZIONE,DISTINTABASE,OMAGGIO,DIMENSLUN,DIMENSLAR,DIMENSALT,DIMENSIONI,VOLUME,KKIT,UMVEN,QTAVEN,PRZVEN,COMMESSA,DATACONSPREVISTA,CHIAVELISTINO,PRZNETTOLISTINO"
            Dim Valori() As Object = {Chiave, If(TipoProdotto, ""), If(Elemento, ""), If(ClienteFatturazione, ""), If(Valuta, ""), If(CausaleVendita, ""), CInt(TipoRiga), DataConsegnaRichiesta,
                CInt(Date.Now.ToString("yyyyMMdd")), If(CodiceProdotto, ""), If(DescProdotto, ""), If(UM, ""), Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9,
                ScontoNC, If(Riferimenti, ""), DataRiferimenti, If(CodiceIva, ""), If(Capozona, ""), ProvvigioneCapozona, If(Agente, ""), ProvvigioneAgente, If(Negozio, ""), ProvvigioneNegozio, Promozione,
                If(DistintaBase, ""), Utility.Convert_BooleanToInt(Omaggio), DimensLun, DimensLar, DimensAlt, If(Dimensioni, ""), Volume, KKit, If(UMVendita, ""), QuantitaVendita, PrezzoVendita, If(Commessa, ""),
                DataConsegnaPrevista, ChiaveListino, PrezzoNettoListino}
            Dim Cmd As New OdbcCommand("INSERT INTO dt_offven_tran (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO," & Campi & ") VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,''" &
                String.Concat(Enumerable.Repeat(",?", Valori.Length)) & ")", DBdata, DBdataTran)
            For Each V In New Object() {If(Login.Utente, ""), If(Login.ApplicazioneDelTab, ""), Login.Azienda}.Concat(Valori)
                Cmd.Parameters.AddWithValue("@P" & Cmd.Parameters.Count, V)
            Next
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciRigaOffertaInTransito")
            If (Nota & "").Trim <> "" AndAlso Not InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, Nota, FunzioniCommenti.TipoNota.Utente, RiportaNotaSuOfferta, RiportaNotaSuOfferta,
                                                                              RiportaNotaSuOfferta, RiportaNotaSuOfferta, RiportaNotaSuOfferta, RiportaNotaSuOfferta) Then
                Throw New Exception("er_InserisciNotaRigaInTransito")
            End If
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

End Class
