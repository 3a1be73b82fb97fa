' Works out three things for document rows: the VAT assessment, the list price after a chain of
' percentage discounts, and the commissions for area manager, agent and shop. The VAT lookup tries
' several sources in a fixed order and stops at the first that settles the result. It then may
' switch to a gift-row variant of what it found. The commission overloads that take no connection
' open one from Login.DBAziendaString and pass it, with a Nothing transaction, to the overloads
' that take one. Those in turn reduce every call to the final overload that takes a tier, nine
' discounts and the client. That final overload reuses the discount chain to get the total
' discount percentage it needs for the alternative-commission lookup.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniListini

    ''' <summary>
    ''' Resolves the VAT assessment in this order: the exemption declaration, then the product, or
    ''' the spending item only when no product code is given. Next come the element's financial
    ''' parameters, or its nation's default when that nation differs from the company's, and last
    ''' the company default. Purchase or sales codes are chosen by Ciclo, and gift rows may swap the
    ''' result at the end. Any exception, including the deliberate ones for missing records, makes
    ''' the method return Nothing without logging.
    ''' </summary>
    Public Function RecuperaAssoggettamentoIva(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                               ByVal CodiceElemento As String, ByVal CodiceProdotto As String, ByVal VoceDiSpesa As String, _
                                               ByVal CodiceEsenzione As Integer, ByVal rigaOmaggio As Boolean, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale) As FunzioniAnagrafiche.AssoggettamentoFiscale
        Try
            ' Each step that finds a code overwrites this value, so the last step that ran decides
            ' the result.
            Dim Assoggettamento As FunzioniAnagrafiche.AssoggettamentoFiscale = Nothing
            Dim Fa As New FunzioniAnagrafiche(Login)
            Dim Fe As New FunzioniElementi(Login)
            Dim Fp As New FunzioniProdotti(Login)

            'ESENZIONE
            Dim Esenzione As Boolean = False
            ' A code of 0 or less means the row has no exemption declaration, and this step is
            ' skipped.
            If CodiceEsenzione > 0 Then
                Dim DichEsenzione As FunzioniElementi.DichiarazioneEsenzione = Fe.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, CodiceEsenzione)
                ' A declaration code that loads nothing is treated as an error, so the whole
                ' method returns Nothing.
                If DichEsenzione.Codice <= 0 Then Throw New Exception("er_PrelevaDichiarazioneEsenzione_" & CodiceEsenzione)
                ' Appending "" turns a Nothing string into an empty one before Trim, a pattern
                ' used throughout the file.
                If (DichEsenzione.AssoggettamentoFiscale & "").Trim <> "" Then
                    Assoggettamento = Fa.RecuperaAssoggettamentoFiscale(DBdata, DBdataTran, DichEsenzione.AssoggettamentoFiscale)
                    ' Esenzione becomes true only when the loaded assessment has a non-empty
                    ' Esenzione field. Only then are the product and spending-item lookups skipped
                    ' and the declaration's assessment kept.
                    If Assoggettamento.Esenzione <> "" Then Esenzione = True
                End If
            End If
            ' Once a step sets this, every later step is skipped, including the company fallback.
            Dim Calcolato As Boolean = False

            'ASSOGGETTAMENTO FISCALE RICONOSCIUTO DA REGISTI IVA
            If Calcolato = False Then
                ' An exemption takes priority over any code on the product or spending item.
                If Esenzione = True Then
                    Calcolato = True
                ElseIf (CodiceProdotto & "").Trim <> "" Then
                    ' A product code that loads no product aborts the method with Nothing rather
                    ' than falling through to the element rules.
                    Dim Prodotto As FunzioniProdotti.Prodotto = Fp.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)

                    If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)

                    'Assoggettamento prodotto
                    Dim CodiceAssoggettamentoFiscale As String = ""
                    ' Only the Acquisto cycle reads the purchase code; any other TipoCausale value
                    ' uses the sales code.
                    If Ciclo = FunzioniAnagrafiche.TipoCausale.Acquisto Then
                        CodiceAssoggettamentoFiscale = Prodotto.AssoggettamentoIvaAcquisti
                    Else
                        CodiceAssoggettamentoFiscale = Prodotto.AssoggettamentoIvaVendita
                    End If
                    ' An empty code on the product leaves Calcolato false, so the element-based
                    ' rules below still get their turn.
                    If (CodiceAssoggettamentoFiscale & "").Trim <> "" Then
                        Assoggettamento = Fa.RecuperaAssoggettamentoFiscale(DBdata, DBdataTran, CodiceAssoggettamentoFiscale)
                        Calcolato = True
                    End If
                ElseIf (VoceDiSpesa & "").Trim <> "" Then

                    ' This is reached only when CodiceProdotto is empty; a product code always
                    ' shadows the spending item.
                    Dim VoceSpesa As FunzioniAnagrafiche.VoceDiSpesa = Fa.RecuperaVoceDiSpesa(DBdata, DBdataTran, VoceDiSpesa)

                    ' A spending-item code that loads nothing is an error and makes the method
                    ' return Nothing.
                    If (VoceSpesa.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaVoceDiSpesa_" & VoceDiSpesa)

                    'Assoggettamento voce di spesa
                    Dim CodiceAssoggettamentoFiscale As String = ""
                    If Ciclo = FunzioniAnagrafiche.TipoCausale.Acquisto Then
                        CodiceAssoggettamentoFiscale = VoceSpesa.AssoggettamentoIvaAcquisti
                    Else
                        CodiceAssoggettamentoFiscale = VoceSpesa.AssoggettamentoIvaVendita
                    End If
                    ' As with the product, an empty code here lets the element-based rules run.
                    If (CodiceAssoggettamentoFiscale & "").Trim <> "" Then
                        Assoggettamento = Fa.RecuperaAssoggettamentoFiscale(DBdata, DBdataTran, CodiceAssoggettamentoFiscale)
                        Calcolato = True
                    End If
                End If
            End If

            'ASSOGGETTAMENTO FISCALE RICONOSCIUTO DA ELEMENTO    
            If Calcolato = False Then
                If Esenzione = True Then
                    Calcolato = True
                Else
                    If (CodiceElemento & "").Trim <> "" Then
                        ' The element's own financial parameters are checked first; its nation is
                        ' consulted only when they give no usable assessment.
                        Dim ParaFinanziariCliente As FunzioniElementi.ParametriFinanziari = Fe.PrelevaAnagraficaParametriFinanziariDaElemento(DBdata, DBdataTran, CodiceElemento)

                        ' Codice > 0 marks parameters that were actually found, and they must also
                        ' carry an assessment code to be used.
                        If ParaFinanziariCliente.Codice > 0 AndAlso (ParaFinanziariCliente.AssoggettamentoFiscale & "").Trim <> "" Then
                            'Metto l'assoggettamento fiscale anche per i parametri finanziari
                            Assoggettamento = Fa.RecuperaAssoggettamentoFiscale(DBdata, DBdataTran, ParaFinanziariCliente.AssoggettamentoFiscale)
                            ' Calcolato is not set here, so the company fallback below is decided
                            ' by whether the loaded assessment has a code.
                            If Assoggettamento.Esenzione <> "" Then Esenzione = True
                        Else
                            ' Only the element's master record is needed here, so addresses are
                            ' not loaded.
                            Dim AnagraficaElemento As FunzioniElementi.AnagraficaElementi = Fe.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)

                            If (AnagraficaElemento.Codice & "").Trim <> "" Then
                                If AnagraficaElemento.Nazione > 0 Then
                                    ' Nation codes are compared as trimmed strings. An element in
                                    ' the company's own nation never takes a nation default and
                                    ' goes on to the company fallback.
                                    If (AnagraficaElemento.Nazione & "").Trim <> (Login.NazioneAzienda & "").Trim Then
                                        Dim Nazione As FunzioniAnagrafiche.Nazione = Fa.RecuperaNazione(DBdata, DBdataTran, AnagraficaElemento.Nazione)

                                        ' A foreign nation without a default VAT code leaves the
                                        ' assessment untouched.
                                        If (Nazione.IvaDefault & "").Trim <> "" Then
                                            Assoggettamento = Fa.RecuperaAssoggettamentoFiscale(DBdata, DBdataTran, (Nazione.IvaDefault & "").Trim)
                                            If Assoggettamento.Esenzione <> "" Then Esenzione = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            If Calcolato = False Then
                ' The company default is applied only when no earlier step settled the result and
                ' the assessment found so far has an empty code.
                If (Assoggettamento.Codice & "").Trim = "" Then
                    'Se ancora non ho trovato niente, cerco il dafault in aziende
                    If (Login.IVAAzienda & "").Trim <> "" Then
                        Assoggettamento = Fa.RecuperaAssoggettamentoFiscale(DBdata, DBdataTran, Login.IVAAzienda)
                    End If
                End If
            End If

            'Se è una riga omaggio
            If rigaOmaggio Then
                ' Gift rows use the assessment's gift-variant code. If that code is empty or loads
                ' no record, the assessment already found is kept.
                If (Assoggettamento.CodXOmaggio & "").Trim <> "" Then
                    Dim IvaOmaggio As FunzioniAnagrafiche.AssoggettamentoFiscale = Fa.RecuperaAssoggettamentoFiscale(DBdata, DBdataTran, Assoggettamento.CodXOmaggio)
                    If (IvaOmaggio.Codice & "").Trim <> "" Then
                        'Se trovo che olo presenta, lo uso altrimenti tengo quello trovato!
                        Assoggettamento = IvaOmaggio
                    End If
                End If
            End If

            ' The result may still be the initial Nothing when no source, not even the company
            ' default, provides a code.
            Return Assoggettamento
        Catch ex As Exception
            ' Unlike the other methods in this file, failures here are not logged.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Expands the tier into its detailed price and nine discounts, then applies them through the
    ''' overload below.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoListino(ByVal Listino As Scaglione) As Decimal
        Try
            Dim LDett As ListinoDettagliato = CalcolaListinoDettagliato(Listino)
            Return CalcolaPrezzoScontatoListino(LDett.Prezzo, LDett.Sconto1, LDett.Sconto2, LDett.Sconto3, LDett.Sconto4, LDett.Sconto5, LDett.Sconto6, LDett.Sconto7, LDett.Sconto8, LDett.Sconto9)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing as a Decimal return value is 0, so callers cannot tell an error from a zero
            ' price.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applies the discounts in cascade, each one to the price already reduced by the ones before
    ''' it. Example: 100 with Sconto1 10 and Sconto2 5 gives 100 − 10 = 90, then 90 − 4.5 = 85.5,
    ''' not 85. A negative discount raises the price.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoListino(ByVal PrezzoUnitario As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal) As Decimal
        Try
            'Calcolo Listino con gli sconti
            Dim Listino As Decimal = PrezzoUnitario
            ' A zero price is returned unchanged, and a zero discount is skipped because it would
            ' not change the value.
            If Listino <> 0 Then
                If Sconto1 <> 0 Then Listino = Listino - (((Listino * Sconto1) / 100))
                If Sconto2 <> 0 Then Listino = Listino - (((Listino * Sconto2) / 100))
                If Sconto3 <> 0 Then Listino = Listino - (((Listino * Sconto3) / 100))
                If Sconto4 <> 0 Then Listino = Listino - (((Listino * Sconto4) / 100))
                If Sconto5 <> 0 Then Listino = Listino - (((Listino * Sconto5) / 100))
                If Sconto6 <> 0 Then Listino = Listino - (((Listino * Sconto6) / 100))
                If Sconto7 <> 0 Then Listino = Listino - (((Listino * Sconto7) / 100))
                If Sconto8 <> 0 Then Listino = Listino - (((Listino * Sconto8) / 100))
                If Sconto9 <> 0 Then Listino = Listino - (((Listino * Sconto9) / 100))
            End If
            Return Listino
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as the listing-based overload above, but it also passes the ScontoNC discount to the
    ''' next overload.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoListinoConScontoNonConsiderato(ByVal Listino As Scaglione) As Decimal
        Try
            Dim LDett As ListinoDettagliato = CalcolaListinoDettagliato(Listino)
            Return CalcolaPrezzoScontatoListinoConScontoNonConsiderato(LDett.Prezzo, LDett.Sconto1, LDett.Sconto2, LDett.Sconto3, LDett.Sconto4, LDett.Sconto5, LDett.Sconto6, LDett.Sconto7, LDett.Sconto8, LDett.Sconto9, LDett.ScontoNC)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applies the nine discounts through CalcolaPrezzoScontatoListino, then ScontoNC as a tenth
    ''' cascaded step. Example: 85.5 with ScontoNC 10 gives 85.5 − 8.55 = 76.95.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoListinoConScontoNonConsiderato(ByVal PrezzoUnitario As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal) As Decimal
        Try
            'Calcolo Listino con gli sconti
            Dim Listino As Decimal = CalcolaPrezzoScontatoListino(PrezzoUnitario, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)

            ' A zero result from the chain, whether from a zero price or an error, is returned
            ' without applying ScontoNC.
            If Listino <> 0 Then
                If ScontoNC <> 0 Then Listino = Listino - (((Listino * ScontoNC) / 100))
            End If
            Return Listino
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the connection-taking overload with its own connection and no transaction, so the
    ''' lookups run outside any caller's transaction. The ByRef outputs carry the commission holders
    ''' and percentages back to the caller.
    ''' </summary>
    Public Function CalcolaProvvigioni(ByVal ChiaveScaglione As Integer, ByVal PrezzoUnitario As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal CodiceCliente As String, ByRef Capozona As String, ByRef ProvvigioneCapozona As Decimal, ByRef Agente As String, ByRef ProvvigioneAgente As Decimal, ByRef Negozio As String, ByRef ProvvigioneNegozio As Decimal) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim DBDataTran As OdbcTransaction = Nothing

            ' A False result from the inner call is turned into an exception, so it is logged and
            ' reported as False here.
            If CalcolaProvvigioni(DBData, DBDataTran, ChiaveScaglione, PrezzoUnitario, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, CodiceCliente, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio) = False Then Throw New Exception("er_CalcolaProvvigioni")


            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection when an exception was raised after Open, because the Close
            ' above is then skipped.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the client by code and the tier by key, then passes both to the overload that does the
    ''' calculation. The client's AttributiFinanziari are passed as its financial parameters.
    ''' </summary>
    Public Function CalcolaProvvigioni(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveScaglione As Integer, ByVal PrezzoUnitario As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal CodiceCliente As String, ByRef Capozona As String, ByRef ProvvigioneCapozona As Decimal, ByRef Agente As String, ByRef ProvvigioneAgente As Decimal, ByRef Negozio As String, ByRef ProvvigioneNegozio As Decimal) As Boolean
        Try
            Dim fe As New FunzioniElementi(Login)
            Dim Cliente As FunzioniElementi.AnagraficaElementi = fe.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceCliente, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            ' An unknown client code makes the method log the error and return False; the ByRef
            ' outputs are not set.
            If (Cliente.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceCliente)

            Dim Listino As New Scaglione
            ' When ChiaveScaglione is 0 or less, a newly constructed Scaglione is passed instead
            ' of a loaded one.
            If ChiaveScaglione > 0 Then Listino = RecuperaScaglione(DBdata, DBdataTran, ChiaveScaglione, True)
            If CalcolaProvvigioni(DBdata, DBdataTran, Listino, PrezzoUnitario, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, Cliente, Cliente.AttributiFinanziari, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio) = False Then Throw New Exception("er_CalcolaProvvigioni")


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connection wrapper for callers that already hold a loaded tier and client; it handles errors
    ''' and closing in the same way as the overload above.
    ''' </summary>
    Public Function CalcolaProvvigioni(ByVal Listino As Scaglione, ByVal Cliente As FunzioniElementi.AnagraficaElementi, ByVal ParaFinanziariCliente As FunzioniElementi.ParametriFinanziari, ByRef Capozona As String, ByRef ProvvigioneCapozona As Decimal, ByRef Agente As String, ByRef ProvvigioneAgente As Decimal, ByRef Negozio As String, ByRef ProvvigioneNegozio As Decimal) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim DBDataTran As OdbcTransaction = Nothing

            If CalcolaProvvigioni(DBData, DBDataTran, Listino, Cliente, ParaFinanziariCliente, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio) = False Then Throw New Exception("er_CalcolaProvvigioni")


            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes the unit price and nine discounts from the tier itself, in this order: Sconto1–3,
    ''' ScontoCateProd1–3, then ScontoIncondizionato1–3.
    ''' </summary>
    Public Function CalcolaProvvigioni(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Listino As Scaglione, ByVal Cliente As FunzioniElementi.AnagraficaElementi, ByVal ParaFinanziariCliente As FunzioniElementi.ParametriFinanziari, ByRef Capozona As String, ByRef ProvvigioneCapozona As Decimal, ByRef Agente As String, ByRef ProvvigioneAgente As Decimal, ByRef Negozio As String, ByRef ProvvigioneNegozio As Decimal) As Boolean
        Try
            If CalcolaProvvigioni(DBdata, DBdataTran, Listino, Listino.PrezzoUnitario, Listino.Sconto1, Listino.Sconto2, Listino.Sconto3, Listino.ScontoCateProd1, Listino.ScontoCateProd2, Listino.ScontoCateProd3, Listino.ScontoIncondizionato1, Listino.ScontoIncondizionato2, Listino.ScontoIncondizionato3, Cliente, ParaFinanziariCliente, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio) = False Then Throw New Exception("er_CalcolaProvvigioni")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills the three commission holders from the client record. It then gets their percentages
    ''' from an alternative row, from the tier, or from financial parameters, in that order of
    ''' precedence.
    ''' </summary>
    Public Function CalcolaProvvigioni(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Listino As Scaglione, ByVal PrezzoUnitario As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal Cliente As FunzioniElementi.AnagraficaElementi, ByVal ParaFinanziariCliente As FunzioniElementi.ParametriFinanziari, ByRef Capozona As String, ByRef ProvvigioneCapozona As Decimal, ByRef Agente As String, ByRef ProvvigioneAgente As Decimal, ByRef Negozio As String, ByRef ProvvigioneNegozio As Decimal) As Boolean
        Try
            Capozona = Cliente.Capozona
            ' Nothing as a Decimal is 0, so every percentage starts at zero and is filled by the
            ' later rules if any apply.
            ProvvigioneCapozona = Nothing
            Agente = Cliente.Agente
            ProvvigioneAgente = Nothing
            Negozio = Cliente.Negozio
            ProvvigioneNegozio = Nothing

            Dim Fe As New FunzioniElementi(Login)

            ' A tier without a positive key contributes nothing, so the percentages come only from
            ' the financial parameters below.
            If Listino.Chiave > 0 Then
                'Se trovo il listino controllo se esistono provvigioni alternative
                'Calcolo il prezzo unitario scontato
                Dim Listinoscontato As Decimal = CalcolaPrezzoScontatoListino(PrezzoUnitario, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)

                'Calcolo lo sconto totale applicato
                Dim ScontoTotaleApplicato As Decimal = 0
                ' Expresses the total effect of the discount cascade as a percentage of the unit
                ' price. Example: 100 reduced to 85.5 gives 14.5. A zero price leaves it at 0,
                ' which also avoids dividing by zero.
                If PrezzoUnitario <> 0 Then ScontoTotaleApplicato = ((PrezzoUnitario - Listinoscontato) / PrezzoUnitario) * 100

                Dim ScaglioneBase As New Scaglione
                ' For a listing with several tiers, the commission settings come from its base
                ' tier. That tier is looked up by listing key, product and unit of measure, with
                ' today's date passed as a yyyyMMdd integer.
                If Listino.NumeroScaglione > 1 Then
                    'Il listino è contraddistinto da diversi scaglioni.
                    'Vado a cercare il primo scaglione in modo da usarne le impostazioni delle provvigioni
                    ScaglioneBase = RecuperaScaglioneBase(DBdata, DBdataTran, Listino.ChiaveListino, Listino.Prodotto, CInt(Now.ToString("yyyyMMdd")), Listino.UnitaMisura)
                Else
                    'vado a leggere le impostazioni di provvigione sullo scaglione di partenza
                    ScaglioneBase = Listino
                End If

                ' The alternative row is looked up on the base tier's key and on the total
                ' discount percentage. When none matches, the commissions are read from the base
                ' tier.
                Dim PRiga As ProvvigioneRiga = RecuperaProvvigioneAlternativa(DBdata, DBdataTran, ScaglioneBase.Chiave, ScontoTotaleApplicato)
                ' When an alternative row is found, its three percentages are returned at once.
                ' This skips all the financial-parameter rules below, including the Rimuovi flags.
                If PRiga.Chiave > 0 Then
                    ProvvigioneCapozona = PRiga.ProvvigioneCapozona
                    ProvvigioneAgente = PRiga.ProvvigioneAgente
                    ProvvigioneNegozio = PRiga.ProvvigioneNegozio

                    Return True
                Else
                    'Se non ci sono provvigioni alternative mette quelle di scaglione
                    ProvvigioneCapozona = ScaglioneBase.ProvvigioneCapozona
                    ' Tier percentages set here are kept below when positive, unless the client's
                    ' Rimuovi flag zeroes them.
                    ProvvigioneAgente = ScaglioneBase.ProvvigioneAgente
                    ProvvigioneNegozio = ScaglioneBase.ProvvigioneNegozio
                End If
            End If

            ' The client's own financial attributes are read from Cliente for the override and
            ' fallback rules that follow.
            Dim ParaFinCli As FunzioniElementi.ParametriFinanziari = Cliente.AttributiFinanziari
            'Controllo che ci siano le provvigioni a zero sui paramentri finanziari dell'intestatario
            'Se la capozona è vuota devo cercare di recuperare le provvigioni anche dal parametro finanziaro del capo zona
            If ParaFinCli.Codice > 0 AndAlso ParaFinCli.RimuoviProvvCapozona Then
                ' This flag zeroes the area manager's commission even when the tier gave a
                ' positive value.
                ProvvigioneCapozona = 0
            Else
                ' Only a missing or non-positive percentage triggers the fallback. The client's
                ' own parameter is tried first, then the area manager's parameters.
                If ProvvigioneCapozona <= 0 Then

                    If ParaFinCli.Codice > 0 AndAlso ParaFinCli.ProvvigioneCapozona > 0 Then
                        ProvvigioneCapozona = ParaFinCli.ProvvigioneCapozona
                    Else
                        If (Capozona & "").Trim <> "" Then
                            ' The area manager code from the client record is used as an element
                            ' code to load that person's financial parameters.
                            Dim ParCaozona As FunzioniElementi.ParametriFinanziari = Fe.PrelevaAnagraficaParametriFinanziariDaElemento(DBdata, DBdataTran, Capozona)

                            ' Only a positive value is taken; otherwise the commission stays at
                            ' its current value, which is zero or less.
                            If ParCaozona.Codice > 0 AndAlso ParCaozona.ProvvigioneCapozona > 0 Then
                                ProvvigioneCapozona = ParCaozona.ProvvigioneCapozona
                            End If
                        End If
                    End If
                End If
            End If

            ' The agent follows the same rules as the area manager: remove flag, then tier, then
            ' client parameter, then the agent's own parameters.
            If ParaFinCli.Codice > 0 AndAlso ParaFinCli.RimuoviProvvAgente Then
                ProvvigioneAgente = 0
            Else
                If ProvvigioneAgente <= 0 Then

                    If ParaFinCli.Codice > 0 AndAlso ParaFinCli.ProvvigioneAgente > 0 Then
                        ProvvigioneAgente = ParaFinCli.ProvvigioneAgente
                    Else
                        'Se l'agente è vuoto devo cercare di recuperare le provvigioni anche dal parametro finanziaro dell'agente
                        If (Agente & "").Trim <> "" Then
                            ' The agent code from the client record is looked up as an element to
                            ' read its financial parameters.
                            Dim ParAgente As FunzioniElementi.ParametriFinanziari = Fe.PrelevaAnagraficaParametriFinanziariDaElemento(DBdata, DBdataTran, Agente)
                            If ParAgente.Codice > 0 AndAlso ParAgente.ProvvigioneAgente > 0 Then
                                ProvvigioneAgente = ParAgente.ProvvigioneAgente
                            End If
                        End If
                    End If
                End If
            End If

            ' The shop follows the same precedence as the other two holders, using its own remove
            ' flag and fields.
            If ParaFinCli.Codice > 0 AndAlso ParaFinCli.RimuoviProvvNegozio Then
                ProvvigioneNegozio = 0
            Else
                If ProvvigioneNegozio <= 0 Then

                    If ParaFinCli.Codice > 0 AndAlso ParaFinCli.ProvvigioneNegozio > 0 Then
                        ProvvigioneNegozio = ParaFinCli.ProvvigioneNegozio
                    Else
                        'Se il negozio è vuoto devo cercare di recuperare le provvigioni anche dal parametro finanziaro del negozio
                        If (Negozio & "").Trim <> "" Then
                            ' The shop code from the client record is looked up as an element to
                            ' read its financial parameters.
                            Dim ParNegozio As FunzioniElementi.ParametriFinanziari = Fe.PrelevaAnagraficaParametriFinanziariDaElemento(DBdata, DBdataTran, Negozio)
                            If ParNegozio.Codice > 0 AndAlso ParNegozio.ProvvigioneNegozio > 0 Then
                                ProvvigioneNegozio = ParNegozio.ProvvigioneNegozio
                            End If
                        End If
                    End If
                End If
            End If
            ' True only means no exception occurred; a commission left at zero is still a success.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


End Class
