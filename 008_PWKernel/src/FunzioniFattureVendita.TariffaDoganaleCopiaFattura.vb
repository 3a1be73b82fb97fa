' Handles three jobs for sales invoices: deleting customs tariff rows, copying an existing invoice
' into a new one, and working out which client a centralized invoice should be billed to. Each
' operation comes in two overloads. The public overload opens its own connection and transaction,
' calls the overload that takes a connection and transaction, and commits only if that call
' succeeds. The inner overloads do the work inside the caller's transaction. On error they log and
' return False or -1 without rolling back, so their callers turn that result into an exception to
' force a rollback. The copy also opens a second connection, with no transaction, for its reads.
Imports TelnoVan.TelnoVan
Imports System
Imports System.Collections
Imports System.Collections.Specialized
Imports System.Data
Imports System.Data.Odbc
Imports System.Math

Partial Public Class FunzioniFattureVendita

#Region "TariffaDoganale"
    ''' <summary>
    ''' Opens a connection and transaction, then deletes one tariff row through the transactional
    ''' overload. It commits only when that overload returns True. Otherwise the thrown exception
    ''' rolls the transaction back, the error is logged, and the result is False.
    ''' </summary>
    Public Function EliminaTariffaDoganaleFattura(ByVal Chiave As Integer) As Boolean
        Dim DBdata = New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            ' The transaction can only be started after Open succeeds. It is handed to the inner
            ' overload so the delete runs inside it.
            DBdataTran = DBdata.BeginTransaction

            '-----------------------------------------------
            If Not Me.EliminaTariffaDoganaleFattura(DBdata, DBdataTran, Chiave) Then
                ' A False result becomes an exception on purpose, so control reaches the Catch and
                ' the transaction is rolled back rather than committed.
                Throw New Exception("er_EliminaTariffaDoganaleFattura")
            End If
            '-----------------------------------------------

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so the check stops
            ' Rollback from being called on a missing transaction.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()

            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' Runs on both success and failure. After the explicit Close on success the state is
            ' already Closed, so the connection is not closed twice.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes a single dt_fatven_tarif row by key within the caller's transaction, without
    ''' committing. Success requires exactly one affected row: a key that is not present deletes 0
    ''' rows and returns False. Deleting the same key twice therefore fails the second time.
    ''' </summary>
    Public Function EliminaTariffaDoganaleFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim listaWhere As New StringCollection
            ' Chiave is an Integer, so the condition is built directly, for example key 57 gives
            ' "CHIAVE=57".
            listaWhere.Add("CHIAVE=" & Chiave)

            If Me.Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatven_tarif", listaWhere, True) <> 1 Then
                Throw New Exception("er_EliminaTariffaDoganaleFattura")
            End If

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same open, delegate, commit or roll back pattern as the single-row delete, applied to every
    ''' tariff row of one invoice.
    ''' </summary>
    Public Function EliminaTariffaDoganaleDaKFattura(ByVal KFattura As Integer) As Boolean
        Dim DBdata = New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            '-----------------------------------------------
            If Not Me.EliminaTariffaDoganaleDaKFattura(DBdata, DBdataTran, KFattura) Then
                Throw New Exception("er_EliminaTariffaDoganaleDaKFattura")
            End If
            '-----------------------------------------------

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()

            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the invoice's tariff rows on the same connection and transaction, then deletes them
    ''' one by one through the single-row overload. If any one delete fails, the exception makes
    ''' this return False. The wrapper then rolls back every delete already done, so an invoice
    ''' never loses only part of its tariffs.
    ''' </summary>
    Public Function EliminaTariffaDoganaleDaKFattura(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KFattura As Integer) As Boolean
        Try
            Dim listaTariffeDoganali = Me.RecuperaRigheTariffaDaKFattura(DBdata, DBdataTran, KFattura)
            ' Nothing, DBNull or an empty list skip the loop and count as success, so an invoice
            ' without tariff rows returns True.
            If Not listaTariffeDoganali Is Nothing AndAlso Not listaTariffeDoganali Is DBNull.Value AndAlso listaTariffeDoganali.Count > 0 Then
                For Each tariffa As TariffaDoganaleFtve In listaTariffeDoganali
                    '-----------------------------------------------
                    If Not Me.EliminaTariffaDoganaleFattura(DBdata, DBdataTran, tariffa.Chiave) Then
                        ' The failing row's key is added to the message so the log shows which row
                        ' stopped the batch.
                        Throw New Exception("er_EliminaTariffaDoganaleFattura_" & tariffa.Chiave)
                    End If
                    '-----------------------------------------------
                Next
            End If

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Copia Fatture"

    ''' <summary>
    ''' Runs the invoice copy as one unit. Writes go through DBdata inside a transaction, while
    ''' reads use a separate connection opened without one. Returns the new invoice key, or -1 after
    ''' rolling back.
    ''' </summary>
    Public Function CopiaFattura(ByVal kFattOri As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal newCodIntes As String, ByVal newContattoRifIntes As Integer, ByVal newIndirIntes As Integer, ByVal newCausale As String, ByVal newClieFat As String, ByVal newContattoRifClieFat As Integer, ByVal newIndirClieFat As Integer, ByVal newRifClieSped As String, ByVal newIndirClieSped As Integer, ByVal newContattoRifClieSPed As Integer, ByVal newValuta As String, ByVal ModalitaPagamento As String, ByVal ScontoPagamento As Decimal, ByVal TipoScontoPagamento As FunzioniModalitaPagamento.tipoScontoPag, ByVal RiferimentiFatture As String) As Integer

        Dim DBdata = New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        ' Second connection used for the reads in the copy. It is opened without BeginTransaction,
        ' so it is not part of the transaction that gets committed or rolled back.
        Dim dbRead = New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            dbRead.ConnectionString = Me.Login.DBAziendaString
            dbRead.Open()

            '-----------------------------------------------
            Dim newKFatt = Me.CopiaFattura(dbRead, DBdata, DBdataTran, kFattOri, NumeroFattura, DataFattura, newCodIntes, newContattoRifIntes, newIndirIntes, newCausale, newClieFat, newContattoRifClieFat, newIndirClieFat, newRifClieSped _
                 , newIndirClieSped, newContattoRifClieSPed, newValuta, ModalitaPagamento, ScontoPagamento, TipoScontoPagamento, RiferimentiFatture)
            ' The worker returns -1 on any failure. Any non-positive key is treated as a failure
            ' so that the header, rows and notes written so far are rolled back together.
            If newKFatt <= 0 Then
                Throw New Exception("er_CopiaFattura_" & kFattOri)
            End If
            '-----------------------------------------------

            DBdataTran.Commit()

            DBdata.Close()
            dbRead.Close()

            Return newKFatt
        Catch ex As Exception
            ' Only the write connection's transaction exists to roll back, because dbRead never
            ' had one.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()

            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
            If Not dbRead.State = ConnectionState.Closed Then dbRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds the copy in a fixed order. It loads the original header, validates the causale and
    ''' gets the exchange rate. It then creates the new header, resolves the billing and shipping
    ''' clients, and inserts each row with recalculated VAT code, commissions and accounts, followed
    ''' by that row's notes. After that it copies the header notes, sets the number counter, updates
    ''' the header and recalculates the VAT exemption. The header must exist first because rows and
    ''' notes need its key. Any failure is logged and -1 is returned with nothing rolled back, which
    ''' is left to the caller.
    ''' </summary>
    Public Function CopiaFattura(ByRef dbDataRead As Odbc.OdbcConnection, ByRef dbData As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal kFattOri As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal newCodIntes As String, ByVal newContattoRifIntes As Integer, ByVal newIndirIntes As Integer, ByVal newCausale As String, ByVal newClieFat As String, ByVal newContattoRifClieFat As Integer, ByVal newIndirClieFat As Integer, ByVal newRifClieSped As String, ByVal newIndirClieSped As Integer, ByVal newContattoRifClieSPed As Integer, ByVal newValuta As String, ByVal ModalitaPagamento As String, ByVal ScontoPagamento As Decimal, ByVal TipoScontoPagamento As FunzioniModalitaPagamento.tipoScontoPag, ByVal RiferimentiFatture As String) As Integer

        Try
            Dim ObjFunzioniPegasoWeb = New FunzioniPegasoWeb(Login)
            Dim objFunzioniAnagrafiche = New FunzioniAnagrafiche(Login)
            Dim ObjFunzioniListini = New FunzioniListini(Login)
            Dim ObjFunzioniElementi = New FunzioniElementi(Login)
            '------------------------------------------
            Dim objFattOri = RecuperaTestataFatturaVendita(dbDataRead, kFattOri)
            ' A non-positive key on the loaded header means the original invoice was not found.
            If objFattOri.Chiave <= 0 Then
                Throw New Exception("er_objFattOri_" & kFattOri)
            End If

            ' TipoCausale stays empty and is passed to CreaTestataFatturaVendita as an empty
            ' string.
            Dim TipoCausale = ""
            Dim ObjCausale = objFunzioniAnagrafiche.RecuperaCausaleVendita(dbDataRead, newCausale)
            ' Appending "" turns a Nothing code into an empty string, so a missing causale fails
            ' this check instead of causing a null reference.
            If (ObjCausale.Codice & "").Trim = "" Then
                Throw New Exception("er_ObjCausale_" & newCausale)
            End If
            Dim CodiceCausale = ObjCausale.Codice
            '------------------------------------------
            Dim CambioNew As Decimal = 1
            If Not Login.ValutaAzienda = newValuta Then
                Utility.CambioValuta(dbDataRead, Login.ValutaAzienda, newValuta, DataFattura, 1, CambioNew)
                If CambioNew = 0 Then
                    Throw New Exception("er_CambioCopiaFattura_" & NumeroFattura)
                End If
            End If
            '------------------------------------------
            '------------------------------------------
            'inserisco testata fattura
            Dim newKFatt = CreaTestataFatturaVendita(dbData, DBdataTran, dbDataRead, NumeroFattura, DataFattura, newCodIntes, newClieFat, newIndirClieFat, newRifClieSped, newIndirClieSped, CodiceCausale, ModalitaPagamento, newValuta, objFattOri.AspettoEsterioreDeiBeni1, objFattOri.AspettoEsterioreDeiBeni2, objFattOri.ModalitaConsegna, objFattOri.ModalitaSpedizione, objFattOri.Vettore, objFattOri.Vettore2, objFattOri.EsenzioneIva _
                , newContattoRifClieFat, newContattoRifClieSPed, objFattOri.BancaAppoggio, objFattOri.OrigineMerce, ScontoPagamento, TipoScontoPagamento, newContattoRifIntes _
                , newIndirIntes, TipoCausale, True, False, 0, False, objFattOri.RaggruppaRighe, objFattOri.Origine, RiferimentiFatture, objFattOri.NumeroDDTRiferimento, objFattOri.DataDDTRiferimento, _
                objFattOri.MotivazioneDoc, CambioNew, False, objFattOri.RifFattEle, objFattOri.FattDaEmettere, objFattOri.DataFattDaEmettere)
            ' A non-positive key means the header insert failed. Nothing else may be written
            ' without a valid header key.
            If newKFatt <= 0 Then
                Throw New Exception("ER_kNewFat")
            End If

            ' These fallbacks run after the header was created, so the header received the values
            ' as passed while rows use the resolved ones. For example, with newClieFat and
            ' newRifClieSped both empty and newCodIntes "C01", billing and shipping both become
            ' "C01".
            If newClieFat = "" Then newClieFat = newCodIntes
            If newRifClieSped = "" Then newRifClieSped = newClieFat

            Dim objClientefatt = ObjFunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, newClieFat, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If (objClientefatt.Codice & "").Trim = "" Then
                Throw New Exception("er_objClientefatt_" & newClieFat)
            End If

            ' When the codes match, the billing client object is reused and no second lookup is
            ' made. The shipping reference client is the one that drives commissions, area manager
            ' and account calculation.
            Dim ObjClieRifSped = objClientefatt
            If newClieFat <> newRifClieSped Then
                ObjClieRifSped = ObjFunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, newRifClieSped, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If (ObjClieRifSped.Codice & "").Trim = "" Then
                    Throw New Exception("er_objClieSped_" & newRifClieSped)
                End If
            End If
            ' The mega consortium comes from the billing client and is written on every new row. A
            ' Nothing result aborts the copy.
            Dim newMegaConsorzio = ObjFunzioniElementi.RecuperaMegaConsorzio(dbDataRead, objClientefatt)
            If newMegaConsorzio Is Nothing Then
                Throw New Exception("er_RecuperaMegaConsorzio_" & objClientefatt.Codice)
            End If

            'ripropongo le righe
            Dim lstRigheFattura = RecuperaRigheFatturaVendita(dbDataRead, kFattOri, "", True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "")
            Dim objRigaFattura As FunzioniFattureVendita.RigaFattura
            ' Starting commission values come from the shipping reference client's Capozona,
            ' Agente and Negozio, with quota parts starting at zero. Consortium and association
            ' come from the billing client, while the area manager comes from the shipping client.
            Dim newProdotto1 = "", newProdotto2 = "", objAssoggFis As FunzioniAnagrafiche.AssoggettamentoFiscale, newPercProvv1One = objClieRifSped.Capozona, newPercProvv2One = objClieRifSped.Agente, newPercProvv3One = objClieRifSped.Negozio
            Dim newQuoParteProvv1One As Integer = 0
            Dim newQuoParteProvv2One As Integer = 0
            Dim newQuoParteProvv3One As Decimal = 0
            Dim newCons = objClientefatt.Consorzio
            Dim newAss = objClientefatt.Associazione
            Dim newAM = objClieRifSped.AreaManager
            Dim newContoContab As String = "", newContoVend As String = "", newCodiceCont As String = ""
            Dim listaNote As System.Collections.ArrayList
            For Each objRigaFattura In lstRigheFattura

                ' The row's product code is passed as newProdotto1 only for product rows and as
                ' newProdotto2 only for service rows. Other row types pass both empty. The VAT
                ' subject is looked up again for the new billing client instead of copied, so
                ' changing the client can change a row's VAT code.
                newProdotto1 = ""
                If objRigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto AndAlso Not (objRigaFattura.Prodotto & "").Trim = "" Then newProdotto1 = objRigaFattura.Prodotto
                newProdotto2 = ""
                If objRigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizi AndAlso Not (objRigaFattura.Prodotto & "").Trim = "" Then newProdotto2 = objRigaFattura.Prodotto
                objAssoggFis = ObjFunzioniListini.RecuperaAssoggettamentoIva(dbDataRead, newClieFat, newProdotto1, newProdotto2, 0, objRigaFattura.Omaggio, FunzioniAnagrafiche.TipoCausale.Vendita)
                ' If a row has no VAT subject, the whole copy stops, reporting the original row's
                ' key.
                If (objAssoggFis.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaAssoggettamentoIva_" & objRigaFattura.Chiave)
                End If

                ' Commissions are recalculated for each row from the shipping reference client,
                ' using a fresh Scaglione and no transaction.
                If Not ObjFunzioniListini.CalcolaProvvigioni(dbDataRead, Nothing, New FunzioniListini.Scaglione, objClieRifSped, objClieRifSped.AttributiFinanziari, newPercProvv1One, newQuoParteProvv1One, newPercProvv2One, newQuoParteProvv2One, newPercProvv3One, newQuoParteProvv3One) Then
                    Throw New Exception("er_CalcolaProvvigioni")
                End If

                ' Reset before each row so codes from the previous row cannot carry over when
                ' CalcolaContiCont does not set them.
                newContoContab = ""
                newContoVend = ""
                newCodiceCont = ""
                ' Unlike most lookups here, this one uses the write connection and transaction.
                If Not ObjFunzioniPegasoWeb.CalcolaContiCont(dbData, DBdataTran, FunzioniAnagrafiche.TipoCausale.Vendita, objRigaFattura.TipoRiga, newCodiceCont, newContoContab, newContoVend, objRigaFattura.Prodotto, objRigaFattura.Magazzino, newCausale, False, False, (objClieRifSped.Codice & "").Trim) Then
                    Throw New Exception("er_CalcolaContiCont_InsRigaFAtturaCLassica")
                End If
                ' Copies quantities, prices, discounts, references, weight and packages from the
                ' original row. It replaces client, currency, VAT code, commissions, accounts,
                ' consortium data and exchange rate with the new values.
                Dim newKRowFatt = Me.InserisciRigaFatturaVendita(dbDataRead, dbData, DBdataTran, newKFatt, NumeroFattura, DataFattura, 0, 0, 0, 0 _
                    , ObjCausale.Codice, objRigaFattura.Magazzino, newCodIntes, newClieFat, newRifClieSped, newValuta, objRigaFattura.DataConsegnaRichiesta, objRigaFattura.TipoProdotto, objRigaFattura.TipoRiga, objRigaFattura.Prodotto _
                    , objRigaFattura.UnitaMisura, objRigaFattura.Quantita, objRigaFattura.Prezzo, objRigaFattura.Sconto1, objRigaFattura.Sconto2, objRigaFattura.Sconto3, objRigaFattura.Sconto4, objRigaFattura.Sconto5, objRigaFattura.Sconto6 _
                    , objRigaFattura.Sconto7, objRigaFattura.Sconto8, objRigaFattura.Sconto9, objRigaFattura.ScontoNC, objRigaFattura.Riferimenti, objRigaFattura.DataRiferimenti, objAssoggFis.Codice, objRigaFattura.Peso, objRigaFattura.Colli _
                    , newPercProvv1One, newQuoParteProvv1One, newPercProvv2One, newQuoParteProvv2One, newPercProvv3One, newQuoParteProvv3One, "", False _
                    , objRigaFattura.Promozione, objRigaFattura.DistintaBase, objRigaFattura.Coupon, objRigaFattura.Omaggio, False, False, False, False _
                    , False, False, objRigaFattura.DescrizioneProdotto, newCons, newAss, newAM, ScontoPagamento, TipoScontoPagamento, False, newContoContab _
                    , newContoVend, newCodiceCont, CambioNew, objRigaFattura.kkit, newMegaConsorzio, "", objRigaFattura.UMVendita, objRigaFattura.QuantitaVendita, objRigaFattura.PrezzoVendita _
                    , objRigaFattura.EsenteConai, objRigaFattura.MadeIn, objRigaFattura.OriPrefEu, 0, False)
                ' A non-positive key means the row insert failed. The original row key is logged
                ' because the new row has none.
                If newKRowFatt <= 0 Then
                    Throw New Exception("er_InserisciRigaFatturaVendita_" & objRigaFattura.Chiave)
                End If

                'quando ho le chiavi delle righe, Ripropongo eventuali note di riga da originale
                listaNote = RecuperaNoteRigaFattura(dbData, DBdataTran, objRigaFattura.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                Dim objNota As FunzioniCommenti.Nota
                For Each objNota In listaNote
                    If Not Me.InserisciNotaRigaFattura(dbData, DBdataTran, newKRowFatt, newKFatt, objNota.pa, objNota.CampiCodice("TIPONOTA"), objNota.CampiCodice("RIPORTASUFATTURA")) Then
                        Throw New Exception("er_InserisciNotaRigaFattura_" & objRigaFattura.Chiave)
                    End If
                Next
            Next

            'ripropongo le note di testata
            Dim listaNoteTast = RecuperaNoteTestataFatturaVendita(dbDataRead, objFattOri.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
            For Each objNota As FunzioniCommenti.Nota In listaNoteTast
                ' Boolean.Parse throws on a FATTURA field that is not a valid boolean text, and
                ' the exception aborts the whole copy. Each header note is re-created under the
                ' new invoice key and recorded with the current user.
                If Not Me.InserisciNotaTestataFatturaVendita(dbData, DBdataTran, newKFatt, objNota.pa, objNota.CampiCodice("POSIZIONE"), Boolean.Parse(objNota.CampiCodice("FATTURA")), (objNota.CampiCodice("ARGOMENTO") & "").trim, objNota.CampiCodice("DATASCADENZA"), objNota.CampiCodice("TIPONOTA"), objNota.CampiCodice("KNOTAORIGINE"), Login.Utente) Then
                    Throw New Exception("er_InserisciNotaTestataFatturaVendita_" & kFattOri)
                End If
            Next
            '-----------------------------------------------------------------------
            'NUMERAZIONE
            Dim objConf As ArrayList = ObjFunzioniPegasoWeb.recuperaConfNumDocDaCausale(dbDataRead, "FATVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CInt(ObjCausale.TipoCausale), ObjCausale.Codice).Values(0)
            If objConf.Count <= 0 Then
                Throw New Exception("er_recuperaConfNumDocDaCausale_FATVEN")
            End If

            ' The year is the first four digits of DataFattura as text, so the date integer must
            ' begin with a four-digit year. A value shorter than four digits makes Substring
            ' throw. The counter is set to NumeroFattura so the next automatic number follows it.
            If Not ObjFunzioniPegasoWeb.SettaContatoreNumeroDoc(dbData, DBdataTran, NumeroFattura, CInt(DataFattura.ToString.Substring(0, 4)), objConf) Then
                Throw New Exception("er_SettaContatoreNumeroDoc_" & kFattOri)
            End If
            '-----------------------------------------------------------------------
            If Not Me.AggiornaTestataFatturaVendita(dbData, DBdataTran, dbDataRead, newKFatt, True, "copiafattura", True, True, True, True) Then
                Throw New Exception("er_aggFatt_" & objFattOri.Chiave)
            End If
            'ma ricalcolo una ulteriore volta l'esenzione...
            If Not Me.RicalcolaEsenzioneIVAFatturaVendita(dbData, DBdataTran, newKFatt, "inserimento") Then
                Throw New Exception("er_RicalcolaEsenzioneIVAFatturaVendita_" & newKFatt)
            End If

            ' The new key is returned without committing. Committing is left to the caller.
            Return newKFatt
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' No rollback happens here. A caller that supplied the transaction must roll it back
            ' itself on -1.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for callers without a transaction. It passes Nothing as the transaction
    ''' to the full overload.
    ''' </summary>
    Public Function checkFatturazioneCentralizzata(ByRef dbData As Odbc.OdbcConnection, ByVal objIntestatario As FunzioniElementi.AnagraficaElementi, ByRef newObjIntestatario As FunzioniElementi.AnagraficaElementi) As Boolean
        Try
            Return Me.checkFatturazioneCentralizzata(dbData, Nothing, objIntestatario, newObjIntestatario)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Finds the client that should actually be billed. If the holder belongs to a consortium, that
    ''' consortium has a billing client, and the holder's financial attributes say invoicing is
    ''' centralized, the holder is replaced by the consortium's billing client, loaded with all
    ''' addresses. Otherwise newObjIntestatario is the original holder. The result comes back by
    ''' reference; the return value only reports success.
    ''' </summary>
    Public Function checkFatturazioneCentralizzata(ByRef dbData As Odbc.OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, ByVal objIntestatario As FunzioniElementi.AnagraficaElementi, ByRef newObjIntestatario As FunzioniElementi.AnagraficaElementi) As Boolean
        Try
            Dim ObjFunzioniElementi = New FunzioniElementi(Login)
            '------------------------------------------
            Dim newCodIntestatario As String = ""
            If Not (objIntestatario.Consorzio & "").Trim = "" Then
                ' A consortium code that finds no record is treated as an error rather than as no
                ' consortium.
                Dim objConsorzio = ObjFunzioniElementi.PrelevaAnagraficaElementi(dbData, dbDataTran, objIntestatario.Consorzio, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                If (objConsorzio.Codice & "").Trim = "" Then
                    Throw New Exception("er_objConsorzio_" & objIntestatario.Consorzio & "_" & objIntestatario.Codice)
                End If
                If Not (objConsorzio.ClienteFatturazione & "").Trim = "" Then
                    If objIntestatario.AttributiFinanziari.FattCentr = FunzioniElementi.FattCentralizzata.Centralizzata Then
                        newCodIntestatario = objConsorzio.ClienteFatturazione
                    End If
                End If
            End If
            ' The holder is replaced only by a different, non-empty code. If the consortium's
            ' billing client is the holder itself, the original object is kept and nothing is
            ' reloaded.
            If Not (newCodIntestatario & "").Trim = "" AndAlso Not newCodIntestatario = objIntestatario.Codice Then
                'is change...
                newObjIntestatario = ObjFunzioniElementi.PrelevaAnagraficaElementi(dbData, dbDataTran, newCodIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaTutti, False, True, True, False, False)
                If (newObjIntestatario.Codice & "").Trim = "" Then
                    Throw New Exception("er_newObjIntestatario_" & newCodIntestatario)
                End If
            Else
                'simply stay with original one...
                newObjIntestatario = objIntestatario
            End If
            ' Final guard that also catches an original holder with an empty code, so a caller
            ' never gets an empty holder together with True.
            If (newObjIntestatario.Codice & "").Trim = "" Then
                Throw New Exception("er_newObjIntestatario_" & newCodIntestatario & "_" & objIntestatario.Codice)
            End If

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
