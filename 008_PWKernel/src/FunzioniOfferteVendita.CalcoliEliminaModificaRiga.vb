' Reads, prices, deletes and modifies sales offer rows. Most operations have two forms: one opens
' its own ODBC connection (and, for writes, a transaction), and one works on a connection and
' optional transaction supplied by the caller. The price helpers all lead to one routine that
' applies nine discounts in sequence, and both the offer total and the row modification reuse it.
' Deletion and modification first load the stored row, then change dependent data in a fixed
' order, such as notes, kit rows, bill of materials, offer header, warehouse commitments and
' report links. Inner methods log any failure and return False, and the outer forms turn that into
' a rollback.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOfferteVendita

#Region "Righe di Offerta"

    ''' <summary>
    ''' Returns the most recent in-transit row for a customer and sales causal, or Nothing when no
    ''' row matches or an error is logged. A row matches when DITTA is blank, null or the logged-in
    ''' company, and STATO is blank or null. FiltroTipoRiga is pasted verbatim into an IN list, so
    ''' it must already be a comma-separated list of literals.
    ''' </summary>
    Public Function RecuperaUltimaRigaOffertaVenditaInTransito(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Cliente As String, ByVal CausaleVendita As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As RigaOffertaInTransito

        Try

            Dim riga As RigaOffertaInTransito = Nothing

            Dim comando As String = "SELECT * FROM dt_offven_tran WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"

            If FiltroTipoRiga <> "" Then comando = comando & " AND TIPORIGA IN (" & FiltroTipoRiga & ")"
            comando = comando & " AND ELEMENTO = ? "
            comando = comando & " AND CAUSALE = ? "

            ' The subquery repeats every outer filter, so the maximum PWDATA is taken only among
            ' rows the outer query could return. Without this, the maximum could belong to another
            ' customer or causal, and nothing would match.
            comando = comando & " AND PWDATA = (SELECT MAX(PWDATA) FROM dt_offven_tran WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            If FiltroTipoRiga <> "" Then comando = comando & " AND TIPORIGA IN (" & FiltroTipoRiga & ")"
            comando = comando & " AND ELEMENTO = ? "
            comando = comando & " AND CAUSALE = ? "
            comando &= " )"

            Dim cmd As System.Data.Odbc.OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                cmd = New System.Data.Odbc.OdbcCommand(comando, DBdata)
            Else
                cmd = New System.Data.Odbc.OdbcCommand(comando, DBdata, DBdataTran)
            End If

            ' ODBC markers are positional, so the six values must follow the order of the question
            ' marks: company, customer and causal for the outer query, then the same three for the
            ' subquery. Null inputs become empty strings.
            cmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            cmd.Parameters.AddWithValue("?", If(Cliente, ""))
            cmd.Parameters.AddWithValue("?", If(CausaleVendita, ""))
            cmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            cmd.Parameters.AddWithValue("?", If(Cliente, ""))
            cmd.Parameters.AddWithValue("?", If(CausaleVendita, ""))

            Dim ad As System.Data.Odbc.OdbcDataAdapter = New System.Data.Odbc.OdbcDataAdapter(cmd)

            Dim dt As New DataTable

            ad.Fill(dt)

            ' There is no ORDER BY, so when several rows share the maximum PWDATA, the row taken
            ' is whichever the driver returns first; the loop stops after it. Notes are read only
            ' when RecuperaNote is True; otherwise ListaNote stays Nothing.
            For Each row In dt.Rows

                Dim ListaNote As ArrayList = Nothing

                If RecuperaNote Then ListaNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, row("CHIAVE"), ModalitaRestituzioneNote)

                riga = RiempiStrutturaRigaOffertaInTransito(row, ListaNote)

                Exit For
            Next

            Return riga

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a connection from Login.DBAziendaString and delegates to the transaction-aware
    ''' overload with no transaction. The Finally block closes the connection even when the call
    ''' throws. If an error occurs before the result is assigned, the implicit return value of 0 is
    ''' returned.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOfferta(ByVal ChiaveRigaOfferta As Integer) As Double

        Dim DBdata As New System.Data.Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            CalcolaPrezzoScontatoRigaOfferta = CalcolaPrezzoScontatoRigaOfferta(DBdata, Nothing, ChiaveRigaOfferta)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the stored row without its notes, which pricing does not use, and prices it. This uses
    ''' the same path as the next overload, but no transaction is passed.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOfferta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ChiaveRigaOfferta As Integer) As Double

        Try

            CalcolaPrezzoScontatoRigaOfferta = CalcolaPrezzoScontatoRigaOfferta(RecuperaRigaOffertaVendita(DBdata, Nothing, ChiaveRigaOfferta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html))

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Function

    ''' <summary>
    ''' Passing DBdataTran lets the row be read inside the caller's open transaction, so values
    ''' written earlier in that transaction are the ones priced.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOfferta(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveRigaOfferta As Integer) As Double

        Try

            CalcolaPrezzoScontatoRigaOfferta = CalcolaPrezzoScontatoRigaOfferta(RecuperaRigaOffertaVendita(DBdata, DBdataTran, ChiaveRigaOfferta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html))

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Function

    ''' <summary>
    ''' Prices a row from PrezzoVendita and its nine discounts; the row's Prezzo field is not used.
    ''' The Decimal result is widened to Double. A Nothing row raises an exception, which is logged
    ''' and turned into 0.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOfferta(ByVal RigaOfferta As RigaOfferta) As Double

        Try

            Return CalcolaPrezzoScontatoRigaOfferta(RigaOfferta.PrezzoVendita, RigaOfferta.Sconto1, RigaOfferta.Sconto2, RigaOfferta.Sconto3, RigaOfferta.Sconto4, RigaOfferta.Sconto5, RigaOfferta.Sconto6, RigaOfferta.Sconto7, RigaOfferta.Sconto8, RigaOfferta.Sconto9, RigaOfferta.Omaggio)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Applies the discounts in sequence, each to the price already reduced by the ones before it,
    ''' so discounts compound instead of adding up. For example, a price of 100 with Sconto1 = 10
    ''' and Sconto2 = 20 becomes 90 and then 72, not 70. A zero discount is skipped, a negative one
    ''' raises the price, and a value of 100 brings the price to 0, so later discounts have no
    ''' effect.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOfferta(ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal omaggio As Boolean) As Decimal

        Try

            Dim PrezzoScontato As Decimal = 0

            ' A free row (omaggio True) is priced at 0, whatever its price and discounts.
            If Not omaggio Then

                PrezzoScontato = Prezzo

                ' A zero price stays 0, so the discount steps are skipped.
                If PrezzoScontato <> 0 Then

                    If Sconto1 <> 0 Then
                        PrezzoScontato -= (PrezzoScontato * Sconto1) / 100
                    End If

                    If Sconto2 <> 0 Then
                        PrezzoScontato -= (PrezzoScontato * Sconto2) / 100
                    End If

                    If Sconto3 <> 0 Then
                        PrezzoScontato -= (PrezzoScontato * Sconto3) / 100
                    End If

                    If Sconto4 <> 0 Then
                        PrezzoScontato -= (PrezzoScontato * Sconto4) / 100
                    End If

                    If Sconto5 <> 0 Then
                        PrezzoScontato -= (PrezzoScontato * Sconto5) / 100
                    End If

                    If Sconto6 <> 0 Then
                        PrezzoScontato -= (PrezzoScontato * Sconto6) / 100
                    End If

                    If Sconto7 <> 0 Then
                        PrezzoScontato -= (PrezzoScontato * Sconto7) / 100
                    End If

                    If Sconto8 <> 0 Then
                        PrezzoScontato -= (PrezzoScontato * Sconto8) / 100
                    End If

                    If Sconto9 <> 0 Then
                        PrezzoScontato -= (PrezzoScontato * Sconto9) / 100
                    End If

                End If

            End If

            Return PrezzoScontato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing from a Decimal function yields 0, so an error such as an
            ' arithmetic overflow is logged and reported as a zero price.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the transaction-aware overload; on error it logs
    ''' the exception and returns 0.
    ''' </summary>
    Public Function CalcolaTotaleRigheOffertaVendita(ByVal ChiaveOfferta As Integer) As Double

        Dim DBdata As New System.Data.Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            CalcolaTotaleRigheOffertaVendita = CalcolaTotaleRigheOffertaVendita(DBdata, Nothing, ChiaveOfferta)
            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' For a caller that holds an open connection but no transaction; it passes Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function CalcolaTotaleRigheOffertaVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal ChiaveOfferta As Integer) As Double

        Try

            CalcolaTotaleRigheOffertaVendita = CalcolaTotaleRigheOffertaVendita(DBdata, Nothing, ChiaveOfferta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Reads every row of the offer without notes and sums its line amounts in a Double
    ''' accumulator, which is converted to Decimal on return.
    ''' </summary>
    Public Function CalcolaTotaleRigheOffertaVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveOfferta As Integer) As Decimal

        Try

            Dim ImportoOfferta As Double = 0

            Dim ListaRighe As ArrayList = RecuperaRigheOffertaVendita(DBdata, DBdataTran, ChiaveOfferta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")

            For Each r As FunzioniOfferteVendita.RigaOfferta In ListaRighe
                ' The total sums QuantitaVendita times the discounted price with no per-line rounding.
                ' For example, lines (2 × 72) and (3 × 10) give 174. An offer with no rows totals
                ' 0.
                ImportoOfferta += CDbl(r.QuantitaVendita) * CalcolaPrezzoScontatoRigaOfferta(r)
            Next

            Return ImportoOfferta

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing gives 0 here, the same value an offer with no rows produces.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs the deletion in its own transaction. It commits only when the inner overload returns
    ''' True. A False result is turned into an exception, and any exception rolls back every delete
    ''' and header update made so far.
    ''' </summary>
    Public Function EliminaRigaOffertaVendita(ByVal Chiave As Integer, ByVal AggiornaTestata As Boolean) As Boolean

        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaRigaOffertaVendita(DBdata, DBdataTran, Chiave, AggiornaTestata) Then Throw New Exception("er_EliminaRigaOffertaVendita")

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection even after a rollback or a failed open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the row with its notes (the True argument), because the next overload deletes only the
    ''' notes found in ListaNote; a row loaded without notes would leave them in place. A key that
    ''' is not greater than 0 is treated as row not found.
    ''' </summary>
    Public Function EliminaRigaOffertaVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal AggiornaTestata As Boolean) As Boolean

        Try

            Dim RigaOrigine As RigaOfferta = RecuperaRigaOffertaVendita(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If Not RigaOrigine.Chiave > 0 Then Throw New Exception("er_RigaOrigine")

            If Not EliminaRigaOffertaVendita(DBdata, DBdataTran, RigaOrigine, AggiornaTestata) Then Throw New Exception("er_EliminaRigaOffertaVendita")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Funzione che cancella la riga dell'offerta e aggiorna la testata dell'offerta
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="RigaOrigine">Riga da cancellare</param>
    ''' <param name="AggiornaTestata">True per aggiornare la testata dell'offerta</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaRigaOffertaVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal RigaOrigine As RigaOfferta, ByVal AggiornaTestata As Boolean) As Boolean

        Try

            'cancella commenti della riga dell'offerta
            If RigaOrigine.ListaNote Is Nothing = False Then

                ' Notes are deleted first, each one on its own; the first failure aborts the whole
                ' deletion.
                For Each n As FunzioniCommenti.Nota In RigaOrigine.ListaNote
                    If Not EliminaNotaRigaOfferta(DBdata, DBdataTran, n, False) Then Throw New Exception("er_EliminaNotaRigaOfferta")
                Next

            End If

            'cancella la riga dell'offerta passando la chiave del database in modo da prendere il record corretto
            Dim Where As New System.Collections.Specialized.StringCollection
            ' Deletes by primary key, and the delete must affect exactly one record. A count of 0
            ' or more than 1 is treated as failure, so the caller's transaction is rolled back.
            Where.Add("CHIAVE=" & RigaOrigine.Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_offven_rows", Where, True) <> 1 Then Throw New Exception("er_EliminaRigaOffertaVendita")

            'cancella le eventuali righe che riferiscono il kit all'interno dell'offerta
            If Not EliminaRigheCollegateKKit(DBdata, DBdataTran, RigaOrigine.Chiave) Then Throw New Exception("er_EliminaRigheCollegateKKit_" & RigaOrigine.Chiave)

            ' The header is updated only after the row and its kit rows have been deleted within
            ' the same transaction.
            If AggiornaTestata Then
                If Not AggiornaTestataOffertaVendita(DBdata, DBdataTran, RigaOrigine.ChiaveOfferta) Then Throw New Exception("er_AggiornaTestataOffertaVendita")
            End If

            ' References, warehouse commitments and report links are handled only for rows of type
            ' Normale; other row types skip these steps.
            If RigaOrigine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then

                'cancella le referenze della riga cancellata
                If Not EliminaReferenzeRiga(DBdata, DBdataTran, RigaOrigine.Chiave) Then Throw New Exception("Er_EliminaReferenzeRiga_" & RigaOrigine.Chiave)

                ' Warehouse commitments are recalculated only when the company parameter
                ' IMPEGNIMAGAOFFVEN exists and parses as True. A value that Boolean.Parse cannot
                ' read throws, which fails the deletion. The recalculation runs after the row is
                ' deleted, in the same transaction, for that row's product and warehouse.
                If Login.ParametriAziendali.ContainsKey("IMPEGNIMAGAOFFVEN") AndAlso Boolean.Parse(Login.ParametriAziendali("IMPEGNIMAGAOFFVEN")) Then

                    Dim gc_FunzioniMagazzino As New PWKernel.FunzioniMagazzino(Login)
                    If Not gc_FunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OffVen(DBdata, DBdataTran, RigaOrigine.Prodotto, RigaOrigine.Magazzino) _
                        Then Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OffVen_" & RigaOrigine.Magazzino & "_" & RigaOrigine.Prodotto)

                End If

                ' The row is unlinked from reports using both the row key and the offer key; a
                ' False result fails the whole deletion.
                Dim gc_FunzioniRapportini As New PWKernel.FunzioniRapportini(Login)
                If Not gc_FunzioniRapportini.SlegaOfferta(DBdata, DBdataTran, RigaOrigine.Chiave, RigaOrigine.ChiaveOfferta) Then Throw New Exception("er_slegaoffertarapportino")

            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Funzione che cancella le righe legate ad un riga padre
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveRiga">chiave della riga padre da eliminare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaRigheCollegateKKit(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer) As Boolean

        Try

            Dim Where As New System.Collections.Specialized.StringCollection
            ' Deletes every row whose KKIT points at the given parent row. Deleting zero rows
            ' counts as success, since a parent may have no linked rows; only a negative count
            ' from Utility.DeleteRecord is an error.
            Where.Add("KKIT=" & ChiaveRiga)

            If Utility.DeleteRecord(DBData, DBDataTran, "dt_offven_rows", Where, True) <= -1 Then Throw New Exception("er_Utility.DeleteRecord KKIT = " & ChiaveRiga)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Funzione che modifica una riga di offerta
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaRigaOffertaVendita(ByVal ChiaveRiga As Integer, ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal CodiceProdotto As String, ByVal DataConsegnaRichiesta As Integer, ByVal UM As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal CodiceIva As String, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal Magazzino As String, ByVal Omaggio As Boolean, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, ByVal AggiornaTestata As Boolean, ByVal DescrizioneProdotto As String, ByVal RicalcoloPrzNetto As Boolean, ByVal Promozione As Integer, ByVal KKit As Integer, ByVal dimensLun As Decimal, ByVal dimensLar As Decimal, ByVal dimensAlt As Decimal, ByVal dimensioni As String, ByVal volume As Decimal, ByVal Valuta As String, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal DataConsegnaPrevista As Integer, ByVal Commessa As String, ByVal PrezzoNettoListino As Decimal) As Boolean

        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction makes the row update, bill of materials rebuild, warehouse
            ' recalculation and header update commit together. If the inner overload returns False
            ' or throws, all of them roll back together.
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaRigaOffertaVendita(DBdata, DBdataTran, ChiaveRiga, Intestatario, ClienteFatturazione, CodiceProdotto, DataConsegnaRichiesta, UM, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, CodiceIva, Riferimenti, DataRiferimenti, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, Magazzino, Omaggio, InserisciDistintaBaseInTabellaDistinta, AggiornaTestata, DescrizioneProdotto, RicalcoloPrzNetto, Promozione, KKit, dimensLun, dimensLar, dimensAlt, dimensioni, volume, Valuta, UMVendita, QuantitaVendita, PrezzoVendita, DataConsegnaPrevista, Commessa, PrezzoNettoListino) Then Throw New Exception("er_ModificaRigaOffertaVendita")

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            ' Rollback is attempted only if BeginTransaction was reached; when opening the
            ' connection fails, DBdataTran is still Nothing.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    Public Function ModificaRigaOffertaVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Intestatario As String, ByVal ClienteFatturazione As String, ByVal CodiceProdotto As String, ByVal DataConsegnaRichiesta As Integer, ByVal UM As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal CodiceIva As String, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal Magazzino As String, ByVal Omaggio As Boolean, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, ByVal AggiornaTestataOfferta As Boolean, ByVal DescrizioneProdotto As String, ByVal RicalcoloPrzNetto As Boolean, ByVal Promozione As Integer, ByVal KKit As Integer, ByVal dimensLun As Decimal, ByVal dimensLar As Decimal, ByVal dimensAlt As Decimal, ByVal dimensioni As String, ByVal volume As Decimal, ByVal Valuta As String, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal DataConsegnaPrevista As Integer, ByVal Commessa As String, ByVal PrezzoNettoListino As Decimal) As Boolean

        Try

            ' The stored row is read before anything is written. Its TipoRiga, DataOfferta,
            ' Magazzino, Quantita, Prodotto and ChiaveOfferta drive the later steps and the
            ' comparisons with the new values.
            Dim DatiOrigine As RigaOfferta = RecuperaRigaOffertaVendita(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If Not DatiOrigine.Chiave > 0 Then Throw New Exception("er_RecuperaRigaOffertaVendita")

            ' The discounted price is computed from PrezzoVendita, not Prezzo, with the same
            ' sequence of discounts used for totals, so a free row gets zero amounts.
            Dim PrezzoVenditaScontato As Decimal = CalcolaPrezzoScontatoRigaOfferta(PrezzoVendita, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, Omaggio)

            ' CambioVal starts at 1 and PrezzoVal at the company-currency price. They change only
            ' when the row currency differs from Login.ValutaAzienda, in which case the conversion
            ' uses the offer date of the stored row.
            Dim CambioVal As Decimal = 1
            Dim PrezzoVal As Decimal = PrezzoVenditaScontato

            If Login.ValutaAzienda <> Valuta Then
                PrezzoVal = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, Valuta, DatiOrigine.DataOfferta, PrezzoVenditaScontato, CambioVal)
            End If

            ' Both line amounts are rounded to 2 decimals, with ties rounded away from zero. For
            ' example, a discounted price of 72 with QuantitaVendita 3 gives 216, and a product of
            ' 2.345 becomes 2.35 rather than the 2.34 that banker's rounding would give. ScontoVal
            ' is in the company currency and AMC_ScontoVal in the row currency; when the
            ' currencies are equal, the two values match.
            Dim ScontoVal As Decimal = Math.Round(PrezzoVenditaScontato * QuantitaVendita, 2, MidpointRounding.AwayFromZero)
            Dim AMC_ScontoVal As Decimal = Math.Round(PrezzoVal * QuantitaVendita, 2, MidpointRounding.AwayFromZero)


            ' Writes the new values but keeps the stored TipoRiga instead of taking one from the
            ' caller.
            If Not ModificaRigaOffertaVendita_Dati(DBdata, DBdataTran, ChiaveRiga, DatiOrigine.TipoRiga, Intestatario, ClienteFatturazione, CodiceProdotto, DataConsegnaRichiesta, UM, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, CodiceIva, Riferimenti, DataRiferimenti, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, Magazzino, Omaggio, DescrizioneProdotto, RicalcoloPrzNetto, ScontoVal, CambioVal, AMC_ScontoVal, Promozione, KKit, dimensLun, dimensLar, dimensAlt, dimensioni, volume, Valuta, UMVendita, QuantitaVendita, PrezzoVendita, DataConsegnaPrevista, Commessa, PrezzoNettoListino) Then Throw New Exception("er_ModificaRigaOffertaVendita_Dati")

            ' When requested, the row's bill of materials is rebuilt. Existing entries are deleted
            ' first so the reinsertion does not add to them, then the children of CodiceProdotto
            ' valid at the offer date are inserted with their coefficients. A product with no
            ' children leaves the row with no entries.
            If InserisciDistintaBaseInTabellaDistinta Then

                If Not EliminaRigaOfferta_Distinta(DBdata, DBdataTran, ChiaveRiga) Then Throw New Exception("er_EliminaRigaOfferta_Distinta")


                Dim gc_FunzioniDistintaBase As New FunzioniDistintaBase(Login)

                Dim ListaDBase As ArrayList = gc_FunzioniDistintaBase.RecuperaFigli(DBdata, DBdataTran, CodiceProdotto, DatiOrigine.DataOfferta, "", 1D, False)

                If ListaDBase.Count > 0 Then

                    For Each x As FunzioniDistintaBase.DistintaBase In ListaDBase

                        If Not InserisciRigaOffertaVendita_Distinta(DBdata, DBdataTran, ChiaveRiga, x.Codice, x.Coefficiente) Then Throw New Exception("er_InserisciRigaOfferta_Distinta")

                    Next

                End If

            End If


            ' Warehouse commitments are recalculated only for Normale rows, only when the
            ' warehouse or Quantita changed, and only when IMPEGNIMAGAOFFVEN is True. A change
            ' limited to QuantitaVendita does not trigger a recalculation.
            If DatiOrigine.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then

                If DatiOrigine.Magazzino <> Magazzino OrElse DatiOrigine.Quantita <> Quantita Then

                    If Login.ParametriAziendali.ContainsKey("IMPEGNIMAGAOFFVEN") AndAlso Boolean.Parse(Login.ParametriAziendali("IMPEGNIMAGAOFFVEN")) Then

                        Dim gc_FunzioniMagazzino As New PWKernel.FunzioniMagazzino(Login)
                        ' The stored warehouse is always recalculated, and if the row moved to
                        ' another warehouse, the new one is recalculated too. Both calls use the
                        ' product as it was stored before the change.
                        If Not gc_FunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OffVen(DBdata, DBdataTran, DatiOrigine.Prodotto, DatiOrigine.Magazzino) _
                            Then Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OffVen_" & DatiOrigine.Magazzino & "_" & DatiOrigine.Prodotto)

                        If DatiOrigine.Magazzino <> Magazzino Then

                            If Not gc_FunzioniMagazzino.RicalcolaProgrGiacenze_ImpegniMaga_OffVen(DBdata, DBdataTran, DatiOrigine.Prodotto, Magazzino) _
                                Then Throw New Exception("er_RicalcolaProgrGiacenze_ImpegniMaga_OffVen_" & Magazzino & "_" & DatiOrigine.Prodotto)

                        End If

                    End If

                End If
            End If

            ' The header update comes last, so it runs after the row and its dependent data have
            ' been written in the transaction.
            If AggiornaTestataOfferta Then
                If Not AggiornaTestataOffertaVendita(DBdata, DBdataTran, DatiOrigine.ChiaveOfferta) Then Throw New Exception("er_AggiornaTestataOffertaVendita")
            End If


            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

End Class
