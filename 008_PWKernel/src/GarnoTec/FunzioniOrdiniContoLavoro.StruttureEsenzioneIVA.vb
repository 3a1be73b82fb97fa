' Declares the data shapes for subcontract work orders (header, rows, rows in transit,
' attachments, packaging, per-row component lists, row references) and for subcontractor pick
' lists, plus one routine that rewrites the VAT code on an order's rows when the order's VAT
' exemption changes. RicalcolaEsenzioneIVA works inside the caller's ODBC connection and
' transaction. With a positive exemption key it loads the exemption declaration and writes that
' declaration's fiscal code to every row of the order in one UPDATE. Otherwise it reloads the
' rows, asks the price-list functions for each row's VAT treatment and updates the rows one at a
' time. In both cases it then refreshes the header through AggiornaTestataOrdineContoLavoro, and
' any failure is logged and returned as False, with commit or rollback left to the caller.
Imports PWKernel
Imports System.Data.Odbc
Imports System.Math
Imports System.Web

Namespace Global.PWKernel
Partial Public Class FunzioniOrdiniContoLavoro

#Region " Ordine conto lavoro"

    Public Enum PosizioneRiga
        Transito = 0
        Testata = 1
    End Enum

    ''' <summary>
    ''' Values start at 1, so a field of this type left at its default of 0 matches none of the
    ''' named members.
    ''' </summary>
    Public Enum TipoNotaRigaOrdineContoLavoro
        Utente = 1
        Automatica1 = 2
        Automatica2 = 3
        Automatica3 = 4
        RiportataDalProdotto = 5
    End Enum

    ''' <summary>
    ''' A field of this type that is never assigned reads as Lavorazione, because that member is 0.
    ''' </summary>
    Public Enum TipoOrdineContoLavoroAAA
        Lavorazione = 0
        Montaggio = 1
        Manutenzione = 2
    End Enum

    ''' <summary>
    ''' Nessuno is an alias with the same value 0 as NonIniziata, so comparisons cannot tell the two
    ''' apart and a field left at its default matches both.
    ''' </summary>
    Public Enum AvanzamentoOrdineContoLavoro
        NonIniziata = 0
        Parziale = 1
        Completata = 2
        RigheInTransito = 3
        Nessuno = NonIniziata
    End Enum

    ''' <summary>
    ''' Header of a subcontract order; as a structure it is copied on every assignment, so changing
    ''' a copy does not change the original.
    ''' </summary>
    Public Structure TestataOrdineContoLavoro
        Dim Chiave As Integer
        Dim NumeroOrdine As String
        Dim DataOrdine As Integer
        Dim TipoOrdine As TipoOrdineContoLavoroAAA
        Dim Fornitore As String
        Dim Causale As String
        Dim Valuta As String
        Dim ModalitaConsegna As String
        Dim ModalitaSpedizione As String
        Dim ModalitaPagamento As String
        Dim Vettore As String
        Dim Vettore2 As String
        Dim IndirizzoPartenza As String
        Dim IndirizzoAltElementoAssociato As String
        Dim IndirizzoAltIndirizzoAssociato As Integer
        Dim DataCreazione As Integer
        Dim Riferimenti As String
        Dim OpzioneIBAN As Boolean
        Dim Banca As String
        Dim FaseLavorazione As String
        Dim Magazzino As String
        Dim AvanzamentoBollettazione As AvanzamentoOrdineContoLavoro
        Dim AvanzamentoFatturazione As AvanzamentoOrdineContoLavoro
        Dim Stampato As FunzioniDocumentale.StatoStampaDocumento
        Dim Inviato As FunzioniDocumentale.StatoInvioDocumento
        Dim DataConsegnaRichiesta As Integer
        Dim DataConsegnaConfermata As Integer
        Dim DataConsegnaReale As Integer
        Dim TotaleOrdine As Double
        Dim TotaleFatturato As Double
        Dim TotaleBollettato As Double
        Dim TotaleAcconto As Double
        Dim ChiaviDDTTrasportoCollegate As String
        Dim AvanzamentoTrasporto As AvanzamentoOrdineContoLavoro
        Dim TotaleAMagazzino As Double
        Dim ContattoRifFornitore As Integer
        Dim ContattoRiFSpedizione As Integer
        Dim Revisione As Integer
        Dim PreparatoUser As String
        Dim PreparatoData As Integer
        Dim ApprovatoUser As String
        Dim ApprovatoData As Integer
        Dim Imballi As String
        Dim EsenzioneIVA As Integer
        Dim UserCreazione As String
        Dim ContrattoRiferimento As Integer
        Dim StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc
        Dim DataDecorrenzaPagamento As Integer
    End Structure

    ''' <summary>
    ''' One order row; RicalcolaEsenzioneIVA reads only Chiave, TipoRiga, Prodotto and Fornitore
    ''' from it. DistinteRiga and ListaNote are ArrayList references, so copying the structure
    ''' copies only the references and both copies share the same lists.
    ''' </summary>
    Public Structure RigaOrdineContoLavoro
        Dim Chiave As Integer
        Dim ChiaveOrdine As Integer
        Dim NumeroOrdine As String
        Dim DataOrdine As Integer
        Dim RigaOrdine As Integer
        Dim Fornitore As String
        Dim Causale As String
        Dim DataConsegnaRichiesta As Integer
        Dim DataConsegnaConfermata As Integer
        Dim DataCreazioneRiga As Integer
        Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo
        Dim Prodotto As String
        Dim Magazzino As String
        Dim UnitaMisura As String
        Dim Quantita As Decimal
        Dim Valuta As String
        Dim Prezzo As Decimal
        Dim Sconto1 As Decimal
        Dim Sconto2 As Decimal
        Dim Sconto3 As Decimal
        Dim Sconto4 As Decimal
        Dim Sconto5 As Decimal
        Dim Sconto6 As Decimal
        Dim Sconto7 As Decimal
        Dim Sconto8 As Decimal
        Dim Sconto9 As Decimal
        Dim ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo
        Dim Riferimenti As String
        Dim DataRiferimenti As Integer
        Dim AvanzamentoBollettazione As AvanzamentoOrdineContoLavoro
        Dim ValoreBollettato As Double
        Dim DataArrivoEffettivo As Integer
        Dim QuantitaRicevuta As Double
        Dim AvanzamentoFatturazione As AvanzamentoOrdineContoLavoro
        Dim ValoreFatturato As Double
        Dim QuantitaEvasa As Double
        Dim CodiceCommessa As String
        Dim CreaComponenteInCommessa As Boolean
        Dim VoceDiCosto As String
        Dim FaseLavorazione As String
        Dim LineaProduzione As String
        Dim SaldaRigaOrdine As Boolean
        Dim ChiaveOrdineProduzione As Integer
        Dim ChiaveFaseProduzione As Integer
        ''' <summary>
        ''' In a newly declared structure this is Nothing until it is assigned, so code that reads
        ''' it must check for Nothing first.
        ''' </summary>
        Dim DistinteRiga As ArrayList
        Dim ListaNote As ArrayList
        Dim TipoOrdine As TipoOrdineContoLavoroAAA
        Dim DataAppr As Integer
        ' variabili valorizzate ad-hoc
        Dim DescProdotto As String
        Dim ChiaveOrdPrgOri As Integer
        Dim ChiaveRigaPrgOri As Integer
        Dim AvanQtaConfPrg As Decimal
        Dim CodiceIVA As String
        Dim Priorita As FunzioniAnagrafiche.Priorita
        Dim DataFattibileDal As Integer
        Dim CentroDiCosto As String
        Dim TempoPrevisto As Decimal
        ' --------------------------------------
        Dim PrezzoScontato As Decimal
        Dim PrezzoScontatoVa As Decimal
    End Structure

    ''' <summary>
    ''' Row shape for order rows in transit; its ListaNote is a shared reference just as in
    ''' RigaOrdineContoLavoro.
    ''' </summary>
    Public Structure RigaOrdineInTransito

        Dim Chiave As Integer
        Dim CodiceFornitore As String
        Dim DataConsegnaRichiesta As Integer
        Dim DataConsegnaConfermata As Integer
        Dim DataCreazioneRiga As Integer
        Dim Prodotto As String
        Dim UnitaMisura As String
        Dim Quantita As Decimal
        Dim Prezzo As Decimal
        Dim Sconto1 As Decimal
        Dim Sconto2 As Decimal
        Dim Sconto3 As Decimal
        Dim Sconto4 As Decimal
        Dim Sconto5 As Decimal
        Dim Sconto6 As Decimal
        Dim Sconto7 As Decimal
        Dim Sconto8 As Decimal
        Dim Sconto9 As Decimal
        Dim ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo
        Dim Valuta As String
        Dim Riferimenti As String
        Dim DataRiferimenti As Integer
        Dim CodiceCommessa As String
        Dim CreaComponenteInCommessa As Boolean
        Dim VoceDiCosto As String
        Dim ChiaveStazione As Integer
        Dim LineaProduzione As String
        Dim ChiaveOrdineProduzione As Integer
        Dim ChiaveFaseProduzione As Integer
        Dim ListaNote As ArrayList
        Dim FaseLavorazione As String

        Dim DescProdotto As String
        Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo
        Dim Magazzino As String
        Dim MagazzinoImpegnoComponenti As String
        Dim ChiaveRigaDDTTriangolazione As String
        Dim CodiceIVA As String
        Dim CentroDiCosto As String
    End Structure

    Public Structure AllegatoOrdine
        Dim Chiave As Integer
        Dim ChiaveOridne As Integer
        Dim CodiceDocumento As Integer
        Dim Descrizione As String
        Dim TipoDocumento As String
    End Structure

    ''' <summary>
    ''' Packaging entry tied to an order and to one of its rows through the ChiaveOrdine and
    ''' ChiaveRigaOrdine keys.
    ''' </summary>
    Public Structure ImballoRigaOrdine
        Dim Chiave As Integer
        Dim ChiaveRigaOrdine As Integer
        Dim ChiaveOrdine As Integer
        Dim ChiaveImballo As Integer
        Dim CodiceGruppoImballi As String
        Dim CodiceComponente As String
        Dim QuantitaImballi As Decimal
        Dim CapacitaImballo As Decimal
        Dim QuantitaAssegnata As Decimal
        Dim ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi
        Dim MultiploArrotondamento As Integer
        Dim TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi
    End Structure

    ''' <summary>
    ''' Component line of an order row; the quantity fields are Double, while Coefficiente is
    ''' Decimal.
    ''' </summary>
    Public Structure DistintaRigaOrdineContoLavoro
        Dim Chiave As Integer
        Dim ChiaveOrdine As Integer
        Dim ChiaveRigaOrdine As Integer
        Dim Prodotto As String
        Dim sequenza As Integer
        Dim Coefficiente As Decimal
        Dim UnitaMisura As String
        Dim Magazzino As String
        Dim QuantitaNecessaria As Double
        Dim QuantitaInviata As Double
        Dim QuantitaUtilizzata As Double
        Dim QuantitaRicevuta As Double
        Dim CodiceCommessa As String
        Dim ChiaveDettaglioRigaCommessa As Integer
        Dim DataScadenzaImpegno As Integer
        Dim AnnoScadenza As Integer
        Dim SettimanaScadenza As Integer
        Dim Recupero As Boolean
        Dim SaldaRigaDistinta As Boolean
        Dim LineaProduzione As String
    End Structure

    Public Structure ReferenzaRiga
        Dim Chiave As Integer
        Dim ChiaveOrdine As Integer
        Dim ChiaveRigaOrdine As Integer
        Dim CodiceReferenza As String
        Dim DescrizioneReferenza As String
        Dim UM As String
        Dim RapportoUM As Decimal
        Dim Etichette As String
        Dim DescrizioneAggiuntiva As String
    End Structure

#End Region

#Region " Distinta prelievo"

    ''' <summary>
    ''' Struttura per l'anagrafica delle distinte di prelievo terzisti
    ''' </summary>
    Public Structure DistintaPrelievo
        ''' <summary>
        ''' The progress of the pick list is kept in the FunzioniMagazzino.AvanzPrelievo
        ''' enumeration.
        ''' </summary>
        Dim Chiave As Integer
        Dim Data As Integer
        Dim Fornitore As String
        Dim AvanzPrelievo As FunzioniMagazzino.AvanzPrelievo
    End Structure
    ''' <summary>
    ''' Struttura per la riga delle distinte di prelievo terzisti
    ''' </summary>
    Public Structure RigaDistintaPrelievo
        Dim Chiave As Integer
        Dim ChiaveDistinta As Integer
        Dim Prodotto As String
        Dim DescProdotto As String
        Dim Fabbisogno As Decimal
        Dim GiacenzaAzienda As Decimal
        Dim GiacenzaTerzista As Decimal
        Dim DataScadenza As Integer
        Dim FabbisogniInterni As Decimal
        Dim FabbisogniEsterni As Decimal
        Dim Priorita As FunzioniAnagrafiche.Priorita
        Dim Nota As String
        Dim Magazzino As String
        Dim QtaMancante As Decimal
        Dim QtaMancanteDaPrel As Decimal
        Dim GiacenzaCo As Decimal
        Dim GiacenzaAltri As Decimal
    End Structure

#End Region

#Region " \\ Esenzione IVA ordini contoterzi"

    ''' <summary>
    ''' Requires DBdata to be open and DBdataTran to be its active transaction, because every
    ''' command here is enlisted in it. Returns True only when all row updates and the header
    ''' refresh succeed.
    ''' </summary>
    Public Function RicalcolaEsenzioneIVA(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                          ByVal ChiaveOrdine As Integer, ByVal EsenzioneIVA As Integer) As Boolean
        Try
            ' Both helpers are created with this class's Login, so their lookups run under the
            ' same user context.
            Dim FunzioniEle As FunzioniElementi = New FunzioniElementi(Login)
            Dim FunzioniListino As FunzioniListini = New FunzioniListini(Login)

            ' A key of zero or below means the header has no exemption, and each row's VAT code
            ' must then be worked out again.
            If EsenzioneIVA > 0 Then       ' se è valorizzato
                ' codice IVA di testata deve essere aggiornato su tutte le righe
                Dim Esenzione As FunzioniElementi.DichiarazioneEsenzione = _
                    FunzioniEle.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, EsenzioneIVA)
                ' A declaration whose Codice is zero or below counts as not found and aborts the
                ' whole recalculation.
                If Esenzione.Codice <= 0 Then
                    Throw New Exception("ER_PrelevaDichiarazioneEsenzione_" & EsenzioneIVA)
                End If
                Dim UpdateSQL As String = "UPDATE dt_ordter_rows"
                UpdateSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
                UpdateSQL &= " PWUTENTE=?,"
                UpdateSQL &= " PWPROGRAMMA=?,"
                UpdateSQL &= " CODICEIVA=?"
                ' ChiaveOrdine is an Integer, so it is added to the text as digits; the user,
                ' program and VAT code go through the ? placeholders instead.
                UpdateSQL &= " WHERE CHIAVEORDINE=" & ChiaveOrdine
                ' ODBC placeholders are positional, so the parameters must be added in the same
                ' order as the ? marks; their names are not used for matching.
                Dim UpdateCMD As New OdbcCommand(UpdateSQL, DBdata, DBdataTran)
                ' If(…, "") writes an empty string when Login.Utente is Nothing.
                UpdateCMD.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
                UpdateCMD.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                UpdateCMD.Parameters.AddWithValue("CODICEIVA", Trim(Esenzione.AssoggettamentoFiscale))
                ' An order with no rows updates 0 rows, which is accepted here; only a negative
                ' count is treated as an error.
                Dim UpdateRows As Integer = UpdateCMD.ExecuteNonQuery()
                If UpdateRows < 0 Then
                    Throw New Exception("er_RicalcolaEsenzioneIVA_" & ChiaveOrdine)
                End If
            Else
                ' codice IVA di testata è vuoto, il codice iva sulle righe deve essere
                ' ricalcolato ed eventualmente aggiornato
                Dim ModalitaNotaAssociata As String
                ' Builds the text "1,5,2,3", which is passed as the list of note modes to load
                ' with the rows.
                ModalitaNotaAssociata =
                    CStr(1) & "," &
                    CStr(5) & "," &
                    CStr(2) & "," &
                    CStr(3)
                ' Rows are read through the same transaction, so they include changes the caller
                ' has made but not yet committed.
                Dim Righe As ArrayList = RecuperaRigheOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, False,
                                                                        False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox,
                                                                        ModalitaNotaAssociata)
                For Each sourceRiga As Object In Righe
                    ' Each element must be a RigaOrdineContoLavoro; any other type raises a cast
                    ' exception, which ends in the Catch block.
                    Dim RigaOrdine As RigaOrdineContoLavoro = CType(sourceRiga, RigaOrdineContoLavoro)
                    ' per ogni riga occorre recuperare l'assoggettamento fiscale
                    Dim Esenzione As FunzioniAnagrafiche.AssoggettamentoFiscale = Nothing
                    Dim ProdottoLavorazione As String = ""
                    Dim ProdottoProdotto As String = ""
                    ' A Lavorazione row passes its product as the first product argument, and a
                    ' Prodotto row passes it as the second. Other row types pass two empty
                    ' strings, so their lookup depends only on the supplier and the exemption. For
                    ' example, a Prodotto row for item X sends ("", X).
                    Select Case RigaOrdine.TipoRiga
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Lavorazione
                            ProdottoLavorazione = RigaOrdine.Prodotto
                        Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
                            ProdottoProdotto = RigaOrdine.Prodotto
                    End Select
                    ' In this branch EsenzioneIVA is always zero or below, so the lookup runs
                    ' without a header exemption.
                    Esenzione = FunzioniListino.RecuperaAssoggettamentoIva(DBdata, DBdataTran, RigaOrdine.Fornitore, ProdottoLavorazione,
                                                   ProdottoProdotto, EsenzioneIVA, False,
                                                   FunzioniAnagrafiche.TipoCausale.Acquisto)
                    Dim CodiceIVA As String = Trim(Esenzione.Codice)
                    ' A row with no VAT code stops the loop, and rows already updated stay changed
                    ' inside the transaction until the caller rolls it back.
                    If CodiceIVA = "" Then
                        Throw New Exception("er_NO_IVA")
                    End If
                    Dim UpdateSQL As String = "UPDATE dt_ordter_rows"
                    UpdateSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
                    UpdateSQL &= " PWUTENTE=?,"
                    UpdateSQL &= " PWPROGRAMMA=?,"
                    UpdateSQL &= " CODICEIVA=?"
                    UpdateSQL &= " WHERE CHIAVE=" & RigaOrdine.Chiave
                    Dim UpdateCMD As New OdbcCommand(UpdateSQL, DBdata, DBdataTran)
                    UpdateCMD.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
                    UpdateCMD.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
                    UpdateCMD.Parameters.AddWithValue("CODICEIVA", CodiceIVA)
                    Dim UpdateRows As Integer = UpdateCMD.ExecuteNonQuery()
                    UpdateCMD.Dispose()
                    ' Each update targets a single row key, so anything other than exactly one
                    ' affected row, such as a row deleted meanwhile, counts as a failure.
                    If UpdateRows <> 1 Then
                        Throw New Exception("er_RicalcolaEsenzioneIVA_Riga_" & RigaOrdine.Chiave)
                    End If
                Next
            End If
            ' Runs after either branch so the header reflects the new row VAT codes; a failure is
            ' turned into an exception so it takes the same logged False path.
            If Not AggiornaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine, False, False, False) Then
                Throw New Exception("er_AggiornaTestataOrdineContoLavoro_" & ChiaveOrdine)
            End If
            Return True
        Catch ex As Exception

            ' The exception is logged together with the current user and not rethrown, so callers
            ' see only the False result.
            Utility.LogRecord(ex, Login.Utente)
            ' No rollback happens here; the caller must roll back DBdataTran to undo any rows
            ' already updated.
            Return False
        End Try
    End Function
#End Region

End Class
End Namespace
