' Recalculates the VAT exemption of a supplier invoice and copies database rows into notification
' structures. The first RicalcolaEsenzioneIVA looks for the supplier's first available exemption
' declaration and rewrites the invoice header with it and a virtual stamp flag. The second writes
' a VAT code onto the invoice rows and then recomputes the header through
' AggiornaTestataFatturaFornitore. Writes go through DBdata inside DBdataTran, while some lookups
' read through DBDataRead. Every method logs an exception and reports failure with False or
' Nothing, never calling Commit or Rollback, so closing the transaction is left to the caller.
Imports System.Data.Odbc
Imports System.Math
Imports System.IO
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Returns True both when a declaration was applied and when none is available; only an
    ''' exception, including a failed header update, gives False.
    ''' </summary>
    Public Function RicalcolaEsenzioneIVA(ByRef DBDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal Provenienza As String, ByVal ObjNot As NotificaFattEleSuppl, ByVal ListaParametriFatFor As Dictionary(Of String, String)) As Boolean

        Try

            ' DICHIARAZIONE DELLE VARIABILI
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)

            Dim FormNumbers As System.Globalization.NumberFormatInfo = New System.Globalization.NumberFormatInfo()
            FormNumbers.CurrencyDecimalSeparator = ","

            ' The header is read through the write connection and transaction, so changes already
            ' made in DBdataTran are visible.
            Dim TestataFatturaFornitore As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)
            ' SE RECUPERATA RICALCOLO ESENZIONI IVA

            Dim KDichEsenzione As Integer = 0
            ' Filters the declarations by supplier, invoice date, invoice total and causale, for
            ' the purchase causale type.
            Dim ColDichiarazioni As ArrayList = ObjFunzioniElementi.RecuperaDichiarazioniEsenzioniDisponibili(DBdata, DBdataTran, TestataFatturaFornitore.CodiceElemento, TestataFatturaFornitore.Data, TestataFatturaFornitore.ValoreTotale, TestataFatturaFornitore.Causale, FunzioniAnagrafiche.TipoCausale.Acquisto)

            ' Only the first declaration is used, because the loop exits after one element. An
            ' empty list leaves KDichEsenzione at 0, which means there is no declaration.
            For Each ObjCurr As FunzioniElementi.DichiarazioneEsenzione In ColDichiarazioni
                KDichEsenzione = ObjCurr.Codice
                Exit For
            Next
            ' When no declaration is found, the header and rows are left untouched and the method
            ' still returns True.
            If (KDichEsenzione > 0) Then
                If (TestataFatturaFornitore.EsenzioneIva >= 0) Then
                    Dim SoggettoABolloVirtuale As Boolean = False
                    Dim MinBollo As Decimal = 0
                    ' The comparison is case-sensitive after trimming, so "Inserimento" falls to
                    ' the Else branch and keeps the stored stamp flag.
                    If Provenienza.Trim = "inserimento" Then
                        ' During insertion from a notification with a positive key, the flag stays
                        ' False. A Nothing ObjNot raises an exception here, which ends in the
                        ' Catch and returns False.
                        If ObjNot.Chiave <= 0 Then
                            '    CAMPO DEL BOLLO VIRTUALE NON SELEZIONABILE NELLA MASCHERA DI INSERIMENTO, VALORIZZARE SOLO IL SOGGETTO A BOLLO VIRTUALE IN BASE AL VALORI DELLE DUE VARIABILI DI RIFERIMENTO.
                            If ListaParametriFatFor.ContainsKey("IMPORTOFATTMINBOLLO") AndAlso ListaParametriFatFor("IMPORTOFATTMINBOLLO") <> "" Then
                                ' Commas become dots so that "10,50" is read as 10.50 by the
                                ' culture-neutral format object. A value that also has a thousands
                                ' separator, such as "1.000,50", turns into "1.000.50", fails to
                                ' parse and makes the method return False.
                                MinBollo = Decimal.Parse(ListaParametriFatFor("IMPORTOFATTMINBOLLO").Replace(",", "."), FormNumbers)
                            End If
                            ' Example: with the parameter "10,00", a total of 9.99 gives False and
                            ' 10.00 or more gives True. With the parameter missing or empty,
                            ' MinBollo stays 0, so any total of zero or more gives True.
                            If TestataFatturaFornitore.ValoreTotale < MinBollo Then
                                SoggettoABolloVirtuale = False
                            Else
                                SoggettoABolloVirtuale = True
                            End If
                        End If
                    Else
                        SoggettoABolloVirtuale = TestataFatturaFornitore.BolloVirtuale
                    End If
                    ' Passes every current header value back unchanged except the declaration key
                    ' and the stamp flag. A False result becomes an exception so that it is logged
                    ' below.
                    If Not ModificaTestataFatturaFornitore(DBdata, DBdataTran, DBDataRead, TestataFatturaFornitore.Chiave, _
                                                           TestataFatturaFornitore.Numero, TestataFatturaFornitore.Data, TestataFatturaFornitore.Protocollo, TestataFatturaFornitore.Valuta, _
                                                           TestataFatturaFornitore.Cambio, TestataFatturaFornitore.DataRegistrazione, TestataFatturaFornitore.ModalitaPagamento, _
                                                           KDichEsenzione, SoggettoABolloVirtuale, TestataFatturaFornitore.Cig, TestataFatturaFornitore.Cup, TestataFatturaFornitore.IdSdi, _
                                                           TestataFatturaFornitore.BancaAppPag, TestataFatturaFornitore.BancaFornitore, TestataFatturaFornitore.DataCompetenza, _
                                                           TestataFatturaFornitore.CausCont, TestataFatturaFornitore.BancaAppForz, TestataFatturaFornitore.CodContatoreProto, _
                                                           ListaParametriFatFor, TestataFatturaFornitore.FattDaRice, TestataFatturaFornitore.Riferimenti, TestataFatturaFornitore.DataFattDaRice, True) Then Throw New Exception("er_ModificaTestataFatturaFornitore_" & TestataFatturaFornitore.Chiave)
                End If
            Else
                ' LASCIO INVARIATO IL CODICE ESENZIONE IVA RIPORTATO NELLE RIGHE DELLA FATTURA
            End If

            ' RISPOSTA ALLA CHIAMATA
            Return True

        Catch ex As Exception

            ' The record is logged under the current user, and any writes already made stay
            ' pending in DBdataTran.
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' With a positive EsenzioneIVA, every row takes the VAT code of that declaration. Otherwise
    ''' each row gets a code recomputed from its supplier, order or product. In both cases the
    ''' header totals are then recomputed.
    ''' </summary>
    Public Function RicalcolaEsenzioneIVA(ByRef DBDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer, ByVal EsenzioneIVA As Integer) As Boolean

        Try

            ' DICHIARAZIONE DELLE VARIABILI

            Dim ObjFunzioniElementi As New FunzioniElementi(Login)
            Dim ObjFunzioniListini As New FunzioniListini(Login)
            Dim ObjFunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
            Dim ObjFunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)

            Dim Testata As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)

            ' A non-positive key is how a header that could not be found is detected.
            If Not Testata.Chiave > 0 Then
                Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveFattura)
            End If

            Dim Dichiarazione As FunzioniElementi.DichiarazioneEsenzione
            '   CALCOLO LA STRINGA DA FORNIRE ALLA QUERY CON I TIPI IVA PER ESCLUDERE LE ESENZIONI

            Dim StringaQuery As String

            If EsenzioneIVA > 0 Then
                Dichiarazione = ObjFunzioniElementi.PrelevaDichiarazioneEsenzione(DBDataRead, EsenzioneIVA)

                ' The declaration is read through DBDataRead, outside the transaction, and a
                ' non-positive code means it was not found.
                If Not (Dichiarazione.Codice > 0) Then Throw New Exception("ER_PrelevaDichiarazioneEsenzione_" & EsenzioneIVA)

                StringaQuery = "UPDATE"
                ' The invoice type decides the row table: advance invoices keep their rows in
                ' dt_fatfor_racc and ordinary invoices in dt_fatfor_rows.
                Select Case Testata.TipoFattura
                    Case TipoFatturaFornitore.FatturaAcconto
                        StringaQuery = StringaQuery & " dt_fatfor_racc"
                    Case TipoFatturaFornitore.FatturaFornitore
                        StringaQuery = StringaQuery & " dt_fatfor_rows"
                End Select
                StringaQuery = StringaQuery & " SET PWDATA=CURRENT_TIMESTAMP,"
                StringaQuery = StringaQuery & " PWUTENTE=?,"
                StringaQuery = StringaQuery & " PWPROGRAMMA=?,"
                StringaQuery = StringaQuery & " CODICEIVA=?"
                ' Filtering on CHIAVEFATTURA updates all rows of the invoice in one statement. An
                ' invoice with no rows gives a count of 0, which is accepted.
                StringaQuery = StringaQuery & " WHERE CHIAVEFATTURA=" & ChiaveFattura

                Dim CMD As OdbcCommand = New OdbcCommand(StringaQuery, DBdata, DBdataTran)
                ' ODBC binds the "?" markers by position, not by name, so the parameters must be
                ' added in the same order as PWUTENTE, PWPROGRAMMA and CODICEIVA in the text.
                CMD.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                CMD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                ' Concatenating with "" turns a Nothing value into an empty string before Trim, so
                ' the row receives the declaration's fiscal subjection code.
                CMD.Parameters.AddWithValue("@CODICEIVA", (Dichiarazione.AssoggettamentoFiscale & "").Trim)

                If CMD.ExecuteNonQuery < 0 Then Throw New Exception("er_RicalcolaEsenzioneIVA_" & ChiaveFattura)

            Else

                ' Builds the text "1,5,2,3", which is passed below as the VAT type list for
                ' reading the invoice rows.
                Dim TipiIvaEsclusioni As String = 1 & "," & 5 & "," & 2 & "," & 3

                '  CALCOLO LE NUOVE ESENZIONI RIGHE PER RIGHE, MI RECUPERO LE RIGHE DELLA CANCELLAZIONI, NE RICALCOLO L'ESENZIONE E LANCIO UNA UPDATE DELLE RIGHE CON LE NUOVE PER AVERE L'ESENZIONE

                '   PER OGNI RIGA CALCOLO LE NUOVE ESENZIONI IVA.
                Dim Righe As ArrayList = Nothing
                Dim AssFiscale As New FunzioniAnagrafiche.AssoggettamentoFiscale
                Dim Prodotto As String = ""
                Dim Corrispettivo As String = ""

                Select Case Testata.TipoFattura
                    Case TipoFatturaFornitore.FatturaAcconto
                        ' recupero gli ordini per ottenere la tipologia iva dei fornitori
                        Dim TipoOrdine As TelnoVan.TelnoVan.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Nessuno

                        Dim TestataOrdineAcquisto As New FunzioniOrdiniAcquisto.TestataOrdineAcquisto
                        Dim TestataOrdineContoLavoro As New FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro


                        Dim AnagraficaFornitore As New FunzioniElementi.AnagraficaElementi

                        Dim CodIva As String = ""
                        ' Advance rows are read through the transaction, with notes returned in
                        ' HTML mode.
                        Righe = RecuperaRigheFatturaAcconto(DBdata, DBdataTran, Testata.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If Not Righe Is Nothing AndAlso Righe.Count > 0 Then
                            For Each RigaFatturaAcconto As RigaFatturaAcconto In Righe

                                ' The lookup state is reset for each row, so values from the
                                ' previous row's order or supplier never carry over.
                                AssFiscale = New FunzioniAnagrafiche.AssoggettamentoFiscale
                                TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Nessuno

                                TestataOrdineAcquisto = New FunzioniOrdiniAcquisto.TestataOrdineAcquisto
                                TestataOrdineContoLavoro = New FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro
                                AnagraficaFornitore = New FunzioniElementi.AnagraficaElementi
                                ' Only rows linked to an order look up a supplier; the order type
                                ' chooses between purchase orders and conto lavoro orders.
                                If RigaFatturaAcconto.ChiaveOrdine > 0 Then
                                    Select Case RigaFatturaAcconto.TipoOrdine
                                        Case TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto

                                            TestataOrdineAcquisto = ObjFunzioniOrdiniAcquisto.RecuperaTestataOrdineAcquisto(DBDataRead, RigaFatturaAcconto.ChiaveOrdine)

                                            ' A missing order, shown by a non-positive key, stops
                                            ' the whole recalculation.
                                            If Not TestataOrdineAcquisto.Chiave > 0 Then Throw New Exception("er_ RecuperaTestataOrdineAcquisto_" & RigaFatturaAcconto.ChiaveOrdine)

                                            AnagraficaFornitore = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, TestataOrdineAcquisto.Fornitore, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                                            If AnagraficaFornitore.Codice = "" Then
                                                Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataOrdineAcquisto.Fornitore)
                                            End If
                                            ' Uses the header's stored exemption rather than the
                                            ' EsenzioneIVA argument, which is zero or negative in
                                            ' this branch.
                                            AssFiscale = ObjFunzioniListini.RecuperaAssoggettamentoIva(DBDataRead, AnagraficaFornitore.Codice, "", "", Testata.EsenzioneIva, False, FunzioniAnagrafiche.TipoCausale.Acquisto)

                                        Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro

                                            TestataOrdineContoLavoro = ObjFunzioniOrdiniContoLavoro.RecuperaTestataOrdineContoLavoro(DBDataRead, RigaFatturaAcconto.ChiaveOrdine)
                                            If Not TestataOrdineContoLavoro.Chiave > 0 Then Throw New Exception("er_ RecuperaTestataOrdineContoLavoro_" & RigaFatturaAcconto.ChiaveOrdine)

                                            AnagraficaFornitore = ObjFunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, TestataOrdineContoLavoro.Fornitore, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                                            If AnagraficaFornitore.Codice = "" Then
                                                Throw New Exception("er_PrelevaAnagraficaElementi_" & TestataOrdineContoLavoro.Fornitore)
                                            End If
                                            AssFiscale = ObjFunzioniListini.RecuperaAssoggettamentoIva(AnagraficaFornitore.Codice, "", "", Testata.EsenzioneIva, False, FunzioniAnagrafiche.TipoCausale.Acquisto)
                                    End Select
                                End If
                                ' An empty resulting code aborts everything with er_NO_IVA.
                                ' Updates already made to earlier rows remain only in the
                                ' transaction.
                                CodIva = (AssFiscale.Codice & "").Trim
                                If CodIva = "" Then Throw New Exception("er_NO_IVA")

                                StringaQuery = "UPDATE dt_fatfor_racc"
                                StringaQuery = StringaQuery & " SET PWDATA=CURRENT_TIMESTAMP,"
                                StringaQuery = StringaQuery & " PWUTENTE=?,"
                                StringaQuery = StringaQuery & " PWPROGRAMMA=?,"
                                StringaQuery = StringaQuery & " CODICEIVA=?"
                                ' Each row is addressed by its own key, so exactly one record is
                                ' expected to change.
                                StringaQuery = StringaQuery & " WHERE CHIAVE=" & RigaFatturaAcconto.Chiave

                                Dim CMDRighe As OdbcCommand = New OdbcCommand(StringaQuery, DBdata, DBdataTran)
                                CMDRighe.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                                CMDRighe.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                                CMDRighe.Parameters.AddWithValue("@CODICEIVA", CodIva)

                                ' Any count other than 1, whether a missing row or a duplicate
                                ' key, is treated as an error.
                                If Not CMDRighe.ExecuteNonQuery = 1 Then Throw New Exception("er_RicalcolaEsenzioneIVA_RigaAcconto_" & RigaFatturaAcconto.Chiave)

                            Next
                        End If

                    Case TipoFatturaFornitore.FatturaFornitore

                        ' Rows are read with notes in TextBox mode and with the VAT type list
                        ' built above.
                        Righe = RecuperaRigheFatturaFornitore(DBdata, DBdataTran, ChiaveFattura, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, TipiIvaEsclusioni)

                        If Not Righe Is Nothing AndAlso Righe.Count > 0 Then
                            For Each RigaFattura As RigaFattura In Righe


                                AssFiscale = New FunzioniAnagrafiche.AssoggettamentoFiscale
                                Prodotto = ""
                                Corrispettivo = ""

                                ' The row type decides whether the row's code is passed as a
                                ' product or as a corrispettivo. Any other type passes both as
                                ' empty strings, so only the element and the exemption drive the
                                ' lookup.
                                Select Case RigaFattura.TipoRiga
                                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
                                        Prodotto = RigaFattura.Prodotto
                                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Corrispettivo
                                        Corrispettivo = RigaFattura.Prodotto
                                End Select
                                ' The EsenzioneIVA argument (zero or negative here) goes into the
                                ' lookup together with the row's own element code.
                                AssFiscale = ObjFunzioniListini.RecuperaAssoggettamentoIva(DBDataRead, RigaFattura.CodiceElemento, Prodotto, Corrispettivo, EsenzioneIVA, False, FunzioniAnagrafiche.TipoCausale.Acquisto)


                                Dim CodIva As String = (AssFiscale.Codice & "").Trim
                                If CodIva = "" Then Throw New Exception("er_NO_IVA")

                                ' INSERISCO L'ESENZIONE IVA CALCOLATA NELLA RIGA CHE SARA MODIFICATA IN SEGUITO
                                StringaQuery = "UPDATE dt_fatfor_rows"
                                StringaQuery = StringaQuery & " SET PWDATA=CURRENT_TIMESTAMP,"
                                StringaQuery = StringaQuery & " PWUTENTE=?,"
                                StringaQuery = StringaQuery & " PWPROGRAMMA=?,"
                                StringaQuery = StringaQuery & " CODICEIVA=?"
                                StringaQuery = StringaQuery & " WHERE CHIAVE=" & RigaFattura.Chiave

                                ' Using disposes each row's command before the next iteration.
                                Using CMDRighe As OdbcCommand = New OdbcCommand(StringaQuery, DBdata, DBdataTran)
                                CMDRighe.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                                CMDRighe.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                                CMDRighe.Parameters.AddWithValue("@CODICEIVA", CodIva)

                                If Not CMDRighe.ExecuteNonQuery = 1 Then Throw New Exception("er_RicalcolaEsenzioneIVA_Riga_" & RigaFattura.Chiave)
                                End Using
                            Next
                        End If

                End Select

            End If

            ' RICALCOLO LA FATTURA PRIMA DI USCIRE
            If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, DBDataRead, ChiaveFattura, True, "modificatestata", True, True, True, True) Then Throw New Exception("er_AggiornaTestataFatturaFornitore_" & ChiaveFattura)

            ' RISPOSTA ALLA CHIAMATA
            Return True

        Catch ex As Exception
            ' Any failure is logged here, including one from the final header recomputation, and
            ' returns False. Rows already updated are not undone by this method.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the record that RigheDati currently points to, so the caller must already have
    ''' advanced the enumerator with MoveNext. Each field is taken by column name through late
    ''' binding. A missing column or a value that cannot be converted to the field's type is logged
    ''' and yields Nothing.
    ''' </summary>
    Public Function RiempiStrutturaNotificaFattEleSuppl(ByVal RigheDati As IEnumerator) As NotificaFattEleSuppl
        Try
            ' The function name serves as the result variable, so on success the filled object is
            ' returned when execution leaves the With block.
            RiempiStrutturaNotificaFattEleSuppl = New NotificaFattEleSuppl
            With RiempiStrutturaNotificaFattEleSuppl
                .Stato = RigheDati.Current("STATO")
                .Ditta = RigheDati.Current("DITTA")
                .Chiave = RigheDati.Current("CHIAVE")
                .NomeDocXml = RigheDati.Current("NOMEDOCUMENTOXML")
                .Formato = RigheDati.Current("FORMATO")
                .RagioneSociale = RigheDati.Current("RAGIONESOCIALE")
                .IdMessaggio = RigheDati.Current("IDMESSAGGIO")
                .NumTentativi = RigheDati.Current("NUMTENTATIVI")
                .DataRicezione = RigheDati.Current("DATARICEZIONE")
                .CodRicevente = RigheDati.Current("CODICERICEV")
                .IdSdI = RigheDati.Current("IDSDI")
                .Token = RigheDati.Current("TOKEN")
                .Visualizzato = RigheDati.Current("VISUALIZZATA")
                .PaPr = RigheDati.Current("PAPR")
                .Fornitore = RigheDati.Current("FORNITORE")
                .NumeroFattura = RigheDati.Current("NUMEROFATTURA")
                .DataFattura = RigheDati.Current("DATAFATTURA")
                .Importo = RigheDati.Current("IMPORTO")
                .TipoDoc = RigheDati.Current("TIPODOC")
                .Divisa = RigheDati.Current("DIVISA")
                .ChiaveFattura = RigheDati.Current("CHIAVEFATTURA")
                .XmlFilePath = RigheDati.Current("XMLFILEPATH")
                .AssoSwFilePath = RigheDati.Current("ASSOSWFILEPATH")
                .OrdinarioFilePath = RigheDati.Current("ORDINARIOFILEPATH")
                .KDocXml = RigheDati.Current("KDOCXML")
                .KDocAssoSW = RigheDati.Current("KDOCASSOSW")
                .KDocOrdinario = RigheDati.Current("KDOCORDINARIO")
                .StatoApprDoc = RigheDati.Current("STATOAPPROVAZIONE")
                .KTicketCostAppr = RigheDati.Current("KTICKETCOSTAPP")
                .KRegCoge = RigheDati.Current("KREGCOGE")
            End With
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same mapping as the notification structure, for one attachment row: a missing or
    ''' unconvertible column makes it log and return Nothing.
    ''' </summary>
    Public Function RiempiStrutturaAllegatoNotifica(ByVal RigheDati As IEnumerator) As AllegatoNotifica
        Try
            RiempiStrutturaAllegatoNotifica = New AllegatoNotifica
            With RiempiStrutturaAllegatoNotifica
                .Chiave = RigheDati.Current("CHIAVE")
                .KNotifica = RigheDati.Current("KNOTIFICA")
                .KDoc = RigheDati.Current("KDOC")
                .Path = RigheDati.Current("PATH")
                .NomeFile = RigheDati.Current("NOMEFILE")
                .Mime = RigheDati.Current("MIME")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
            End With
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
