' Reads, checks and records stock withdrawals kept in the dt_lotti_prel table, where each row ties
' a lot to a destination line through a destination type code and key. The lookup functions find
' rows by destination and lot, by lot key, or by origin withdrawal key, and each builds a list by
' passing every row to RiempiStrutturaPrelievo. ControllaCompletamentoPrelievi reads the quantity
' required by the destination line, subtracts the withdrawn quantities and reports whether the
' line is covered and whether a final check is needed. Overloads without a connection open one
' from Login.DBAziendaString and delegate to the overload that takes a connection and an optional
' transaction. Exceptions are logged with Utility.LogRecord and become Nothing, -1 or Errore, so
' callers must check the returned value.
Imports System.Data.Odbc
Partial Public Class FunzioniControlloQualita

#Region " Prelievi "


    ''' <summary>
    ''' Lists withdrawals still active for one destination line and one lot. The destination type
    ''' becomes a TIPODESTINAZIONE code, and the two keys are appended as numbers. Example:
    ''' RigaDDTVendita with destination 120 and lot 45 adds " AND TIPODESTINAZIONE='D' AND
    ''' CHIAVEDESTINAZIONE=120 AND CHIAVELOTTOPRELIEVO=45" to the base filter. Rows with a null or
    ''' empty company, or with the current company, are accepted, and so are rows with a null or
    ''' empty STATO.
    ''' </summary>
    Public Function RecuperaPrelieviDaDestinazioneELottoPrelievo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoDestinazione As TipoDestinazionePrelievo, ByVal ChiaveDestinazione As Integer, ByVal ChiaveLotto As Integer) As ArrayList

        Try
            Dim lista As New ArrayList
            Dim Query As String
            ' The single "?" is filled by the one parameter added below. ODBC binds parameters by
            ' position, so the name "@Azienda" plays no part in the match.
            Query = "SELECT * FROM dt_lotti_prel WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"

            ' A type value that no Case matches adds no TIPODESTINAZIONE condition, so rows of
            ' every type with the same keys are returned.
            Select Case TipoDestinazione
                Case TipoDestinazionePrelievo.RigaDDTVenditaInTransito
                    Query = Query & " AND TIPODESTINAZIONE='DT'"
                Case TipoDestinazionePrelievo.RigaDDTVendita
                    Query = Query & " AND TIPODESTINAZIONE='D'"
                Case TipoDestinazionePrelievo.RigaAllestimento
                    Query = Query & " AND TIPODESTINAZIONE='A'"
                Case TipoDestinazionePrelievo.RigaFatturaVendita
                    Query = Query & " AND TIPODESTINAZIONE='F'"
                Case TipoDestinazionePrelievo.RigaDaMovimento
                    Query = Query & " AND TIPODESTINAZIONE='M'"
                Case TipoDestinazionePrelievo.RigaDDTTrasportoInTransito
                    Query = Query & " AND TIPODESTINAZIONE='TT'"
                Case TipoDestinazionePrelievo.RigaDDTTrasporto
                    Query = Query & " AND TIPODESTINAZIONE='T'"
                Case TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento
                    Query = Query & " AND TIPODESTINAZIONE='IT'"
                Case TipoDestinazionePrelievo.DistintaOrdineProdPrelievo
                    Query = Query & " AND TIPODESTINAZIONE='IP'"
                Case TipoDestinazionePrelievo.DistintaOrdineProdImpegno
                    Query = Query & " AND TIPODESTINAZIONE='II'"
                Case TipoDestinazionePrelievo.DistintaOrdineProdCarico
                    Query = Query & " AND TIPODESTINAZIONE='IC'"
                Case TipoDestinazionePrelievo.OrdineProduzioneMovimentazione
                    Query = Query & " AND TIPODESTINAZIONE='PM'"
                Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzista
                    Query = Query & " AND TIPODESTINAZIONE='SC'"
                Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito
                    Query = Query & " AND TIPODESTINAZIONE='ST'"
                Case TipoDestinazionePrelievo.PrelievoDaTerzista
                    Query = Query & " AND TIPODESTINAZIONE='P'"
                Case TipoDestinazionePrelievo.PrelievoDaTerzistaInTransito
                    Query = Query & " AND TIPODESTINAZIONE='PT'"
            End Select

            Query = Query & " AND CHIAVEDESTINAZIONE=" & ChiaveDestinazione
            Query = Query & " AND CHIAVELOTTOPRELIEVO=" & ChiaveLotto

            Dim DBCom As OdbcCommand = Nothing
            ' When the caller has a transaction open on the connection, the command has to be
            ' enlisted in it, otherwise ADO.NET refuses to run it.
            If DBdataTran Is Nothing Then
                DBCom = New OdbcCommand(Query, DBdata)
            Else
                DBCom = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            ' Appending an empty string turns a Nothing company into "" before binding, so the
            ' parameter always carries a string.
            DBCom.Parameters.AddWithValue("@Azienda", Login.Azienda & "")
            Dim DBDa As New OdbcDataAdapter(DBCom)
            Dim DTdati As New DataTable
            DBDa.Fill(DTdati)
            ' The enumerator is handed to RiempiStrutturaPrelievo while positioned on the current
            ' row. If no rows match, the function returns an empty list, not Nothing.
            Dim riga1 As IEnumerator
            riga1 = DTdati.Rows.GetEnumerator
            Do Until riga1.MoveNext = False
                lista.Add(RiempiStrutturaPrelievo(riga1))
            Loop
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection, runs the query with no transaction and closes the connection. The
    ''' Finally block also closes it when an exception skipped the normal Close.
    ''' </summary>
    Public Function RecuperaPrelieviDaChiaveLotto(ByVal ChiaveLotto As Integer) As ArrayList
        Dim DBdati As New OdbcConnection
        Try
            DBdati.ConnectionString = Login.DBAziendaString
            DBdati.Open()
            Dim risultato As ArrayList = RecuperaPrelieviDaChiaveLotto(DBdati, Nothing, ChiaveLotto)
            DBdati.Close()
            Return risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdati.State <> ConnectionState.Closed Then
                DBdati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's connection without a transaction; the caller keeps ownership of the
    ''' connection and must keep it open.
    ''' </summary>
    Public Function RecuperaPrelieviDaChiaveLotto(ByRef DBdata As OdbcConnection, ByVal ChiaveLotto As Integer) As ArrayList
        Try
            Return RecuperaPrelieviDaChiaveLotto(DBdata, Nothing, ChiaveLotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other lookups, this query filters only on the lot key, so it returns rows of any
    ''' company and any STATO, including rows that are no longer active. The key is compared as a
    ''' quoted string value.
    ''' </summary>
    Public Function RecuperaPrelieviDaChiaveLotto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveLotto As Integer) As ArrayList
        Try
            Dim Query As String
            Query = "SELECT * FROM dt_lotti_prel WHERE CHIAVELOTTOPRELIEVO='" & Utility.ValidateString(ChiaveLotto, CType(4, TelnoVan.TelnoVan.MatchType)) & "'"

            Dim DBCom As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCom = New OdbcCommand(Query, DBdata)
            Else
                DBCom = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Dim DBDa As New OdbcDataAdapter(DBCom)
            Dim DTdati As New DataTable
            DBDa.Fill(DTdati)
            Dim riga1 As IEnumerator
            riga1 = DTdati.Rows.GetEnumerator
            ' The list is created only after the fill succeeds. A failure before this point
            ' returns Nothing from the catch block.
            Dim lista As New ArrayList
            Do Until riga1.MoveNext = False
                lista.Add(RiempiStrutturaPrelievo(riga1))
            Loop
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same connection handling as the lot-key wrapper above. The string key reaches the Integer
    ''' overload through the delegation below.
    ''' </summary>
    Public Function RecuperaPrelieviDaChiavePrelievoOrigine(ByVal ChiavePrelievoOrigine As String) As ArrayList
        Dim DBdati As New OdbcConnection
        Try
            DBdati.ConnectionString = Login.DBAziendaString
            DBdati.Open()
            Dim risultato As ArrayList = RecuperaPrelieviDaChiavePrelievoOrigine(DBdati, Nothing, ChiavePrelievoOrigine)
            DBdati.Close()
            Return risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdati.State <> ConnectionState.Closed Then
                DBdati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The String key is passed to the overload that takes an Integer, so it is converted to
    ''' Integer there. A value that is not numeric throws, and the catch returns Nothing.
    ''' </summary>
    Public Function RecuperaPrelieviDaChiavePrelievoOrigine(ByRef DBdata As OdbcConnection, ByVal ChiavePrelievoOrigine As String) As ArrayList
        Try
            Return RecuperaPrelieviDaChiavePrelievoOrigine(DBdata, Nothing, ChiavePrelievoOrigine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same company and empty-state filter as the destination lookup, so only active
    ''' withdrawals are returned. The origin key is appended as a number, and the "?" is again bound
    ''' to the company.
    ''' </summary>
    Public Function RecuperaPrelieviDaChiavePrelievoOrigine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePrelievoOrigine As Integer) As ArrayList
        'Restituisce i prelievi che utilizzano i lotti di controllo partendo dalla riconciliazione
        Try
            Dim lista As New ArrayList
            Dim Query As String

            Query = "SELECT * FROM dt_lotti_prel WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Query = Query & " AND CHIAVEPRELIEVOORIGINE=" & ChiavePrelievoOrigine

            Dim DBCom As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCom = New OdbcCommand(Query, DBdata)
            Else
                DBCom = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            DBCom.Parameters.AddWithValue("@Azienda", Login.Azienda & "")
            Dim DBDa As New OdbcDataAdapter(DBCom)
            Dim DTdati As New DataTable
            DBDa.Fill(DTdati)
            Dim riga1 As IEnumerator
            riga1 = DTdati.Rows.GetEnumerator
            Do Until riga1.MoveNext = False
                lista.Add(RiempiStrutturaPrelievo(riga1))
            Loop
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wrapper that owns the connection. It never passes SaltaFittizi, so fictitious lots always
    ''' count toward coverage on this path. Any exception returns Errore.
    ''' </summary>
    Public Function ControllaCompletamentoPrelievi(ByVal TipoDestinazione As TipoDestinazionePrelievo, ByVal ChiaveDestinazione As Integer, ByVal Magazzino As String) As ResultContrComplPrelievi

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim risultato As ResultContrComplPrelievi = ControllaCompletamentoPrelievi(DBData, TipoDestinazione, ChiaveDestinazione, Magazzino)
            DBData.Close()
            Return risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ResultContrComplPrelievi.Errore
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Works in two phases. First it reads the required quantity from the destination record of the
    ''' given type. Then it subtracts the quantity of each active withdrawal pointing at that
    ''' destination in the given warehouse. A type with no Case in the first Select, such as
    ''' RigaDaMovimento, leaves Quantita at 0, so the final test treats it as covered.
    ''' </summary>
    Public Function ControllaCompletamentoPrelievi(ByRef DBdata As OdbcConnection, ByVal TipoDestinazione As TipoDestinazionePrelievo, ByVal ChiaveDestinazione As Integer, ByVal Magazzino As String, Optional ByVal SaltaFittizi As Boolean = False) As ResultContrComplPrelievi

        Try
            Dim Prodotto As String = ""
            Dim Quantita As Decimal = 0

            Select Case TipoDestinazione
                Case TipoDestinazionePrelievo.RigaDDTVenditaInTransito
                    Dim FunzDDTVendita As New FunzioniDDTVendita(Login)
                    Dim RigaDDT As FunzioniDDTVendita.RigaDDTInTransito = FunzDDTVendita.RecuperaRigaDDTVendita_InTransito(DBdata, ChiaveDestinazione, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    ' The sales line quantity goes through Decimal.Parse, so a value that cannot
                    ' be parsed throws and the method returns Errore.
                    Quantita = Decimal.Parse(RigaDDT.Quantita)
                    Prodotto = RigaDDT.Prodotto

                Case TipoDestinazionePrelievo.RigaDDTVendita
                    Dim FunzDDTVendita As New FunzioniDDTVendita(Login)
                    Dim RigaDDT As FunzioniDDTVendita.RigaDDT = FunzDDTVendita.RecuperaRigaDDTVendita(DBdata, ChiaveDestinazione, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    Quantita = Decimal.Parse(RigaDDT.Quantita)
                    Prodotto = RigaDDT.Prodotto

                Case TipoDestinazionePrelievo.RigaAllestimento
                    Dim FunzAllestimentoVendita As New FunzioniAllestimentiVendita(Login)
                    Dim RigaAllestimento As FunzioniAllestimentiVendita.RigaAllestimento = FunzAllestimentoVendita.RecuperaRigaAllestimentoVendita(DBdata, ChiaveDestinazione, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    Quantita = Decimal.Parse(RigaAllestimento.Quantita)
                    Prodotto = RigaAllestimento.Prodotto

                Case TipoDestinazionePrelievo.RigaFatturaVendita
                    Dim FunzFatture As New FunzioniFattureVendita(Login)
                    Dim RigaFatture As FunzioniFattureVendita.RigaFattura = FunzFatture.RecuperaRigaFatturaVendita(DBdata, ChiaveDestinazione, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    Quantita = Decimal.Parse(RigaFatture.Quantita)
                    Prodotto = RigaFatture.Prodotto

                Case TipoDestinazionePrelievo.RigaDDTTrasportoInTransito
                    Dim FunzDDTTrasporto As New FunzioniDDTTrasporto(Login)
                    Dim RigaDDT As FunzioniDDTTrasporto.RigaDDTInTransito = FunzDDTTrasporto.RecuperaRigaDDTTrasportoInTransito(DBdata, ChiaveDestinazione, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    Quantita = RigaDDT.Quantita
                    Prodotto = RigaDDT.Prodotto

                Case TipoDestinazionePrelievo.RigaDDTTrasporto
                    Dim FunzDDTTrasporto As New FunzioniDDTTrasporto(Login)
                    Dim RigaDDT As FunzioniDDTTrasporto.RigaDDT = FunzDDTTrasporto.RecuperaRigaDDTTrasporto(DBdata, ChiaveDestinazione, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    Quantita = RigaDDT.Quantita
                    Prodotto = RigaDDT.Prodotto

                Case TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento
                    Dim funzOrdProd As New FunzioniOrdiniProduzione(Login)
                    Dim RigaDistinta As FunzioniOrdiniProduzione.DistintaOrdine = funzOrdProd.RecuperaDistinta(DBdata, ChiaveDestinazione)
                    ' A key of zero or less means the bill of materials row was not found.
                    ' Throwing here makes the method return Errore instead of working against a
                    ' zero quantity.
                    If RigaDistinta.Chiave <= 0 Then Throw New Exception("er_RecuperaDistinta")
                    Quantita = RigaDistinta.Quantita
                    Prodotto = RigaDistinta.CodiceProdotto

                Case TipoDestinazionePrelievo.DistintaOrdineProdImpegno
                    Dim funzOrdProd As New FunzioniOrdiniProduzione(Login)
                    Dim RigaDistinta As FunzioniOrdiniProduzione.DistintaOrdine = funzOrdProd.RecuperaDistinta(DBdata, ChiaveDestinazione)
                    If RigaDistinta.Chiave <= 0 Then Throw New Exception("er_RecuperaDistinta")
                    Quantita = RigaDistinta.Quantita
                    Prodotto = RigaDistinta.Produttore

                Case TipoDestinazionePrelievo.DistintaOrdineProdCarico
                    Dim funzOrdProd As New FunzioniOrdiniProduzione(Login)
                    Dim RigaDistinta As FunzioniOrdiniProduzione.DistintaOrdine = funzOrdProd.RecuperaDistinta(DBdata, ChiaveDestinazione)
                    If RigaDistinta.Chiave <= 0 Then Throw New Exception("er_RecuperaDistinta")
                    Quantita = RigaDistinta.Quantita
                    Prodotto = RigaDistinta.CodiceProdotto

                Case TipoDestinazionePrelievo.DistintaOrdineProdPrelievo
                    Dim funzOrdProd As New FunzioniOrdiniProduzione(Login)
                    Dim RigaDistinta As FunzioniOrdiniProduzione.DistintaOrdine = funzOrdProd.RecuperaDistinta(DBdata, ChiaveDestinazione)
                    If RigaDistinta.Chiave <= 0 Then Throw New Exception("er_RecuperaDistinta")
                    Quantita = RigaDistinta.Quantita
                    Prodotto = RigaDistinta.CodiceProdotto

                Case TipoDestinazionePrelievo.OrdineProduzioneMovimentazione
                    Dim funzOrdProd As New FunzioniOrdiniProduzione(Login)
                    Dim Riga As FunzioniOrdiniProduzione.OrdineProduzione = funzOrdProd.RecuperaRigaOrdineProduzione(DBdata, ChiaveDestinazione, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
                    Quantita = Riga.Quantita
                    Prodotto = Riga.CodiceProdotto

                Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzista
                    Dim funzOrdContoLav As New FunzioniOrdiniContoLavoro(Login)
                    Dim Riga As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro = funzOrdContoLav.RecuperaDistintaRigaOrdineContoLavoro(DBdata, ChiaveDestinazione)
                    If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaDistintaRigaOrdineContoLavoro")
                    ' For subcontracting component rows, the required amount is taken from
                    ' QuantitaNecessaria.
                    Quantita = Riga.QuantitaNecessaria
                    Prodotto = Riga.Prodotto

                Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito
                    Dim funzOrdContoLav As New FunzioniOrdiniContoLavoro(Login)
                    Dim Riga As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro = funzOrdContoLav.RecuperaDistintaRigaOrdineContoLavoro(DBdata, ChiaveDestinazione)
                    If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaDistintaRigaOrdineContoLavoro")
                    Quantita = Riga.QuantitaNecessaria
                    Prodotto = Riga.Prodotto

                Case TipoDestinazionePrelievo.PrelievoDaTerzista
                    Dim funzDDTTerz As New FunzioniDDTFornitore(Login)
                    Dim Riga As FunzioniDDTFornitore.RigaDDT = funzDDTTerz.RecuperaRigaDDTFornitore(DBdata, ChiaveDestinazione, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    Quantita = Riga.Quantita
                    Prodotto = Riga.Prodotto

                Case TipoDestinazionePrelievo.PrelievoDaTerzistaInTransito
                    Dim funzDDTTerz As New FunzioniDDTFornitore(Login)
                    Dim Riga As FunzioniDDTFornitore.RigaDDTInTransito = funzDDTTerz.RecuperaRigaDDTFornitoreInTransito(DBdata, ChiaveDestinazione, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    Quantita = Riga.Quantita
                    Prodotto = Riga.Prodotto

            End Select

            Dim Query As String
            ' This filter is stricter than the lookups above: DITTA must equal the company and
            ' STATO must be exactly '', so rows with a null company or a null state are not
            ' counted. The two "?" placeholders are bound in order, first the company and then the
            ' warehouse, so the order of the AddWithValue calls below must match.
            Query = "SELECT * FROM dt_lotti_prel WHERE DITTA=? AND STATO=''"
            Query = Query & " AND MAGAZZINO=? AND CHIAVEDESTINAZIONE=" & ChiaveDestinazione

            ' The type-to-code mapping repeats the one in
            ' RecuperaPrelieviDaDestinazioneELottoPrelievo. Both lists must change together, or
            ' the two queries will select different rows.
            Select Case TipoDestinazione
                Case TipoDestinazionePrelievo.RigaDDTVenditaInTransito
                    Query = Query & " AND TIPODESTINAZIONE='DT' "
                Case TipoDestinazionePrelievo.RigaDDTVendita
                    Query = Query & " AND TIPODESTINAZIONE='D' "
                Case TipoDestinazionePrelievo.RigaFatturaVendita
                    Query = Query & " AND TIPODESTINAZIONE='F' "
                Case TipoDestinazionePrelievo.RigaDDTTrasportoInTransito
                    Query = Query & " AND TIPODESTINAZIONE='TT' "
                Case TipoDestinazionePrelievo.RigaDDTTrasporto
                    Query = Query & " AND TIPODESTINAZIONE='T' "
                Case TipoDestinazionePrelievo.RigaAllestimento
                    Query = Query & " AND TIPODESTINAZIONE='A' "
                Case TipoDestinazionePrelievo.RigaDaMovimento
                    Query = Query & " AND TIPODESTINAZIONE='M' "
                Case TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento
                    Query = Query & " AND TIPODESTINAZIONE='IT' "
                Case TipoDestinazionePrelievo.DistintaOrdineProdPrelievo
                    Query = Query & " AND TIPODESTINAZIONE='IP' "
                Case TipoDestinazionePrelievo.DistintaOrdineProdImpegno
                    Query = Query & " AND TIPODESTINAZIONE='II' "
                Case TipoDestinazionePrelievo.DistintaOrdineProdCarico
                    Query = Query & " AND TIPODESTINAZIONE='IC' "
                Case TipoDestinazionePrelievo.OrdineProduzioneMovimentazione
                    Query = Query & " AND TIPODESTINAZIONE='PM' "
                Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzista
                    Query = Query & " AND TIPODESTINAZIONE='SC' "
                Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito
                    Query = Query & " AND TIPODESTINAZIONE='ST' "
                Case TipoDestinazionePrelievo.PrelievoDaTerzista
                    Query = Query & " AND TIPODESTINAZIONE='P' "
                Case TipoDestinazionePrelievo.PrelievoDaTerzistaInTransito
                    Query = Query & " AND TIPODESTINAZIONE='PT' "
            End Select

            Dim DBCom As OdbcCommand = Nothing
            DBCom = New OdbcCommand(Query, DBdata)
            DBCom.Parameters.AddWithValue("@Azienda", Login.Azienda & "")
            DBCom.Parameters.AddWithValue("@Magazzino", Magazzino & "")

            Dim DBDa As New OdbcDataAdapter(DBCom)
            Dim DTdati As New DataTable
            DBDa.Fill(DTdati)
            Dim riga1 As IEnumerator
            riga1 = DTdati.Rows.GetEnumerator
            Dim lista As New ArrayList
            ' Starts as completed. The loop can only raise the flag for a final check, and the
            ' real outcome is decided after the loop from the remaining quantity.
            Dim risultato As ResultContrComplPrelievi = ResultContrComplPrelievi.PrelieviCompletati

            Do Until riga1.MoveNext = False

                ' Reads the lot header for each withdrawal row. Only a negative key counts as a
                ' failed read, and it aborts the whole check with Errore.
                Dim TestataLotto As TestataLotto = RecuperaTestataLotto(DBdata, riga1.Current("CHIAVETESTATALOTTO"))
                If TestataLotto.Chiave < 0 Then Throw New Exception("ER_RecuperaTestataLotto_" & riga1.Current("CHIAVETESTATALOTTO"))
                ' The need for a final check is flagged only for sales destinations: sales
                ' delivery notes, in-transit sales delivery notes, sales invoices and sales
                ' preparation lines. Once set, the flag stays set for the remaining rows.
                If (TestataLotto.StatoUtilizzo = StatoUtilizzo.NecessitaContrFinale AndAlso (TipoDestinazione = TipoDestinazionePrelievo.RigaDDTVendita OrElse TipoDestinazione = TipoDestinazionePrelievo.RigaFatturaVendita OrElse TipoDestinazione = TipoDestinazionePrelievo.RigaAllestimento OrElse TipoDestinazione = TipoDestinazionePrelievo.RigaDDTVenditaInTransito)) Then
                    risultato = ResultContrComplPrelievi.NecessitaControlloFinale
                End If
                ' With SaltaFittizi set, withdrawals from fictitious lots are ignored in the
                ' total, so real lots alone must cover the required quantity.
                If SaltaFittizi AndAlso TestataLotto.TipoLotto = TipoLotto.Fittizio Then
                    'Non diminuisco la quantità!
                Else
                    Quantita -= riga1.Current("QUANTITA")
                End If

            Loop


            ' Combines the remaining quantity with the final-check flag. Example: required 10 with
            ' withdrawals of 4 and 6 leaves 0, which gives PrelieviCompletati, or
            ' NecessitaControlloFinale if flagged. A single withdrawal of 4 leaves 6, which gives
            ' QuantitaNonSufficente, or QtaNonSuffENecContrFinale if flagged. Withdrawing more
            ' than required, for example 12 against 10, leaves -2 and also counts as covered.
            If Quantita <= 0 Then
                If risultato = ResultContrComplPrelievi.NecessitaControlloFinale Then
                    risultato = ResultContrComplPrelievi.NecessitaControlloFinale
                Else
                    risultato = ResultContrComplPrelievi.PrelieviCompletati
                End If
            Else
                If risultato = ResultContrComplPrelievi.NecessitaControlloFinale Then
                    risultato = ResultContrComplPrelievi.QtaNonSuffENecContrFinale
                Else
                    risultato = ResultContrComplPrelievi.QuantitaNonSufficente
                End If
            End If

            Return risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ResultContrComplPrelievi.Errore
        End Try

    End Function

    ''' <summary>
    ''' Opens two connections on the same connection string. A transaction is started on DBdati, and
    ''' the separate DBdatiScriv connection is passed as the first argument to the overload that
    ''' does the insert. The result is the key returned by that overload, or -1 on any failure.
    ''' </summary>
    Public Function InserisciPrelievo(ByVal TipoDestinazione As TipoDestinazionePrelievo, ByVal ChiaveDestinazione As Integer,
                                      ByVal UsaLottoFittizio As Boolean,
                                      ByVal ChiaveLottoPrelievo As Integer, ByVal CodiceProdotto As String, ByVal Quantita As Decimal, ByVal DataPrelievo As Integer, ByVal Magazzino As String,
                                      ByVal ChiavePrelievoOrigine As Integer,
                                      ByVal ChiaveCollegamentoMovimenti As Integer, ByVal ChiaveRiferimentoDestinazione As Integer) As Integer
        Dim DBdati As New OdbcConnection
        ' Stays Nothing until BeginTransaction succeeds, so the catch block skips Rollback when
        ' opening the connection failed.
        Dim DBdatiTran As OdbcTransaction = Nothing
        Dim DBdatiScriv As New OdbcConnection
        Try
            DBdati.ConnectionString = Login.DBAziendaString
            DBdati.Open()

            DBdatiTran = DBdati.BeginTransaction

            DBdatiScriv.ConnectionString = Login.DBAziendaString
            DBdatiScriv.Open()

            Dim ChiaveInserita As Integer = InserisciPrelievo(DBdatiScriv, DBdati, DBdatiTran, TipoDestinazione, ChiaveDestinazione, UsaLottoFittizio, ChiaveLottoPrelievo, CodiceProdotto, Quantita, DataPrelievo, Magazzino, ChiavePrelievoOrigine,
                                                              ChiaveCollegamentoMovimenti, ChiaveRiferimentoDestinazione)
            ' A key of zero or less is turned into an exception, so the transaction is rolled back
            ' instead of committed and -1 is returned.
            If ChiaveInserita <= 0 Then Throw New Exception("er_InserisciPrelievo")
            DBdatiTran.Commit()

            ' Closing here covers the success path. The Finally block closes whichever connection
            ' is still open after an exception.
            DBdati.Close()
            DBdatiScriv.Close()
            Return ChiaveInserita
        Catch ex As Exception
            If DBdatiTran IsNot Nothing Then
                DBdatiTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdati.State <> ConnectionState.Closed Then
                DBdati.Close()
            End If
            If DBdatiScriv.State <> ConnectionState.Closed Then
                DBdatiScriv.Close()
            End If
        End Try
    End Function

#End Region

End Class
