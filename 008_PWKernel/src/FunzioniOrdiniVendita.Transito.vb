' Writes staging rows for sales orders into dt_ordven_tran and handles the reference, note, pickup
' time-slot and origin-order data attached to an order's lines. Each method takes the caller's
' connection and transaction and runs all of its commands on them. A failure is logged and shows
' up only as -1, False or Nothing, so the caller decides whether to roll back.
' CalcolaReferenzeRigaTransito expects the key of a staging row that already exists, such as the
' one returned by InserisciRigaOrdineInTransito_Dati.
Partial Public Class FunzioniOrdiniVendita

    'Scrive la riga in dt_ordven_tran (colonne lette da RiempiStrutturaRigaOrdineInTransito) e ne restituisce la chiave; -1 su errore.
    Private Function InserisciRigaOrdineInTransito_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Origine As Origine, ByVal SessionID As String, ByVal UtenteProprietario As String,
            ByVal CausaleVendita As String, ByVal Elemento As String, ByVal ClienteFatturazione As String, ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer,
            ByVal TipoProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal CodiceProdotto As String, ByVal UM As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal,
            ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal,
            ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal ChiaveOfferta As Integer, ByVal ChiaveRigaOfferta As Integer,
            ByVal CodiceIva As String, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal,
            ByVal Promozione As Integer, ByVal DistintaBase As String, ByVal Coupon As Integer, ByVal Commessa As String, ByVal GruppoImballi As String, ByVal Omaggio As Boolean, ByVal DescProdotto As String,
            ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal ProporzionaValoreSuFatt As Decimal, ByVal ChiaveListino As Integer, ByVal PrezzoNettoListino As Decimal) As Integer
        Try
            ' Without a valid license, nothing is read or written and the method returns -1.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            ' The new key is one above the current highest, so a highest key of 41 gives 42. An
            ' empty table gives NULL plus one, which COALESCE turns into 1.
            Dim Chiave As Integer = CInt(New OdbcCommand("SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordven_tran", DBdata, DBdataTran).ExecuteScalar())
            Dim Campi As String = "CHIAVE,ORIGINE,SESSIONID,UTENTEPROPRIETARIO,CAUSALE,ELEMENTO,CLIENTEFATTURAZIONE,VALUTA,DATACONSEGNARICHIESTA,DATACONSEGNACONFERMATA,DATACREAZIONERIGA,TIPOPRODOTTO,TIPORIGA," &
                "CODICEARTICOLO,DESCRIZIONEARTICOLO,UM,QUANTITA,PREZZO,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,SCONTONC,RIFERIMENTICLIENTE,DATARIFERIMENTICLIENTE,CHIAVEOFFERTA,CHIAVERIGAOFFERTA," &
                "CODICEIVA,CAPOZONA,PROVVIGIONECAPOZONA,AGENTE,PROVVIGIONEAGENTE,NEGOZIO,PROVVIGIONENEGOZIO,PROMOZIONE,DISTINTABASE,COUPON,COMMESSA,GRUPPOIMBALLI,OMAGGIO,UMVEN,QTAVEN,PRZVEN,PROPORZIONAVALORESUFATT,CHIAVELISTINO,PRZNETTOLISTINO"
            ' The values must follow the column order of Campi exactly, 51 of each. Nothing
            ' strings are stored as empty strings, and the creation date is stored as an
            ' eight-digit integer in year, month, day order.
            Dim Valori() As Object = {Chiave, Origine_EnumToString(Origine), If(SessionID, ""), If(UtenteProprietario, ""), If(CausaleVendita, ""), If(Elemento, ""), If(ClienteFatturazione, ""), If(Valuta, ""),
                DataConsegnaRichiesta, DataConsegnaConfermata, CInt(Date.Now.ToString("yyyyMMdd")), If(TipoProdotto, ""), CInt(TipoRiga), If(CodiceProdotto, ""), If(DescProdotto, ""), If(UM, ""), Quantita, Prezzo,
                Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, If(Riferimenti, ""), DataRiferimenti, ChiaveOfferta, ChiaveRigaOfferta, If(CodiceIva, ""),
                If(Capozona, ""), ProvvigioneCapozona, If(Agente, ""), ProvvigioneAgente, If(Negozio, ""), ProvvigioneNegozio, Promozione, If(DistintaBase, ""), Coupon, If(Commessa, ""), If(GruppoImballi, ""),
                Utility.Convert_BooleanToInt(Omaggio), If(UMVendita, ""), QuantitaVendita, PrezzoVendita, ProporzionaValoreSuFatt, ChiaveListino, PrezzoNettoListino}
            ' INUSE, USERINUSE, PRGINUSE, PWDATA and STATO are fixed in the SQL. The three markers
            ' after PWDATA take the user, the application and the company, and then one ",?" is
            ' added per value, giving 54 markers in all.
            Dim Cmd As New OdbcCommand("INSERT INTO dt_ordven_tran (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO," & Campi & ") VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,''" &
                String.Concat(Enumerable.Repeat(",?", Valori.Length)) & ")", DBdata, DBdataTran)
            ' The user, application and company are bound ahead of Valori, so their order matches
            ' the three markers that come before the Campi columns.
            For Each V In New Object() {If(Login.Utente, ""), If(Login.ApplicazioneDelTab, ""), Login.Azienda}.Concat(Valori)
                ' Names are @P0, @P1 and so on, taken from the running count. They only need to be
                ' unique, because binding is by position.
                Cmd.Parameters.AddWithValue("@P" & Cmd.Parameters.Count, V)
            Next
            ' Any affected-row count other than one is treated as a failure, and the key is not
            ' returned.
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciRigaOrdineInTransito_Dati")
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    'Come FunzioniOfferteVendita.CalcolaReferenzeRigaTransito, su dt_ordven_tran_ref: la prima referenza cliente del prodotto ed, se InserisciNote, le sue note da riportare sull'ordine.
    Public Function CalcolaReferenzeRigaTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceProdotto As String, ByVal ChiaveRigaOrdine As Integer, ByVal CodiceElemento As String,
                                                 ByVal DataValidita As Integer, ByVal InserisciNote As Boolean) As Boolean
        Try
            Dim FunProd As New FunzioniProdotti(Login)
            Dim AnagraficaElemento As FunzioniElementi.AnagraficaElementi = New FunzioniElementi(Login).PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' A blank or Nothing code means the customer or supplier record was not found. No
            ' reference is then looked up.
            If If(AnagraficaElemento.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceElemento)
            ' An empty reference list skips the loop, and the method returns True without
            ' inserting anything.
            For Each Referenza As FunzioniProdotti.ReferenzaProdotto In FunProd.CalcolaReferenza(DBdata, DBdataTran, CodiceProdotto, AnagraficaElemento, FunzioniProdotti.TipoReferenza.Cliente, DataValidita)
                If Not InserisciReferenzaRigaTransito(DBdata, DBdataTran, ChiaveRigaOrdine, Referenza.CodiceReferenzaProdotto, Referenza.DescrizioneReferenzaProdotto, Referenza.Etichette, Referenza.DescrizioneAggiuntiva) Then
                    Throw New Exception("Er_CalcolaReferenzeRiga_" & ChiaveRigaOrdine)
                End If
                ' Notes are read only for the reference that was just inserted. A failed note read
                ' stops the whole method with False.
                If InserisciNote Then
                    Dim Note As ArrayList = FunProd.RecuperaListaNoteReferenza(DBdata, DBdataTran, Referenza.Chiave)
                    If Note Is Nothing Then Throw New Exception("er_RecuperaListaNoteReferenza_" & Referenza.Chiave)
                    For Each Nota As FunzioniProdotti.NoteReferenzaProdotto In Note
                        Dim Si = TelnoVan.TelnoVan.TipoRiportoNota.Si
                        ' AndAlso means a note is inserted only when it is marked to be carried
                        ' onto the sales order. RiportaSuDDTVendita supplies two of the arguments.
                        If Nota.RiportaSuOrdineVendita = Si AndAlso Not InserisciNotaRigaInTransito(DBdata, DBdataTran, ChiaveRigaOrdine, Nota.Nota, FunzioniCommenti.TipoNota.Referenza, True, Nota.RiportaSuDDTVendita = Si,
                                                                                              Nota.RiportaSuDDTVendita = Si, Nota.RiportaSuFattureVendita = Si, Nota.RiportaSuOrdineProduzione = Si) Then
                            Throw New Exception("er_InserisciNotaRigaInTransito_" & Nota.Chiave)
                        End If
                    Next
                End If
                ' Only the first reference returned is copied onto the staging row. Any later
                ' references are ignored.
                Exit For
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function EliminaReferenzaRigaTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveReferenza As Integer) As Boolean
        Try
            Dim Filtri As New StringCollection
            Filtri.Add("CHIAVE=" & ChiaveReferenza)
            ' Only a negative result counts as a failure, so a result of zero still returns True.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordven_tran_ref", Filtri, True) < 0 Then Throw New Exception("er_EliminaReferenzaRiga_" & ChiaveReferenza)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Riga di dt_ordven_fascerit: Nothing su errore.
    Private Function RiempiStrutturaFasciaOrariaRitiro(ByVal RigheDati As IEnumerator) As FasciaOrariaRitiro
        Try
            ' Current must already point at a row, so the caller has to call MoveNext first.
            Dim R = RigheDati.Current
            ' Appending "" turns a DBNull day column into an empty string. Any other failure is
            ' logged and gives Nothing.
            Return New FasciaOrariaRitiro With {.Chiave = R("CHIAVE"), .ChiaveOrdine = R("CHIAVEORDINE"), .Lunedi = R("LUNEDI") & "", .Martedi = R("MARTEDI") & "", .Mercoledi = R("MERCOLEDI") & "",
                .Giovedi = R("GIOVEDI") & "", .Venerdi = R("VENERDI") & "", .Sabato = R("SABATO") & "", .Domenica = R("DOMENICA") & ""}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Arrotondamento degli importi riga a due decimali (12.50 x 4 = 50.00).
    Private Function Move_Arrotonda(ByVal Valore As Decimal) As Decimal
        ' AwayFromZero sends halves outward, so 2.345 becomes 2.35 and -2.345 becomes -2.35. The
        ' default rounding would give 2.34.
        Return Math.Round(Valore, 2, MidpointRounding.AwayFromZero)
    End Function

    'Aggiunge a Lista le chiavi (CHIAVEORDPRGORI) degli ordini da programma da cui vengono le righe dell'ordine; False su errore.
    Private Function RecuperaListaChiaviOrdiniVenditaProgramma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByRef Lista As ArrayList) As Boolean
        Try
            ' Only active rows count, meaning rows with STATO null or empty, and a key of zero is
            ' left out because it means the row has no origin order.
            Dim Cmd As New OdbcCommand("SELECT DISTINCT CHIAVEORDPRGORI FROM dt_ordven_rows WHERE CHIAVEORDINE=? AND (STATO IS NULL OR STATO='') AND CHIAVEORDPRGORI<>0", DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("@CHIAVEORDINE", ChiaveOrdine)
            Dim Tab As New DataTable
            Dim Da As New OdbcDataAdapter(Cmd) : Da.Fill(Tab)
            ' Lista is ByRef, so a caller that passes Nothing gets back the new list.
            If Lista Is Nothing Then Lista = New ArrayList
            For Each R As DataRow In Tab.Rows
                ' DISTINCT removes repeats only within this query. Contains also stops a repeat
                ' across several calls that add to the same list, so a key of 7 found for two
                ' orders is added once.
                If Not Lista.Contains(CInt(R(0))) Then Lista.Add(CInt(R(0)))
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
