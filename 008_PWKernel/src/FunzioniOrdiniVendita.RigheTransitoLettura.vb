' Reads and writes sales-order lines kept in the transit table dt_ordven_tran. It can look up one
' line by owner and article, total quantities by session or owner, load lines from key lists,
' bill-of-materials codes or promotion codes, and insert a new line with its notes. Several
' operations come in three overloads: one opens its own connection from Login.DBAziendaString, one
' reuses the caller's connection, and one also takes a transaction; the first two delegate to the
' third. Errors are logged through Utility.LogRecord and returned as Nothing, 0 or -1 rather than
' rethrown, so callers must check the returned value.
Imports System.Data.Odbc

Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniCommenti

Partial Public Class FunzioniOrdiniVendita

#Disable Warning IDE0060 ' Rimuovi il parametro non utilizzato
    ''' <summary>
    ''' Returns only the first matching transit line for the owner, the logged-in company
    ''' (Login.Azienda) and the article. It returns Nothing when no row matches or the query fails.
    ''' </summary>
    Public Function RecuperaRigaOrdineVenditaInTransito_DaUtenteProprietario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal UtenteProprietario As String, ByVal Prodotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Promozione As Boolean) As RigaOrdineInTransito
#Enable Warning IDE0060 ' Rimuovi il parametro non utilizzato
        Try
            ' Stays Nothing when the table has no matching row, and that is what the caller
            ' receives.
            Dim Struttura As RigaOrdineInTransito = Nothing
            Dim Sql As String = "SELECT * FROM dt_ordven_tran WHERE UTENTEPROPRIETARIO=? AND DITTA=? AND CODICEARTICOLO=?"
            ' True selects promotional lines (any non-zero PROMOZIONE); False selects only lines
            ' whose PROMOZIONE is exactly 0.
            If Promozione Then
                Sql &= " AND PROMOZIONE<>0"
            Else
                Sql &= " AND PROMOZIONE=0"
            End If
            ' Ordering by CHIAVE makes the single row picked below predictable. With keys 40 and
            ' 17 for the same article, the line with key 17 is returned.
            Sql &= " ORDER BY CHIAVE"
            Dim dbElenco As OdbcDataAdapter
            Dim dbParamElenco As OdbcCommand = Nothing
            ' The transaction is attached only when one is supplied. An OdbcCommand run on a
            ' connection with a pending local transaction must be enlisted in it.
            If DBdataTran Is Nothing Then
                dbParamElenco = New OdbcCommand(Sql, DBdata)
            Else
                dbParamElenco = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' ODBC parameters are positional, so these three must be added in the same order as
            ' the placeholders. Appending "" turns a Nothing argument into an empty string instead
            ' of a null parameter.
            dbParamElenco.Parameters.AddWithValue("?", UtenteProprietario & "")
            dbParamElenco.Parameters.AddWithValue("?", Login.Azienda & "")
            dbParamElenco.Parameters.AddWithValue("?", Prodotto & "")
            dbElenco = New OdbcDataAdapter(dbParamElenco)
            Dim dTable As New DataTable
            dbElenco.Fill(dTable)
            ' Only the first row is read before Exit For. Notes are fetched for that row alone,
            ' and only when RecuperaNote is set.
            For Each dRow As Object In dTable.Rows
                Dim Note As ArrayList = Nothing
                If RecuperaNote Then Note = PrelevaNoteRigaInTransito(DBdata, DBdataTran, dRow("CHIAVE"), ModalitaRecuperaNote)
                Struttura = RiempiStrutturaRigaOrdineInTransito(dRow, Note)
                Exit For
            Next
            Return Struttura
        Catch ex As Exception
            ' Any error, including a failed note lookup, is logged under the current user and
            ' reported as Nothing, which looks the same as finding no match.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection for the count. The Finally block closes it even when the
    ''' delegated call throws.
    ''' </summary>
    Public Function RecuperaNumeroProdottiInTransito_DaSessionID(ByVal SessionID As String) As Decimal
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As Decimal = RecuperaNumeroProdottiInTransito_DaSessionID(DBdata, Nothing, SessionID)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            ' Return Nothing from a Decimal function yields 0, so a failure reads as zero products
            ' in transit.
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's open connection without a transaction and leaves that connection open.
    ''' </summary>
    Public Function RecuperaNumeroProdottiInTransito_DaSessionID(ByRef DBdata As OdbcConnection, ByVal SessionID As String) As Decimal
        Try
            Return RecuperaNumeroProdottiInTransito_DaSessionID(DBdata, Nothing, SessionID)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sums Quantita over every transit line of the session; for example, lines of 2 and 3.5 give
    ''' 5.5. With no lines the total stays 0. The empty fourth argument is passed unchanged to the
    ''' line lookup.
    ''' </summary>
    Public Function RecuperaNumeroProdottiInTransito_DaSessionID(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SessionID As String) As Decimal
        Try
            Dim Totale As Decimal = 0
            Dim Righe As ArrayList = RecuperaRigheOrdineVenditeInTransito_DaSessionID(DBdata, DBdataTran, SessionID, "")
            For Each Riga As RigaOrdineInTransito In Righe
                Totale += Riga.Quantita
            Next
            Return Totale
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and always closes its own connection around the owner-based count. As with the session
    ''' count, an error comes back as 0.
    ''' </summary>
    Public Function RecuperaNumeroProdottiInTransito_DaUtenteProprietario(ByVal UtenteProprietario As String) As Decimal
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As Decimal = RecuperaNumeroProdottiInTransito_DaUtenteProprietario(DBdata, Nothing, UtenteProprietario)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's connection; the connection's lifetime stays with the caller.
    ''' </summary>
    Public Function RecuperaNumeroProdottiInTransito_DaUtenteProprietario(ByRef DBdata As OdbcConnection, ByVal UtenteProprietario As String) As Decimal
        Try
            Return RecuperaNumeroProdottiInTransito_DaUtenteProprietario(DBdata, Nothing, UtenteProprietario)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Totals the owner's transit lines the same way as the session count; an empty result yields
    ''' 0.
    ''' </summary>
    Public Function RecuperaNumeroProdottiInTransito_DaUtenteProprietario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal UtenteProprietario As String) As Decimal
        Try
            Dim Totale As Decimal = 0
            Dim Righe As ArrayList = RecuperaRigheOrdineVenditeInTransito_DaUtenteProprietario(DBdata, UtenteProprietario, "")
            For Each Riga As RigaOrdineInTransito In Righe
                Totale += Riga.Quantita
            Next
            Return Totale
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Disable Warning IDE0060 ' Rimuovi il parametro non utilizzato
    ''' <summary>
    ''' Opens a private connection and delegates to the transactional overload with no transaction,
    ''' closing the connection on every path.
    ''' </summary>
    Public Function RecuperaRigheOrdineVenditaInTransitoDaChiaviRighe(ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
#Enable Warning IDE0060 ' Rimuovi il parametro non utilizzato
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As ArrayList = RecuperaRigheOrdineVenditaInTransitoDaChiaviRighe(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#Disable Warning IDE0060 ' Rimuovi il parametro non utilizzato
    ''' <summary>
    ''' Passes the caller's connection through with no transaction; the connection is not closed
    ''' here.
    ''' </summary>
    Public Function RecuperaRigheOrdineVenditaInTransitoDaChiaviRighe(ByRef DBdata As OdbcConnection, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
#Enable Warning IDE0060 ' Rimuovi il parametro non utilizzato
        Try
            Return RecuperaRigheOrdineVenditaInTransitoDaChiaviRighe(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Disable Warning IDE0060 ' Rimuovi il parametro non utilizzato
    ''' <summary>
    ''' Takes a comma-separated list of line keys and loads each line separately, keeping the list
    ''' order. Empty entries and the literal text "null" are skipped, so "12,,null,15" produces two
    ''' lookups, for 12 and 15. Repeated keys are loaded repeatedly. An empty list returns an empty
    ''' ArrayList, while an error returns Nothing.
    ''' </summary>
    Public Function RecuperaRigheOrdineVenditaInTransitoDaChiaviRighe(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ListaChiavi As String, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
#Enable Warning IDE0060 ' Rimuovi il parametro non utilizzato
        Try
            Dim Risultato As New ArrayList
            If ListaChiavi <> "" Then
                Dim Valori As String() = ListaChiavi.Split(",")
                For Each Chiave As String In Valori
                    If Chiave <> "" AndAlso Chiave <> "null" Then
#Disable Warning IDE0060 ' Rimuovi il parametro non utilizzato
                        Risultato.Add(RecuperaRigaOrdineVenditaInTransito(DBdata, DBdataTran, Chiave, True, ModalitaRestituzioneNote))
#Enable Warning IDE0060 ' Rimuovi il parametro non utilizzato
                    End If
                Next
            End If
            Return Risultato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Disable Warning IDE0060 ' Rimuovi il parametro non utilizzato
    ''' <summary>
    ''' Finds transit lines whose DISTINTABASE is in the comma-separated list, then loads each full
    ''' line. The list is first cleaned of empty and "null" entries. If nothing remains, no query
    ''' runs and an empty ArrayList is returned. A Nothing list makes Split throw, which is logged
    ''' and returns Nothing.
    ''' </summary>
    Public Function RecuperaRigheOrdineVenditaInTransitoDaChiaviDistintaBase(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ListaChiavi As String, ByVal RecuperaNote As Boolean, Optional ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
#Enable Warning IDE0060 ' Rimuovi il parametro non utilizzato
        Try
            Dim Risultato As New ArrayList
            Dim Filtro As String = ""
            Dim Valori As String() = ListaChiavi.Split(",")
            For Each Chiave As String In Valori
                If Chiave <> "" AndAlso Chiave <> "null" Then Filtro &= Chiave & ","
            Next
            If Filtro <> "" Then
                ' The trailing comma left by the loop is trimmed before splitting again. For
                ' example, "A,null,B" becomes "A,B," and then ["A","B"].
                Dim ValoriFiltro As String() = Filtro.TrimEnd(","c).Split(",")
                ' One "?" placeholder per value keeps the values out of the SQL text; two values
                ' give "IN (?,?)". DISTINCT returns each matching line key once, even if values
                ' repeat. With no ORDER BY, the lines come back in whatever order the database
                ' returns.
                Dim Sql As String = "SELECT DISTINCT CHIAVE FROM dt_ordven_tran where DISTINTABASE IN (" & String.Join(",", Enumerable.Repeat("?", ValoriFiltro.Length)) & ")"
                Dim dbParamElenco As New OdbcCommand(Sql, DBdata, DBdataTran)
                For Each ValoreFiltro As String In ValoriFiltro
                    dbParamElenco.Parameters.AddWithValue("?", ValoreFiltro)
                Next
                Dim dbElenco As New OdbcDataAdapter(dbParamElenco)
                Dim dTable As New DataTable
                dbElenco.Fill(dTable)
                For Each dRow As Object In dTable.Rows
#Disable Warning IDE0060 ' Rimuovi il parametro non utilizzato
                    ' Each key found triggers a separate full-line lookup on the same connection
                    ' and transaction.
                    Risultato.Add(RecuperaRigaOrdineVenditaInTransito(DBdata, DBdataTran, dRow("CHIAVE"), RecuperaNote, ModalitaRestituzioneNote))
#Enable Warning IDE0060 ' Rimuovi il parametro non utilizzato
                Next
            End If
            Return Risultato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Disable Warning IDE0060 ' Rimuovi il parametro non utilizzato
    ''' <summary>
    ''' Follows the same flow as the bill-of-materials lookup but matches PROMOZIONE codes,
    ''' returning the lines tied to the listed promotions.
    ''' </summary>
    Public Function RecuperaRigheOrdineVenditaInTransitoDaChiaviPromozioni(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ListaChiavi As String, ByVal RecuperaNote As Boolean, Optional ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
#Enable Warning IDE0060 ' Rimuovi il parametro non utilizzato
        Try
            Dim Risultato As New ArrayList
            Dim Filtro As String = ""
            Dim Valori As String() = ListaChiavi.Split(",")
            For Each Chiave As String In Valori
                If Chiave <> "" AndAlso Chiave <> "null" Then Filtro &= Chiave & ","
            Next
            If Filtro <> "" Then
                Dim ValoriFiltro As String() = Filtro.TrimEnd(","c).Split(",")
                ' Builds one placeholder per cleaned promotion value, exactly as the
                ' bill-of-materials query does, and binds the values in list order.
                Dim Sql As String = "SELECT DISTINCT CHIAVE FROM dt_ordven_tran where PROMOZIONE IN (" & String.Join(",", Enumerable.Repeat("?", ValoriFiltro.Length)) & ")"
                Dim dbParamElenco As New OdbcCommand(Sql, DBdata, DBdataTran)
                For Each ValoreFiltro As String In ValoriFiltro
                    dbParamElenco.Parameters.AddWithValue("?", ValoreFiltro)
                Next
                Dim dbElenco As New OdbcDataAdapter(dbParamElenco)
                Dim dTable As New DataTable
                dbElenco.Fill(dTable)
                For Each dRow As Object In dTable.Rows
#Disable Warning IDE0060 ' Rimuovi il parametro non utilizzato
                    Risultato.Add(RecuperaRigaOrdineVenditaInTransito(DBdata, DBdataTran, dRow("CHIAVE"), RecuperaNote, ModalitaRestituzioneNote))
#Enable Warning IDE0060 ' Rimuovi il parametro non utilizzato
                Next
            End If
            Return Risultato
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Disable Warning IDE0060 ' Rimuovi il parametro non utilizzato
    ''' <summary>
    ''' Self-contained insert: opens a connection, runs the transactional overload inside a new
    ''' transaction, and commits only when a positive key comes back. Otherwise it rolls back and
    ''' returns -1, so the line row, its notes and the quantity update are undone together.
    ''' </summary>
    Public Function InserisciRigaOrdineInTransito(ByVal Origine As FunzioniOrdiniVendita.Origine, ByVal SessionID As String, ByVal UtenteProprietario As String, ByVal CausaleVendita As String, ByVal Elemento As String, ByVal ClienteFatturazione As String, ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal TipoProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal Prodotto As String, ByVal UM As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal Nota As String, ByVal RiportaNotaSuOrdine As Boolean, ByVal CodiceIva As String, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal Promozione As Integer, ByVal DistintaBase As String, ByVal Coupon As Integer, ByVal Commessa As String, ByVal GruppoImballi As String, ByVal Omaggio As Boolean, ByVal DescProdotto As String, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal ProporzionaValoreSuFatt As Decimal, ChiaveListino As Integer, ByVal PrezzoNettoListino As Decimal) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            Dim Chiave As Integer = InserisciRigaOrdineInTransito(DBdata, DBdataTran, Origine, SessionID, UtenteProprietario, CausaleVendita, Elemento, ClienteFatturazione, Valuta, DataConsegnaRichiesta, DataConsegnaConfermata, TipoProdotto, TipoRiga, Prodotto, UM, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Riferimenti, DataRiferimenti, Nota, RiportaNotaSuOrdine, CodiceIva, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, Promozione, DistintaBase, Coupon, Commessa, GruppoImballi, Omaggio, DescProdotto, UMVendita, QuantitaVendita, PrezzoVendita, ProporzionaValoreSuFatt, ChiaveListino, PrezzoNettoListino)
            ' A non-positive key from the inner overload is turned into an exception so that the
            ' Catch block rolls back any work already done.
            If Chiave <= 0 Then Throw New Exception("er_InserisciRigaOrdineAcquistoInTransito")
            DBdataTran.Commit()
            DBdata.Close()
            Return Chiave
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if the failure happened while opening the connection,
            ' hence the check before rolling back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#Disable Warning IDE0060 ' Rimuovi il parametro non utilizzato
    ''' <summary>
    ''' Inserts the transit line within the caller's connection and transaction, then attaches notes
    ''' and, for article lines, updates quantities. Returns the new key or -1. It never commits or
    ''' rolls back, so on -1 the caller must roll back to discard partial writes.
    ''' </summary>
    Public Function InserisciRigaOrdineInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Origine As FunzioniOrdiniVendita.Origine, ByVal SessionID As String, ByVal UtenteProprietario As String, ByVal CausaleVendita As String, ByVal Elemento As String, ClienteFatturazione As String, ByVal Valuta As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal TipoProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal CodiceProdotto As String, ByVal UM As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal Nota As String, ByVal RiportaNotaSuOrdine As Boolean, ByVal CodiceIva As String, ByVal Capozona As String, ByVal ProvvigioneCapozona As Decimal, ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, ByVal Promozione As Integer, ByVal DistintaBase As String, ByVal Coupon As Integer, ByVal Commessa As String, ByVal GruppoImballi As String, ByVal Omaggio As Boolean, ByVal DescProdotto As String, ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal ProporzionaValoreSuFatt As Decimal, ChiaveListino As Integer, ByVal PrezzoNettoListino As Decimal) As Integer
        Try
            ' Prodotti is needed only to read the product's notes for article lines below.
            Dim Prodotti As New FunzioniProdotti(Login)
            Dim Chiave As Integer = 0
            ' The two arguments after DataRiferimenti are passed as 0 where the note and its flag
            ' would go. The note is written separately below, once the line key exists.
            Chiave = InserisciRigaOrdineInTransito_Dati(DBdata, DBdataTran, Origine, SessionID, UtenteProprietario, CausaleVendita, Elemento, ClienteFatturazione, Valuta, DataConsegnaRichiesta, DataConsegnaConfermata, TipoProdotto, TipoRiga, CodiceProdotto, UM, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Riferimenti, DataRiferimenti, 0, 0, CodiceIva, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, Promozione, DistintaBase, Coupon, Commessa, GruppoImballi, Omaggio, DescProdotto, UMVendita, QuantitaVendita, PrezzoVendita, ProporzionaValoreSuFatt, ChiaveListino, PrezzoNettoListino)
            If Chiave <= 0 Then Throw New Exception("er_InserisciRigaOrdineInTransito_Dati")

            'Va inserita qui la nota perchè ci serve la chiave della riga
            If Nota.Trim <> "" Then
                ' The user note is stored as TipoNota.Utente, and RiportaNotaSuOrdine is passed
                ' for all five flags, so every flag is either set or cleared together.
                If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, Nota, FunzioniCommenti.TipoNota.Utente, RiportaNotaSuOrdine, RiportaNotaSuOrdine, RiportaNotaSuOrdine, RiportaNotaSuOrdine, RiportaNotaSuOrdine) Then Throw New Exception("er_InserisciNotaRigaInTransito")
            End If

            ' Only article lines copy product notes and update quantities; other line types stop
            ' after the user note.
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo Then
                Dim Note As ArrayList = Prodotti.RecuperaNote(DBdata, DBdataTran, CodiceProdotto, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                Dim Elementi As New FunzioniElementi(Login)
                ' The element's master data is loaded here only to learn its language for the note
                ' filter. An empty code aborts the whole insert.
                Dim AnagraficaElementi As FunzioniElementi.AnagraficaElementi = Elementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, Elemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If If(AnagraficaElementi.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Elemento)
                For Each NotaProdotto As FunzioniCommenti.Nota In Note
                    ' A product note is copied only when its TIPIDOCUMENTO text contains
                    ' "ORDINEVENDITA". IndexOf is case-sensitive, so a lower-case code would not
                    ' match.
                    If (NotaProdotto.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso Not NotaProdotto.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ORDINEVENDITA") = -1 Then
                        ' The note's language must be empty or equal to the element's language,
                        ' ignoring case; for example, "EN" matches an element with "en".
                        If (NotaProdotto.CampiCodice("LINGUA") & "").trim = "" OrElse (NotaProdotto.CampiCodice("LINGUA") & "").trim.ToLower = AnagraficaElementi.Lingua.ToLower Then
                            Dim AllestimentoVendita As Boolean = False
                            ' Each further document code found in TIPIDOCUMENTO sets its own flag.
                            ' For example, "ORDINEVENDITA,DDTVENDITA" sets only DDTVendita and
                            ' leaves the other three False.
                            If Not NotaProdotto.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ALLESTIMENTOVENDITA") = -1 Then AllestimentoVendita = True
                            Dim DDTVendita As Boolean = False
                            If Not NotaProdotto.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("DDTVENDITA") = -1 Then DDTVendita = True
                            Dim FatturaVendita As Boolean = False
                            If Not NotaProdotto.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("FATTURAVENDITA") = -1 Then FatturaVendita = True
                            Dim ordineproduzione As Boolean = False
                            If Not NotaProdotto.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("RIPORTASUORDINEPRODUZIONE") = -1 Then ordineproduzione = True
                            ' Copied notes always get True in the first flag position and are
                            ' tagged RiportataDaProdotto, which tells them apart from the user
                            ' note. Any failed insert aborts the line.
                            If Not InserisciNotaRigaInTransito(DBdata, DBdataTran, Chiave, NotaProdotto.pa, FunzioniCommenti.TipoNota.RiportataDaProdotto, True, AllestimentoVendita, DDTVendita, FatturaVendita, ordineproduzione) Then Throw New Exception("er_InserisciNotaRigaInTransito")
                        End If
                    End If
                Next

                'Update quantità in impegno/ordinato
                If Not CalcolaReferenzeRigaTransito(DBdata, DBdataTran, CodiceProdotto, Chiave, Elemento, DataConsegnaRichiesta, True) Then Throw New Exception("Er_CalcolaReferenzeRiga_" & Chiave)
            End If

            Return Chiave
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            ' Errors are logged and -1 is returned without a rollback; the outer overload or the
            ' caller handles the transaction.
            Return -1
        End Try
    End Function

End Class
