' Maintains the rows of pro-forma invoices in table dt_fatpro_rows. It recomputes a row's package
' count from its packaging components, deletes a row together with its notes, packaging and
' references, and rewrites a row's prices, discounts and totals, its weight and packages, or its
' customs tariff. It also reads a row's notes. Most operations come as a pair. A public wrapper
' opens its own ODBC connection on Login.DBAziendaString, begins a transaction and calls the
' overload that takes a connection and transaction; it commits when that returns True and rolls
' back otherwise. The inner overloads never commit and report failure by logging and returning
' False, so any caller sharing a transaction must check the result and abort. Several edits end by
' calling AggiornaTestataFatturaProforma in the same transaction, so the invoice header is
' refreshed together with the row.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniCommenti
Imports Siberix.ReportWriter


Partial Public Class FunzioniFattureProforma


    '********************************************************************************
    '*
    '* Aggiorna i "Colli" della singola riga fattura, in base alla somma della 
    '* "Quantità" dei componenti imballo NON automatici.
    '*
    '********************************************************************************
    Public Function AggiornaColliRigaFatturaProforma(ByVal ChiaveRigaFattura As Integer) As Boolean
        ' The wrapper owns this connection. The transaction stays Nothing until BeginTransaction
        ' succeeds, which lets the Catch block tell whether there is anything to roll back.
        Dim DBW As New Odbc.OdbcConnection
        Dim DBWTran As Odbc.OdbcTransaction = Nothing

        Try


            DBW.ConnectionString = Login.DBAziendaString
            DBW.Open()

            DBWTran = DBW.BeginTransaction()
            ' The inner overload logs and returns False instead of throwing, so its False is
            ' turned into an exception here to reach the rollback path; without this a failed
            ' recount would be committed.
            If AggiornaColliRigaFatturaProforma(DBW, DBWTran, ChiaveRigaFattura) = False Then Throw New Exception("er_AggiornaColliRigaFatturaProforma")
            DBWTran.Commit()

            DBW.Close()
            Return True

        Catch ex As Exception
            ' If Open itself failed, no transaction was started and DBWTran is still Nothing, so
            ' rollback is skipped.
            If DBWTran IsNot Nothing Then DBWTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection when an exception skipped the Close in the Try block; a
            ' connection that is already closed is left alone.
            If Not DBW.State = ConnectionState.Closed Then DBW.Close()
        End Try

    End Function

    ''' <summary>
    ''' Works inside the caller's connection and transaction and never commits. On any error it logs
    ''' and returns False, leaving the rollback decision to the caller.
    ''' </summary>
    Public Function AggiornaColliRigaFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, _
                                                    ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaFattura As Integer) As Boolean
        Try
            ' Starting from 0 means a row with no packaging, or with only coded components, ends
            ' up with COLLI written as 0 rather than left unchanged.
            Dim ColliTotali As Integer = 0

            Dim listaImballi As ArrayList = RecuperaImballiRigaFattura(DBdata, DBdataTran, ChiaveRigaFattura)

            If listaImballi IsNot Nothing AndAlso listaImballi.Count > 0 Then
                For Each imballo As ImballoRigaFattura In listaImballi
                    ' Only components whose CodiceComponente is Nothing or blank are counted.
                    ' Example: components with quantities 2 and 3 and blank codes, plus one with
                    ' quantity 5 and a code, give ColliTotali = 5.
                    If (imballo.CodiceComponente Is Nothing OrElse imballo.CodiceComponente.Trim = "") Then ColliTotali += imballo.QuantitaImballi
                Next
            End If

            Dim listaWhere As New Collections.Specialized.StringCollection

            ' The key is an Integer, so it is concatenated into the filter as a plain number.
            listaWhere.Add("CHIAVE=" & ChiaveRigaFattura)

            ' Any result from SetFlag other than 1 is treated as failure, so a missing row key
            ' aborts the operation.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_fatpro_rows", ColliTotali, "COLLI", listaWhere) <> 1 Then Throw New Exception("er_COLLI")

            Return True
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    '********************************************************************************
    '*
    '* Dato la Chiave della Riga Fattura Proforma da eliminare, effettua la
    '* cancellazione:
    '*
    '* -note associate
    '*
    '* Viene eliminata la riga fattura proforma inserita precedentememte 
    '* 
    '* se quest'ultima è presente ed è stata associata ad un altro elento
    '* (un allegato DDT o altro tipo di elemento tracciabile verso le vendite) 
    '* è necessario rimuovere i riferimenti dalla riga eliminata 
    '* verso l'elemento originario e verso gli elementi che fanno riferimenti ad essa
    '*
    '********************************************************************************
    Public Function EliminaRigaFatturaProforma(ByVal Chiave As Integer, _
           ByVal AggiornaTestataFattura As Boolean) As Boolean

        ' Same wrapper pattern as the package recount: own connection, one transaction, commit
        ' only if the inner deletion returns True.
        Dim DBWrite As New Odbc.OdbcConnection
        Dim DBWTran As Odbc.OdbcTransaction = Nothing

        Try


            DBWrite.ConnectionString = Login.DBAziendaString
            DBWrite.Open()

            DBWTran = DBWrite.BeginTransaction()
            If EliminaRigaFatturaProforma(DBWrite, DBWTran, Chiave, AggiornaTestataFattura) = False Then Throw New Exception("er_EliminaRigaFatturaProforma")
            DBWTran.Commit()

            DBWrite.Close()
            Return True

        Catch ex As Exception
            If DBWTran IsNot Nothing Then DBWTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBWrite.State = ConnectionState.Closed Then DBWrite.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes in a fixed order inside the caller's transaction: notes, then packaging components,
    ''' then the row, then the header refresh, and finally the sales references for article rows.
    ''' Because the inner steps only return False on failure, the caller must roll back to undo the
    ''' deletions already done.
    ''' </summary>
    Public Function EliminaRigaFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, _
                                               ByRef DBdataTran As Odbc.OdbcTransaction, _
                                               ByVal Chiave As Integer, _
                                               ByVal AggiornaTestataFattura As Boolean) As Boolean
        Try
            Dim Riga As RigaFatturaProforma

            ' The row is loaded before anything is removed because its notes, its type and its
            ' invoice key are still needed after the record itself is deleted.
            Riga = RecuperaRigaFatturaProforma(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            ' A key of 0 or less on the returned object means the row was not found, and deletion
            ' is refused.
            If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaProforma")

            Dim Nota As Nota

            If Riga.ListaNote IsNot Nothing Then
                For Each Nota In Riga.ListaNote
                    ' Each note is deleted on its own. The first failure aborts, with the note key
                    ' appended to the error text so it can be traced in the log.
                    If EliminaNotaRigaFatturaProforma(DBdata, DBdataTran, Nota, False) = False Then Throw New Exception("er_EliminaNotaRigaFatturaProforma_" & Nota.Chiave)
                Next
            End If

            ' Packaging components are looked up by the row key and removed before the row, so no
            ' component is left pointing at a deleted row.
            Dim ListaImballi As ArrayList = RecuperaImballiRigaFattura(DBdata, DBdataTran, Riga.Chiave)

            If ListaImballi IsNot Nothing AndAlso ListaImballi.Count > 0 Then
                For Each imballo As ImballoRigaFattura In ListaImballi
                    If Not EliminaComponenteImballoRigaFattura(DBdata, DBdataTran, imballo.Chiave) Then
                        Throw New Exception("er_EliminaComponenteImballoRigaFattura_" & imballo.Chiave)
                    End If
                Next
            End If

            Dim listaWhere As New System.Collections.Specialized.StringCollection

            listaWhere.Add("CHIAVE=" & Chiave)

            ' Exactly one deleted record is required; zero or several is treated as an error.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatpro_rows", listaWhere, True) <> 1 Then Throw New Exception("er_EliminaRigaFatturaProforma")

            If AggiornaTestataFattura Then
                ' The last argument is True only for Articolo and Imballo rows. The weight/package
                ' update passes True for this same argument and the tariff-only update passes
                ' False, so the header gets the same treatment here when the deleted row was of
                ' one of those two types.
                If AggiornaTestataFatturaProforma(DBdata, DBdataTran, Riga.ChiaveFattura, True, If(Riga.TipoRiga = TipoRigaCicloAttivo.Articolo OrElse Riga.TipoRiga = TipoRigaCicloAttivo.Imballo, True, False)) = False Then
                    Throw New Exception("er_AggiornaTestataFatturaProforma")
                End If
            End If

            ' Sales references are removed only for article rows, after the header refresh. A
            ' failure here still returns False, so the caller's rollback must also undo the
            ' deletion above.
            If Riga.TipoRiga = TipoRigaCicloAttivo.Articolo Then
                If Not EliminaReferenzeRigaProforma(DBdata, DBdataTran, Riga.Chiave) Then
                    Throw New Exception("Er_EliminaReferenzeRigaProforma_" & Riga.Chiave)
                End If
            End If

            Return True
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Uses two connections. DBRead serves lookups outside the transaction, and DBWrite carries the
    ''' transactional update; both are closed here whether the call succeeds or fails.
    ''' </summary>
    Public Function ModificaRigaFatturaProforma(ByVal ChiaveRiga As Integer, _
                                     ByVal CodiceProdotto As String, _
                                     ByVal Quantita As Decimal, _
                                     ByVal Prezzo As Decimal, _
                                     ByVal Sconto1 As Decimal, _
                                     ByVal Sconto2 As Decimal, _
                                     ByVal Sconto3 As Decimal, _
                                     ByVal Sconto4 As Decimal, _
                                     ByVal Sconto5 As Decimal, _
                                     ByVal Sconto6 As Decimal, _
                                     ByVal Sconto7 As Decimal, _
                                     ByVal Sconto8 As Decimal, _
                                     ByVal Sconto9 As Decimal, _
                                     ByVal ScontoNc As Decimal, _
                                     ByVal CodiceIva As String, _
                                     ByVal RiferimentiCliente As String, _
                                     ByVal DataRiferimentiCliente As Integer, _
                                     ByVal Omaggio As Boolean, _
                                     ByVal AggiornaTestata As Boolean, _
                                     ByVal DescProdotto As String, _
                                     ByVal UMVendita As String, _
                                     ByVal QuantitaVendita As Decimal, _
                                     ByVal PrezzoVendita As Decimal, _
                                     ByVal Valuta As String, _
                                     ByVal ScontoPag As Decimal, _
                                     ByVal Cambio As Decimal) As Boolean

        Dim DBRead As New Odbc.OdbcConnection
        Dim DBWrite As New Odbc.OdbcConnection
        Dim DBWTran As Odbc.OdbcTransaction = Nothing

        Try

            DBRead.ConnectionString = Login.DBAziendaString
            DBRead.Open()

            DBWrite.ConnectionString = Login.DBAziendaString
            DBWrite.Open()

            DBWTran = DBWrite.BeginTransaction()
            ' Calls the overload that takes both connections directly, so no third connection is
            ' opened.
            If ModificaRigaFatturaProforma(DBRead, DBWrite, DBWTran, ChiaveRiga, CodiceProdotto, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNc, CodiceIva, RiferimentiCliente, DataRiferimentiCliente, Omaggio, AggiornaTestata, DescProdotto, UMVendita, QuantitaVendita, PrezzoVendita, Valuta, ScontoPag, Cambio) = False Then Throw New Exception("er_ModificaRigaFatturaProforma")
            DBWTran.Commit()

            DBWrite.Close()
            DBRead.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The failure is logged before rolling back, the reverse of the order used in the
            ' other wrappers.
            If DBWTran IsNot Nothing Then DBWTran.Rollback()
            Return False
        Finally
            If Not DBWrite.State = ConnectionState.Closed Then DBWrite.Close()
            If Not DBRead.State = ConnectionState.Closed Then DBRead.Close()
        End Try

    End Function

    ''' <summary>
    ''' For callers that already hold a transaction. It opens a private read connection for the
    ''' lookups the core overload needs and closes it before returning, while all writes go through
    ''' the caller's DBdata and DBdataTran.
    ''' </summary>
    Public Function ModificaRigaFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, _
                                                ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                ByVal ChiaveRiga As Integer, _
                                                ByVal CodiceProdotto As String, _
                                                ByVal Quantita As Decimal, _
                                                ByVal Prezzo As Decimal, _
                                                ByVal Sconto1 As Decimal, _
                                                ByVal Sconto2 As Decimal, _
                                                ByVal Sconto3 As Decimal, _
                                                ByVal Sconto4 As Decimal, _
                                                ByVal Sconto5 As Decimal, _
                                                ByVal Sconto6 As Decimal, _
                                                ByVal Sconto7 As Decimal, _
                                                ByVal Sconto8 As Decimal, _
                                                ByVal Sconto9 As Decimal, _
                                                ByVal ScontoNC As Decimal, _
                                                ByVal CodiceIva As String, _
                                                ByVal RiferimentiCliente As String, _
                                                ByVal DataRiferimentiCliente As Integer, _
                                                ByVal Omaggio As Boolean, _
                                                ByVal AggiornaTestata As Boolean, _
                                                ByVal DescProdotto As String, _
                                                ByVal UMVendita As String, _
                                                ByVal QuantitaVendita As Decimal, _
                                                ByVal PrezzoVendita As Decimal, _
                                                ByVal Valuta As String, _
                                                ByVal ScontoPag As Decimal, _
                                                ByVal Cambio As Decimal) As Boolean
        Dim DBRead As New Odbc.OdbcConnection
        Try

            DBRead.ConnectionString = Login.DBAziendaString
            DBRead.Open()

            If ModificaRigaFatturaProforma(DBRead, DBdata, DBdataTran, ChiaveRiga, CodiceProdotto, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, CodiceIva, RiferimentiCliente, DataRiferimentiCliente, Omaggio, AggiornaTestata, DescProdotto, UMVendita, QuantitaVendita, PrezzoVendita, Valuta, ScontoPag, Cambio) = False Then Throw New Exception("er_ModificaRigaFatturaProforma")

            DBRead.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBRead.State = ConnectionState.Closed Then DBRead.Close()
        End Try

    End Function

    ''' <summary>
    ''' Core row update. It reloads the stored row, derives the net price and the two line totals,
    ''' recalculates the payment discount, writes the row data, and for article rows recomputes the
    ''' weight. The header is refreshed at the end only if requested. DBdataRead is used only for
    ''' the unit-of-measure check and the weight conversion; everything else runs on DBdata inside
    ''' DBdataTran.
    ''' </summary>
    Public Function ModificaRigaFatturaProforma(ByRef DBdataRead As Odbc.OdbcConnection, _
                                                ByRef DBdata As Odbc.OdbcConnection, _
                                                ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                ByVal ChiaveRiga As Integer, _
                                                ByVal CodiceProdotto As String, _
                                                ByVal Quantita As Decimal, _
                                                ByVal Prezzo As Decimal, _
                                                ByVal Sconto1 As Decimal, _
                                                ByVal Sconto2 As Decimal, _
                                                ByVal Sconto3 As Decimal, _
                                                ByVal Sconto4 As Decimal, _
                                                ByVal Sconto5 As Decimal, _
                                                ByVal Sconto6 As Decimal, _
                                                ByVal Sconto7 As Decimal, _
                                                ByVal Sconto8 As Decimal, _
                                                ByVal Sconto9 As Decimal, _
                                                ByVal ScontoNC As Decimal, _
                                                ByVal CodiceIva As String, _
                                                ByVal RiferimentiCliente As String, _
                                                ByVal DataRiferimentiCliente As Integer, _
                                                ByVal Omaggio As Boolean, _
                                                ByVal AggiornaTestata As Boolean, _
                                                ByVal DescProdotto As String, _
                                                ByVal UMVendita As String, _
                                                ByVal QuantitaVendita As Decimal, _
                                                ByVal PrezzoVendita As Decimal, _
                                                ByVal Valuta As String, _
                                                ByVal ScontoPag As Decimal, _
                                                ByVal Cambio As Decimal) As Boolean
        Try

            ' recupero la riga Fattura Proforma da modificare
            Dim RigaProforma As RigaFatturaProforma
            Dim PrezzoValAzienda As Decimal

            ' The row is read through the transactional connection, so changes made earlier in the
            ' same transaction are visible here.
            RigaProforma = RecuperaRigaFatturaProforma(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            If RigaProforma.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaFatturaProforma")
            End If

            ' calcolo il prezzo in Val Azienda 
            Dim FunzioniElem As New FunzioniElementi(Login)

            ' The company-currency price is stored exactly as the Prezzo argument received, with
            ' no conversion applied.
            PrezzoValAzienda = Prezzo

            ' The net price is derived from PrezzoVendita and the nine cascading discounts only.
            ' ScontoNC and ScontoPag do not enter this figure.
            Dim PrezzoNetto As Decimal = CalcolaPrezzoScontatoRigaFatturaProforma(PrezzoVendita, _
                                       Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)

            Dim PrezzoNettoVal As Decimal = PrezzoNetto

            ' A zero exchange rate is replaced by 1 and the currency net price is left equal to
            ' the net price. The replaced value is also what gets stored in CAMBIO, so a row never
            ' keeps a zero rate.
            If Cambio = 0 Then
                Cambio = 1
            Else
                ' Otherwise the currency net price is the net price divided by the rate, rounded
                ' to 6 decimals away from zero. Example: net 10 with Cambio 1.2 gives 8.333333.
                PrezzoNettoVal = Math.Round(PrezzoNetto / Cambio, 6, MidpointRounding.AwayFromZero)
            End If

            ' calcolo il VaTot
            Dim VaTot As Decimal = Math.Round(PrezzoNetto * QuantitaVendita, 2, MidpointRounding.AwayFromZero)
            ' Both totals are net price times QuantitaVendita, rounded to 2 decimals away from
            ' zero. Example: net 10, rate 1.2, quantity 3 gives VaTot = 30.00 and VaTotVa =
            ' 8.333333 × 3 = 24.999999, which rounds to 25.00. Note that Quantita is not used for
            ' these totals.
            Dim VaTotVa As Decimal = Math.Round(PrezzoNettoVal * QuantitaVendita, 2, MidpointRounding.AwayFromZero)

            ' The payment discount is recalculated from the freshly computed totals before the row
            ' is rewritten. A failure stops the update with the row key in the error text.
            If Not RicalcolaScontoPagamentoRigaFatturaProforma(DBdata, DBdataTran, ChiaveRiga, RigaProforma.TipoRiga, CodiceProdotto, _
                                    VaTot, VaTotVa, ScontoPag, Omaggio) Then

                Throw New Exception("er_RicalcolaScontoPagamentoRigaFatturaProforma_" & ChiaveRiga)
            End If

            ' Consorzio, Associazione and AreaManager come from the stored row, so this update
            ' rewrites them with their current values rather than changing them.
            If Not ModificaRigaFatturaProforma_Dati(DBdata, DBdataTran, ChiaveRiga, RigaProforma.TipoRiga, _
                                                  CodiceProdotto, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, _
                                                  Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, CodiceIva, RiferimentiCliente, _
                                                 DataRiferimentiCliente, Omaggio, Cambio, PrezzoValAzienda, DescProdotto, _
                                                 RigaProforma.Consorzio, RigaProforma.Associazione, RigaProforma.AreaManager, _
                                                 VaTot, VaTotVa, UMVendita, QuantitaVendita, PrezzoVendita, Valuta) Then
                Throw New Exception("er_ModificaRigaFatturaProforma_Dati")
            End If

            ' PesoTot starts from the stored weight. Non-article rows, and article rows whose
            ' selling unit is not a weight unit, therefore keep their weight unchanged.
            Dim AggiornaTestataProf As Boolean = False
            Dim PesoTot As Decimal = RigaProforma.Peso

            ' Only article rows have their weight recalculated and rewritten below.
            If RigaProforma.TipoRiga = TipoRigaCicloAttivo.Articolo Then
                'per le righe di tipo articolo

                If (
                    Not ((UMVendita & "").Trim = "") AndAlso
                    (Utility.GetCodeValue(DBdataRead, "an_unitmisurapeso", UMVendita, "CODICE", "CODICE", True, Nothing, "", -1) & "").trim <> "") Then

                    ' Reached only when UMVendita is not blank and is found in an_unitmisurapeso
                    ' through the read connection. The weight is then converted from the selling
                    ' quantity in that unit, and -1 is the value treated as a failed conversion.
                    PesoTot = Utility.ConversionePesoProdotti(DBdataRead, UMVendita, QuantitaVendita)
                    If PesoTot = -1 Then Throw New Exception("er_ConversionePesoProdotti")

                End If

                ' The header weight flag is raised only if the weight actually changed. The
                ' following call rewrites the stored package count and customs tariff unchanged,
                ' and it refreshes the header itself with its flag set to True. For article rows,
                ' that refresh happens even when AggiornaTestata is False.
                If RigaProforma.Peso <> PesoTot Then AggiornaTestataProf = True

                'effettuo la modifica solo sul peso
                If Not ModificaPesiColliRigaFatturaProforma(DBdata, DBdataTran, RigaProforma.ChiaveFattura, RigaProforma.Chiave, _
                                                           Convert.ToInt32(RigaProforma.Colli), PesoTot, _
                                                           RigaProforma.TariffaDoganale) Then Throw New Exception("")
            End If

            ' When requested, the header is refreshed once more at the end, with the weight flag
            ' computed above; for non-article rows that flag stays False.
            If AggiornaTestata Then
                If AggiornaTestataFatturaProforma(DBdata, DBdataTran, RigaProforma.ChiaveFattura, True, AggiornaTestataProf) = False Then
                    Throw New Exception("er_AggiornaTestataFatturaProforma_" & RigaProforma.ChiaveFattura)
                End If
            End If

            Return True


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the row fields in a single UPDATE. Numbers and most strings are placed into the SQL
    ''' text as literals, while the user, the program and the VAT code are passed as ODBC
    ''' parameters. The update must hit exactly one row.
    ''' </summary>
    Private Function ModificaRigaFatturaProforma_Dati(ByRef DBdata As Odbc.OdbcConnection, _
                                               ByRef DBdataTran As Odbc.OdbcTransaction, _
                                               ByVal ChiaveRiga As Integer, _
                                               ByVal TipoRiga As TipoRigaCicloAttivo, _
                                               ByVal CodiceProdotto As String, _
                                               ByVal Quantita As Decimal, _
                                               ByVal Prezzo As Decimal, _
                                               ByVal Sconto1 As Decimal, _
                                               ByVal Sconto2 As Decimal, _
                                               ByVal Sconto3 As Decimal, _
                                               ByVal Sconto4 As Decimal, _
                                               ByVal Sconto5 As Decimal, _
                                               ByVal Sconto6 As Decimal, _
                                               ByVal Sconto7 As Decimal, _
                                               ByVal Sconto8 As Decimal, _
                                               ByVal Sconto9 As Decimal, _
                                               ByVal ScontoNC As Decimal, _
                                               ByVal CodiceIva As String, _
                                               ByVal RiferimentiCliente As String, _
                                               ByVal DataRiferimentiCliente As Integer, _
                                               ByVal Omaggio As Boolean, _
                                               ByVal Cambio As Decimal, _
                                               ByVal PrezzoValAzienda As Decimal, _
                                               ByVal DescProdotto As String, _
                                               ByVal Consorzio As String, _
                                               ByVal Associazione As String, _
                                               ByVal AreaManager As String, _
                                               ByVal VaTot As Decimal, _
                                               ByVal VaTotVa As Decimal, _
                                               ByVal UMVendita As String, _
                                               ByVal QuantitaVendita As Decimal, _
                                               ByVal PrezzoVendita As Decimal, _
                                               ByVal Valuta As String) As Boolean

        Dim SQLString As String

        Try

            ' Description and note rows are always stored with quantity 1, whatever value was
            ' passed in.
            If TipoRiga = TipoRigaCicloAttivo.Descrizione OrElse _
                TipoRiga = TipoRigaCicloAttivo.Nota Then
                Quantita = 1
            End If

            ' ODBC parameters are positional, so the AddWithValue calls below must follow the
            ' order of the ? marks in the text: PWUTENTE, PWPROGRAMMA, then CODICEIVA. Adding or
            ' moving a ? requires the matching change below.
            SQLString = "UPDATE dt_fatpro_rows"
            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE=?,"
            SQLString &= " PWPROGRAMMA=?,"
            ' Appending "" turns a Nothing string into an empty one before ValidateString.
            ' RiferimentiCliente uses MatchType.FreeText, while the other text fields use
            ' MatchType.Generic.
            SQLString &= " CODICEARTICOLO='" & Utility.ValidateString(CodiceProdotto & "", MatchType.Generic) & "',"
            SQLString &= " DESCRIZIONEARTICOLO='" & Utility.ValidateString(DescProdotto & "", MatchType.Generic) & "',"
            ' Decimals are rounded to 6 places and any comma is replaced with a dot, so the SQL
            ' literal stays valid under a culture that prints the decimal separator as a comma.
            ' Example: 1,5 becomes 1.5.
            SQLString &= " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            SQLString &= " OMAGGIO=" & Utility.Convert_BooleanToInt(Omaggio) & ","
            SQLString &= " PREZZO=" & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            SQLString &= " SCONTO1=" & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            SQLString &= " SCONTO2=" & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            SQLString &= " SCONTO3=" & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            SQLString &= " SCONTO4=" & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            SQLString &= " SCONTO5=" & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            SQLString &= " SCONTO6=" & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            SQLString &= " SCONTO7=" & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            SQLString &= " SCONTO8=" & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            SQLString &= " SCONTO9=" & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            SQLString &= " SCONTONC=" & Math.Round(ScontoNC, 6).ToString.Replace(",", ".") & ","
            SQLString &= " CODICEIVA=?,"
            SQLString &= " RIFERIMENTICLIENTE='" & Utility.ValidateString(RiferimentiCliente & "", MatchType.FreeText) & "',"
            ' The customer reference date is an Integer and is written as a plain number.
            SQLString &= " DATARIFERIMENTICLIENTE=" & DataRiferimentiCliente & ","
            SQLString &= " CAMBIO=" & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            SQLString &= " PREZZOVALAZIENDA=" & Math.Round(PrezzoValAzienda, 6).ToString.Replace(",", ".") & ","
            SQLString &= " ASSOCIAZIONE='" & Utility.ValidateString(Associazione & "", MatchType.Generic) & "',"
            SQLString &= " CONSORZIO='" & Utility.ValidateString(Consorzio & "", MatchType.Generic) & "',"
            SQLString &= " AREAMANAGER='" & Utility.ValidateString(AreaManager & "", MatchType.Generic) & "',"
            SQLString &= " VATOT=" & Math.Round(VaTot, 6).ToString.Replace(",", ".") & ","
            SQLString &= " VATOTVA=" & Math.Round(VaTotVa, 6).ToString.Replace(",", ".") & ","
            SQLString &= " UMVEN='" & Utility.ValidateString(UMVendita & "", MatchType.Generic) & "',"
            SQLString &= " QTAVEN=" & Math.Round(QuantitaVendita, 6).ToString.Replace(",", ".") & ","
            SQLString &= " PRZVEN=" & Math.Round(PrezzoVendita, 6).ToString.Replace(",", ".") & ","
            SQLString &= " VALUTA='" & Utility.ValidateString(Valuta & "", MatchType.Generic) & "'"
            SQLString &= " WHERE CHIAVE=" & ChiaveRiga

            Dim MyCommand As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Appending "" passes an empty string instead of Nothing when the login values are
            ' unset.
            MyCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            MyCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            MyCommand.Parameters.AddWithValue("CODICEIVA", CodiceIva & "")

            ' Exactly one affected row is required; an unknown key yields 0 and the update fails.
            If MyCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaProforma_Dati")
            End If


            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Wrapper pattern again: private connection and transaction, committed only when the inner
    ''' update, including its header refresh, succeeds.
    ''' </summary>
    Public Function ModificaPesiColliRigaFatturaProforma(ByVal ChiaveFattura As Integer, _
                                                   ByVal ChiaveRigaFattura As Integer, _
                                                   ByVal Colli As Integer, _
                                                   ByVal Peso As Decimal, _
                                                   ByVal TariffaDoganale As String) As Boolean
        Dim DBWrite As New Odbc.OdbcConnection
        Dim DBWTran As Odbc.OdbcTransaction = Nothing

        Try


            DBWrite.ConnectionString = Login.DBAziendaString
            DBWrite.Open()

            DBWTran = DBWrite.BeginTransaction()
            If ModificaPesiColliRigaFatturaProforma(DBWrite, DBWTran, ChiaveFattura, ChiaveRigaFattura, Colli, Peso, TariffaDoganale) = False Then Throw New Exception("er_ModificaPesiColliFatturaProforma")
            DBWTran.Commit()

            DBWrite.Close()
            Return True

        Catch ex As Exception
            If DBWTran IsNot Nothing Then DBWTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBWrite.State = ConnectionState.Closed Then DBWrite.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sets packages, weight and customs tariff on the row, then refreshes the invoice header in
    ''' the same transaction. Both steps must succeed for True to be returned.
    ''' </summary>
    Public Function ModificaPesiColliRigaFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, _
                                                            ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                            ByVal ChiaveFattura As Integer, _
                                                            ByVal ChiaveRigaFattura As Integer, _
                                                            ByVal Colli As Integer, _
                                                            ByVal Peso As Decimal, _
                                                            ByVal TariffaDoganale As String) As Boolean
        Try
            Dim SQLString As String = "UPDATE dt_fatpro_rows "

            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE=?,"
            SQLString &= " PWPROGRAMMA=?,"
            ' Colli is an Integer and goes into the SQL text as is. Weight gets the same rounding
            ' and decimal-dot treatment as the row data update.
            SQLString &= " COLLI=" & Colli & ","
            SQLString &= " PESO=" & Math.Round(Peso, 6).ToString.Replace(",", ".") & ","
            SQLString &= " TARIFFADOGANALE=?"
            SQLString &= " WHERE CHIAVE=" & ChiaveRigaFattura

            Dim MyCommand As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            MyCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            MyCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            MyCommand.Parameters.AddWithValue("TARIFFADOGANALE", TariffaDoganale & "")

            If MyCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaPesiColliRigaFatturaProforma")
            End If

            ' The header refresh is always run here, with its last flag set to True because
            ' packages and weight may have changed. This is why the core row update gets a header
            ' refresh for article rows even without AggiornaTestata.
            If Not AggiornaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura, True, True) Then
                Throw New Exception("Er_AggiornaTestataFatturaProforma")
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Commits only when the tariff update and its header refresh both succeed. The row key is
    ''' added to the error text so the log identifies the row.
    ''' </summary>
    Public Function ModificaTarifDoganaRigaFatturaProforma(ByVal ChiaveFattura As Integer, _
                                                          ByVal ChiaveRigaFattura As Integer, _
                                                          ByVal TariffaDoganale As String) As Boolean
        Dim DBWrite As New Odbc.OdbcConnection
        Dim DBWTran As Odbc.OdbcTransaction = Nothing

        Try

            DBWrite.ConnectionString = Login.DBAziendaString
            DBWrite.Open()

            DBWTran = DBWrite.BeginTransaction()

            If ModificaTarifDoganaRigaFatturaProforma(DBWrite, DBWTran, ChiaveFattura, ChiaveRigaFattura, TariffaDoganale) = False Then Throw New Exception("er_ModificaTarifDoganaRigaFatturaProforma_" & ChiaveRigaFattura)
            DBWTran.Commit()

            DBWrite.Close()
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If DBWTran IsNot Nothing Then DBWTran.Rollback()
            Return False
        Finally
            If Not DBWrite.State = ConnectionState.Closed Then DBWrite.Close()
        End Try

    End Function

    ''' <summary>
    ''' Changes only the customs tariff, which is passed as a parameter, then refreshes the header.
    ''' The last flag is False here, because neither weight nor packages are touched.
    ''' </summary>
    Public Function ModificaTarifDoganaRigaFatturaProforma(ByRef DBdata As Odbc.OdbcConnection, _
                                                             ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                             ByVal ChiaveFattura As Integer, _
                                                             ByVal ChiaveRigaFattura As Integer, _
                                                             ByVal TariffaDoganale As String) As Boolean
        Try

            Dim SQLString As String = "UPDATE dt_fatpro_rows "
            SQLString &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString &= " PWUTENTE=?,"
            SQLString &= " PWPROGRAMMA=?,"
            SQLString &= " TARIFFADOGANALE=?"
            SQLString &= " WHERE CHIAVE=" & ChiaveRigaFattura

            Dim MyCommand As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            MyCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            MyCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            MyCommand.Parameters.AddWithValue("TARIFFADOGANALE", TariffaDoganale & "")

            If MyCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaTarifDoganaRigaFatturaProforma_" & ChiaveRigaFattura)
            End If

            ' The header is refreshed after the tariff change in the same transaction, so a
            ' refresh failure also undoes the tariff change once the caller rolls back.
            If Not AggiornaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura, True, False) Then
                Throw New Exception("Er_AggiornaTestataFatturaProforma")
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

    '********************************************************************************
    '*
    '* Dato il codice della Riga Fattura di cui è richiesto il recupero delle note,
    '* richiama la funzione di servizio "RecuperaNoteRigaFatturaProforma"
    '* con una connessione ODBC privata.
    '*
    '* Restituisce un array di oggetti che andranno poi elaborati/riprocessati
    '* nel formato richiesto
    '*
    '* SE "Nothing", c'è qualcosa di sbagliato.
    '*
    '********************************************************************************
    Public Function RecuperaNoteRigaFatturaProforma(ByVal ChiaveRiga As Integer, _
                                                ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        ' Read-only wrapper: it opens a private connection and starts no transaction, so the inner
        ' call receives a transaction argument that is Nothing.
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListaNote As ArrayList
            Dim DBDataTran As Odbc.OdbcTransaction = Nothing

            ListaNote = RecuperaNoteRigaFatturaProforma(DBData, DBDataTran, ChiaveRiga, ModalitaRestituzione)

            DBData.Close()
            Return ListaNote

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' On any exception the result is Nothing, not an empty list, so callers can tell a
            ' failure apart from a row that has no notes.
            Return Nothing

        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

End Class
