' Defines the price-list enums and record structures, and builds and archives the PDF of a
' customer price list. The first ArchiviaDocListinoCliente opens the company and archive ODBC
' connections, starts a transaction on each and calls the second overload. It commits both only
' when that overload returns a positive document key. Otherwise it rolls both back and returns 0.
' The second overload works inside the caller's transactions: it reads the list, clears or
' detaches any earlier document, saves the new versioned file, sets its search filters, marks
' older versions obsolete and then queues the file for mail or records its send status.
Imports System.Data.Odbc

Partial Public Class FunzioniListini

#Region " Private member "

#End Region

#Region " Public enum "
    Public Enum Arrotondamento As Integer
        Classico = 0
        PerDifetto = 1
    End Enum

    Public Enum AzioneListino As Integer
        NonCreare = 0
        SostituisciValidita = 1
        CreaNuovaValidata = 2
    End Enum

    Public Enum DataValiditaListino As Integer
        DataImmissione = 0
        DataConsegnaRichiesta = 1
    End Enum

    Public Enum TipoVariazionePrezzo As Integer
        Percentuale = 0
        Valore = 1
    End Enum

    Public Enum TipoVariazioneSconti As Integer
        Aggiungi = 0
        Sostituisci = 1
    End Enum
#End Region

#Region " Public structure "
    ''' <summary>
    ''' Price-list header filled by RecuperaInformazioniListino. The archiving code reads Chiave,
    ''' Descrizione, CodiceElemento, Associazione, Consorzio and Valuta from it.
    ''' </summary>
    Public Structure Listino
        Public Inuse As Boolean
        Public UserInuse As String
        Public PrgInuse As String
        Public Ditta As String
        Public Stato As String
        Public Chiave As Integer
        Public Codice As String
        Public Descrizione As String
        Public TipoElemento As String
        Public CategoriaElemento As String
        Public CodiceElemento As String
        Public Valuta As String
        Public Associazione As String
        Public Consorzio As String
        Public FaseLavorazione As String
        Public Magazzino As String
        Public Speciale As Boolean
        Public PrezzoMinimoVendita As Boolean
    End Structure

    Public Structure ListinoDettagliato
        Public Prezzo As Decimal
        Public Sconto1 As Decimal
        Public Sconto2 As Decimal
        Public Sconto3 As Decimal
        Public Sconto4 As Decimal
        Public Sconto5 As Decimal
        Public Sconto6 As Decimal
        Public Sconto7 As Decimal
        Public Sconto8 As Decimal
        Public Sconto9 As Decimal
        Public ScontoNC As Decimal
        Public ValoreFinaleReale As Decimal
        Public ValoreFinaleConNonConsiderato As Decimal
    End Structure

    Public Structure ProvvigioneRiga
        Public Chiave As Integer
        Public ChiaveRiga As Integer
        Public ChiaveListino As Integer
        Public NumeroScaglione As Integer
        Public Sconto As Decimal
        Public ProvvigioneAgente As Decimal
        Public ProvvigioneCapozona As Decimal
        Public ProvvigioneNegozio As Decimal
    End Structure

    Public Structure Scaglione
        Public Chiave As Integer
        Public ChiaveListino As Integer
        Public Prodotto As String
        Public ValiditaDa As Integer
        Public ValiditaA As Integer
        Public UnitaMisura As String
        Public NumeroScaglione As Integer
        Public QuantitaScaglione As Decimal
        Public PrezzoUnitario As Decimal
        Public Sconto1 As Decimal
        Public Sconto2 As Decimal
        Public Sconto3 As Decimal
        Public ChiaveScontoSuCategoriaProdotto As Integer
        Public CodiceScontoIncondizionato As String
        Public NonConsiderareScontoIncondizionato As Boolean
        Public ScontoCateProd1 As Decimal
        Public ScontoCateProd2 As Decimal
        Public ScontoCateProd3 As Decimal
        Public ScontoIncondizionato1 As Decimal
        Public ScontoIncondizionato2 As Decimal
        Public ScontoIncondizionato3 As Decimal
        Public ScontoIncondizionato4 As Decimal
        Public ScontoIncondizionato5 As Decimal
        Public ProvvigioneAgente As Decimal
        Public ProvvigioneCapozona As Decimal
        Public ProvvigioneNegozio As Decimal
    End Structure

    Public Structure ScaglioneScontiCategorieProdotti
        Public Chiave As Integer
        Public ChiaveListino As Integer
        Public CategorieProdotto As String
        Public ValiditaDa As Integer
        Public ValiditaA As Integer
        Public NumeroScaglione As Integer
        Public QuantitaScaglione As Decimal
        Public Sconto1 As Decimal
        Public Sconto2 As Decimal
        Public Sconto3 As Decimal
    End Structure
#End Region

#Region " Public function "
    ''' <summary>
    ''' Funzione che genera e archivia un documento pdf di un listino relativo ad un cliente
    ''' </summary>
    ''' <param name="ChiaveListino"></param>
    ''' <param name="IndirizzoFileTemporaneo"></param>
    ''' <param name="InsInAreaTransitoInvioMail"></param>
    ''' <returns>Chiave documento creato, 0 se in errore</returns>
    ''' <remarks></remarks>
    Public Function ArchiviaDocListinoCliente(ByVal ChiaveListino As String, ByVal IndirizzoFileTemporaneo As String,
                                              ByVal InsInAreaTransitoInvioMail As Boolean, ByVal DataValidita As String) As Integer
        ' Both connections are created before the Try so that the Finally block can close them on
        ' every path.
        Dim cn As New OdbcConnection
        Dim cnTran As OdbcTransaction = Nothing
        Dim cnArchivio As New OdbcConnection
        Dim cnTranArchivio As OdbcTransaction = Nothing
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            ' Each database gets its own transaction, so the document rows and the archived file
            ' can be undone together on failure.
            cnTran = cn.BeginTransaction()
            cnArchivio.ConnectionString = Login.DBArchivioString
            cnArchivio.Open()
            cnTranArchivio = cnArchivio.BeginTransaction()

            Dim ChiaveDoc As Integer = ArchiviaDocListinoCliente(cn, cnTran, cnArchivio, cnTranArchivio, ChiaveListino, IndirizzoFileTemporaneo, InsInAreaTransitoInvioMail, DataValidita)

            ' A non-positive key is turned into an exception so that the Catch block rolls back
            ' both transactions instead of committing partial work.
            If ChiaveDoc <= 0 Then Throw New Exception("er_ArchiviaDocFatturaVendita")

            cnTran.Commit()
            ' Clearing the reference means that if the archive commit below throws, the Catch
            ' block does not try to roll back a transaction that is already committed.
            cnTran = Nothing
            cnTranArchivio.Commit()
            cn.Close()
            cnArchivio.Close()

            Return ChiaveDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Only transactions that were actually started and not yet committed are rolled back.
            ' A failure while opening a connection leaves them Nothing.
            If Not cnTran Is Nothing Then cnTran.Rollback()
            If Not cnTranArchivio Is Nothing Then cnTranArchivio.Rollback()
            Return 0
        Finally
            ' Closes whichever connection is still open after an exception. On success both are
            ' already closed.
            If Not cn.State = ConnectionState.Closed Then cn.Close()
            If Not cnArchivio.State = ConnectionState.Closed Then cnArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Funzione che genera e archivia un documento pdf di un listino relativo ad un cliente
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="DBArchivio"></param>
    ''' <param name="DBArchivioTran"></param>
    ''' <param name="ChiaveListino"></param>
    ''' <param name="IndirizzoFileTemporaneo"></param>
    ''' <param name="InsInAreaTransitoInvioMail"></param>
    ''' <returns>Chiave documento creato, 0 se in errore</returns>
    ''' <remarks></remarks>
    Public Function ArchiviaDocListinoCliente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                              ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction,
                                              ByVal ChiaveListino As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsInAreaTransitoInvioMail As Boolean,
                                              ByVal DataValidita As String) As Integer
        ' The caller owns the connections and transactions. This overload never commits or rolls
        ' back, so on a 0 result the caller must roll back.
        Try
            Dim FunzDoc As New FunzioniDocumentale(Login)
            Dim FunzInvioDoc As New FunzioniInvioDocumenti(Login)
            Dim DatiListino As Listino = Nothing
            ' CInt throws on a non-numeric key. The Catch block below then returns 0.
            DatiListino = RecuperaInformazioniListino(DBdata, DBdataTran, CInt(ChiaveListino))
            '
            'se esiste già un documento associato al listino lo cancello
            '
            Dim PropDoc As FunzioniDocumentale.DocumentProperty = FunzDoc.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, DatiListino.Chiave, "LISTINO")
            ' A positive Codice means a document is already stored for this list key under type
            ' LISTINO. A version of -1 gets its file deleted. Any other version stays archived and
            ' is only pulled from the mail-sending and transit areas, so the old copy is not sent.
            If PropDoc.Codice > 0 Then
                If PropDoc.Versione = -1 Then
                    If Not FunzDoc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, PropDoc) Then Throw New Exception("er_EliminaFile_" & PropDoc.Codice)
                Else
                    '
                    'se è stato spedito o se è in fase di invio vuol dire che sta per essere o è stato inviato via mail
                    '
                    If Not FunzInvioDoc.EliminaListaDocumentiDaAreaDiInvioMail(DBdata, DBdataTran, CStr(PropDoc.Codice), False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & CStr(PropDoc.Codice))
                    If Not FunzInvioDoc.EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, CStr(PropDoc.Codice), False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & CStr(PropDoc.Codice))
                End If
            End If
            Dim XNewVersione As Integer = 0
            ' With no earlier document the new version is 0. An earlier version 2 gives 3, and an
            ' earlier -1 (just deleted) gives 0, so the old numbering does not carry on.
            If PropDoc.Codice > 0 Then XNewVersione = PropDoc.Versione + 1

            Dim NomeDoc As String = ""
            Dim Estensione As String = ""

            ' For a list described as Base, version 0 gives LC_Base.pdf and version 3 gives
            ' LC_Base_3.pdf.
            NomeDoc = "LC_" & DatiListino.Descrizione
            If XNewVersione > 0 Then
                NomeDoc = NomeDoc & "_" & CStr(XNewVersione)
            End If
            Dim DescrizioneDoc As String = ""

            ' DataValidita must be exactly yyyyMMdd or ParseExact throws. The description reads as
            ' the list description, then " al " for Italian users or " of the " for other users,
            ' then the date as dd/MM/yyyy.
            DescrizioneDoc = DatiListino.Descrizione & If(Login.Lingua.ToUpper = "IT", " al ", " of the ") & Date.ParseExact(DataValidita, "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            Estensione = "pdf"
            NomeDoc &= ".pdf"

            Dim TipoElem As String = "LISTINO"
            Dim Categoria As String = "LICL"
            '
            'associo il documento al cliente/associazione/consorzio del listino
            '
            Dim CodiceEleListino As String = ""
            ' The document is linked to the customer code first, then the association, then the
            ' consortium. If all three are empty, the code stays empty and the registry lookup
            ' below fails.
            If DatiListino.CodiceElemento <> "" Then
                CodiceEleListino = DatiListino.CodiceElemento
            ElseIf DatiListino.Associazione <> "" Then
                CodiceEleListino = DatiListino.Associazione
            ElseIf DatiListino.Consorzio <> "" Then
                CodiceEleListino = DatiListino.Consorzio
            End If
            ' The file name is sanitised before saving. The save date is today as a yyyyMMdd
            ' integer, and the new version number is passed so the archive stores it.
            Dim ChiaveDoc As Integer = FunzDoc.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Utility.ValidateString(NomeDoc, TelnoVan.TelnoVan.MatchType.Filename_Number_Period_Literal), IndirizzoFileTemporaneo, DatiListino.Chiave, DescrizioneDoc, Categoria, "", TipoElem, CStr(DatiListino.Chiave), Login.Utente, XNewVersione, "pdf", CInt(Date.Now.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, CodiceEleListino, 0)
            ' A non-positive key means the save failed.
            If ChiaveDoc <= 0 Then Throw New Exception("er_SalvaFile")

            Dim Tabella As String = ""
            Dim FunzElem As New FunzioniElementi(Login)
            Dim Cliente As FunzioniElementi.AnagraficaElementi = FunzElem.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceEleListino, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' If() maps a Nothing code to an empty string, so a missing registry record is
            ' detected without a null reference. The file is already saved at this point, so the
            ' caller's rollback is what removes it.
            If If(Cliente.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceEleListino)

            ' Imposto il valore delle chiavi di ricerca, sia se si tratta di inserimento che di modifica
            Dim ParamHashtable As Hashtable = FunzDoc.ValorizzaHashPAggDocObbl(DBdata, DBdataTran, Categoria, 0, CInt(DataValidita), 0, "", Cliente.RagioneSociale, "", "", Cliente.CodiceFiscale, Cliente.PartitaIVA, 0, "", "", 0, "", CStr(0))
            ' ValorizzaHashPAggDocObbl receives DataValidita as a yyyyMMdd integer. A Nothing
            ' table is treated as failure.
            If ParamHashtable Is Nothing Then Throw New Exception("er_ValorizzaHashPaggDocObbl_" & Categoria)
            ' The search filters take the customer code straight from the list, not the fallback
            ' code chosen above. Agent and area-manager values come from the registry record, and
            ' consortium, association and currency come from the list.
            If Not FunzDoc.SettaFiltriRicercaDocumento(DBdata, DBdataTran, ChiaveDoc, DatiListino.CodiceElemento, "", 0, "", "", "", Cliente.Agente, Cliente.Capozona,
                                                       DatiListino.Consorzio, DatiListino.Associazione, "", "", "", 0, DatiListino.Valuta, 0, ParamHashtable) Then Throw New Exception("er_SettaFiltriRicercaDocumento")
            ' Runs only when an earlier document with a version of 0 or more existed. The earlier
            ' versions of this list are marked obsolete in favour of the new key.
            If XNewVersione > 0 Then
                If Not FunzDoc.SettaObsoletoXNewVersione(DBdata, DBdataTran, TipoElem, DatiListino.Chiave, ChiaveDoc) Then Throw New Exception("er_SettaObsoletoXNewVersione_" & CStr(ChiaveDoc))
            End If

            ' When mail sending is requested, the document goes into the transit area for every
            ' area that needs it. Otherwise its send status is calculated and stored directly.
            If InsInAreaTransitoInvioMail Then
                '
                'inserisco il documento in tutte le aree se hanno bisogno di inviare il doc via mail
                '
                If Not FunzInvioDoc.InserisciInDocumentiInAreaDiTransito(DBdata, DBdataTran, ChiaveDoc) Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
            ElseIf XNewVersione > -1 Then
                Dim StatoInvioDoc As FunzioniDocumentale.StatoInvioDocumento = FunzDoc.CalcolaStatoInvioDocumento(DBdata, DBdataTran, ChiaveDoc)
                If Not FunzDoc.SettaStatoInvioDocumento(DBdata, DBdataTran, ChiaveDoc, StatoInvioDoc) Then Throw New Exception("er_SettaStatoInvioDocumento")
            End If

            ' Returns the new document key. The caller decides whether to commit.
            Return ChiaveDoc
        Catch ex As Exception
            ' Errors are logged and reported as 0. Any writes already made stay inside the
            ' caller's open transactions.
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
#End Region

End Class
