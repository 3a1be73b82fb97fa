' Builds price-list quantity tiers (Scaglione objects) from the dt_listin_rows table and adds
' unconditional discounts to them. The public list methods come in three overloads each. The first
' opens its own connection. The second resolves an element's record and its price list for the
' order type. The third runs up to four CalcolaScaglioneValiditaAl passes in a fixed order.
' RecuperaScaglioni_Dati reads the tier rows for one list, product, date and unit, falling back to
' the CodiceParte1 product when nothing matches, and applies
' RecuperaScaglione_CalcolaScontiIncondizionati to each tier. The base-tier methods skip that
' discount step. All methods log errors through Utility.LogRecord and return Nothing instead of
' raising.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniListini

    ''' <summary>
    ''' Fills ScontoIncondizionato1..5 on the passed tier from dt_scoinc, using the first non-blank
    ''' discount code found in this order: the tier's own CodiceScontoIncondizionato, then the
    ''' financial parameters of Entita, then clieFatt, then Associazione. Any level whose
    ''' NonConsiderareScontoIncondizionato is True ends the search at once and leaves the tier's
    ''' discount fields as they were. Errors are logged and swallowed, so the caller always gets
    ''' control back with the tier in whatever state it reached.
    ''' </summary>
    Private Sub RecuperaScaglione_CalcolaScontiIncondizionati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Scaglione As Scaglione, ByVal Entita As String, ByVal clieFatt As String, ByVal Associazione As String)
        Try
            Dim strCodScontoIncondizionato As String = ""

            ' The tier's own exclusion flag wins over every other level, so no lookup or query
            ' runs for it.
            If Scaglione.NonConsiderareScontoIncondizionato = True Then Exit Sub

            Dim objFunzioniElementi As New FunzioniElementi(Login)

            ' A code stored on the tier itself skips the Entita lookup, but the later blank checks
            ' still decide whether clieFatt and Associazione are read.
            If (Scaglione.CodiceScontoIncondizionato & "").Trim <> "" Then
                strCodScontoIncondizionato = Scaglione.CodiceScontoIncondizionato
            Else
                If (Entita & "").Trim <> "" Then
                    'Verifica se l'entità del documento è associata ad uno sconto incondizionato
                    Dim objParametriFinanziari As FunzioniElementi.ParametriFinanziari = objFunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBdata, DBdataTran, Entita)

                    ' Codice > 0 is the test that a financial-parameter record was found; a zero
                    ' or negative code leaves the search to the next level.
                    If objParametriFinanziari.Codice > 0 Then
                        ' An element that exists and opts out stops the whole chain, even if its
                        ' billing customer or association has a discount code.
                        If objParametriFinanziari.NonConsiderareScontoIncondizionato = True Then Exit Sub

                        strCodScontoIncondizionato = objParametriFinanziari.ScontiIncodizionatiSuRighe

                    End If
                End If
            End If

            ' Reached with a blank code both when Entita has no record and when its record has an
            ' empty ScontiIncodizionatiSuRighe, so both cases fall through to the billing
            ' customer.
            If strCodScontoIncondizionato.Trim = "" Then
                If (clieFatt & "").Trim <> "" Then
                    'Verifica se il clienteFatturazione dell'entità del documento è associata ad uno sconto incondizionato
                    Dim objParametriFinanziariCliFatt As FunzioniElementi.ParametriFinanziari = objFunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBdata, DBdataTran, clieFatt)

                    If objParametriFinanziariCliFatt.Codice > 0 Then
                        If objParametriFinanziariCliFatt.NonConsiderareScontoIncondizionato = True Then Exit Sub

                        strCodScontoIncondizionato = objParametriFinanziariCliFatt.ScontiIncodizionatiSuRighe

                    End If
                End If
            End If

            ' Same fallback one level further out: only when neither the tier, the entity nor the
            ' billing customer yielded a code is the association consulted.
            If strCodScontoIncondizionato.Trim = "" Then
                If (Associazione & "").Trim <> "" Then
                    'Verifica se l'associazione del clienteFatturazione dell'entità del documento è associata ad uno sconto incondizionato
                    Dim objParametriFinanziariAssociazione As FunzioniElementi.ParametriFinanziari = objFunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBdata, DBdataTran, Associazione)

                    If objParametriFinanziariAssociazione.Codice > 0 Then
                        If objParametriFinanziariAssociazione.NonConsiderareScontoIncondizionato = True Then Exit Sub

                        strCodScontoIncondizionato = objParametriFinanziariAssociazione.ScontiIncodizionatiSuRighe

                    End If
                End If
            End If

            ' With no code found at any level the tier keeps its existing ScontoIncondizionato
            ' values and no query is sent.
            If strCodScontoIncondizionato.Trim <> "" Then
                ' ODBC binds ? markers by position, so the two parameters below must be added in
                ' this DITTA, CODICE order; their names are ignored.
                Dim strSQL As String = "SELECT * FROM dt_scoinc WHERE DITTA=? AND CODICE=?"
                Dim DBCommand As OdbcCommand

                ' Commands run inside the caller's transaction when one is given, so they see its
                ' uncommitted rows; otherwise they run on the bare connection.
                If DBdataTran Is Nothing Then
                    DBCommand = New OdbcCommand(strSQL, DBdata)
                Else
                    DBCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
                End If

                DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                DBCommand.Parameters.AddWithValue("@CODICE", strCodScontoIncondizionato)

                Dim da As New OdbcDataAdapter(DBCommand)
                Dim dt As New DataTable

                da.Fill(dt)

                ' Only the first returned row is used (Exit For below); if the code matches no row
                ' the discount fields stay unchanged.
                For Each dr As DataRow In dt.Rows
                    Scaglione.ScontoIncondizionato1 = dr("SCONTO1")
                    Scaglione.ScontoIncondizionato2 = dr("SCONTO2")
                    Scaglione.ScontoIncondizionato3 = dr("SCONTO3")
                    Scaglione.ScontoIncondizionato4 = dr("SCONTO4")
                    Scaglione.ScontoIncondizionato5 = dr("SCONTO5")
                    Exit For
                Next
            End If
        Catch Err As Exception
            ' Logging without rethrowing means a failed discount lookup never stops
            ' RecuperaScaglioni_Dati from adding the tier.
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Convenience overload that opens a connection from Login.DBAziendaString, runs the
    ''' connection-based overload without a transaction and closes the connection again; Nothing is
    ''' returned on any failure.
    ''' </summary>
    Public Function RecuperaListScaglioniValiditaAl(ByVal Prodotto As String, ByVal ValiditaAl As Integer, ByVal Valuta As String, ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal CodiceElemento As String, ByVal codFaseLavorazione As String, ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal codMagazzino As String, ByVal UM As String, ByVal ChiaveListinoForzato As Integer) As Collections.ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            ' Passing Nothing as the transaction makes every query below build its command on the
            ' connection alone.
            RecuperaListScaglioniValiditaAl = RecuperaListScaglioniValiditaAl(DBdata, DBdataTran, Prodotto, ValiditaAl, Valuta, TipoElemento, TipoOrdine, CodiceElemento, codFaseLavorazione, RecuperaScontiCategorieProdotti, codMagazzino, UM, ChiaveListinoForzato)
            DBdata.Close()
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' Assigning to the function name sets the return value, so callers get Nothing rather
            ' than a partial list after an error.
            RecuperaListScaglioniValiditaAl = Nothing
        Finally
            ' State is converted to Boolean, so Closed (0) gives False and any other state gives
            ' True; after the normal Close above this does nothing, while on the error path it
            ' closes the still-open connection.
            If DBdata.State Then DBdata.Close()

        End Try
    End Function

    ''' <summary>
    ''' Resolves CodiceElemento into its record and picks the element's price list for the order
    ''' type, then hands everything to the full overload. The record supplies the billing customer,
    ''' category, consortium and association.
    ''' </summary>
    Public Function RecuperaListScaglioniValiditaAl(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Prodotto As String, ByVal ValiditaAl As Integer, ByVal Valuta As String, ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal CodiceElemento As String, ByVal codFaseLavorazione As String, ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal codMagazzino As String, ByVal UM As String, ByVal ChiaveListinoForzato As Integer) As Collections.ArrayList
        Try
            Dim ListinoForzato As String = ""

            Dim objAnagElem As New FunzioniElementi.AnagraficaElementi

            ' With a blank CodiceElemento no record is read and ListinoForzato stays empty, so the
            ' full overload skips its forced-list passes.
            If (CodiceElemento & "").Trim <> "" Then
                Dim objFunzionElementi As New FunzioniElementi(Login)

                'Recupera dettagli Elemento
                objAnagElem = objFunzionElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)

                ' An element code that loads no record is treated as an error; the Catch below
                ' turns it into a logged Nothing result.
                If (objAnagElem.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

                'Normalmente a seconda del documento da cui si chiama la funzione prende
                'il relativo listino collegato all'anagrafica dell'unità organizzativa che emette gli ordini
                Dim objParametriFinanziari As FunzioniElementi.ParametriFinanziari = objAnagElem.AttributiFinanziari

                ' Without a financial-parameter record (Codice not > 0) no list is forced, even
                ' though the element itself was found.
                If objParametriFinanziari.Codice > 0 Then
                    'Ricavo il listino standard dell'unità organizzativa corrente
                    Select Case TipoOrdine
                        Case TelnoVan.TelnoVan.TipoOrdine.Ordine_Acquisto
                            'Prende il listino da utiizzare per gli ordini di acquisto
                            ListinoForzato = objParametriFinanziari.ListinoAcquisto
                        Case TelnoVan.TelnoVan.TipoOrdine.Ordine_ContoLavoro
                            'Prende il listino da utiizzare per gli ordini di conto lavoro
                            ListinoForzato = objParametriFinanziari.ListinoContoLavoro
                        Case TelnoVan.TelnoVan.TipoOrdine.Ordine_Vendita
                            'Prende il listino da utiizzare per gli ordini di vendita
                            ListinoForzato = objParametriFinanziari.ListinoVendita
                        ' Order types other than purchase, subcontract and sale force no list,
                        ' which leaves only the phase and plain passes in the full overload.
                        Case Else
                            ListinoForzato = ""
                    End Select
                End If
            End If

            ' The record's own Codice is passed rather than the CodiceElemento argument, together
            ' with its billing customer, category, consortium and association fields.
            Return RecuperaListScaglioniValiditaAl(DBdata, DBdataTran, Prodotto, ValiditaAl, Valuta, TipoElemento, TipoOrdine, objAnagElem.Codice, objAnagElem.ClienteFatturazione, objAnagElem.CategoriaAppartenenza, objAnagElem.Consorzio, objAnagElem.Associazione, codFaseLavorazione, RecuperaScontiCategorieProdotti, ListinoForzato, codMagazzino, UM, ChiaveListinoForzato)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the tier list by calling CalcolaScaglioneValiditaAl up to four times. The order is:
    ''' forced list with the phase, forced list without the phase, the phase without a forced list,
    ''' then a plain search. NumeroScaglione and array are handed to every pass and array is
    ''' returned as the passes leave it. For example, with ForzaCodiceListino "L1" and a blank phase
    ''' only the second and fourth passes run; with both blank only the plain search runs.
    ''' </summary>
    Public Function RecuperaListScaglioniValiditaAl(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Prodotto As String, ByVal ValiditaAl As Integer, ByVal Valuta As String, ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal codElemento As String, ByVal codClieFatt As String, ByVal CategoriaElemento As String, ByVal CodiceConsorzio As String, ByVal CodiceAssociazione As String, ByVal codFaseLavorazione As String, ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal ForzaCodiceListino As String, ByVal codMagazzino As String, ByVal UM As String, ByVal ChiaveListinoForzato As Integer) As Collections.ArrayList
        Try
            ' Starts as Nothing; the returned list is whatever the CalcolaScaglioneValiditaAl
            ' passes store here, so the passes must keep this shared variable in this order.
            Dim array As Collections.ArrayList = Nothing
            Dim NumeroScaglione As Integer = 0

            ' The forced-list passes run first, before the phase-only and plain passes below.
            If (ForzaCodiceListino & "").Trim <> "" Then
                'Verifica se all'interno della fase è stato specificato lo scaglione già da utilizzare
                If (codFaseLavorazione & "").Trim <> "" Then
                    ' Any pass that returns False aborts the remaining passes; the exception is
                    ' caught below, so the caller receives Nothing instead of a partial list.
                    If CalcolaScaglioneValiditaAl(DBdata, DBdataTran, NumeroScaglione, array, False, Prodotto, ValiditaAl, 0, Valuta, TipoElemento, TipoOrdine, codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, codFaseLavorazione, RecuperaScontiCategorieProdotti, ForzaCodiceListino, codMagazzino, UM, False, ChiaveListinoForzato) = False Then _
                        Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")
                End If

                'qui forza calcolaScaglione con fase nullo su CalcolaScaglioneValiditaAl
                If CalcolaScaglioneValiditaAl(DBdata, DBdataTran, NumeroScaglione, array, False, Prodotto, ValiditaAl, 0, Valuta, TipoElemento, TipoOrdine, codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, "", RecuperaScontiCategorieProdotti, ForzaCodiceListino, codMagazzino, UM, False, ChiaveListinoForzato) = False Then _
                        Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")
            End If

            'Simula l'acquisizione del "Valore" dello sconto dal dettaglio delle fasi in modo tale che
            'se lo stesso è presente il risultato dello stesso potrà variare la condizione durante l'acquisizione dalle macro proprietà del post evento
            If (codFaseLavorazione & "").Trim <> "" Then
                ' Runs whenever a phase is given, whether or not a list was forced, but always
                ' with an empty forced-list code.
                If CalcolaScaglioneValiditaAl(DBdata, DBdataTran, NumeroScaglione, array, False, Prodotto, ValiditaAl, 0, Valuta, TipoElemento, TipoOrdine, codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, codFaseLavorazione, RecuperaScontiCategorieProdotti, "", codMagazzino, UM, False, ChiaveListinoForzato) = False Then _
                    Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")
            End If

            'Esegue una normale ricerca
            If CalcolaScaglioneValiditaAl(DBdata, DBdataTran, NumeroScaglione, array, False, Prodotto, ValiditaAl, 0, Valuta, TipoElemento, TipoOrdine, codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, "", RecuperaScontiCategorieProdotti, "", codMagazzino, UM, False, ChiaveListinoForzato) = False Then _
                Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")

            ' Reached only if every pass that ran returned True.
            Return array
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Connection-owning overload for the PMV variant; it mirrors RecuperaListScaglioniValiditaAl,
    ''' opening and closing its own connection and returning Nothing on failure.
    ''' </summary>
    Public Function RecuperaListScaglioniPMVValiditaAl(ByVal Prodotto As String, ByVal ValiditaAl As Integer, ByVal Valuta As String, ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal CodiceElemento As String, ByVal codFaseLavorazione As String, ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal codMagazzino As String, ByVal UM As String, ByVal ChiaveListinoForzato As Integer) As Collections.ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            ' No transaction is used, so each query in the chain runs on this connection alone.
            RecuperaListScaglioniPMVValiditaAl = RecuperaListScaglioniPMVValiditaAl(DBdata, DBdataTran, Prodotto, ValiditaAl, Valuta, TipoElemento, TipoOrdine, CodiceElemento, codFaseLavorazione, RecuperaScontiCategorieProdotti, codMagazzino, UM, ChiaveListinoForzato)
            DBdata.Close()
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaListScaglioniPMVValiditaAl = Nothing
        Finally
            ' Closes the connection only if it is still open, which happens when an exception
            ' skipped the Close above.
            If DBdata.State Then DBdata.Close()

        End Try
    End Function

    ''' <summary>
    ''' Same element and price-list resolution as the RecuperaListScaglioniValiditaAl overload with
    ''' CodiceElemento, but it forwards to the PMV full overload.
    ''' </summary>
    Public Function RecuperaListScaglioniPMVValiditaAl(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Prodotto As String, ByVal ValiditaAl As Integer, ByVal Valuta As String, ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal CodiceElemento As String, ByVal codFaseLavorazione As String, ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal codMagazzino As String, ByVal UM As String, ByVal ChiaveListinoForzato As Integer) As Collections.ArrayList
        Try
            Dim ListinoForzato As String = ""

            Dim objAnagElem As New FunzioniElementi.AnagraficaElementi

            If (CodiceElemento & "").Trim <> "" Then
                Dim objFunzionElementi As New FunzioniElementi(Login)

                'Recupera dettagli Elemento
                objAnagElem = objFunzionElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)

                If (objAnagElem.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

                'Normalmente a seconda del documento da cui si chiama la funzione prende
                'il relativo listino collegato all'anagrafica dell'unità organizzativa che emette gli ordini
                Dim objParametriFinanziari As FunzioniElementi.ParametriFinanziari = objAnagElem.AttributiFinanziari

                If objParametriFinanziari.Codice > 0 Then
                    'Ricavo il listino standard dell'unità organizzativa corrente
                    Select Case TipoOrdine
                        Case TelnoVan.TelnoVan.TipoOrdine.Ordine_Acquisto
                            'Prende il listino da utiizzare per gli ordini di acquisto
                            ListinoForzato = objParametriFinanziari.ListinoAcquisto
                        Case TelnoVan.TelnoVan.TipoOrdine.Ordine_ContoLavoro
                            'Prende il listino da utiizzare per gli ordini di conto lavoro
                            ListinoForzato = objParametriFinanziari.ListinoContoLavoro
                        Case TelnoVan.TelnoVan.TipoOrdine.Ordine_Vendita
                            'Prende il listino da utiizzare per gli ordini di vendita
                            ListinoForzato = objParametriFinanziari.ListinoVendita
                        Case Else
                            ListinoForzato = ""
                    End Select
                End If
            End If

            ' The record's fields replace CodiceElemento; with a blank element the unfilled record
            ' is passed and ListinoForzato is empty.
            Return RecuperaListScaglioniPMVValiditaAl(DBdata, DBdataTran, Prodotto, ValiditaAl, Valuta, TipoElemento, TipoOrdine, objAnagElem.Codice, objAnagElem.ClienteFatturazione, objAnagElem.CategoriaAppartenenza, objAnagElem.Consorzio, objAnagElem.Associazione, codFaseLavorazione, RecuperaScontiCategorieProdotti, ListinoForzato, codMagazzino, UM, ChiaveListinoForzato)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same four-pass sequence and failure rules as RecuperaListScaglioniValiditaAl. The only
    ''' difference is that every CalcolaScaglioneValiditaAl call passes True, instead of False, as
    ''' the argument right after UM.
    ''' </summary>
    Public Function RecuperaListScaglioniPMVValiditaAl(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Prodotto As String, ByVal ValiditaAl As Integer, ByVal Valuta As String, ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, ByVal codElemento As String, ByVal codClieFatt As String, ByVal CategoriaElemento As String, ByVal CodiceConsorzio As String, ByVal CodiceAssociazione As String, ByVal codFaseLavorazione As String, ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal ForzaCodiceListino As String, ByVal codMagazzino As String, ByVal UM As String, ByVal ChiaveListinoForzato As Integer) As Collections.ArrayList
        Try
            Dim array As Collections.ArrayList = Nothing
            Dim NumeroScaglione As Integer = 0

            If (ForzaCodiceListino & "").Trim <> "" Then
                'Verifica se all'interno della fase è stato specificato lo scaglione già da utilizzare
                If (codFaseLavorazione & "").Trim <> "" Then
                    ' As in the non-PMV overload, a False result from any pass ends the sequence
                    ' and the Catch returns Nothing.
                    If CalcolaScaglioneValiditaAl(DBdata, DBdataTran, NumeroScaglione, array, False, Prodotto, ValiditaAl, 0, Valuta, TipoElemento, TipoOrdine, codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, codFaseLavorazione, RecuperaScontiCategorieProdotti, ForzaCodiceListino, codMagazzino, UM, True, ChiaveListinoForzato) = False Then _
                        Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")
                End If

                'qui forza calcolaScaglione con fase nullo su CalcolaScaglioneValiditaAl
                If CalcolaScaglioneValiditaAl(DBdata, DBdataTran, NumeroScaglione, array, False, Prodotto, ValiditaAl, 0, Valuta, TipoElemento, TipoOrdine, codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, "", RecuperaScontiCategorieProdotti, ForzaCodiceListino, codMagazzino, UM, True, ChiaveListinoForzato) = False Then _
                    Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")
            End If

            'Simula l'acquisizione del "Valore" dello sconto dal dettaglio delle fasi in modo tale che
            'se lo stesso è presente il risultato dello stesso potrà variare la condizione durante l'acquisizione dalle macro proprietà del post evento
            If (codFaseLavorazione & "").Trim <> "" Then
                If CalcolaScaglioneValiditaAl(DBdata, DBdataTran, NumeroScaglione, array, False, Prodotto, ValiditaAl, 0, Valuta, TipoElemento, TipoOrdine, codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, codFaseLavorazione, RecuperaScontiCategorieProdotti, "", codMagazzino, UM, True, ChiaveListinoForzato) = False Then _
                    Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")
            End If

            'Esegue una normale ricerca
            If CalcolaScaglioneValiditaAl(DBdata, DBdataTran, NumeroScaglione, array, False, Prodotto, ValiditaAl, 0, Valuta, TipoElemento, TipoOrdine, codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, "", RecuperaScontiCategorieProdotti, "", codMagazzino, UM, True, ChiaveListinoForzato) = False Then _
                Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")

            ' The list returned is the one the last pass that ran left in array.
            Return array
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every tier row for one list, product, unit and date, in ascending QUANTITASCAGLIONE.
    ''' Each row becomes a Scaglione with unconditional discounts applied. The result is an empty
    ''' list when nothing matches and Nothing on an error.
    ''' </summary>
    Private Function RecuperaScaglioni_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveListino As Integer, ByVal objProdotto As FunzioniProdotti.Prodotto, ByVal ValiditaAl As Integer, ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal codEntita As String, ByVal UnitaMisura As String, ByVal codClieFatt As String, ByVal CodiceAssociazione As String) As Collections.ArrayList
        Try
            Dim arrScaglioni As New Collections.ArrayList

            ' Rows with a NULL or empty DITTA are shared by all companies and are returned
            ' together with the current company's own rows.
            Dim strSQL As String = "SELECT * FROM dt_listin_rows WHERE (DITTA IS NULL OR DITTA=? OR DITTA='')"
            ' ChiaveListino and ValiditaAl are Integers, so they are concatenated directly; only
            ' the text values are bound as parameters.
            strSQL = strSQL & " AND CHIAVELISTINO=" & ChiaveListino
            strSQL = strSQL & " AND PRODOTTO=?"
            ' ValiditaAl must fall inside VALIDITADA..VALIDITAA, both ends included; a row valid
            ' from 20240101 to 20241231 matches ValiditaAl 20241231.
            strSQL = strSQL & " AND VALIDITADA<=" & ValiditaAl
            strSQL = strSQL & " AND VALIDITAA>=" & ValiditaAl

            strSQL = strSQL & " AND UNITAMISURA=?"

            ' The ascending order keeps the tiers sorted from the smallest quantity threshold up
            ' in the returned list.
            strSQL = strSQL & " ORDER BY QUANTITASCAGLIONE ASC"

            Dim DBCommand As OdbcCommand

            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(strSQL, DBdata)
            Else
                DBCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If

            ' Parameters are bound by position, so this order must match the ? markers: DITTA,
            ' PRODOTTO, UNITAMISURA.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("@PRODOTTO", objProdotto.Codice & "")
            DBCommand.Parameters.AddWithValue("@UNITAMISURA", Utility.ValidateString(UnitaMisura, TelnoVan.TelnoVan.MatchType.OnlyString) & "")

            Dim da As New OdbcDataAdapter(DBCommand)
            Dim dt As New DataTable

            da.Fill(dt)

            ' Rows for the product's own code take precedence; the parent code below is tried only
            ' when none match.
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    ' Each row is converted and then discounted in turn, so every tier gets its
                    ' own discount lookup against the same entity, billing customer and
                    ' association.
                    Dim Scaglione As Scaglione = RiempiStrutturaScaglione(DBdata, DBdataTran, dr, RecuperaScontiCategorieProdotti)
                    Call RecuperaScaglione_CalcolaScontiIncondizionati(DBdata, DBdataTran, Scaglione, codEntita, codClieFatt, CodiceAssociazione)
                    arrScaglioni.Add(Scaglione)
                Next
            Else
                'Se non trova nessuno scaglione va a cercarlo per il prodotto padre (qualora il codice prodotto indicato nello scaglione risulti essere una variante matrice)
                If objProdotto.CodiceParte1.Trim <> "" AndAlso objProdotto.CodiceParte1 <> objProdotto.Codice Then
                    ' Fallback query, identical except that PRODOTTO is bound to CodiceParte1; for
                    ' example, a product with Codice "X01.A" and CodiceParte1 "X01" reads the
                    ' tiers of "X01".
                    strSQL = "SELECT * FROM dt_listin_rows WHERE (DITTA IS NULL OR DITTA=? OR DITTA='')"

                    strSQL = strSQL & " AND CHIAVELISTINO=" & ChiaveListino
                    strSQL = strSQL & " AND PRODOTTO=?"
                    strSQL = strSQL & " AND VALIDITADA<=" & ValiditaAl
                    strSQL = strSQL & " AND VALIDITAA>=" & ValiditaAl

                    strSQL = strSQL & " AND UNITAMISURA=?"

                    strSQL = strSQL & " ORDER BY QUANTITASCAGLIONE ASC"

                    If DBdataTran Is Nothing Then
                        DBCommand = New OdbcCommand(strSQL, DBdata)
                    Else
                        DBCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
                    End If

                    DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    ' Only this parameter differs from the first query; DITTA and UNITAMISURA keep
                    ' the same values and position.
                    DBCommand.Parameters.AddWithValue("@PRODOTTO", objProdotto.CodiceParte1 & "")
                    DBCommand.Parameters.AddWithValue("@UNITAMISURA", Utility.ValidateString(UnitaMisura, TelnoVan.TelnoVan.MatchType.OnlyString) & "")

                    da = New OdbcDataAdapter(DBCommand)
                    dt = New DataTable

                    da.Fill(dt)

                    ' If the parent code has no rows either, the list stays empty and is returned
                    ' as such.
                    If dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            Dim Scaglione As Scaglione = RiempiStrutturaScaglione(DBdata, DBdataTran, dr, RecuperaScontiCategorieProdotti)
                            Call RecuperaScaglione_CalcolaScontiIncondizionati(DBdata, DBdataTran, Scaglione, codEntita, codClieFatt, CodiceAssociazione)
                            arrScaglioni.Add(Scaglione)
                        Next
                    End If
                End If
            End If

            ' A non-Nothing but empty list means no matching tiers, while Nothing means an error
            ' was logged.
            Return arrScaglioni
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera solo gli scaglioni di base senza tener conto delle condizioni libere e 
    ''' senza la memorizzazione di eventuali PW Builder Service
    ''' </summary>
    Public Function RecuperaScaglioniBaseListino(ByVal ChiaveListino As Integer, ByVal ListaProdotti As String, ByVal ValiditaAl As Integer, Quantita As Decimal, ByVal RecuperaScontiCategorieProdotti As Boolean) As Collections.Hashtable
        ' Opens a connection for RecuperaScaglioniBaseListino, calls the connection-based overload
        ' without a transaction and returns its table, or Nothing on failure.
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            RecuperaScaglioniBaseListino = RecuperaScaglioniBaseListino(DBdata, DBdataTran, ChiaveListino, ListaProdotti, ValiditaAl, Quantita, RecuperaScontiCategorieProdotti)
            DBdata.Close()
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaScaglioniBaseListino = Nothing
        Finally
            If DBdata.State Then DBdata.Close()

        End Try
    End Function

    ''' <summary>
    ''' Recupera solo gli scaglioni di base senza tener conto delle condizioni libere e 
    ''' senza la memorizzazione di eventuali PW Builder Service
    ''' </summary>
    Public Function RecuperaScaglioniBaseListino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveListino As Integer, ByVal ListaProdotti As String, ByVal ValiditaAl As Integer, Quantita As Decimal, ByVal RecuperaScontiCategorieProdotti As Boolean) As Collections.Hashtable
        ' Returns, for each product in the comma-separated list, the lowest tier whose
        ' QUANTITASCAGLIONE is at least Quantita, keyed by the PRODOTTO column value. Unlike
        ' RecuperaScaglioni_Dati it matches only the current company's DITTA, ignores the unit and
        ' applies no unconditional discounts. Products without a qualifying tier are simply absent
        ' from the table.
        Try
            Dim arrScaglioni As New Collections.Hashtable

            ' Codes are not trimmed, so "A, B" searches for "A" and " B"; an empty ListaProdotti
            ' yields one empty code and an IN(?) bound to "".
            Dim arrProdotti As String() = ListaProdotti.Split(","c)

            Dim strSQL As String = "SELECT * FROM dt_listin_rows WHERE DITTA=?"
            strSQL = strSQL & " AND CHIAVELISTINO=" & ChiaveListino
            ' One ? marker per product keeps the IN list parameterised; for three products this
            ' produces IN(?,?,?).
            strSQL = strSQL & " AND PRODOTTO IN(" & String.Join(",", Enumerable.Repeat("?", arrProdotti.Length)) & ")"
            strSQL = strSQL & " AND VALIDITADA<=" & ValiditaAl
            strSQL = strSQL & " AND VALIDITAA>=" & ValiditaAl
            ' The decimal comma is swapped for a dot so the SQL literal is numeric in comma
            ' locales; for example, 12,5 becomes 12.5. With tiers at 5, 20 and 50 and Quantita 10,
            ' only 20 and 50 are returned.
            strSQL = strSQL & " AND QUANTITASCAGLIONE>=" & Quantita.ToString.Replace(",", ".")

            strSQL = strSQL & " ORDER BY QUANTITASCAGLIONE ASC"

            Dim DBCommand As OdbcCommand

            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(strSQL, DBdata)
            Else
                DBCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If

            ' DITTA must come first and the products follow in list order, matching the positions
            ' of the ? markers in the query.
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            For Each strProdotto As String In arrProdotti
                DBCommand.Parameters.AddWithValue("@PRODOTTO", strProdotto)
            Next

            Dim da As New OdbcDataAdapter(DBCommand)
            Dim dt As New DataTable

            da.Fill(dt)

            For Each dr As DataRow In dt.Rows
                ' Rows come in ascending quantity, so only the first (lowest) matching tier of
                ' each product is kept.
                If Not arrScaglioni.ContainsKey(dr("PRODOTTO")) Then _
                    arrScaglioni.Add(dr("PRODOTTO"), RiempiStrutturaScaglione(DBdata, DBdataTran, dr, RecuperaScontiCategorieProdotti))
            Next

            ' Nothing is returned only after a logged error; no match gives an empty table.
            Return arrScaglioni
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the tier with the smallest QUANTITASCAGLIONE for one list, product, unit and date,
    ''' using the same company and validity rules as RecuperaScaglioni_Dati. It does not read
    ''' category discounts and applies no unconditional discounts.
    ''' </summary>
    Public Function RecuperaScaglioneBase(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveListino As Integer, ByVal CodiceProdotto As String, ByVal ValiditaAl As Integer, ByVal UnitaMisura As String) As Scaglione
        Try
            ' Pre-built so that a search with no rows returns an empty Scaglione rather than
            ' Nothing; Nothing signals only a logged error.
            Dim Scaglione As New Scaglione

            Dim strSQL As String = "SELECT * FROM dt_listin_rows WHERE (DITTA IS NULL OR DITTA=? OR DITTA='')"
            strSQL = strSQL & " AND CHIAVELISTINO=" & ChiaveListino
            strSQL = strSQL & " AND PRODOTTO = ?"
            strSQL = strSQL & " AND VALIDITADA<=" & ValiditaAl
            strSQL = strSQL & " AND VALIDITAA>=" & ValiditaAl

            strSQL = strSQL & " AND UNITAMISURA=?"

            strSQL = strSQL & " ORDER BY QUANTITASCAGLIONE ASC"

            Dim DBCommand As OdbcCommand

            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(strSQL, DBdata)
            Else
                DBCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If

            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("@PRODOTTO", CodiceProdotto & "")
            DBCommand.Parameters.AddWithValue("@UNITAMISURA", Utility.ValidateString(UnitaMisura, TelnoVan.TelnoVan.MatchType.OnlyString) & "")

            Dim da As New OdbcDataAdapter(DBCommand)
            Dim dt As New DataTable

            da.Fill(dt)

            For Each dr As DataRow In dt.Rows
                ' False here means category-product discounts are never requested for the base
                ' tier, whatever the caller uses elsewhere.
                Scaglione = RiempiStrutturaScaglione(DBdata, DBdataTran, dr, False)

                Exit For
            Next

            ' Because of the ascending order and Exit For, this is the lowest-quantity tier, or
            ' the empty Scaglione when nothing matched.
            Return Scaglione
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
