' Adds purchase-order row operations to the partial class: updating a row's billed value,
' computing discounted unit prices and order totals, and reading, inserting and editing row notes.
' Most operations are overload chains: a wrapper opens its own ODBC connection from
' Login.DBAziendaString, plus a transaction when it writes, and passes it to an overload that
' takes an open connection and an optional transaction. That overload loads the record and hands
' it to the one that does the calculation or the SQL. Errors are logged with Utility.LogRecord and
' become False, 0 or Nothing. Note storage is delegated to FunzioniCommenti on table
' dt_ordacq_rows_note.
Imports TelnoVan.TelnoVan
Imports System.Collections.Specialized

Partial Public Class FunzioniOrdiniAcquisto

    ''' <summary>
    ''' Runs the billed-value update in its own connection and transaction. The update is committed
    ''' only when the inner overload reports success; otherwise the work is rolled back and False is
    ''' returned.
    ''' </summary>
    Public Function AggiornaValoreBollettatoRigaOrdineAcquisto(ByVal ChiaveRigaOrdine As Integer, ByVal QuantitaDDT As Double, ByVal PrezzoDDT As Double, ByVal PrezzoVecchioDDT As Double) As Boolean
        Dim DB As New Odbc.OdbcConnection
        Dim DBTrans As Odbc.OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Me.Login.DBAziendaString
            DB.Open()
            DBTrans = DB.BeginTransaction

            ' The inner overload reports failure by returning False rather than throwing, so it is
            ' turned into an exception here to reach the rollback in the catch instead of the
            ' commit.
            If AggiornaValoreBollettatoRigaOrdineAcquisto(DB, DBTrans, ChiaveRigaOrdine, QuantitaDDT, PrezzoDDT, PrezzoVecchioDDT) = False Then
                Throw New Exception("er_AggiornaValoreBollettatoRigaOrdineAcquisto")
            End If

            DBTrans.Commit()
            DB.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Return False
        Finally
            ' Covers the paths where Open succeeded but a later step threw, so the connection is
            ' not left open after a rollback.
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the order row through the caller's connection and transaction, so the read runs inside
    ''' the same transaction as the update that follows. A failed load ends up in the catch and
    ''' returns False.
    ''' </summary>
    Public Function AggiornaValoreBollettatoRigaOrdineAcquisto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOrdine As Integer, ByVal QuantitaDDT As Double, ByVal PrezzoDDT As Double, ByVal PrezzoVecchioDDT As Double) As Boolean

        Try

            Dim RigaOrdine As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            If AggiornaValoreBollettatoRigaOrdineAcquisto(DBdata, DBdataTran, RigaOrdine, QuantitaDDT, PrezzoDDT, PrezzoVecchioDDT) = False Then
                Throw New Exception("er_AggiornaValoreBollettatoRigaOrdineAcquisto")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Swaps the share of the delivery note inside the row's billed value. The quantity at the old
    ''' price is removed and the quantity at the new price is added. Example: billed 500, quantity
    ''' 10, old price 20, new price 22 gives 500 - 200 + 220 = 520. With an old price of 0 nothing
    ''' is removed, so the call simply adds quantity × new price.
    ''' </summary>
    Public Function AggiornaValoreBollettatoRigaOrdineAcquisto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal RigaOrdine As RigaOrdineAcquisto, ByVal QuantitaDDT As Double, ByVal PrezzoDDT As Double, ByVal PrezzoVecchioDDT As Double) As Boolean

        Try
            Dim ValoreBollettato As Double = RigaOrdine.ValoreBollettato
            ValoreBollettato -= QuantitaDDT * PrezzoVecchioDDT     'sottraggo al valore bolletatto il valore del ddt al vecchio prezzo
            ValoreBollettato += QuantitaDDT * PrezzoDDT           'aggiungo al valore bolletatto il valore del ddt al nuovo prezzo

            Dim strSQL As String = "UPDATE dt_ordacq_rows"
            strSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL += " PWUTENTE=?,"
            strSQL += " PWPROGRAMMA=?,"
            ' The value is rounded to 4 decimals and embedded as a literal. ToString follows the
            ' current culture, which may use a comma, so commas are replaced with dots: 520.12345
            ' on a comma culture becomes "520,1235" and then "520.1235".
            strSQL += " VALOREBOLLETTATO=" & Math.Round(ValoreBollettato, 4).ToString.Replace(",", ".")
            ' The row key is an Integer, so it is concatenated directly; only the user and program
            ' go through parameters.
            strSQL += " WHERE CHIAVE=" & RigaOrdine.Chiave

            Dim Query As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            ' ODBC binds "?" markers by position, so these two AddWithValue calls must stay in the
            ' same order as PWUTENTE and PWPROGRAMMA in the SQL; the parameter names are not used
            ' for matching. Prefixing "" turns a Nothing value into an empty string.
            Query.Parameters.AddWithValue("@PWUTENTE", "" & Me.Login.Utente)
            Query.Parameters.AddWithValue("@PWPROGRAMMA", "" & Me.Login.ApplicazioneDelTab)
            Dim nret As Integer = Query.ExecuteNonQuery
            ' Exactly one row must be affected. Zero, when the key no longer exists, or more than
            ' one is treated as a failure, so the caller gets False and a transactional wrapper
            ' rolls back.
            If nret <> 1 Then
                Throw New Exception("er_AggiornaValoreBollettatoRigaOrdineAcquisto")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, with no transaction, to total an order's rows. Any error returns
    ''' 0.0, the same value as an order with no priced rows.
    ''' </summary>
    Public Function CalcolaTotaleRigheOrdineAcquisto(ByVal ChiaveOrdine As Integer) As Double

        Dim DB As New Odbc.OdbcConnection

        Try

            DB.ConnectionString = Me.Login.DBAziendaString
            DB.Open()

            Dim TotaleRighe As Double = CalcolaTotaleRigheOrdineAcquisto(DB, Nothing, ChiaveOrdine)

            DB.Close()

            Return TotaleRighe

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return 0.0
        End Try

    End Function

    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction; Nothing is
    ''' passed as the transaction.
    ''' </summary>
    Public Function CalcolaTotaleRigheOrdineAcquisto(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer) As Double
        Try
            Return CalcolaTotaleRigheOrdineAcquisto(DBdata, Nothing, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Loads every row of the order and adds quantity × discounted unit price for each one.
    ''' Sottoconto rows are skipped so they do not add to the total. Example: a row with quantity 2
    ''' at 10 and no discount adds 20, and a row with quantity 1 at 100 with Sconto1 10 adds 90, for
    ''' 110. An order with no rows totals 0.
    ''' </summary>
    Public Function CalcolaTotaleRigheOrdineAcquisto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer) As Double
        Try
            Dim TotaleRighe As Double = 0.0
            Dim ListaRigheOrdine As ArrayList = RecuperaRigheOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            For Each objRigaOrdine As RigaOrdineAcquisto In ListaRigheOrdine
                'Ignoro le righe di tipo sottoconto
                If objRigaOrdine.TipoRiga = TipoRigaCicloAttivo.Sottoconto Then Continue For
                ' Quantity is converted to Double so it can be multiplied by the Double price from
                ' the discount cascade.
                TotaleRighe += Convert.ToDouble(objRigaOrdine.Quantita) * CalcolaPrezzoScontatoRigaOrdine(objRigaOrdine)
            Next
            Return TotaleRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Discounted unit price of one row, looked up by key with a private connection. The catch has
    ''' no Return, so an error yields the Double default of 0.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOrdine(ByVal ChiaveRigaOrdine As Integer) As Double

        Dim DB As New Odbc.OdbcConnection

        Try

            DB.ConnectionString = Me.Login.DBAziendaString
            DB.Open()

            Dim Prezzo As Double = CalcolaPrezzoScontatoRigaOrdine(DB, Nothing, ChiaveRigaOrdine)

            DB.Close()

            Return Prezzo

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads the row with no transaction and delegates to the overload that takes the loaded
    ''' record.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRigaOrdine As Integer) As Double
        Try

            Dim RigaOrdine As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(DBdata, Nothing, ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            Return CalcolaPrezzoScontatoRigaOrdine(RigaOrdine)

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Transaction-aware variant: the row is read inside the caller's transaction. As above, an
    ''' error falls out of the catch and returns 0.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOrdine As Integer) As Double
        Try

            Dim RigaOrdine As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            Return CalcolaPrezzoScontatoRigaOrdine(RigaOrdine)

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Unpacks the row's price and its nine discount percentages, in order, into the value-based
    ''' overload.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOrdine(ByVal RigaOrdine As RigaOrdineAcquisto) As Double

        Try

            Return CalcolaPrezzoScontatoRigaOrdine(RigaOrdine.Prezzo, RigaOrdine.Sconto1, RigaOrdine.Sconto2, RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5, RigaOrdine.Sconto6, RigaOrdine.Sconto7, RigaOrdine.Sconto8, RigaOrdine.Sconto9)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return 0.0
        End Try

    End Function


    ''' <summary>
    ''' Applies the nine percentages as a cascade: each one is taken from the price already reduced
    ''' by the earlier ones, not summed. Example: 100 with Sconto1 10 and Sconto2 5 gives 100 → 90 →
    ''' 85.5, not 85. A 100 discount brings the price to 0, and every later step then leaves it at
    ''' 0.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOrdine(ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal) As Double

        Try
            ' Inputs are Decimal, but the work is done in Double, so results carry binary
            ' floating-point rounding.
            Dim PrezzoScontato As Double = Convert.ToDouble(Prezzo)
            ' A zero price cannot change under any percentage, so the remaining steps are skipped.
            If PrezzoScontato = 0 Then Return PrezzoScontato
            ' A zero percentage would leave the value unchanged, so each step runs only for
            ' non-zero discounts.
            If Sconto1 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(Sconto1)) / 100
            If Sconto2 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(Sconto2)) / 100
            If Sconto3 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(Sconto3)) / 100
            If Sconto4 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(Sconto4)) / 100
            If Sconto5 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(Sconto5)) / 100
            If Sconto6 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(Sconto6)) / 100
            If Sconto7 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(Sconto7)) / 100
            If Sconto8 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(Sconto8)) / 100
            If Sconto9 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(Sconto9)) / 100

            Return PrezzoScontato
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return 0.0
        End Try

    End Function

    ''' <summary>
    ''' Same discounted-price calculation for an in-transit order row, using a private connection
    ''' and no transaction. On error the missing Return yields 0.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOrdineInTransito(ByVal ChiaveRigaOrdineInTransito As Integer) As Double

        Dim DB As New Odbc.OdbcConnection

        Try

            DB.ConnectionString = Me.Login.DBAziendaString
            DB.Open()

            Dim Prezzo As Double = CalcolaPrezzoScontatoRigaOrdineInTransito(DB, Nothing, ChiaveRigaOrdineInTransito)

            DB.Close()

            Return Prezzo

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the in-transit row with RecuperaRigaOrdineAcquistoInTransito inside the caller's
    ''' transaction before computing.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOrdineInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRigaOrdineInTransito As Integer) As Double
        Try

            Dim RigaOrdine As RigaOrdineInTransito = RecuperaRigaOrdineAcquistoInTransito(DBdata, DBdataTran, ChiaveRigaOrdineInTransito, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            Return CalcolaPrezzoScontatoRigaOrdineInTransito(RigaOrdine)

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Repeats the nine-step cascade on the fields of RigaOrdineInTransito instead of calling the
    ''' Decimal overload. Any change to the discount rule must be made here too, or in-transit rows
    ''' and regular rows will price differently.
    ''' </summary>
    Public Function CalcolaPrezzoScontatoRigaOrdineInTransito(ByVal RigaOrdine As RigaOrdineInTransito) As Double

        Try

            Dim PrezzoScontato As Double = Convert.ToDouble(RigaOrdine.Prezzo)
            If PrezzoScontato = 0 Then Return PrezzoScontato
            If RigaOrdine.Sconto1 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(RigaOrdine.Sconto1)) / 100
            If RigaOrdine.Sconto2 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(RigaOrdine.Sconto2)) / 100
            If RigaOrdine.Sconto3 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(RigaOrdine.Sconto3)) / 100
            If RigaOrdine.Sconto4 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(RigaOrdine.Sconto4)) / 100
            If RigaOrdine.Sconto5 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(RigaOrdine.Sconto5)) / 100
            If RigaOrdine.Sconto6 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(RigaOrdine.Sconto6)) / 100
            If RigaOrdine.Sconto7 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(RigaOrdine.Sconto7)) / 100
            If RigaOrdine.Sconto8 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(RigaOrdine.Sconto8)) / 100
            If RigaOrdine.Sconto9 <> 0 Then PrezzoScontato -= (PrezzoScontato * Convert.ToDouble(RigaOrdine.Sconto9)) / 100

            Return PrezzoScontato
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return 0.0
        End Try

    End Function


#Region "Note riga ordine recupero"

    ''' <summary>
    ''' Returns all notes of an order row in the requested format, using a private connection.
    ''' Errors give Nothing rather than an empty list, so callers must check for Nothing.
    ''' </summary>
    Public Function RecuperaNoteRigaOrdine(ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Dim DB As New Odbc.OdbcConnection

        Try

            DB.ConnectionString = Me.Login.DBAziendaString
            DB.Open()

            Dim ListaNote As ArrayList = RecuperaNoteRigaOrdine(DB, Nothing, ChiaveRiga, ModalitaRestituzione)

            DB.Close()

            Return ListaNote

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Overload for callers with a connection but no transaction.
    ''' </summary>
    Public Function RecuperaNoteRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try
            Return RecuperaNoteRigaOrdine(DBdata, Nothing, ChiaveRiga, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects notes by CHIAVERIGA equal to the row key. It passes FunzioniCommenti.PrelevaNote the
    ''' note table, the output format, the filter and the same four column names used by the
    ''' single-note lookup below.
    ''' </summary>
    Public Function RecuperaNoteRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList
        Try

            Dim ListaNote As New ArrayList
            Dim myFunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim FiltroPerCampoLista As New StringCollection
            ' Each filter entry is a "FIELD=value" string; the key is an Integer, so plain
            ' concatenation gives a form such as CHIAVERIGA=42.
            FiltroPerCampoLista.Add("CHIAVERIGA=" & ChiaveRiga)

            Dim ListaCampiTestoRicercaLike As New StringCollection
            ListaCampiTestoRicercaLike.Add("CHIAVERIGA")
            ListaCampiTestoRicercaLike.Add("CHIAVEORDINE")
            ListaCampiTestoRicercaLike.Add("TIPONOTA")
            ListaCampiTestoRicercaLike.Add("RIPORTASUORDINE")

            ListaNote = myFunzioniCommenti.PrelevaNote(DBdata, DBdataTran, "dt_ordacq_rows_note", ModalitaRestituzione, FiltroPerCampoLista, ListaCampiTestoRicercaLike, True, "", "")

            Return ListaNote

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches one note by its own key rather than by row key, returning HTML unless another mode
    ''' is requested. Errors give Nothing.
    ''' </summary>
    Public Function RecuperaNotaRigaOrdine(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

        Dim DB As New Odbc.OdbcConnection

        Try

            DB.ConnectionString = Me.Login.DBAziendaString
            DB.Open()

            Dim Nota As FunzioniCommenti.Nota = RecuperaNotaRigaOrdine(DB, Nothing, ChiaveNota, ModalitaRestituzione)

            DB.Close()

            Return Nota
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    Public Function RecuperaNotaRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try

            Return RecuperaNotaRigaOrdine(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the list lookup but filters on the note's CHIAVE and calls PrelevaNota, which
    ''' returns a single FunzioniCommenti.Nota.
    ''' </summary>
    Public Function RecuperaNotaRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            Dim myFunzioniCommenti As New FunzioniCommenti(Me.Login)

            Dim FiltroPerCampoLista As New StringCollection
            FiltroPerCampoLista.Add("CHIAVE=" & ChiaveNota)

            Dim ListaCampiTestoRicercaLike As New StringCollection
            ListaCampiTestoRicercaLike.Add("CHIAVERIGA")
            ListaCampiTestoRicercaLike.Add("CHIAVEORDINE")
            ListaCampiTestoRicercaLike.Add("TIPONOTA")
            ListaCampiTestoRicercaLike.Add("RIPORTASUORDINE")

            Dim NotaRigaOrdine As FunzioniCommenti.Nota = myFunzioniCommenti.PrelevaNota(DBdata, DBdataTran, "dt_ordacq_rows_note", ModalitaRestituzione, FiltroPerCampoLista, ListaCampiTestoRicercaLike, True, Nothing)

            Return NotaRigaOrdine
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Note riga ordine"

    ''' <summary>
    ''' Inserts a note inside its own transaction. The note and the optional order header update are
    ''' committed together, and if either step fails neither is kept.
    ''' </summary>
    Public Function InserisciNotaRigaOrdine(ByVal ChiaveRiga As Integer, ByVal ChiaveOrdine As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto, ByVal RiportaNotaSuOrdine As Boolean, ByVal ifAggiornaTestataOrdineAcquisto As Boolean) As Boolean

        Dim DB As New Odbc.OdbcConnection
        Dim DBTrans As Odbc.OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Me.Login.DBAziendaString
            DB.Open()
            DBTrans = DB.BeginTransaction

            Dim ret As Boolean = InserisciNotaRigaOrdine(DB, DBTrans, ChiaveRiga, ChiaveOrdine, Nota, TipoNota, RiportaNotaSuOrdine, ifAggiornaTestataOrdineAcquisto)
            If ret = False Then
                Throw New Exception("er_InserisciNotaRigaOrdine")
            End If

            DBTrans.Commit()
            DB.Close()

            Return True
        Catch ex As Exception
            ' Rollback comes before logging here; either way the method returns False and the
            ' Finally block closes the connection.
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes a note through FunzioniCommenti.InserisciNuovoCommento, linking it to both the row
    ''' and the order, and optionally updates the order header. It relies on the caller's
    ''' transaction to undo the inserted note if the header update fails.
    ''' </summary>
    Public Function InserisciNotaRigaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ChiaveOrdine As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto, ByVal RiportaNotaSuOrdine As Boolean, ByVal ifAggiornaTestataOrdineAcquisto As Boolean) As Boolean

        Try
            Dim myFunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim SerialCampiLista As New Hashtable
            SerialCampiLista.Add("CHIAVERIGA", ChiaveRiga)
            SerialCampiLista.Add("CHIAVEORDINE", ChiaveOrdine)
            ' TipoNota is stored as an integer code: Utente 1, Automatica1 2, Automatica2 3,
            ' Automatica3 4 and RiportataDalProdotto 5. Any other enum value leaves TIPONOTA out
            ' of the field set.
            If TipoNota = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Utente Then
                SerialCampiLista.Add("TIPONOTA", 1)
            ElseIf TipoNota = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica1 Then
                SerialCampiLista.Add("TIPONOTA", 2)
            ElseIf TipoNota = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica2 Then
                SerialCampiLista.Add("TIPONOTA", 3)
            ElseIf TipoNota = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Automatica3 Then
                SerialCampiLista.Add("TIPONOTA", 4)
            ElseIf TipoNota = FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.RiportataDalProdotto Then
                SerialCampiLista.Add("TIPONOTA", 5)
            End If
            ' Boolean.ToString gives "True" or "False", so the lowercase step stores the text
            ' "true" or "false".
            SerialCampiLista.Add("RIPORTASUORDINE", RiportaNotaSuOrdine.ToString.ToLower)

            ' The returned value is the key of the new note; zero or a negative value is treated
            ' as a failed insert.
            Dim ChiaveNotaInserita As Integer = myFunzioniCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_ordacq_rows_note", SerialCampiLista, Nota, True, "", False, "", False)
            If ChiaveNotaInserita <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If

            ' The header is refreshed only on request. If that refresh fails, the whole call
            ' returns False, and a transactional wrapper rolls back the note as well.
            If ifAggiornaTestataOrdineAcquisto = True Then
                'Aggiorno il record testata
                Dim ret As Boolean = AggiornaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, False, False)
                If ret = False Then
                    Throw New Exception("er_AggiornaTestataOrdineAcquisto")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Edits a note inside its own transaction and commits only when the connection-taking overload
    ''' returns True. Otherwise it rolls back, logs the error and returns False.
    ''' </summary>
    Public Function ModificaNotaRigaOrdine(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal TipoNota As FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto, ByVal RiportaNotaSuOrdine As Boolean, ByVal ifAggiornaTestataOrdineAcquisto As Boolean) As Boolean
        Dim DB As New Odbc.OdbcConnection
        Dim DBTrans As Odbc.OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Me.Login.DBAziendaString
            DB.Open()
            DBTrans = DB.BeginTransaction

            Dim ret As Boolean = ModificaNotaRigaOrdine(DB, DBTrans, ChiaveNota, Nota, TipoNota, RiportaNotaSuOrdine, ifAggiornaTestataOrdineAcquisto)
            If ret = False Then
                Throw New Exception("er_ModificaNotaRigaOrdine")
            End If

            DBTrans.Commit()
            DB.Close()

            Return True
        Catch ex As Exception
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' Closes the connection on the error path, after the rollback in the catch.
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

#End Region


End Class
