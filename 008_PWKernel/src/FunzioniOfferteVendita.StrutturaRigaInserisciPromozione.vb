' Copies one data record into an offer-line structure and runs a promotion insertion inside its
' own ODBC transaction. The row-mapping function reads the enumerator's current record column by
' column into a new RigaOfferta and turns the row-type code into an enum value. On any error it
' logs and returns an empty structure. The public InserisciPromozione opens a connection to the
' company database and begins a transaction. It passes both to the overload that takes them,
' commits only when that call returns True, and otherwise rolls back and returns False.
Imports System
Imports System.Collections
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Math
Imports System.Xml.XPath
Imports System.DateTime
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOfferteVendita

#Region "Form primo piano"
    ''' <summary>
    ''' The caller must already have positioned the enumerator on a record, since only Current is
    ''' read and the function never advances it. Each field is assigned through implicit conversion,
    ''' so a missing column or a value that cannot convert to the field's type throws and lands in
    ''' the Catch.
    ''' </summary>
    Private Function RiempiStrutturaRigaOfferta(ByVal RigheDati As IEnumerator, ByVal ArrayNote As ArrayList) As RigaOfferta
        Try
            Dim Riga As RigaOfferta
            Riga = New RigaOfferta
            Riga.Chiave = RigheDati.Current("CHIAVE")
            Riga.Ordinamento = RigheDati.Current("ORDINAMENTO")
            Riga.ChiaveOfferta = RigheDati.Current("CHIAVEOFFERTA")
            Riga.NumeroOfferta = RigheDati.Current("NUMEROOFFERTA")
            Riga.DataOfferta = RigheDati.Current("DATAOFFERTA")
            Riga.Revisione = RigheDati.Current("REVISIONE")
            Riga.TipoProdotto = RigheDati.Current("TIPOPRODOTTO")
            Riga.CodiceCliente = RigheDati.Current("ELEMENTO")
            Riga.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            Riga.Valuta = RigheDati.Current("VALUTA")
            Riga.CausaleVendita = RigheDati.Current("CAUSALE")
            ' Only the codes "1" to "5" are mapped. Any other code leaves TipoRiga as the new
            ' instance already holds it.
            Select Case RigheDati.Current("TIPORIGA")
                Case "1"
                    Riga.TipoRiga = TipoRigaCicloAttivo.CommentoAlPiede
                Case "2"
                    Riga.TipoRiga = TipoRigaCicloAttivo.CommentoAlporta
                Case "3"
                    Riga.TipoRiga = TipoRigaCicloAttivo.Evasioni
                Case "4"
                    Riga.TipoRiga = TipoRigaCicloAttivo.PianoConsegne
                Case "5"
                    Riga.TipoRiga = TipoRigaCicloAttivo.RigaOfferta
            End Select
            Riga.Magazzino = RigheDati.Current("MAGAZZINO")
            Riga.DataConsegnaRichiesta = RigheDati.Current("DATACONSEGNARICHIESTA")
            Riga.DataCreazioneRiga = RigheDati.Current("DATACREAZIONERIGA")
            Riga.Prodotto = RigheDati.Current("CODICEARTICOLO")
            Riga.DescrizioneProdotto = RigheDati.Current("DESCRIZIONEARTICOLO")
            Riga.UnitaMisura = RigheDati.Current("UM")
            Riga.Quantita = RigheDati.Current("QUANTITA")
            Riga.Prezzo = RigheDati.Current("PREZZO")
            Riga.Sconto1 = RigheDati.Current("SCONTO1")
            Riga.Sconto2 = RigheDati.Current("SCONTO2")
            Riga.Sconto3 = RigheDati.Current("SCONTO3")
            Riga.Sconto4 = RigheDati.Current("SCONTO4")
            Riga.Sconto5 = RigheDati.Current("SCONTO5")
            Riga.Sconto6 = RigheDati.Current("SCONTO6")
            Riga.Sconto7 = RigheDati.Current("SCONTO7")
            Riga.Sconto8 = RigheDati.Current("SCONTO8")
            Riga.Sconto9 = RigheDati.Current("SCONTO9")
            Riga.ScontoNC = RigheDati.Current("SCONTONC")
            Riga.Riferimenti = RigheDati.Current("RIFERIMENTICLIENTE")
            Riga.DataRiferimenti = RigheDati.Current("DATARIFERIMENTICLIENTE")
            Riga.CodiceIva = RigheDati.Current("CODICEIVA")
            Riga.Capozona = RigheDati.Current("CAPOZONA")
            Riga.ProvvigioneCapozona = RigheDati.Current("PROVVIGIONECAPOZONA")
            Riga.Agente = RigheDati.Current("AGENTE")
            Riga.ProvvigioneAgente = RigheDati.Current("PROVVIGIONEAGENTE")
            Riga.Negozio = RigheDati.Current("NEGOZIO")
            Riga.ProvvigioneNegozio = RigheDati.Current("PROVVIGIONENEGOZIO")
            Riga.Promozione = RigheDati.Current("PROMOZIONE")
            Riga.DistintaBase = RigheDati.Current("DISTINTABASE")
            Riga.Omaggio = RigheDati.Current("OMAGGIO")
            Riga.RicalcoloPrzNetto = RigheDati.Current("RICALCOLOPRZNETTO")
            Riga.Consorzio = RigheDati.Current("CONSORZIO")
            Riga.Associazione = RigheDati.Current("ASSOCIAZIONE")
            Riga.AreaManager = RigheDati.Current("AREAMANAGER")
            Riga.VaTot = RigheDati.Current("VATOT")
            Riga.cambio = RigheDati.Current("CAMBIO")
            Riga.VaTotVA = RigheDati.Current("VATOTVA")
            ' ArrayList.Clone is a shallow copy, so later changes to the caller's list do not
            ' reach this row, but the note objects themselves are shared. When ArrayNote is
            ' Nothing, ListaNote keeps whatever the new RigaOfferta starts with.
            If Not ArrayNote Is Nothing Then Riga.ListaNote = ArrayNote.Clone
            Riga.dimensLun = RigheDati.Current("DIMENSLUN")
            Riga.dimensLar = RigheDati.Current("DIMENSLAR")
            Riga.dimensAlt = RigheDati.Current("DIMENSALT")
            Riga.dimensioni = RigheDati.Current("DIMENSIONI")
            Riga.volume = RigheDati.Current("VOLUME")
            Riga.KKit = RigheDati.Current("KKIT")
            Riga.UMVendita = RigheDati.Current("UMVEN")
            Riga.QuantitaVendita = RigheDati.Current("QTAVEN")
            Riga.PrezzoVendita = RigheDati.Current("PRZVEN")
            Riga.Commessa = RigheDati.Current("COMMESSA")
            Riga.DataConsegnaPrevista = RigheDati.Current("DATACONSPREVISTA")
            Riga.ProporzionaValoreSuFatt = RigheDati.Current("PROPORZIONAVALORESUFATT")
            Riga.PrezzoNettoListino = RigheDati.Current("PRZNETTOLISTINO")
            RiempiStrutturaRigaOfferta = Riga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A failure yields a blank RigaOfferta, not Nothing. Callers therefore get an empty
            ' line and cannot detect the error with a null check.
            RiempiStrutturaRigaOfferta = New RigaOfferta
        End Try
    End Function

    ''' <summary>
    ''' Returns True only after the commit succeeds. The delivery date is passed through unchanged
    ''' as an Integer.
    ''' </summary>
    Public Function InserisciPromozione(ByVal ChiaveOfferta As Integer, ByVal ChiaveDettaglioPromozione As Integer, ByVal SalvaDistinta As Boolean, ByVal Quantita As Decimal, ByVal DataConsegnaRichiesta As Integer) As Boolean

        Dim Cn As OdbcConnection = New OdbcConnection
        Dim Tr As OdbcTransaction = Nothing
        Try
            Cn.ConnectionString = Login.DBAziendaString
            Cn.Open()
            ' The same connection and transaction go to the overload, so all of its writes are
            ' committed or undone together.
            Tr = Cn.BeginTransaction()
            If InserisciPromozione(Cn, Tr, ChiaveOfferta, ChiaveDettaglioPromozione, SalvaDistinta, Quantita, DataConsegnaRichiesta) = False Then
                ' A False result is turned into an exception so it shares the rollback and logging
                ' path with real errors.
                Throw New Exception("er_InserisciPromozione")
            Else
                Tr.Commit()
                ' Closing here after the commit is repeated safely by the Finally block, which
                ' only closes a connection that is not already closed.
                Cn.Close()
                InserisciPromozione = True
            End If
        Catch ex As Exception
            ' Tr is still Nothing if Open or BeginTransaction failed, and in that case the
            ' rollback is skipped.
            If Not Tr Is Nothing Then Tr.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            InserisciPromozione = False
        Finally
            ' Runs on both the success and failure paths, so the connection is released even when
            ' the Catch has already returned False.
            If Not Cn.State = ConnectionState.Closed Then Cn.Close()
        End Try

    End Function

#End Region

End Class
