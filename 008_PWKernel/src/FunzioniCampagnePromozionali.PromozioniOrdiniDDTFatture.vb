' Finds the promotional campaigns that apply to a customer's sales orders, DDTs and invoices, both
' for saved documents looked up by key and for in-transit documents looked up by customer code.
' The RecuperaPromozioniSu functions only list the customer's campaigns at a date, through
' RecuperaCampagnePromozioniClienteAllaData. A saved document supplies its own header date and
' original holder, and an in-transit document supplies today's date. The
' RecuperaPromozioniDaApplicareSu functions load the customer's master data and computed
' membership lists, then send each eligible row to RecuperaCampagnePromozioniDaApplicare, which
' receives two caller-owned hashtables. Every function that takes no connection opens one from
' Login.DBAziendaString, delegates to the overload that takes one, and closes it in Finally.
Imports TelnoVan.FunzioniDataOra
Imports TelnoVan.FunzioniGenerali
Imports System.Data.Odbc
Imports System.Math
Imports TelnoVan

Partial Public Class FunzioniCampagnePromozionali

    ''' <summary>
    ''' Reads the order header only to get IntestatarioOriginale and DataOrdine, so campaigns are
    ''' matched to the order's holder at the order date rather than today. The connection must
    ''' already be open and is left open. Any exception, including a failing header lookup, is
    ''' logged and turned into Nothing, so callers must treat Nothing as failure.
    ''' </summary>
    Public Function RecuperaPromozioniSuOrdine(ByRef DBdata As OdbcConnection, ChiaveOrdine As Integer) As ArrayList
        Try
            ' A new helper is built on each call from the shared Login, so nothing is cached
            ' between calls.
            Dim F As New FunzioniOrdiniVendita(Login)
            Dim Testata As FunzioniOrdiniVendita.TestataOrdineVendita = F.RecuperaTestataOrdineVendita(DBdata, ChiaveOrdine)

            Return RecuperaCampagnePromozioniClienteAllaData(DBdata, Testata.IntestatarioOriginale, Testata.DataOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection from open to close, unlike the overload below, which uses the caller's
    ''' connection.
    ''' </summary>
    Public Function RecuperaPromozioniSuTransitoOrdini(CodiceCliente As String) As ArrayList
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            Dim ArrayPromo As ArrayList
            ArrayPromo = RecuperaPromozioniSuTransitoOrdini(DBdata, CodiceCliente)

            ' Closing here covers the normal path. The Finally check closes the connection only
            ' when an exception left it open, so it is never closed twice.
            DBdata.Close()

            Return ArrayPromo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs on both paths. Without it, an exception thrown after Open would leak the
            ' connection, because the Catch returns Nothing straight away.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' In-transit orders have no saved header, so the reference date is the current moment
    ''' formatted as eight digits: year, month, day, with no separators. Two calls on either side of
    ''' midnight can therefore see different campaigns.
    ''' </summary>
    Public Function RecuperaPromozioniSuTransitoOrdini(ByRef DBdata As OdbcConnection, CodiceCliente As String) As ArrayList
        Try
            Return RecuperaCampagnePromozioniClienteAllaData(DBdata, CodiceCliente, DateTime.Now.ToString("yyyyMMdd"))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The hashtables are passed ByRef and filled further down the chain. On failure the result is
    ''' False, but any entries added for earlier rows are not removed, so the caller should discard
    ''' both tables when False comes back.
    ''' </summary>
    Public Function RecuperaPromozioniDaApplicareSuOrdine(ChiaveOrdine As Integer, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            ' Returning here still goes through Finally, so the connection opened above is closed
            ' even though the explicit Close below is skipped.
            If Not RecuperaPromozioniDaApplicareSuOrdine(DBdata, ChiaveOrdine, HashDettagli, HashDettagliNonAppl) Then Return False

            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Steps run in a fixed order. The header gives the holder, the holder gives the master data,
    ''' the master data code gives the membership lists, and only then are the rows read and checked
    ''' one by one.
    ''' </summary>
    Public Function RecuperaPromozioniDaApplicareSuOrdine(ByRef DBdata As OdbcConnection, ChiaveOrdine As Integer, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable) As Boolean
        Try
            Dim F As New FunzioniOrdiniVendita(Login)
            Dim FE As New FunzioniElementi(Login)

            Dim TestataOrdine As FunzioniOrdiniVendita.TestataOrdineVendita = F.RecuperaTestataOrdineVendita(DBdata, ChiaveOrdine)

            ' Master data is loaded with mode NonRecuperare, and the object is passed whole to the
            ' campaign check for every row.
            Dim AnaElem As FunzioniElementi.AnagraficaElementi = FE.PrelevaAnagraficaElementi(DBdata, TestataOrdine.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare)

            ' Starts empty so that a Nothing result from the membership lookup still yields a
            ' usable string instead of a null.
            Dim ListeAppartenenza As String = ""
            Dim ArrayAppartenenza As ArrayList = FE.RecuperaListeAppartenenzaCalcolate(DBdata, AnaElem.Codice)
            ' Membership entries are joined with commas, so a result of "A" and "B" becomes "A,B".
            ' With no lists the string stays "".
            If ArrayAppartenenza IsNot Nothing Then ListeAppartenenza = String.Join(",", ArrayAppartenenza.ToArray)

            Dim ArrayRighe As New ArrayList

            Dim RigheOrdine As ArrayList = F.RecuperaRigheOrdineVendita(DBdata, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 1)

            ' Lines that already carry a promotion are skipped, as on the in-transit order path.
            For Each Riga As FunzioniOrdiniVendita.RigaOrdine In RigheOrdine
                If Riga.Promozione <> 0 Then
                    Continue For
                End If
                ' Passes the row object plus its quantity and product separately. A False from the
                ' check is turned into an exception, so the loop stops at the first failing row,
                ' later rows are never examined, and the Catch logs it and returns False.
                If Not RecuperaCampagnePromozioniDaApplicare(DBdata, AnaElem, ListeAppartenenza, Riga, Riga.Quantita, Riga.Prodotto, HashDettagli, HashDettagliNonAppl) Then Throw New Exception("er_RecuperaCampagnePromozioniDaApplicare")

            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like the saved-order wrapper, but the rows come from the customer's in-transit order
    ''' rows selected by CausaleVendita and ChiaveListino instead of from a stored order key.
    ''' </summary>
    Public Function RecuperaPromozioniDaApplicareSuTransitoOrdini(CodiceCliente As String, CausaleVendita As String, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable, ChiaveListino As Integer) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            If Not RecuperaPromozioniDaApplicareSuTransitoOrdini(DBdata, CodiceCliente, CausaleVendita, HashDettagli, HashDettagliNonAppl, ChiaveListino) Then Return False

            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' No header exists, so CodiceCliente is used directly as the holder for both the master data
    ''' and the row lookup. Rows reach the check only when Promozione is zero.
    ''' </summary>
    Public Function RecuperaPromozioniDaApplicareSuTransitoOrdini(ByRef DBdata As OdbcConnection, CodiceCliente As String, CausaleVendita As String, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable, ChiaveListino As Integer) As Boolean
        Try
            Dim F As New FunzioniOrdiniVendita(Login)
            Dim FE As New FunzioniElementi(Login)

            Dim AnaElem As FunzioniElementi.AnagraficaElementi = FE.PrelevaAnagraficaElementi(DBdata, CodiceCliente, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare)

            Dim ListeAppartenenza As String = ""
            Dim ArrayAppartenenza As ArrayList = FE.RecuperaListeAppartenenzaCalcolate(DBdata, AnaElem.Codice)
            If ArrayAppartenenza IsNot Nothing Then ListeAppartenenza = String.Join(",", ArrayAppartenenza.ToArray)

            Dim ArrayRighe As New ArrayList

            ' Two optional arguments are left at their defaults, and the price list key narrows
            ' which in-transit rows are returned.
            Dim RigheOrdine As ArrayList = F.RecuperaRigheOrdineVenditeInTransito(DBdata, CodiceCliente, CausaleVendita, , , ChiaveListino, 1)

            For Each Riga As FunzioniOrdiniVendita.RigaOrdineInTransito In RigheOrdine
                ' Applies the same filter as saved orders: only the Promozione value decides
                ' whether a row is skipped.
                If Riga.Promozione <> 0 Then
                    Continue For
                End If
                If Not RecuperaCampagnePromozioniDaApplicare(DBdata, AnaElem, ListeAppartenenza, Riga, Riga.Quantita, Riga.Prodotto, HashDettagli, HashDettagliNonAppl) Then Throw New Exception("er_RecuperaCampagnePromozioniDaApplicare")

            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection, delegates to the DDT overload and closes the connection in Finally.
    ''' Nothing is returned on any error.
    ''' </summary>
    Public Function RecuperaPromozioniSuDDT(ChiaveDDT As Integer) As ArrayList
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            Dim ArrayPromo As ArrayList
            ArrayPromo = RecuperaPromozioniSuDDT(DBdata, ChiaveDDT)

            DBdata.Close()

            Return ArrayPromo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the DDT header's IntestatarioOriginale and DataDDT, so a DDT is matched against the
    ''' campaigns valid on its own date, not today.
    ''' </summary>
    Public Function RecuperaPromozioniSuDDT(ByRef DBdata As OdbcConnection, ChiaveDDT As Integer) As ArrayList
        Try
            Dim F As New FunzioniDDTVendita(Login)
            Dim Testata As FunzioniDDTVendita.TestataDDTVendita = F.RecuperaTestataDDTVendita(DBdata, ChiaveDDT)

            Return RecuperaCampagnePromozioniClienteAllaData(DBdata, Testata.IntestatarioOriginale, Testata.DataDDT)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning wrapper for in-transit DDTs. The date is taken inside the delegated call.
    ''' </summary>
    Public Function RecuperaPromozioniSuTransitoDDT(CodiceCliente As String) As ArrayList
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            Dim ArrayPromo As ArrayList
            ArrayPromo = RecuperaPromozioniSuTransitoDDT(DBdata, CodiceCliente)

            DBdata.Close()

            Return ArrayPromo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Follows the same rule as in-transit orders: the reference date is today's eight-digit date
    ''' string.
    ''' </summary>
    Public Function RecuperaPromozioniSuTransitoDDT(ByRef DBdata As OdbcConnection, CodiceCliente As String) As ArrayList
        Try
            Return RecuperaCampagnePromozioniClienteAllaData(DBdata, CodiceCliente, DateTime.Now.ToString("yyyyMMdd"))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' As with orders, False covers both an explicit failure and an exception, and the hashtables
    ''' may already hold entries from rows checked before the failure.
    ''' </summary>
    Public Function RecuperaPromozioniDaApplicareSuDDT(ChiaveDDT As Integer, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            If Not RecuperaPromozioniDaApplicareSuDDT(DBdata, ChiaveDDT, HashDettagli, HashDettagliNonAppl) Then Return False

            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rows are read from the stored DDT, with the holder and master data taken from its header.
    ''' </summary>
    Public Function RecuperaPromozioniDaApplicareSuDDT(ByRef DBdata As OdbcConnection, ChiaveDDT As Integer, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable) As Boolean
        Try
            Dim F As New FunzioniDDTVendita(Login)
            Dim FE As New FunzioniElementi(Login)

            Dim TestataDDT As FunzioniDDTVendita.TestataDDTVendita = F.RecuperaTestataDDTVendita(DBdata, ChiaveDDT)

            Dim AnaElem As FunzioniElementi.AnagraficaElementi = FE.PrelevaAnagraficaElementi(DBdata, TestataDDT.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare)

            Dim ListeAppartenenza As String = ""
            Dim ArrayAppartenenza As ArrayList = FE.RecuperaListeAppartenenzaCalcolate(DBdata, AnaElem.Codice)
            If ArrayAppartenenza IsNot Nothing Then ListeAppartenenza = String.Join(",", ArrayAppartenenza.ToArray)

            Dim ArrayRighe As New ArrayList

            Dim RigheDDT As ArrayList = F.RecuperaRigheDDTVendita(DBdata, ChiaveDDT, , , , 1)

            For Each Riga As FunzioniDDTVendita.RigaDDT In RigheDDT
                ' DDT rows are also skipped when ChiaveRigaOrdine is nonzero, so a row reaches the
                ' check only when both fields are zero. For example, Promozione 0 with
                ' ChiaveRigaOrdine 12 is skipped.
                If Riga.Promozione <> 0 OrElse Riga.ChiaveRigaOrdine <> 0 Then
                    Continue For
                End If
                ' A failing row aborts the whole DDT with a fixed exception message, and the Catch
                ' logs it under the current user.
                If Not RecuperaCampagnePromozioniDaApplicare(DBdata, AnaElem, ListeAppartenenza, Riga, Riga.Quantita, Riga.Prodotto, HashDettagli, HashDettagliNonAppl) Then Throw New Exception("er_RecuperaCampagnePromozioniDaApplicare")

            Next

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes Valuta as well as CausaleVendita, because the in-transit DDT row lookup accepts a
    ''' currency filter, which the order and invoice transit paths do not.
    ''' </summary>
    Public Function RecuperaPromozioniDaApplicareSuTransitoDDT(CodiceCliente As String, CausaleVendita As String, Valuta As String, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            If Not RecuperaPromozioniDaApplicareSuTransitoDDT(DBdata, CodiceCliente, CausaleVendita, Valuta, HashDettagli, HashDettagliNonAppl) Then Return False

            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the customer code directly, because in-transit DDTs have no saved header.
    ''' </summary>
    Public Function RecuperaPromozioniDaApplicareSuTransitoDDT(ByRef DBdata As OdbcConnection, CodiceCliente As String, CausaleVendita As String, Valuta As String, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable) As Boolean
        Try
            Dim F As New FunzioniDDTVendita(Login)
            Dim FE As New FunzioniElementi(Login)

            Dim AnaElem As FunzioniElementi.AnagraficaElementi = FE.PrelevaAnagraficaElementi(DBdata, CodiceCliente, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare)

            Dim ListeAppartenenza As String = ""
            Dim ArrayAppartenenza As ArrayList = FE.RecuperaListeAppartenenzaCalcolate(DBdata, AnaElem.Codice)
            If ArrayAppartenenza IsNot Nothing Then ListeAppartenenza = String.Join(",", ArrayAppartenenza.ToArray)

            Dim ArrayRighe As New ArrayList

            ' Valuta goes in the fourth position, and the positions left blank keep the callee's
            ' defaults.
            Dim RigheDDT As ArrayList = F.RecuperaRigheDDTVenditaInTransito(DBdata, CodiceCliente, CausaleVendita, , Valuta, , , 1)

            For Each Riga As FunzioniDDTVendita.RigaDDTInTransito In RigheDDT
                ' Uses the same two-field filter as saved DDTs.
                If Riga.Promozione <> 0 OrElse Riga.ChiaveRigaOrdine <> 0 Then
                    Continue For
                End If
                If Not RecuperaCampagnePromozioniDaApplicare(DBdata, AnaElem, ListeAppartenenza, Riga, Riga.Quantita, Riga.Prodotto, HashDettagli, HashDettagliNonAppl) Then Throw New Exception("er_RecuperaCampagnePromozioniDaApplicare")

            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning wrapper for saved invoices, returning Nothing on any error.
    ''' </summary>
    Public Function RecuperaPromozioniSuFattura(ChiaveFattura As Integer) As ArrayList
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            Dim ArrayPromo As ArrayList
            ArrayPromo = RecuperaPromozioniSuFattura(DBdata, ChiaveFattura)

            DBdata.Close()

            Return ArrayPromo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the invoice header's IntestatarioOriginale and DataFattura as the customer and
    ''' reference date.
    ''' </summary>
    Public Function RecuperaPromozioniSuFattura(ByRef DBdata As OdbcConnection, ChiaveFattura As Integer) As ArrayList
        Try
            Dim F As New FunzioniFattureVendita(Login)
            Dim Testata As FunzioniFattureVendita.TestataFatturaVendita = F.RecuperaTestataFatturaVendita(DBdata, ChiaveFattura)

            Return RecuperaCampagnePromozioniClienteAllaData(DBdata, Testata.IntestatarioOriginale, Testata.DataFattura)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning wrapper for in-transit invoices.
    ''' </summary>
    Public Function RecuperaPromozioniSuTransitoFatture(CodiceCliente As String) As ArrayList
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            Dim ArrayPromo As ArrayList
            ArrayPromo = RecuperaPromozioniSuTransitoFatture(DBdata, CodiceCliente)

            DBdata.Close()

            Return ArrayPromo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses today's eight-digit date as the reference date, as the other in-transit paths do.
    ''' </summary>
    Public Function RecuperaPromozioniSuTransitoFatture(ByRef DBdata As OdbcConnection, CodiceCliente As String) As ArrayList
        Try
            Return RecuperaCampagnePromozioniClienteAllaData(DBdata, CodiceCliente, DateTime.Now.ToString("yyyyMMdd"))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' As with the other documents, False may leave partial entries in both hashtables.
    ''' </summary>
    Public Function RecuperaPromozioniDaApplicareSuFattura(ChiaveFattura As Integer, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            If Not RecuperaPromozioniDaApplicareSuFattura(DBdata, ChiaveFattura, HashDettagli, HashDettagliNonAppl) Then Return False

            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rows come from the stored invoice, with the holder and master data taken from its header.
    ''' </summary>
    Public Function RecuperaPromozioniDaApplicareSuFattura(ByRef DBdata As OdbcConnection, ChiaveFattura As Integer, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable) As Boolean
        Try
            Dim F As New FunzioniFattureVendita(Login)
            Dim FE As New FunzioniElementi(Login)

            Dim TestataFattura As FunzioniFattureVendita.TestataFatturaVendita = F.RecuperaTestataFatturaVendita(DBdata, ChiaveFattura)

            Dim AnaElem As FunzioniElementi.AnagraficaElementi = FE.PrelevaAnagraficaElementi(DBdata, TestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare)

            Dim ListeAppartenenza As String = ""
            Dim ArrayAppartenenza As ArrayList = FE.RecuperaListeAppartenenzaCalcolate(DBdata, AnaElem.Codice)
            If ArrayAppartenenza IsNot Nothing Then ListeAppartenenza = String.Join(",", ArrayAppartenenza.ToArray)

            Dim ArrayRighe As New ArrayList

            Dim RigheFattura As ArrayList = F.RecuperaRigheFatturaVendita(DBdata, ChiaveFattura, , , , 1)
            For Each Riga As FunzioniFattureVendita.RigaFattura In RigheFattura
                ' Invoice rows are skipped when ChiaveRigaDDT is nonzero, where DDT rows were
                ' skipped on ChiaveRigaOrdine. Only rows with both fields at zero are checked.
                If Riga.Promozione <> 0 OrElse Riga.ChiaveRigaDDT <> 0 Then
                    Continue For
                End If
                ' Stops at the first failing row in the same way as the other document paths.
                If Not RecuperaCampagnePromozioniDaApplicare(DBdata, AnaElem, ListeAppartenenza, Riga, Riga.Quantita, Riga.Prodotto, HashDettagli, HashDettagliNonAppl) Then Throw New Exception("er_RecuperaCampagnePromozioniDaApplicare")

            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning wrapper for in-transit invoices, which needs only the customer and
    ''' CausaleVendita.
    ''' </summary>
    Public Function RecuperaPromozioniDaApplicareSuTransitoFatture(CodiceCliente As String, CausaleVendita As String, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable) As Boolean
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            If Not RecuperaPromozioniDaApplicareSuTransitoFatture(DBdata, CodiceCliente, CausaleVendita, HashDettagli, HashDettagliNonAppl) Then Return False

            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' No header exists, so the customer code drives both the master data and the row lookup.
    ''' </summary>
    Public Function RecuperaPromozioniDaApplicareSuTransitoFatture(ByRef DBdata As OdbcConnection, CodiceCliente As String, CausaleVendita As String, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable) As Boolean
        Try
            Dim F As New FunzioniFattureVendita(Login)
            Dim FE As New FunzioniElementi(Login)

            Dim AnaElem As FunzioniElementi.AnagraficaElementi = FE.PrelevaAnagraficaElementi(DBdata, CodiceCliente, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare)

            Dim ListeAppartenenza As String = ""
            Dim ArrayAppartenenza As ArrayList = FE.RecuperaListeAppartenenzaCalcolate(DBdata, AnaElem.Codice)
            If ArrayAppartenenza IsNot Nothing Then ListeAppartenenza = String.Join(",", ArrayAppartenenza.ToArray)

            ' Two optional filters are left at their defaults before the final argument.
            Dim RigheFattura As ArrayList = F.RecuperaRigheFattureVenditaInTransito(DBdata, CodiceCliente, CausaleVendita, , , 1)

            For Each Riga As FunzioniFattureVendita.RigaFatturaInTransito In RigheFattura
                ' Uses the same two-field filter as saved invoices, so rows with a nonzero
                ' ChiaveRigaDDT are left out.
                If Riga.Promozione <> 0 OrElse Riga.ChiaveRigaDDT <> 0 Then
                    Continue For
                End If
                If Not RecuperaCampagnePromozioniDaApplicare(DBdata, AnaElem, ListeAppartenenza, Riga, Riga.Quantita, Riga.Prodotto, HashDettagli, HashDettagliNonAppl) Then Throw New Exception("er_RecuperaCampagnePromozioniDaApplicare")

            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
