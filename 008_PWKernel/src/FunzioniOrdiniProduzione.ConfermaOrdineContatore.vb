' Confirms a production order and manages the numbering counter for production orders.
' Confirmation runs inside the caller's connection and transaction. When the product's quality
' settings ask for it, confirmation creates a lot header, lot stock rows and in-production quality
' checks before it flags the order row as confirmed. The counter functions come in pairs: a public
' overload opens its own connection and transaction, commits or rolls back, and delegates to an
' overload that works on a given connection. The number format chosen by the company parameter
' NUMEROORDINEPRODUZIONE must be the same one that SettaContatoreNumeroOrdineProduzione later
' parses, and SbloccaContatore releases counter rows that are held by the current session or
' login.
Imports System.Data.Odbc
Imports System.Data.Common
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter

Partial Public Class FunzioniOrdiniProduzione

#Region "Conferma ordine produzione"

    ''' <summary>
    ''' Conferma di un ordine a produzione in blocco senza dettagli ma solo TOTALE gia CARI/FORNI/LAVORAZIONETERZI/NUMERATORI (blocco funzionigenerali)
    ''' </summary>
    Public Function ConfermaOrdineProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdine As Integer, UsaNumOrdComeNumLotto As Boolean) As Boolean
        ' All work uses the caller's DBdata and DBdataTran. On any exception the error is logged
        ' and False is returned without a rollback, so rows inserted before the failure stay in
        ' the transaction and the caller decides whether to commit or roll back.
        Try
            Dim objPRODOBJ As New FunzioniProdotti(Login)
            Dim objFunzioniCQ As New FunzioniControlloQualita(Login)

            'carico ordine produzione
            Dim objOrdinePro As OrdineProduzione = RecuperaRigaOrdineProduzione(DBdata, DBdataTran, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less means the order row was not found; this aborts before anything
            ' is written.
            If objOrdinePro.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
            'carico template prodotto
            Dim objPRODOBJTPL As FunzioniProdotti.Prodotto = objPRODOBJ.PrelevaProdotto(DBdata, DBdataTran, objOrdinePro.CodiceProdotto, False, False)
            ' An empty product code after trimming means the order's product could not be loaded;
            ' its family and description are needed for the quality-check lookup and text below.
            If (objPRODOBJTPL.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

            'controllo se il prodotto ha la spunta per generare lotto sugli ordini di produzione, se si le inserisco testata e giacenza lotto
            Dim objParamCQ As FunzioniProdotti.ParametriControlloQualita = objPRODOBJ.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, DBdataTran, objOrdinePro.CodiceProdotto)
            ' Lot creation happens in two cases: the product is flagged to create a lot from
            ' production orders, or in-production quality control is on and the list of phases
            ' subject to control is non-empty. Otherwise the method goes straight to confirming
            ' the order row.
            If objParamCQ.creaLottoConOrdPro _
                OrElse (objParamCQ.ControlloQualita_InProduzione AndAlso (objParamCQ.fasiSoggACoInProd & "").Trim <> "") Then

                'inserisco testata lotto
                Dim NumLotto As String = ""
                ' When the flag is False, NumLotto stays as an empty string and the order number
                ' is not passed as the lot number.
                If UsaNumOrdComeNumLotto Then NumLotto = objOrdinePro.NumeroOrdine
                ' The lot is typed as production with internal production origin, referenced to
                ' this order's key, and dated today as an integer in yyyyMMdd form built by CInt
                ' of the formatted string. The quantity comes from the order, and the warehouse
                ' comes from the order.
                Dim ChiaveTestataLotto As Integer = objFunzioniCQ.InserisciTestataLotto(DBdata, DBdataTran, _
                                                                                        FunzioniControlloQualita.TipoLotto.Produzione, _
                                                                                        objOrdinePro.NumeroOrdine, "", objOrdinePro.CodiceProdotto, objOrdinePro.Magazzino, _
                                                                                        CInt(DateTime.Now.ToString("yyyyMMdd")), 0, objOrdinePro.Quantita, _
                                                                                        FunzioniControlloQualita.TipoRiferimentoOrigineLotto.ProduzioneInterna, _
                                                                                        0, objOrdinePro.Chiave, NumLotto)
                ' A non-positive key from the insert is treated as failure, like the other inserts
                ' in this method.
                If ChiaveTestataLotto <= 0 Then Throw New Exception("er_InserisciTestataLotto")
                ' The header is read back to obtain LottoInterno and LottoEsterno, which every
                ' stock row created below repeats.
                Dim objTestata As FunzioniControlloQualita.TestataLotto = objFunzioniCQ.RecuperaTestataLotto(DBdata, DBdataTran, ChiaveTestataLotto)
                If objTestata.Chiave <= 0 Then Throw New Exception("er_objTestata_" & ChiaveTestataLotto)

                'inserisco giacenza lotto x magazzino ordine produzione
                Dim ChiaveGiacenzaLotto As Integer = objFunzioniCQ.InserisciGiacenzaLotto(DBdata, DBdataTran, ChiaveTestataLotto, FunzioniControlloQualita.TipoLotto.Produzione, _
                                                                       objTestata.LottoInterno, objTestata.LottoEsterno, objOrdinePro.CodiceProdotto, objOrdinePro.Magazzino)
                ' This first stock row ties the lot to the order's own warehouse; the phase loop
                ' may add rows for other warehouses.
                If ChiaveGiacenzaLotto <= 0 Then Throw New Exception("er_InserisciGiacenzaLotto")

                ' faccio tutti i controlli se ho fasi produzi con obbligo controllo
                Dim objFasiProduzione As List(Of FasediProduzione) = RecuperaFasidiProduzioneDaChiaveOrdine(DBdata, DBdataTran, objOrdinePro.Chiave)
                ' Nothing is a failure, but an empty list is not: the loop then does nothing and
                ' the order is still confirmed.
                If objFasiProduzione Is Nothing Then Throw New Exception("er_RecuperaFasidiProduzioneDaChiaveOrdine_" & objOrdinePro.Chiave)

                Dim objCapitolatoControllo As FunzioniControlloQualita.CapitolatoControllo
                ' Each phase is considered on its own; only phases named in the product's
                ' fasiSoggACoInProd get a stock row and a quality check.
                For Each fasiP As FasediProduzione In objFasiProduzione
                    ' controllo per ogni fase se ha spuntato ControlloQualita_InProduzione e se è nel campo fasiSoggACoInProd del prodotto
                    'se è andato tutto bene procedo con controllo qualità ne testata ne giacenza li avrò già inseriti
                    If (objParamCQ.fasiSoggACoInProd & "").Trim.IndexOf(fasiP.CodiceFase & "") <> -1 Then
                        'controllo prima se non ho già la giacenza presa en larrivo merce su quel deposito
                        Dim gidfasep As FunzioniControlloQualita.GiacenzaLotto = objFunzioniCQ.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, ChiaveTestataLotto, fasiP.MagazzinoVersamento)
                        ' A zero key means the lot has no stock row yet in the warehouse this
                        ' phase delivers to, so one is created. This keeps one stock row per lot
                        ' and warehouse when several phases share a warehouse, or when that
                        ' warehouse equals the order's.
                        If gidfasep.Chiave = 0 Then 'se non esiste la creo
                            ChiaveGiacenzaLotto = objFunzioniCQ.InserisciGiacenzaLotto(DBdata, DBdataTran, ChiaveTestataLotto, FunzioniControlloQualita.TipoLotto.Produzione, objTestata.LottoInterno, objTestata.LottoEsterno, objOrdinePro.CodiceProdotto, fasiP.MagazzinoVersamento)
                            If ChiaveGiacenzaLotto <= 0 Then Throw New Exception("er_InserisciGiacenzaLotto_MagaFase_" & objOrdinePro.NumeroOrdine & "_" & fasiP.MagazzinoVersamento)
                        End If

                        ' Carico il capitolato controllo assegnato al prodotto
                        objCapitolatoControllo = objFunzioniCQ.RecuperaCapitolatoControlloAssegnato(DBdata, DBdataTran, objPRODOBJTPL.Famiglia & "", objOrdinePro.CodiceProdotto, "", fasiP.CodiceFase, FunzioniControlloQualita.TipoControllo.inProduzione)

                        ' The specification is looked up by product family, product code, phase
                        ' and the in-production control type. A key of zero or less means none is
                        ' assigned, and then no check is written for this phase.
                        If objCapitolatoControllo.Chiave > 0 Then
                            'compongo la descrizione del controllo
                            Dim descrizioneControllo As String = "Controllo Fase produzione " & fasiP.CodiceFase & " - prodotto: " & objOrdinePro.CodiceProdotto & " - " & objPRODOBJTPL.Descrizione & " lotto n. " & objOrdinePro.NumeroOrdine
                            'scrivo testata controllo
                            Dim giacenzaControllo As Decimal = 0
                            ' The check header copies inspection level, AQL, inspection plan and
                            ' note from the specification. The quantity is the order quantity, the
                            ' stock value passed is 0, and the description names the phase,
                            ' product and order number.
                            Dim ChiaveControlloQualita As Integer = objFunzioniCQ.InserisciControlloQualitaLotti(DBdata, DBdataTran, _
                                                                                                                 ChiaveTestataLotto, ChiaveGiacenzaLotto, _
                                                                                                                 CInt(DateTime.Now.ToString("yyyyMMdd")), descrizioneControllo, fasiP.CodiceFase, _
                                                                                                                 objCapitolatoControllo.LivelloIspezione, objCapitolatoControllo.AQL, objOrdinePro.Quantita, _
                                                                                                                 giacenzaControllo, "", FunzioniControlloQualita.TipoControllo.inProduzione, _
                                                                                                                 objCapitolatoControllo.pianoIspezione, objCapitolatoControllo.Nota)
                            If ChiaveControlloQualita <= 0 Then Throw New Exception("er_InserisciControlloQualitaLotti")

                            'scrivo la lista analisi assegnata al controllo inProduzione
                            Dim ListaAnalisi As ArrayList = objFunzioniCQ.RecuperaListaAnalisiCapitolatoControllo(DBdata, DBdataTran, objCapitolatoControllo.Chiave)

                            ' Each analysis defined on the specification is copied onto the new
                            ' check with all its tolerances, frequency and units. A specification
                            ' with no analyses still yields a check header.
                            For Each objAnalisi As FunzioniControlloQualita.AnalisiCapitolatoControllo In ListaAnalisi
                                Dim ret As Integer = objFunzioniCQ.InserisciAnalisiControlloQualitaLotti(DBdata, DBdataTran, ChiaveControlloQualita, objAnalisi.Chiave, objCapitolatoControllo.Chiave, objAnalisi.Codice, _
                                                                                objAnalisi.Descrizione, objAnalisi.TipoAnalisi, objAnalisi.TipoRilevazione, _
                                                                                objAnalisi.TipoConfronto, objAnalisi.UM, _
                                                                                objAnalisi.NumeroDecimali, objAnalisi.ValoriPredefiniti, _
                                                                                objAnalisi.Laboratorio, objAnalisi.Strumento, objAnalisi.LivelloAnalisi, _
                                                                                objAnalisi.Note, objAnalisi.ValoreBase, _
                                                                                objAnalisi.TolleranzaNegativa, objAnalisi.TolleranzaPositiva, objAnalisi.QuoteCritiche, _
                                                                                objAnalisi.Frequenza, objAnalisi.DescrizioneFrequenza, objAnalisi.PezziPzH, objAnalisi.OrePzH)
                                ' One failed analysis insert aborts the whole confirmation,
                                ' leaving earlier inserts to the caller's rollback.
                                If ret <= 0 Then Throw New Exception("er_InserisciAnalisiControlloQualitaLotti")
                            Next
                            Dim listaCampiControllo As New Specialized.StringCollection
                            listaCampiControllo.Add("CHIAVE=" & ChiaveControlloQualita)
                            ' The new check row, matched by CHIAVE, gets STATOCONTROLLO set with
                            ' "C". Any result from SetFlag other than 1 is treated as failure.
                            If Utility.SetFlag(DBdata, DBdataTran, "dt_lotti_co", "C", "STATOCONTROLLO", listaCampiControllo) <> 1 Then Throw New Exception("er_STATOCONTROLLO")
                        End If
                    End If
                Next
            End If

            'setto lo stato confermato alla riga dell'ordine di produzione ConfermaOrdineProd
            Dim listaCampi As New Specialized.StringCollection
            ' The order row is matched by the key passed in, not by the key read back from the
            ' loaded order; the two are the same row once loading succeeded.
            listaCampi.Add("CHIAVE=" & ChiaveOrdine)
            ' Setting STATOORDINE is the last step, so an order is flagged only after all its lot
            ' and quality rows were written. A result other than 1 aborts the confirmation.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz", "C", "STATOORDINE", listaCampi) <> 1 Then Throw New Exception("er_STATOORDINE_" & ChiaveOrdine)

            Return True
        Catch ex As Exception
            ' Errors are logged under the current user and reported only through the False return.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Contatori ordine produzione"

    ''' <summary>
    ''' Passiamo in input l'anno di cui stiamo gestendo i numeri ordine   >
    ''' restituisce il numero concatenato già pronto '160001 o P0000000001 >
    ''' </summary>
    Public Function RecuperaProssimoContatoreNumeroOrdineProduzione(AnnoContatore As Integer) As String
        ' This overload owns its connection and transaction: it opens them, delegates, commits on
        ' success, and rolls back on any exception.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload signals failure with Nothing rather than an exception, so it is
            ' turned into one here to reach the rollback.
            Dim numOrdProd As String = RecuperaProssimoContatoreNumeroOrdineProduzione(DBdata, DBdataTran, AnnoContatore)
            If numOrdProd Is Nothing Then Throw New Exception("er_RecuperaProssimoContatoreNumeroOrdineProduzione")

            ' The commit makes whatever GetNextNumber wrote to the counter durable before the
            ' number is handed out.
            DBdataTran.Commit()
            DBdata.Close()
            Return numOrdProd
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' Callers must test for Nothing; an empty string is never returned on failure.
            Return Nothing
        Finally
            ' The Finally block closes the connection on the error path too, since the Catch only
            ' rolls back.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' The company parameter NUMEROORDINEPRODUZIONE chooses one of three formats. A missing key or
    ''' any value other than ANNUALE or PROGRESSIVO falls back to a plain six-digit number.
    ''' </summary>
    Public Function RecuperaProssimoContatoreNumeroOrdineProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, AnnoContatore As Integer) As String
        Try
            Dim ret As String = ""
            If Login.ParametriAziendali.ContainsKey("NUMEROORDINEPRODUZIONE") AndAlso (Login.ParametriAziendali("NUMEROORDINEPRODUZIONE") & "").trim = "ANNUALE" Then
                ' In yearly mode the counter is kept per year by passing AnnoContatore, while the
                ' other two modes pass -1 as the year. A result of zero or less is treated as
                ' failure.
                Dim prossimoNum As Integer = Utility.GetNextNumber(DBdata, DBdataTran, "ORDINEPRODUZIONE", Login.Azienda, True, True, AnnoContatore, "", "Funzioni Ordini Produzione").ToString
                If prossimoNum <= 0 Then Throw New Exception("er_GetNextNumber")
                ' The first two digits of the year are dropped and the number is padded to four
                ' digits: year 2016 with next number 3 gives "16" & "0003" = "160003". PadLeft
                ' does not cut longer numbers, so 12345 gives "1612345".
                ret = AnnoContatore.ToString.Remove(0, 2) & prossimoNum.ToString.PadLeft(4, "0"c)
            ElseIf Login.ParametriAziendali.ContainsKey("NUMEROORDINEPRODUZIONE") AndAlso (Login.ParametriAziendali("NUMEROORDINEPRODUZIONE") & "").trim = "PROGRESSIVO" Then
                Dim prossimoNum As Integer = Utility.GetNextNumber(DBdata, DBdataTran, "ORDINEPRODUZIONE", Login.Azienda, True, True, -1, "", "Funzioni Ordini Produzione").ToString
                If prossimoNum <= 0 Then Throw New Exception("er_GetNextNumber")
                ' The number is padded to ten digits behind "P": 1 gives "P0000000001".
                ret = "P" & prossimoNum.ToString.PadLeft(10, "0"c)
            Else
                Dim prossimoNum As Integer = Utility.GetNextNumber(DBdata, DBdataTran, "ORDINEPRODUZIONE", Login.Azienda, True, True, -1, "", "Funzioni Ordini Produzione").ToString
                If prossimoNum <= 0 Then Throw New Exception("er_GetNextNumber")
                ' The number is padded to six digits: 42 gives "000042".
                ret = prossimoNum.ToString.PadLeft(6, "0"c)
            End If


            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing lets the owning overload detect the failure and roll back.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' PASSARE DELL'INTERO NumeroOrdineProduzione per contatori annuali es '180003 per contatori progressivi es 'P3
    ''' </summary>
    ''' <param name="Confermato">Se TRUE lo imposta come utilizzato e sblocca il counter altrimenti lo rimette disponibile</param>
    Public Function SettaContatoreNumeroOrdineProduzione(NumeroOrdineProduzione As String, Confermato As Boolean) As Boolean
        ' This overload has the same open, delegate, commit or roll back shape as the counter
        ' getter above.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' A False result from the inner overload is turned into an exception so the
            ' transaction is rolled back.
            If Not SettaContatoreNumeroOrdineProduzione(DBdata, DBdataTran, NumeroOrdineProduzione, Confermato) Then Throw New Exception("er_SettaContatoreNumeroOrdineProduzione")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' The number must be in the format the getter produced for the current NUMEROORDINEPRODUZIONE
    ''' mode, because each branch strips that mode's prefix before parsing. A parse failure is
    ''' caught, logged and returned as False.
    ''' </summary>
    Public Function SettaContatoreNumeroOrdineProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, NumeroOrdineProduzione As String, Confermato As Boolean) As Boolean
        Try
            ' Yearly mode: the first two characters are the year and the rest is the sequence
            ' number.
            If Login.ParametriAziendali.ContainsKey("NUMEROORDINEPRODUZIONE") AndAlso (Login.ParametriAziendali("NUMEROORDINEPRODUZIONE") & "").trim = "ANNUALE" Then
                ' 16xxxx
                If (NumeroOrdineProduzione & "").Trim <> "" Then
                    ' "160003".Remove(0, 2) gives "0003", which parses to 3. A string shorter than
                    ' two characters throws here.
                    Dim NONumerico As Integer = Integer.Parse(NumeroOrdineProduzione.Remove(0, 2))
                    ' The two-digit prefix is read as a year of the current century, so "16"
                    ' becomes 2016. It must give the same ANNO that the number was generated with.
                    Dim AnnoContatore As Integer = Date.Now.Year - Date.Now.Year Mod 100 + Integer.Parse(NumeroOrdineProduzione.Substring(0, 2))
                    ' On confirmation the stored counter is advanced to this number only when it
                    ' directly follows the stored value; otherwise the counter row is only
                    ' released.
                    If Confermato Then
                        Dim sqlQuery = "SELECT NUMERO FROM pw_contatori WHERE DITTA=? AND CODICE='ORDINEPRODUZIONE' AND ANNO=" & AnnoContatore
                        Dim sqlCmd As New OdbcCommand(sqlQuery, DBdata, DBdataTran)
                        sqlCmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
                        ' The stored NUMERO for this company, code and year is read. A missing row
                        ' yields an empty string through the & "" concatenation.
                        Dim lastNum As String = sqlCmd.ExecuteScalar & ""
                        ' With stored 2 and order 3, 2 + 1 = 3, so the counter is set to 3. With
                        ' stored 5 and order 3 the counter is left unchanged. An empty stored
                        ' value always sets the counter.
                        If (lastNum & "").Trim = "" OrElse Integer.Parse(lastNum) + 1 = NONumerico Then
                            ' SetNextNumber records the confirmed number for the year that was
                            ' derived from the prefix.
                            If Not Utility.SetNextNumber(DBdata, DBdataTran, "ORDINEPRODUZIONE", NONumerico, Login.Azienda, AnnoContatore, "") Then Throw New Exception("er_SetNextNumber")
                        Else
                            Dim condition As New Specialized.StringCollection
                            condition.Add("CODICE='ORDINEPRODUZIONE'")
                            condition.Add("ANNO=" & AnnoContatore)
                            ' The check is limited to this counter code and year. UnlockCounter is
                            ' called only when IsDBRecordLock reports a lock, so an unlocked row
                            ' is left untouched.
                            If Utility.IsDBRecordLock(DBdata, DBdataTran, condition, "pw_contatori", True).isLock Then
                                If Not Utility.UnlockCounter(DBdata, DBdataTran, "ORDINEPRODUZIONE", AnnoContatore, "", True) Then Throw New Exception("er_UnlockCounter")
                            End If
                        End If
                    Else ' NON SALVO UNLOCK
                        ' Without confirmation the number is not stored; the counter row is only
                        ' released so the number can be handed out again.
                        Dim condition As New Specialized.StringCollection
                        condition.Add("CODICE='ORDINEPRODUZIONE'")
                        condition.Add("ANNO=" & AnnoContatore)
                        If Utility.IsDBRecordLock(DBdata, DBdataTran, condition, "pw_contatori", True).isLock Then
                            If Not Utility.UnlockCounter(DBdata, DBdataTran, "ORDINEPRODUZIONE", AnnoContatore, "", True) Then Throw New Exception("er_UnlockCounter")
                        End If
                    End If
                Else ' NON CI DOVREBBE ESSERE 
                    ' With no number there is nothing to parse. The parameterless
                    ' SbloccaContatore(False) opens its own connection and commits on its own,
                    ' outside DBdataTran, releasing rows held by the current session.
                    If Not SbloccaContatore(False) Then Throw New Exception("er_SbloccaContatore")
                End If
            ElseIf Login.ParametriAziendali.ContainsKey("NUMEROORDINEPRODUZIONE") AndAlso (Login.ParametriAziendali("NUMEROORDINEPRODUZIONE") & "").trim = "PROGRESSIVO" Then
                ' P0000000001
                If (NumeroOrdineProduzione & "").Trim <> "" Then
                    ' Progressive mode: the leading "P" is dropped, so "P0000000003" parses to 3.
                    ' This counter lives in the row with ANNO=-1.
                    Dim numProd As Integer = Integer.Parse(NumeroOrdineProduzione.Remove(0, 1))
                    If Confermato Then
                        ' The same follow-on test as in yearly mode is applied, but against the
                        ' counter row with ANNO=-1.
                        Dim sqlQuery = "SELECT NUMERO FROM pw_contatori WHERE DITTA=? AND CODICE='ORDINEPRODUZIONE' AND ANNO=-1"
                        Dim sqlCmd As New OdbcCommand(sqlQuery, DBdata, DBdataTran)
                        sqlCmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
                        Dim lastNum As String = sqlCmd.ExecuteScalar & ""
                        If (lastNum & "").Trim = "" OrElse Integer.Parse(lastNum) + 1 = numProd Then
                            If Not Utility.SetNextNumber(DBdata, DBdataTran, "ORDINEPRODUZIONE", numProd, Login.Azienda, -1, "") Then Throw New Exception("er_SetNextNumber")
                        Else
                            ' The condition here holds only the counter code, with no year.
                            Dim condition As New Specialized.StringCollection
                            condition.Add("CODICE='ORDINEPRODUZIONE'")
                            If Utility.IsDBRecordLock(DBdata, DBdataTran, condition, "pw_contatori", True).isLock Then
                                If Not Utility.UnlockCounter(DBdata, DBdataTran, "ORDINEPRODUZIONE", -1, "", True) Then Throw New Exception("er_UnlockCounter")
                            End If
                        End If
                    Else ' NON SALVO UNLOCK
                        Dim condition As New Specialized.StringCollection
                        condition.Add("CODICE='ORDINEPRODUZIONE'")
                        If Utility.IsDBRecordLock(DBdata, DBdataTran, condition, "pw_contatori", True).isLock Then
                            If Not Utility.UnlockCounter(DBdata, DBdataTran, "ORDINEPRODUZIONE", -1, "", True) Then Throw New Exception("er_UnlockCounter")
                        End If
                    End If
                Else ' NON CI DOVREBBE ESSERE 
                    ' As in yearly mode, an empty number only releases the current session's
                    ' counter rows, through a separate connection.
                    If Not SbloccaContatore(False) Then Throw New Exception("er_SbloccaContatore")
                End If
            Else
                If (NumeroOrdineProduzione & "").Trim <> "" Then
                    ' Plain mode: the whole string is the number, so "000042" parses to 42.
                    Dim numProd As Integer = Integer.Parse(NumeroOrdineProduzione)
                    If Confermato Then
                        ' The logic is the same as in progressive mode, on the counter row with
                        ' ANNO=-1.
                        Dim sqlQuery = "SELECT NUMERO FROM pw_contatori WHERE DITTA=? AND CODICE='ORDINEPRODUZIONE' AND ANNO=-1"
                        Dim sqlCmd As New OdbcCommand(sqlQuery, DBdata, DBdataTran)
                        sqlCmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
                        Dim lastNum As String = sqlCmd.ExecuteScalar & ""
                        If (lastNum & "").Trim = "" OrElse Integer.Parse(lastNum) + 1 = numProd Then
                            If Not Utility.SetNextNumber(DBdata, DBdataTran, "ORDINEPRODUZIONE", numProd, Login.Azienda, -1, "") Then Throw New Exception("er_SetNextNumber")
                        Else
                            Dim condition As New Specialized.StringCollection
                            condition.Add("CODICE='ORDINEPRODUZIONE'")
                            If Utility.IsDBRecordLock(DBdata, DBdataTran, condition, "pw_contatori", True).isLock Then
                                If Not Utility.UnlockCounter(DBdata, DBdataTran, "ORDINEPRODUZIONE", -1, "", True) Then Throw New Exception("er_UnlockCounter")
                            End If
                        End If
                    Else ' NON SALVO UNLOCK
                        Dim condition As New Specialized.StringCollection
                        condition.Add("CODICE='ORDINEPRODUZIONE'")
                        If Utility.IsDBRecordLock(DBdata, DBdataTran, condition, "pw_contatori", True).isLock Then
                            If Not Utility.UnlockCounter(DBdata, DBdataTran, "ORDINEPRODUZIONE", -1, "", True) Then Throw New Exception("er_UnlockCounter")
                        End If
                    End If
                Else ' NON CI DOVREBBE ESSERE 
                    ' An empty number is handled as in the other two modes.
                    If Not SbloccaContatore(False) Then Throw New Exception("er_SbloccaContatore")
                End If
            End If


            ' True means the counter was set or released as required, or nothing needed releasing.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The default "SessionID" is a marker that means the current login's session; any other value
    ''' is used as the session to release.
    ''' </summary>
    Public Function SbloccaContatore(SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' A False result from the inner overload becomes an exception so the transaction is
            ' rolled back.
            If Not SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaContatore")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Quando salvo l'ordine di produzione libera sempre il contatore ma SOLO quella del prgsessionid
    ''' </summary>
    Public Function SbloccaContatore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Try
            Dim condition As New Specialized.StringCollection
            ' With SbloccaInteroLogin the LIKE condition matches every USERINUSE value that starts
            ' with the login ID, so all sessions of this login are released.
            If SbloccaInteroLogin Then
                condition.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' Only the marker value selects Login.SessionID; any other string is taken as the
                ' session ID itself.
                If SessionID = "SessionID" Then
                    condition.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    ' Single quotes in the given session ID are doubled before it is put into the
                    ' SQL literal.
                    condition.Add("USERINUSE='" & Replace(SessionID, "'", "''") & "'")
                End If
            End If
            ' Only rows held by the GETNEXTNUMBER program for the ORDINEPRODUZIONE code match, in
            ' every year and in the -1 row alike.
            condition.Add("PRGINUSE='GETNEXTNUMBER'")
            condition.Add("CODICE='" & "ORDINEPRODUZIONE" & "'")

            ' DBRecordLock is called with False on pw_contatori for the matching rows, which
            ' releases them. A False result aborts with er_BloccaRecord.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "pw_contatori", condition, False, "SessionID", "GETNEXTNUMBER", True) Then Throw New Exception("er_BloccaRecord")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Note"
    ''' <summary>
    ''' Notes are read on a plain connection with no transaction; the row key is passed on as the
    ''' order key.
    ''' </summary>
    Public Function RecuperaNoteRigaOrdine(ChiaveRiga As Integer, Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Passing Nothing as the transaction selects the overload that builds the note query.
            Dim ret As ArrayList = RecuperaNoteRigaOrdine(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)

            DBdata.Close()
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; it leaves the
    ''' connection open.
    ''' </summary>
    Public Function RecuperaNoteRigaOrdine(ByRef DBdata As OdbcConnection, ChiaveRiga As Integer, Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Try
            Dim ret As ArrayList = RecuperaNoteRigaOrdine(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)

            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Notes come from dt_ordprz_note filtered by CHIAVEORDINE. TIPONOTA and RIPORTASUORDINE are
    ''' requested as extra columns, and the text is returned in the requested mode, HTML by default.
    ''' </summary>
    Public Function RecuperaNoteRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdine As Integer, Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Try
            Dim objFunzioniCommenti As New FunzioniCommenti(Login)
            Dim listaCampiWhere As New Specialized.StringCollection
            listaCampiWhere.Add("CHIAVEORDINE=" & ChiaveOrdine)
            Dim listaCampiSelect As New Specialized.StringCollection
            listaCampiSelect.Add("TIPONOTA")
            listaCampiSelect.Add("RIPORTASUORDINE")

            ' PrelevaNote builds the list. On any exception this method returns Nothing instead of
            ' an empty list.
            Dim ret As ArrayList = objFunzioniCommenti.PrelevaNote(DBdata, DBdataTran, "dt_ordprz_note", ModalitaRestituzione, _
                                                                  listaCampiWhere, listaCampiSelect, True, _
                                                                  "", "")

            Return ret


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' A single note is read by its own key on a connection opened and closed here, with no
    ''' transaction.
    ''' </summary>
    Public Function RecuperaNotaRigaOrdine(ChiaveNota As Integer, Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Nothing is passed as the transaction, which selects the four-argument overload that
            ' takes one.
            Dim ret As FunzioniCommenti.Nota = RecuperaNotaRigaOrdine(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)

            DBdata.Close()
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers with an open connection; it delegates with no transaction and returns Nothing on
    ''' error.
    ''' </summary>
    Public Function RecuperaNotaRigaOrdine(ByRef DBdata As OdbcConnection, ChiaveNota As Integer, Optional ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            Dim ret As FunzioniCommenti.Nota = RecuperaNotaRigaOrdine(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)

            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
