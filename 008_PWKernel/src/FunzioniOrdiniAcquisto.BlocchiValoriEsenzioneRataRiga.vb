' Checks and edits purchase orders inside an ODBC connection and transaction supplied by the
' caller. ControllaBlocchi_Valori totals an order, or a supplier's in-transit rows, in company
' currency. It then files the supplier into the caller's blocking tables according to its minimum
' and maximum order value. The RicalcolaEsenzioneIVA overloads set the VAT exemption on the header
' or the VAT code on the rows, while copiaRigaOrdine and CreaRataRigaOrdine duplicate a row, the
' latter as dated installments. The overloads that take no connection open their own transaction,
' delegate to the overload that takes one, and commit or roll back on its Boolean result.
Option Strict Off
Option Explicit On

Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web
Imports System.Globalization
Imports PWPasswordManager.PasswordManager
Imports System.Runtime.InteropServices
Imports Siberix.ReportWriter

Partial Public Class FunzioniOrdiniAcquisto

#Region " Controlla Blocchi "

    ''' <summary>
    ''' HashControlli must hold a Hashtable under each of TipoBloccoMov.Bloccante, Avviso and
    ''' Bloccante_con_possibilita_di_variazione. Results are keyed "VA_" plus the element code.
    ''' PosizioneRighe chooses what is totalled: Transito sums in-transit rows, while Testata takes
    ''' the saved order total plus extra in-transit rows and PrezzoScontato. DataOrdine is used as
    ''' the exchange date only in the Transito branch.
    ''' </summary>
    Public Sub ControllaBlocchi_Valori(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable, ByVal PosizioneRighe As PosizioneRiga,
            ByVal Elemento As String, ByVal DataOrdine As Integer, ByVal ChiaveTestataOrdine As Integer, ByVal ListaChiaviRighe As String, ByVal PrezzoScontato As Decimal,
            ByVal AggiungiRigheTransito As String)

        Try

            Dim FunzPw As New FunzioniPegasoWeb(Login)
            ' The three tables are taken out by reference, so entries added below land in the
            ' caller's own objects; they are stored back under the same keys at the end.
            Dim HashBloccoContatti As Hashtable = CType(HashControlli.Item(TipoBloccoMov.Bloccante), Hashtable)
            Dim HashAvvisoContatti As Hashtable = CType(HashControlli.Item(TipoBloccoMov.Avviso), Hashtable)
            Dim HashValoriContatti As Hashtable = CType(HashControlli.Item(TipoBloccoMov.Bloccante_con_possibilita_di_variazione), Hashtable)

            Dim Result As New TelnoVan.TelnoVan.ResultBlk

            'Controllo il valore dell'ordine minimo
            Dim DatiOrdine As New TestataOrdineAcquisto
            ' With an order key the header is loaded first, so its total, currency and date are
            ' available, and an empty Elemento defaults to the order's supplier.
            If ChiaveTestataOrdine > 0 Then
                DatiOrdine = RecuperaTestataOrdineAcquisto(DBData, DBDataTran, ChiaveTestataOrdine)
                If DatiOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & ChiaveTestataOrdine)
                If Elemento = "" Then Elemento = DatiOrdine.Fornitore
            End If
            'Recupero l'elemento
            If Elemento <> "" Then
                ' An element already recorded in any of the three tables is skipped. Repeated
                ' calls for the same supplier therefore neither query it again nor try to add a
                ' duplicate key, which Hashtable.Add would reject.
                If Not HashBloccoContatti.ContainsKey("VA_" & Elemento) AndAlso Not HashValoriContatti.ContainsKey("VA_" & Elemento) AndAlso Not HashAvvisoContatti.ContainsKey("VA_" & Elemento) Then
                    Dim FunzEL As New PWKernel.FunzioniElementi(Login)
                    Dim DatoElemento As PWKernel.FunzioniElementi.AnagraficaElementi
                    DatoElemento = FunzEL.PrelevaAnagraficaElementi(DBData, DBDataTran, Elemento, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                    If DatoElemento.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Elemento)
                    Dim DatiFinanziari As PWKernel.FunzioniElementi.ParametriFinanziari
                    DatiFinanziari = DatoElemento.AttributiFinanziari
                    ' Limits of zero or less mean no limit, and when both are unset the element is
                    ' left out of every table. Otherwise Parametri carries the element code that
                    ' becomes the table key.
                    If Not (DatiFinanziari.ValMinOrd <= 0 AndAlso DatiFinanziari.ValMaxOrd <= 0) Then
                        Result.Parametri = Elemento
                        Result.Nota = ""
                        Result.Messaggi = ""

                        Dim TotaleOrdine As Decimal = 0D, PrezzoScontatoRigaTransito As Decimal, RicavoRigaTransitoInEuro As Decimal
                        ' In Transito, each row's discounted unit price is converted from the row
                        ' currency into company currency at DataOrdine when the two differ, then
                        ' multiplied by quantity. Example: a row already in company currency with
                        ' discounted price 12.50 and quantity 4 adds 50 to the total.
                        If PosizioneRighe = PosizioneRiga.Transito Then
                            Dim Righe As ArrayList
                            Righe = New ArrayList
                            ' Explicit row keys take precedence. Without them, every in-transit
                            ' row of this element and its element type is loaded.
                            If ListaChiaviRighe <> "" Then
                                Righe = RecuperaRigheOrdineAcquistoInTransitoDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                            Else
                                Righe = RecuperaRigheOrdineAcquistoInTransito(DBData, DBDataTran, DatoElemento.Tipo, Elemento, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, Nothing)
                            End If
                            Dim Tasso As Decimal
                            For Each Riga As RigaOrdineInTransito In Righe
                                PrezzoScontatoRigaTransito = CalcolaPrezzoScontatoRigaOrdineInTransito(Riga)
                                Dim PrezzoScontatoRiga As Decimal = CDec(PrezzoScontatoRigaTransito)
                                Tasso = 1
                                Dim TotaleRiga As Decimal = PrezzoScontatoRiga
                                If Login.ValutaAzienda <> Riga.Valuta Then
                                    TotaleRiga = Utility.CambioValuta(DBData, DBDataTran, Login.ValutaAzienda, Riga.Valuta, DataOrdine, CDbl(PrezzoScontatoRiga), Tasso)
                                End If
                                RicavoRigaTransitoInEuro = TotaleRiga * Riga.Quantita

                                TotaleOrdine += RicavoRigaTransitoInEuro
                            Next
                        ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                            ' In Testata, the stored order total is converted from the order
                            ' currency using the order date. With no order key the total stays
                            ' zero and only the additions below count.
                            If ChiaveTestataOrdine > 0 Then
                                Dim Tasso As Decimal = 1
                                Dim TotaleOrdineEuro As Decimal = CDec(DatiOrdine.TotaleOrdine)
                                If Login.ValutaAzienda <> DatiOrdine.Valuta Then
                                    TotaleOrdineEuro = Utility.CambioValuta(DBData, DBDataTran, Login.ValutaAzienda, DatiOrdine.Valuta, DatiOrdine.DataOrdine, DatiOrdine.TotaleOrdine, Tasso)
                                End If
                                TotaleOrdine = TotaleOrdineEuro
                            End If

                            ' Unlike the Transito branch, these extra rows are converted with the
                            ' order header's currency and date, not with each row's own Valuta.
                            If AggiungiRigheTransito <> "" Then
                                Dim Righe As ArrayList
                                Righe = RecuperaRigheOrdineAcquistoInTransitoDaChiaviRighe(DBData, DBDataTran, AggiungiRigheTransito, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                                Dim Tasso As Decimal
                                For Each Riga As RigaOrdineInTransito In Righe
                                    RicavoRigaTransitoInEuro = CalcolaPrezzoScontatoRigaOrdineInTransito(Riga)
                                    Dim PrezzoScontatoRiga As Decimal = CDec(RicavoRigaTransitoInEuro)
                                    Tasso = 1
                                    Dim TotaleRiga As Decimal = PrezzoScontatoRiga
                                    If Login.ValutaAzienda <> DatiOrdine.Valuta Then
                                        TotaleRiga = Utility.CambioValuta(DBData, DBDataTran, Login.ValutaAzienda, DatiOrdine.Valuta, DatiOrdine.DataOrdine, CDbl(PrezzoScontatoRiga), Tasso)
                                    End If
                                    RicavoRigaTransitoInEuro = TotaleRiga * Riga.Quantita

                                    TotaleOrdine += RicavoRigaTransitoInEuro
                                Next
                            End If
                            ' PrezzoScontato is added as given, with no currency conversion. It
                            ' has no effect in the Transito branch.
                            TotaleOrdine += PrezzoScontato

                        End If

                        ' Example: with ValMinOrd 500 and ValMaxOrd 0, a total of 420 fails the
                        ' minimum and goes to the variable-blocking table with ba_valoriord and
                        ' the supplier's NotaImp. With ValMaxOrd 1000 added, totals from 500 to
                        ' 1000 inclusive pass.
                        If (DatiFinanziari.ValMinOrd > 0 AndAlso TotaleOrdine < DatiFinanziari.ValMinOrd) OrElse (DatiFinanziari.ValMaxOrd > 0 AndAlso TotaleOrdine > DatiFinanziari.ValMaxOrd) Then
                            Result.Messaggi = "ba_valoriord"
                            Result.Nota = DatiFinanziari.NotaImp
                            HashValoriContatti.Add("VA_" & Result.Parametri, Result.Clone)
                        Else
                            ' A passing element is still recorded, in the blocking table with
                            ' empty Messaggi and Nota, so the guard above skips it on later calls
                            ' with the same tables.
                            HashBloccoContatti.Add("VA_" & Result.Parametri, Result.Clone)
                        End If
                    End If
                End If
            End If

            HashControlli(TipoBloccoMov.Bloccante) = HashBloccoContatti
            HashControlli(TipoBloccoMov.Bloccante_con_possibilita_di_variazione) = HashValoriContatti
            HashControlli(TipoBloccoMov.Avviso) = HashAvvisoContatti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Because HashControlli is ByRef, any failure replaces the caller's table with one
            ' holding only an errore entry. That entry is a list with a single er_controllablocchi
            ' result, and every result gathered earlier is dropped.
            HashControlli = New Hashtable
            Dim result As New TelnoVan.TelnoVan.ResultBlk
            result.Messaggi = "er_controllablocchi"
            Dim Lista As New ArrayList
            Lista.Add(result)
            HashControlli(TipoBloccoMov.errore) = Lista
        End Try
    End Sub

#End Region

#Region " Imposta Esenzione IVA "
    ''' <summary>
    ''' Takes the first declaration returned for the order's supplier, date, total and causale in
    ''' purchase mode, and saves its code as the header exemption, rewriting every other header
    ''' field with its current value. When no declaration exists, or the header's EsenzioneIVA is
    ''' negative, nothing is written and True is still returned. False follows only a logged
    ''' exception, and there is no rollback here.
    ''' </summary>
    Public Function RicalcolaEsenzioneIVA(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            Dim FunzElement As New FunzioniElementi(Login)
            Dim TestataOrdine As TestataOrdineAcquisto = RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
            Dim KEsenzione As Integer = 0
            Dim ListaEsenzioni As ArrayList = FunzElement.RecuperaDichiarazioniEsenzioniDisponibili(DBdata, DBdataTran, TestataOrdine.Fornitore, TestataOrdine.DataOrdine, CDec(TestataOrdine.TotaleOrdine), TestataOrdine.Causale, FunzioniAnagrafiche.TipoCausale.Acquisto)
            ' Only the first item matters, since the loop exits after reading it. An empty list
            ' leaves KEsenzione at zero.
            For Each Dich As FunzioniElementi.DichiarazioneEsenzione In ListaEsenzioni
                KEsenzione = Dich.Codice
                Exit For
            Next
            If KEsenzione > 0 AndAlso TestataOrdine.EsenzioneIVA >= 0 Then
                If Not ModificaTestataOrdineAcquisto(DBdata, DBdataTran, TestataOrdine.Chiave, TestataOrdine.NumeroOrdine, TestataOrdine.DataOrdine, TestataOrdine.Causale, TestataOrdine.ModalitaConsegna, TestataOrdine.ModalitaSpedizione, TestataOrdine.ModalitaPagamento, TestataOrdine.Vettore, TestataOrdine.Vettore2, TestataOrdine.IndirizzoPartenza, TestataOrdine.IndirizzoAltElementoAssociato, TestataOrdine.IndirizzoAltIndirizzoAssociato, TestataOrdine.Valuta, TestataOrdine.Banca, TestataOrdine.DataConsegnaRichiesta, TestataOrdine.DataConsegnaConfermata, TestataOrdine.ContattoRifFornitore, TestataOrdine.ContattoRiFSpedizione, TestataOrdine.Imballi, KEsenzione, TestataOrdine.Riferimenti, TestataOrdine.Magazzino, TestataOrdine.Ricorsivo, TestataOrdine.ContrattoRiferimento, TestataOrdine.DataDecorrenzaPagamento) Then Throw New Exception("er_ModificaTestataOrdineAcquisto_" & TestataOrdine.Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' An EsenzioneIVA above zero sets every row of the order to the declaration's VAT code in a
    ''' single update. Zero or less recomputes the code of each product, service and transport row
    ''' from the price-list rules. Either way the header is then refreshed through
    ''' AggiornaTestataOrdineAcquisto. Failures are logged and return False, and rolling back is
    ''' left to the owner of the transaction.
    ''' </summary>
    Public Function RicalcolaEsenzioneIVA(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal EsenzioneIVA As Integer) As Boolean
        Try
            Dim FunzElement As New FunzioniElementi(Login)
            Dim FunzListini As New FunzioniListini(Login)
            If EsenzioneIVA > 0 Then
                Dim DatiEsenzione As FunzioniElementi.DichiarazioneEsenzione = FunzElement.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, EsenzioneIVA)
                If DatiEsenzione.Codice <= 0 Then Throw New Exception("ER_PrelevaDichiarazioneEsenzione_" & EsenzioneIVA)
                Dim Sql As String
                Sql = "UPDATE dt_ordacq_rows"
                Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
                Sql = Sql & " PWUTENTE=?,"
                Sql = Sql & " PWPROGRAMMA=?,"
                Sql = Sql & " CODICEIVA=?"
                Sql = Sql & " WHERE CHIAVEORDINE=" & ChiaveOrdine
                Dim CmdRighe As New OdbcCommand(Sql, DBdata, DBdataTran)
                CmdRighe.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
                CmdRighe.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                CmdRighe.Parameters.AddWithValue("@CODICEIVA", Trim(DatiEsenzione.AssoggettamentoFiscale))
                Dim Result As Integer = CmdRighe.ExecuteNonQuery()
                ' ExecuteNonQuery returns the number of affected rows, so an order with no rows
                ' (zero) is accepted here. The per-row update below, by contrast, demands exactly
                ' one.
                If Result < 0 Then Throw New Exception("er_RicalcolaEsenzioneIVA_" & ChiaveOrdine)
            Else
                'Recupero le righe di prodotto senza sconto in fattura e quelle di trasporto per cui faccio il controllo dell'iva
                Dim TipoRigaDaRecuperare As String = TipoRigaCicloAttivo.RigaMerceNonSconto & "," & TipoRigaCicloAttivo.RigaMerceSconto & "," & TipoRigaCicloAttivo.RigaServizio & "," & TipoRigaCicloAttivo.RigaTrasporto
                Dim RigheOrdine As ArrayList = RecuperaRigheOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, TipoRigaDaRecuperare)
                For Each Riga As RigaOrdineAcquisto In RigheOrdine
                    Dim DatiIva As New FunzioniAnagrafiche.AssoggettamentoFiscale
                    Dim Prodotto As String = ""
                    Dim Servizio As String = ""
                    ' Non-discount merchandise rows look up VAT by product and service rows by
                    ' service. Discount merchandise and transport rows pass both as empty, leaving
                    ' the choice to RecuperaAssoggettamentoIva from the supplier and exemption.
                    Select Case Riga.TipoRiga
                        Case TipoRigaCicloAttivo.RigaMerceNonSconto
                            Prodotto = Riga.Prodotto
                        Case TipoRigaCicloAttivo.RigaServizio
                            Servizio = Riga.Prodotto
                    End Select
                    DatiIva = FunzListini.RecuperaAssoggettamentoIva(DBdata, DBdataTran, Riga.Fornitore, Prodotto, Servizio, EsenzioneIVA, False, FunzioniAnagrafiche.TipoCausale.Acquisto)
                    Dim CodiceIva As String = Trim(DatiIva.Codice)
                    ' A row without a resolvable VAT code stops the whole recalculation. Rows
                    ' already updated remain pending in the caller's transaction.
                    If CodiceIva = "" Then Throw New Exception("er_NO_IVA")

                    Dim Sql As String
                    Sql = "UPDATE dt_ordacq_rows"
                    Sql = Sql & " SET PWDATA=CURRENT_TIMESTAMP,"
                    Sql = Sql & " PWUTENTE=?,"
                    Sql = Sql & " PWPROGRAMMA=?,"
                    Sql = Sql & " CODICEIVA=?"
                    Sql = Sql & " WHERE CHIAVE=" & Riga.Chiave
                    Dim CmdRighe As New OdbcCommand(Sql, DBdata, DBdataTran)
                    CmdRighe.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
                    CmdRighe.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                    CmdRighe.Parameters.AddWithValue("@CODICEIVA", CodiceIva)
                    Dim Result As Integer = CmdRighe.ExecuteNonQuery()
                    CmdRighe.Dispose()
                    ' Each row key must match exactly one record; zero or several matches abort
                    ' the loop.
                    If Result <> 1 Then Throw New Exception("er_RicalcolaEsenzioneIVA_Riga_" & Riga.Chiave)
                Next
            End If

            If Not AggiornaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, False, False) Then Throw New Exception("er_AggiornaTestataOrdineAcquisto_" & ChiaveOrdine)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Copia righe ordine acquisto Partial "
    ''' <summary>
    ''' Copies one purchase-order row in its own transaction on the company database. A False from
    ''' the inner overload is turned into an exception so the transaction rolls back. Finally closes
    ''' the connection whatever the outcome.
    ''' </summary>
    Public Function copiaRigaOrdine(ByVal kRigaOri As Integer) As Boolean
        Dim DBDataLabel As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBDataLabel.ConnectionString = Login.DBAziendaString
            DBDataLabel.Open()
            DBDataTran = DBDataLabel.BeginTransaction

            If Not copiaRigaOrdine(DBDataLabel, DBDataTran, kRigaOri) Then Throw New Exception("er_copiaRigaOfferta_" & kRigaOri)
            DBDataTran.Commit()
            DBDataLabel.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDataLabel.State <> ConnectionState.Closed Then DBDataLabel.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the source row together with its notes and inserts a new row into the same order,
    ''' carrying over product, quantity, price, discounts, dates, references, VAT and cost fields.
    ''' Each note is then copied onto the new row.
    ''' </summary>
    Public Function copiaRigaOrdine(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal kRigaOri As Integer) As Boolean
        Try
            Dim rigaDaCopiare As RigaOrdineAcquisto

            rigaDaCopiare = RecuperaRigaOrdineAcquisto(dbData, dbDataTran, kRigaOri, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            If rigaDaCopiare.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOffertaVendita_" & kRigaOri)

            Dim risultatoInserimento As Integer

            ' The note text passed to the insert is empty. Notes are added separately below, each
            ' keeping its TIPONOTA and RIPORTASUORDINE values from CampiCodice.
            risultatoInserimento = InserisciRigaOrdineAcquisto(dbData, dbDataTran, rigaDaCopiare.ChiaveOrdine, rigaDaCopiare.DataConsegnaRichiesta, rigaDaCopiare.DataConsegnaConfermata, rigaDaCopiare.DataCreazioneRiga,
                                               rigaDaCopiare.Prodotto, rigaDaCopiare.UnitaMisura, rigaDaCopiare.Quantita, rigaDaCopiare.Prezzo, rigaDaCopiare.Sconto1, rigaDaCopiare.Sconto2,
                                               rigaDaCopiare.Sconto3, rigaDaCopiare.Sconto4, rigaDaCopiare.Sconto5, rigaDaCopiare.Sconto6, rigaDaCopiare.Sconto7, rigaDaCopiare.Sconto8,
                                               rigaDaCopiare.Sconto9, rigaDaCopiare.ConfermaPrz, rigaDaCopiare.Riferimenti, rigaDaCopiare.DataRiferimenti, rigaDaCopiare.CodiceCommessa, rigaDaCopiare.CreaComponenteInCommessa,
                                               rigaDaCopiare.VoceDiCosto, rigaDaCopiare.LineaProduzione, "", TipoNotaRigaOrdineAcquisto.Utente, False, True, False, True, False, rigaDaCopiare.ChiaveOrdPrgOri, rigaDaCopiare.ChiaveRigaPrgOri,
                                               rigaDaCopiare.DescProdotto, rigaDaCopiare.TipoRiga, rigaDaCopiare.Magazzino, rigaDaCopiare.CodiceIVA, rigaDaCopiare.CentroDiCosto, rigaDaCopiare.KKit)

            ' The insert returns the key of the new row, so zero or less is treated as failure.
            ' That key is also the row the notes are attached to.
            If Not risultatoInserimento > 0 Then Throw New Exception("er_inserisciriga")
            'Copio le note
            For Each Testo As FunzioniCommenti.Nota In rigaDaCopiare.ListaNote
                If Not InserisciNotaRigaOrdine(dbData, dbDataTran, risultatoInserimento, rigaDaCopiare.ChiaveOrdine, Testo.pa,
                                                    CType(Testo.CampiCodice("TIPONOTA"), TipoNotaRigaOrdineAcquisto),
                                                    CType(Testo.CampiCodice("RIPORTASUORDINE"), Boolean), False) Then Throw New Exception("er_InserisciNotaRigaOrdine_" & Testo.Chiave)
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function


#End Region

#Region "Crea rata riga"

    ''' <summary>
    ''' Follows the same transaction pattern as copiaRigaOrdine: it opens its own connection,
    ''' commits only when the inner overload returns True, and otherwise rolls back.
    ''' </summary>
    Public Function CreaRataRigaOrdine(ByVal kRigaOri As Integer, ByVal PeriodoRate As Periodo, ByVal NumeroRate As Integer, ByVal Suddividi As Boolean) As Boolean
        Dim DBDataLabel As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBDataLabel.ConnectionString = Login.DBAziendaString
            DBDataLabel.Open()
            DBDataTran = DBDataLabel.BeginTransaction

            If Not CreaRataRigaOrdine(DBDataLabel, DBDataTran, kRigaOri, PeriodoRate, NumeroRate, Suddividi) Then Throw New Exception("er_CreaRataRigaOrdine_" & kRigaOri)
            DBDataTran.Commit()
            DBDataLabel.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDataLabel.State <> ConnectionState.Closed Then DBDataLabel.Close()
        End Try

    End Function

    ''' <summary>
    ''' Turns one row into NumeroRate installments. The original row stays as the first, and
    ''' NumeroRate - 1 copies are inserted with delivery dates shifted by whole periods. With
    ''' Suddividi the price is split and the original row is saved with its share; without it each
    ''' copy carries the full price. A NumeroRate of 1 or less inserts nothing, and with Suddividi a
    ''' NumeroRate of zero fails on the division.
    ''' </summary>
    Public Function CreaRataRigaOrdine(ByRef dbData As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal kRigaOri As Integer,
                                       ByVal PeriodoRate As TelnoVan.TelnoVan.Periodo,
                                       ByVal NumeroRate As Integer, ByVal Suddividi As Boolean) As Boolean
        Try
            Dim FunzProdotti As New FunzioniProdotti(Login)
            Dim RigaOrdine As RigaOrdineAcquisto
            RigaOrdine = RecuperaRigaOrdineAcquisto(dbData, dbDataTran, kRigaOri, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOffertaVendita_" & kRigaOri)

            Dim PrezzoUnitario As Decimal
            If Suddividi Then

                ' The share is floored to six decimals and the last copy absorbs the remainder.
                ' Example: a price of 100 over 3 gives 33.333333 for the original row and the
                ' second installment, and 100 - 66.666666 = 33.333334 for the third, summing back
                ' to 100.
                PrezzoUnitario = CDec(Math.Floor(CDbl(RigaOrdine.Prezzo / CDec(NumeroRate)) * 1000000.0) / 1000000.0)
                If Not ModificaRigaOrdineAcquisto(dbData, dbDataTran, RigaOrdine.Chiave, RigaOrdine.DataConsegnaRichiesta,
                         RigaOrdine.DataConsegnaConfermata, RigaOrdine.Magazzino, RigaOrdine.Quantita, RigaOrdine.UnitaMisura, PrezzoUnitario, RigaOrdine.Sconto1, RigaOrdine.Sconto2,
                         RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5, RigaOrdine.Sconto6, RigaOrdine.Sconto7, RigaOrdine.Sconto8, RigaOrdine.Sconto9, RigaOrdine.ConfermaPrz, RigaOrdine.Riferimenti, RigaOrdine.DataRiferimenti, True, New Hashtable,
                         RigaOrdine.DescProdotto, RigaOrdine.VoceDiCosto, RigaOrdine.CodiceIVA, RigaOrdine.CentroDiCosto, RigaOrdine.KKit) Then
                    Throw New Exception("er_ModificaRigaOrdineAcquisto " & RigaOrdine.Chiave)
                End If
            Else
                PrezzoUnitario = RigaOrdine.Prezzo
            End If

            ' Running sum of the price already assigned, starting with the original row's share.
            ' It is read before being increased, so at the last copy it holds every earlier share.
            Dim TotalePrezzoConImponibileSuddiviso As Decimal = PrezzoUnitario
            For Giro As Integer = 1 To NumeroRate - 1
                Dim DataConsegnaRichiesta As Date
                ' The base date is re-parsed on each pass from the original row's yyyyMMdd
                ' integer. Copy N is therefore offset N periods from the original date, not from
                ' the previous copy, so AddMonths' clamping to a month's last day never
                ' accumulates.
                Date.TryParseExact(CStr(RigaOrdine.DataConsegnaRichiesta), "yyyyMMdd", New DateTimeFormatInfo, DateTimeStyles.None, DataConsegnaRichiesta)
                Select Case PeriodoRate
                    Case TelnoVan.TelnoVan.Periodo.Mensile
                        DataConsegnaRichiesta = DataConsegnaRichiesta.AddMonths(1 * Giro)
                    Case TelnoVan.TelnoVan.Periodo.Bimestrale
                        DataConsegnaRichiesta = DataConsegnaRichiesta.AddMonths(2 * Giro)
                    Case TelnoVan.TelnoVan.Periodo.Trimestrale
                        DataConsegnaRichiesta = DataConsegnaRichiesta.AddMonths(3 * Giro)
                    Case TelnoVan.TelnoVan.Periodo.Semestrale
                        DataConsegnaRichiesta = DataConsegnaRichiesta.AddMonths(6 * Giro)
                    Case TelnoVan.TelnoVan.Periodo.Annuale
                        DataConsegnaRichiesta = DataConsegnaRichiesta.AddYears(1 * Giro)
                    Case TelnoVan.TelnoVan.Periodo.Giornaliera
                    Case TelnoVan.TelnoVan.Periodo.Settimanale
                End Select
                ' The date is turned back into the yyyyMMdd integer form used by the row fields.
                ' The confirmed delivery date of each copy is passed as zero.
                Dim xDataConsegna As Integer = CInt(DataConsegnaRichiesta.ToString("yyyyMMdd"))
                Dim PrezzoUnitarioRate As Decimal = PrezzoUnitario
                ' Only the last copy is adjusted, and only when splitting; earlier copies keep the
                ' floored share.
                If Suddividi AndAlso Giro = NumeroRate - 1 Then
                    PrezzoUnitarioRate = RigaOrdine.Prezzo - TotalePrezzoConImponibileSuddiviso
                End If
                TotalePrezzoConImponibileSuddiviso += PrezzoUnitario
                Dim risultatoInserimento As Integer
                risultatoInserimento =
                    InserisciRigaOrdineAcquisto(
                        dbData, dbDataTran, RigaOrdine.ChiaveOrdine, xDataConsegna, 0, RigaOrdine.DataCreazioneRiga,
                        RigaOrdine.Prodotto, RigaOrdine.UnitaMisura, RigaOrdine.Quantita, PrezzoUnitarioRate, RigaOrdine.Sconto1, RigaOrdine.Sconto2,
                        RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5, RigaOrdine.Sconto6, RigaOrdine.Sconto7, RigaOrdine.Sconto8,
                        RigaOrdine.Sconto9, RigaOrdine.ConfermaPrz, RigaOrdine.Riferimenti, RigaOrdine.DataRiferimenti, RigaOrdine.CodiceCommessa, RigaOrdine.CreaComponenteInCommessa,
                        RigaOrdine.VoceDiCosto, RigaOrdine.LineaProduzione, "", TipoNotaRigaOrdineAcquisto.Utente, False, True, False, True, False, RigaOrdine.ChiaveOrdPrgOri,
                        RigaOrdine.ChiaveRigaPrgOri, RigaOrdine.DescProdotto, RigaOrdine.TipoRiga, RigaOrdine.Magazzino, RigaOrdine.CodiceIVA, RigaOrdine.CentroDiCosto, RigaOrdine.KKit)

                ' A zero or negative key means the insert failed. Otherwise the new key receives
                ' the original's notes, exactly as in copiaRigaOrdine.
                If Not risultatoInserimento > 0 Then Throw New Exception("er_inserisciriga")

                'Copio le note
                For Each Testo As FunzioniCommenti.Nota In RigaOrdine.ListaNote
                    If Not InserisciNotaRigaOrdine(dbData, dbDataTran, risultatoInserimento, RigaOrdine.ChiaveOrdine, Testo.pa,
                                                        CType(Testo.CampiCodice("TIPONOTA"), TipoNotaRigaOrdineAcquisto),
                                                        CType(Testo.CampiCodice("RIPORTASUORDINE"), Boolean), False) Then Throw New Exception("er_InserisciNotaRigaOrdine_" & Testo.Chiave)
                Next
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

#End Region

#Region "Ricalcola rate riga"

    ''' <summary>
    ''' Builds a RateoRiscontoOrdAcq from the record at the enumerator's current position, so the
    ''' caller must already have called MoveNext. Columns are read by name through late binding,
    ''' which Option Strict Off allows. A missing column or an incompatible value is logged and
    ''' yields Nothing, which callers must check for.
    ''' </summary>
    Private Function RiempiStrutturaRateoRiscontoOrdAcq(ByVal RigheDati As IEnumerator) As RateoRiscontoOrdAcq
        Try
            Dim RateoRisconto As New RateoRiscontoOrdAcq
            With RateoRisconto
                .Chiave = RigheDati.Current("CHIAVE")
                .KOrdine = RigheDati.Current("KORDINE")
                .Tipo = RigheDati.Current("TIPO")
                .DataIniComp = RigheDati.Current("DATAINICOMP")
                .DataFineComp = RigheDati.Current("DATAFINECOMP")
                .Valuta = RigheDati.Current("VALUTA")
                .Importo = RigheDati.Current("IMPORTO")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
            End With
            Return RateoRisconto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region
End Class
