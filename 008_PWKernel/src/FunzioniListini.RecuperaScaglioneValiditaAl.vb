' Looks up the price-list tier (Scaglione) that applies to a product for a validity day and a
' quantity, in two families of overloads: RecuperaScaglioneValiditaAl and the PMV variant. Each
' family has three layers: an overload taking an element code, which reads the element's registry
' to choose a forced list by order type and then loads the product; an overload taking a product
' code, which loads the product; and an overload taking the loaded product, which runs the phased
' search. The phased search calls CalcolaScaglioneValiditaAl repeatedly on one shared result list
' and returns its first entry. RecuperaScaglione_Dati queries dt_listin_rows for a single list
' key, and the RecuperaListiniElemento/PMV wrappers open or reuse a connection and delegate. Every
' method logs exceptions through Utility.LogRecord and returns Nothing instead of rethrowing.
Imports System.Data.Odbc

Partial Public Class FunzioniListini

    'Chiamata prioritaria dalla nota di credito riga, perché in quel punto manca l'indicazione del Listino forzato, mentre il codice prodotto è nell'oggetto,
    'ma l'elemento è solo identificato come codice, quindi la classe Elementi dovrà recuperarlo dal database.
    Public Function RecuperaScaglioneValiditaAl(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Prodotto As String, _
                                                ByVal ValiditaAl As Integer, ByVal QuantitaScaglione As Decimal, ByVal Valuta As String, _
                                                ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                ByVal CodiceElemento As String, ByVal codFaseLavorazione As String, _
                                                ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal codMagazzino As String, _
                                                ByVal UM As String, ByVal ChiaveListinoForzato As Integer) As Scaglione
        ' Any failure in this overload, including the two explicit throws below, ends in the
        ' Catch. The caller then gets Nothing, not an empty Scaglione, so callers can tell a
        ' lookup error from "no tier found".
        Try
            ' Stays empty unless the element's financial attributes name a list for this order
            ' type. An empty value makes the product-level overload skip its forced-list block.
            Dim ListinoForzato As String = ""
            '*** FASE 1 DELLA RICERCA LISTINO DIVERSO DAL LISTINO BASE: CERCARE IL LISTINO PREVISTO CONSULTANDO LE ANAGRAFICHE ANAGRAFICA-ELEMENTI.FINANZIARI
            Dim objElemento As New FunzioniElementi.AnagraficaElementi
            ' If() turns a Nothing code into "", so a missing element code skips the registry
            ' lookup. The freshly constructed AnagraficaElementi is then passed on, and its
            ' uninitialised fields become the element, billing customer, category, consortium and
            ' association arguments.
            If If(CodiceElemento, "").Trim <> "" Then
                Dim objFunzioniElementi As New FunzioniElementi(Login)
                ' The connection and the optional transaction are passed through, so this read
                ' runs inside the caller's transaction when there is one.
                objElemento = objFunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)

                ' A non-blank code that resolves to no registry record is treated as an error
                ' rather than as "no element". The search stops with Nothing.
                If If(objElemento.Codice, "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi")
                End If

                Dim ParamFinanziari As FunzioniElementi.ParametriFinanziari = objElemento.AttributiFinanziari
                ' A forced list is read only when the financial attributes carry a positive
                ' Codice. Otherwise ListinoForzato keeps its empty initial value.
                If (ParamFinanziari.Codice > 0) Then
                    ' The order type chooses which of the three list fields applies. For example,
                    ' a Vendita order takes ListinoVendita. Any other order type leaves no forced
                    ' list.
                    Select Case TipoOrdine
                        Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                            ListinoForzato = ParamFinanziari.ListinoAcquisto
                        Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                            ListinoForzato = ParamFinanziari.ListinoContoLavoro
                        Case TelnoVan.TelnoVan.TipoOrdine.Vendita
                            ListinoForzato = ParamFinanziari.ListinoVendita
                        Case Else
                            ListinoForzato = ""
                    End Select
                End If
            End If

            '*** FASE 2 DELLA RICERCA LISTINO DIVERSO DAL LISTINO BASE: RECUPARE IL PRODOTTO DAL DATABASE
            Dim objFunzioniProdotto As New FunzioniProdotti(Login)
            ' The product is loaded here, before delegating, so that the product overload receives
            ' a full object. A blank Codice on the result means the product was not found. The
            ' exception text carries the requested code for the log.
            Dim objProdotto As FunzioniProdotti.Prodotto = objFunzioniProdotto.PrelevaProdotto(DBdata, DBdataTran, Prodotto, False, False)
            If If(objProdotto.Codice, "").Trim = "" Then
                Throw New Exception("er_objProdotto_" & Prodotto)
            End If

            '*** CONCLUSIONE DELLA RICERCA LISTINO DIVERSO DAL LISTINO BASE
            Dim objScaglione As Scaglione = RecuperaScaglioneValiditaAl(DBdata, DBdataTran, objProdotto, ValiditaAl, QuantitaScaglione, Valuta, _
                                                                        TipoElemento, TipoOrdine, objElemento.Codice, objElemento.ClienteFatturazione, objElemento.CategoriaAppartenenza, _
                                                                        objElemento.Consorzio, objElemento.Associazione, codFaseLavorazione, _
                                                                        RecuperaScontiCategorieProdotti, ListinoForzato, codMagazzino, UM, ChiaveListinoForzato)
            ' Whatever the product overload returns is passed back as is: a filled Scaglione, an
            ' empty one, or Nothing.
            Return objScaglione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    'Questa funzione cerca come prima cosa il prodotto di riga, scaglioni con data  INFERIORE a ValiditaA che ha il valore PIU'GRANDE, 
    'se non lo trova, cerca scaglioni PIU'PICCOLI della data passata
    Public Function RecuperaScaglioneValiditaAl(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal codProdotto As String, _
                                                ByVal ValiditaAl As Integer, ByVal QuantitaScaglione As Decimal, ByVal Valuta As String, _
                                                ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                ByVal codElemento As String, ByVal codClieFatt As String, _
                                                ByVal CategoriaElemento As String, ByVal CodiceConsorzio As String, _
                                                ByVal CodiceAssociazione As String, ByVal codFaseLavorazione As String, _
                                                ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal ForzaCodiceListino As String, _
                                                Optional ByVal codMagazzino As String = "", Optional ByVal UM As String = "", Optional ByVal ChiaveListinoForzato As Integer = 0) As Scaglione
        ' Wraps the product overload for callers that hold only a product code and already know
        ' the element's billing customer, category, consortium and association. No element
        ' registry is read here.
        Try
            Dim objFunzioniProdotto As New FunzioniProdotti(Login)
            Dim objProdotto As FunzioniProdotti.Prodotto = objFunzioniProdotto.PrelevaProdotto(DBdata, DBdataTran, codProdotto, False, False)
            If If(objProdotto.Codice, "").Trim = "" Then
                Throw New Exception("er_objProdotto_" & codProdotto)
            End If

            ' The optional codMagazzino, UM and ChiaveListinoForzato keep their defaults of "", ""
            ' and 0 when omitted. With 0, the forced-key phase of the product overload is skipped.
            Return RecuperaScaglioneValiditaAl(DBdata, DBdataTran, objProdotto, ValiditaAl, QuantitaScaglione, Valuta, TipoElemento, TipoOrdine, codElemento, codClieFatt, _
                                               CategoriaElemento, CodiceConsorzio, CodiceAssociazione, codFaseLavorazione, RecuperaScontiCategorieProdotti, ForzaCodiceListino, _
                                               codMagazzino, UM, ChiaveListinoForzato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the phased tier search for the standard lists. The phases, in order, are: a forced list
    ''' key; a list forced by registry, with and then without the production phase; the
    ''' production-phase list; and the general list. Each phase feeds the same elencoScaglioni and
    ''' MigliorScaglione, so later phases add to what earlier ones found. The result is the list's
    ''' first entry.
    ''' </summary>
    Public Function RecuperaScaglioneValiditaAl(ByRef DBdata As OdbcConnection, _
                                                ByRef DBdataTran As OdbcTransaction, ByVal objProdotto As FunzioniProdotti.Prodotto, _
                                                ByVal ValiditaAl As Integer, ByVal QuantitaScaglione As Decimal, ByVal Valuta As String, _
                                                ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                ByVal codElemento As String, ByVal codClieFatt As String, _
                                                ByVal CategoriaElemento As String, ByVal CodiceConsorzio As String, _
                                                ByVal CodiceAssociazione As String, ByVal codFaseLavorazione As String, _
                                                ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal ForzaCodiceListino As String, _
                                                ByVal codMagazzino As String, ByVal UM As String, ByVal ChiaveListinoForzato As Integer) As Scaglione
        Try
            ' The ArrayList is one shared instance, handed to every CalcolaScaglioneValiditaAl
            ' call below, so all phases write into the same collection.
            Dim elencoScaglioni As New ArrayList
            ' Starts at 0 and travels through every phase call together with the list.
            Dim MigliorScaglione As Integer = 0

            ' A blank unit of measure is replaced by the product's own unit before any phase runs.
            ' Every query therefore filters on one concrete unit unless the product itself has
            ' none.
            If If(UM, "").Trim = "" Then
                UM = objProdotto.UnitaMisura
            End If

            '*** FASE ZERO --- CERCA SCAGLIONI DEL LISTINO FORZATO --- FORZATO DAL DOCUMENTO O DA ANAGRAFICA ELEMENTI
            If ChiaveListinoForzato > 0 Then
                ' Forced-key phase: runs only when ChiaveListinoForzato is positive. Production
                ' phase and forced list code are passed as "", so only the key selects the list.
                ' It is the only call here that passes the key; the later phases pass 0.
                If Not Me.CalcolaScaglioneValiditaAl(DBdata, DBdataTran, MigliorScaglione, elencoScaglioni, True, objProdotto, ValiditaAl, QuantitaScaglione, Valuta, TipoElemento, TipoOrdine, _
                                                     codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, "", _
                                                     RecuperaScontiCategorieProdotti, "", codMagazzino, UM, False, ChiaveListinoForzato) Then
                    ' A False return from any phase aborts the remaining phases. The Catch logs it
                    ' and the method returns Nothing.
                    Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")
                End If
            End If
            '*** CERCA LISTINI FORZATi DA ANAGRAFICA ALTRE CLASSIFICAZIONI
            If If(ForzaCodiceListino, "").Trim <> "" Then
                ' When a production phase is given, the registry-forced list is first searched
                ' restricted to that phase, and then, on the next call, without it.
                If If(codFaseLavorazione, "").Trim <> "" Then
                    If Not Me.CalcolaScaglioneValiditaAl(DBdata, DBdataTran, MigliorScaglione, elencoScaglioni, True, objProdotto, ValiditaAl, QuantitaScaglione, Valuta, TipoElemento, TipoOrdine, _
                                                         codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, codFaseLavorazione, _
                                                         RecuperaScontiCategorieProdotti, ForzaCodiceListino, codMagazzino, UM, False, 0) Then
                        Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")
                    End If
                End If
                ' The registry-forced list is searched for the whole product, with the production
                ' phase passed as "". This call runs whenever ForzaCodiceListino is non-blank,
                ' whether or not the phase-specific call ran.
                If Not Me.CalcolaScaglioneValiditaAl(DBdata, DBdataTran, MigliorScaglione, elencoScaglioni, True, objProdotto, ValiditaAl, QuantitaScaglione, Valuta, TipoElemento, TipoOrdine, _
                                                     codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, "", _
                                                     RecuperaScontiCategorieProdotti, ForzaCodiceListino, codMagazzino, UM, False, 0) Then
                    Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")
                End If
            End If

            '*** FASE UNO --- CERCA SCAGLIONI DEL LISTINO ASSOCIATO ALLA FASE LAVORAZIONE
            If If(codFaseLavorazione, "").Trim <> "" Then
                ' Searches the list tied to the production phase, with no forced list code.
                If Not Me.CalcolaScaglioneValiditaAl(DBdata, DBdataTran, MigliorScaglione, elencoScaglioni, True, objProdotto, ValiditaAl, QuantitaScaglione, Valuta, TipoElemento, TipoOrdine, _
                                                     codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, codFaseLavorazione, _
                                                     RecuperaScontiCategorieProdotti, "", codMagazzino, UM, False, 0) Then
                    Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")
                End If
            End If

            '*** FASE DUE --- CERCA SCAGLIONI DEL LISTINO GENERALE
            If Not Me.CalcolaScaglioneValiditaAl(DBdata, DBdataTran, MigliorScaglione, elencoScaglioni, True, objProdotto, ValiditaAl, QuantitaScaglione, Valuta, TipoElemento, _
                                                 TipoOrdine, codElemento, codClieFatt, CategoriaElemento, _
                                                 CodiceConsorzio, CodiceAssociazione, "", _
                                                 RecuperaScontiCategorieProdotti, "", codMagazzino, UM, False, 0) Then
                ' Same abort rule as the earlier phases: a False here discards everything
                ' collected so far.
                Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")
            End If

            '*** NEL CASO LA FASE UNO E DUE NON DIANO NESSUN SCAGLIONE, RESTITUISCE UN'OGGETTO NULLO
            Dim mScaglione As New Scaglione
            ' When no phase added anything, the caller receives a newly constructed Scaglione
            ' rather than Nothing. Nothing is reserved for errors.
            If elencoScaglioni.Count > 0 Then
                ' Only the first element is used; any other tiers collected by the phases are
                ' dropped.
                mScaglione = elencoScaglioni.Item(0)
            End If

            Return mScaglione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Convenience entry for callers without a connection. It opens its own connection from
    ''' Login.DBAziendaString and runs the element-code PMV overload with no transaction.
    ''' </summary>
    Public Function RecuperaScaglionePMVValiditaAl(ByVal Prodotto As String, _
                                                   ByVal ValiditaAl As Integer, ByVal QuantitaScaglione As Decimal, ByVal Valuta As String, _
                                                   ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                   ByVal CodiceElemento As String, ByVal codFaseLavorazione As String, _
                                                   ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal codMagazzino As String, _
                                                   ByVal UM As String, ByVal ChiaveListinoForzato As Integer) As Scaglione
        Dim DBdata As New OdbcConnection()

        ' On success the connection is closed before returning. On failure the exception is
        ' logged, control falls through to the final Return Nothing, and Finally closes the
        ' connection if it is still open.
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim returnValue As Scaglione
            ' Nothing is passed as the transaction, so every query below runs outside any
            ' transaction on this private connection.
            returnValue = RecuperaScaglionePMVValiditaAl(DBdata, Nothing, Prodotto, ValiditaAl, QuantitaScaglione, Valuta, TipoElemento, TipoOrdine, CodiceElemento, _
                                                         codFaseLavorazione, RecuperaScontiCategorieProdotti, codMagazzino, UM, ChiaveListinoForzato)

            DBdata.Close()
            Return returnValue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' PMV counterpart of the element-code overload, with the same steps. It reads the element
    ''' registry, picks the forced list by order type, loads the product, and hands the element's
    ''' fields to the product-level PMV overload.
    ''' </summary>
    Public Function RecuperaScaglionePMVValiditaAl(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Prodotto As String, _
                                                ByVal ValiditaAl As Integer, ByVal QuantitaScaglione As Decimal, ByVal Valuta As String, _
                                                ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                ByVal CodiceElemento As String, ByVal codFaseLavorazione As String, _
                                                ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal codMagazzino As String, _
                                                ByVal UM As String, ByVal ChiaveListinoForzato As Integer) As Scaglione
        Try
            Dim ListinoForzato As String = ""
            '*** FASE 1 DELLA RICERCA LISTINO DIVERSO DAL LISTINO BASE: CERCARE IL LISTINO PREVISTO CONSULTANDO LE ANAGRAFICHE ANAGRAFICA-ELEMENTI.FINANZIARI
            Dim objElemento As New FunzioniElementi.AnagraficaElementi
            ' A blank or Nothing element code skips the registry read. A default
            ' AnagraficaElementi then supplies the element-related arguments.
            If If(CodiceElemento, "").Trim <> "" Then
                Dim objFunzioniElementi As New FunzioniElementi(Login)
                objElemento = objFunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)

                ' A code that matches no registry record aborts with Nothing, as in the standard
                ' overload.
                If If(objElemento.Codice, "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi")
                End If

                Dim ParamFinanziari As FunzioniElementi.ParametriFinanziari = objElemento.AttributiFinanziari
                ' Only a positive Codice on the financial attributes lets one of the order-type
                ' list fields become the forced list.
                If (ParamFinanziari.Codice > 0) Then
                    ' Acquisto, ContoLavoro and Vendita each map to their own list field. Other
                    ' order types clear the forced list.
                    Select Case TipoOrdine
                        Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                            ListinoForzato = ParamFinanziari.ListinoAcquisto
                        Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                            ListinoForzato = ParamFinanziari.ListinoContoLavoro
                        Case TelnoVan.TelnoVan.TipoOrdine.Vendita
                            ListinoForzato = ParamFinanziari.ListinoVendita
                        Case Else
                            ListinoForzato = ""
                    End Select
                End If
            End If

            '*** FASE 2 DELLA RICERCA LISTINO DIVERSO DAL LISTINO BASE: RECUPARE IL PRODOTTO DAL DATABASE
            Dim objFunzioniProdotto As New FunzioniProdotti(Login)
            ' A product that cannot be loaded, shown by a blank Codice, stops the search before
            ' any price list is read.
            Dim objProdotto As FunzioniProdotti.Prodotto = objFunzioniProdotto.PrelevaProdotto(DBdata, DBdataTran, Prodotto, False, False)
            If If(objProdotto.Codice, "").Trim = "" Then
                Throw New Exception("er_objProdotto_" & Prodotto)
            End If

            '*** CONCLUSIONE DELLA RICERCA LISTINO DIVERSO DAL LISTINO BASE
            Dim objScaglione As Scaglione = RecuperaScaglionePMVValiditaAl(DBdata, DBdataTran, objProdotto, ValiditaAl, QuantitaScaglione, Valuta, _
                                                                        TipoElemento, TipoOrdine, objElemento.Codice, objElemento.ClienteFatturazione, objElemento.CategoriaAppartenenza, _
                                                                        objElemento.Consorzio, objElemento.Associazione, codFaseLavorazione, _
                                                                        RecuperaScontiCategorieProdotti, ListinoForzato, codMagazzino, UM, ChiaveListinoForzato)
            ' Returns the product-level PMV result unchanged, including an empty Scaglione when
            ' nothing matched.
            Return objScaglione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    'Questa funzione cerca come prima cosa il prodotto di riga, scaglioni con data  INFERIORE a ValiditaA che ha il valore PIU'GRANDE, 
    'se non lo trova, cerca scaglioni PIU'PICCOLI della data passata
    Public Function RecuperaScaglionePMVValiditaAl(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal codProdotto As String, _
                                                ByVal ValiditaAl As Integer, ByVal QuantitaScaglione As Decimal, ByVal Valuta As String, _
                                                ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                ByVal codElemento As String, ByVal codClieFatt As String, _
                                                ByVal CategoriaElemento As String, ByVal CodiceConsorzio As String, _
                                                ByVal CodiceAssociazione As String, ByVal codFaseLavorazione As String, _
                                                ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal ForzaCodiceListino As String, _
                                                ByVal codMagazzino As String, ByVal UM As String, ByVal ChiaveListinoForzato As Integer) As Scaglione
        ' Loads the product from its code and delegates, so callers holding only codes reach the
        ' same PMV search. Unlike the standard code overload, all three trailing arguments are
        ' required here.
        Try
            Dim objFunzioniProdotto As New FunzioniProdotti(Login)
            Dim objProdotto As FunzioniProdotti.Prodotto = objFunzioniProdotto.PrelevaProdotto(DBdata, DBdataTran, codProdotto, False, False)
            If If(objProdotto.Codice, "").Trim = "" Then
                Throw New Exception("er_objProdotto_" & codProdotto)
            End If

            ' Every argument is forwarded in the same order. ChiaveListinoForzato travels on to
            ' each phase of the PMV search.
            Return RecuperaScaglionePMVValiditaAl(DBdata, DBdataTran, objProdotto, ValiditaAl, QuantitaScaglione, Valuta, TipoElemento, TipoOrdine, codElemento, codClieFatt, _
                                               CategoriaElemento, CodiceConsorzio, CodiceAssociazione, codFaseLavorazione, RecuperaScontiCategorieProdotti, ForzaCodiceListino, _
                                               codMagazzino, UM, ChiaveListinoForzato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' PMV variant of the phased search. Each CalcolaScaglioneValiditaAl call passes True in the
    ''' position where the standard search passes False. ChiaveListinoForzato is handed to every
    ''' phase instead of running a separate forced-key phase first. The phases otherwise follow the
    ''' standard order: registry-forced list with and without production phase, production-phase
    ''' list, then the general list.
    ''' </summary>
    Public Function RecuperaScaglionePMVValiditaAl(ByRef DBdata As OdbcConnection, _
                                                ByRef DBdataTran As OdbcTransaction, ByVal objProdotto As FunzioniProdotti.Prodotto, _
                                                ByVal ValiditaAl As Integer, ByVal QuantitaScaglione As Decimal, ByVal Valuta As String, _
                                                ByVal TipoElemento As String, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, _
                                                ByVal codElemento As String, ByVal codClieFatt As String, _
                                                ByVal CategoriaElemento As String, ByVal CodiceConsorzio As String, _
                                                ByVal CodiceAssociazione As String, ByVal codFaseLavorazione As String, _
                                                ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal ForzaCodiceListino As String, _
                                                ByVal codMagazzino As String, ByVal UM As String, ByVal ChiaveListinoForzato As Integer) As Scaglione
        Try
            ' One shared result list and best-tier marker accumulate across all the phase calls
            ' below.
            Dim elencoScaglioni As New ArrayList
            Dim MigliorScaglione As Integer = 0

            ' Defaults a blank unit to the product's unit, so the phases all search the same unit.
            If If(UM, "").Trim = "" Then
                UM = objProdotto.UnitaMisura
            End If

            '*** CERCA LISTINI FORZATi DA ANAGRAFICA ALTRE CLASSIFICAZIONI
            If If(ForzaCodiceListino, "").Trim <> "" Then
                ' With both a registry-forced list and a production phase, the phase-restricted
                ' forced search runs first, then the unrestricted one.
                If If(codFaseLavorazione, "").Trim <> "" Then
                    ' Unlike the standard search, this call also carries ChiaveListinoForzato. A
                    ' caller's forced key is therefore available to the forced-list phase instead
                    ' of being searched separately.
                    If Not Me.CalcolaScaglioneValiditaAl(DBdata, DBdataTran, MigliorScaglione, elencoScaglioni, True, objProdotto, ValiditaAl, QuantitaScaglione, Valuta, TipoElemento, TipoOrdine, _
                                                         codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, codFaseLavorazione, _
                                                         RecuperaScontiCategorieProdotti, ForzaCodiceListino, codMagazzino, UM, True, ChiaveListinoForzato) Then
                        Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")
                    End If
                End If
                ' The registry-forced list for the whole product, with the production phase passed
                ' as "".
                If Not Me.CalcolaScaglioneValiditaAl(DBdata, DBdataTran, MigliorScaglione, elencoScaglioni, True, objProdotto, ValiditaAl, QuantitaScaglione, Valuta, TipoElemento, TipoOrdine, _
                                                     codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, "", _
                                                     RecuperaScontiCategorieProdotti, ForzaCodiceListino, codMagazzino, UM, True, ChiaveListinoForzato) Then
                    Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")
                End If
            End If

            '*** FASE UNO --- CERCA SCAGLIONI DEL LISTINO ASSOCIATO ALLA FASE LAVORAZIONE
            If If(codFaseLavorazione, "").Trim <> "" Then
                ' Production-phase list without a forced list code, still carrying the PMV flag
                ' and the forced key.
                If Not Me.CalcolaScaglioneValiditaAl(DBdata, DBdataTran, MigliorScaglione, elencoScaglioni, True, objProdotto, ValiditaAl, QuantitaScaglione, Valuta, TipoElemento, TipoOrdine, _
                                                     codElemento, codClieFatt, CategoriaElemento, CodiceConsorzio, CodiceAssociazione, codFaseLavorazione, _
                                                     RecuperaScontiCategorieProdotti, "", codMagazzino, UM, True, ChiaveListinoForzato) Then
                    Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")
                End If
            End If

            '*** FASE DUE --- CERCA SCAGLIONI DEL LISTINO GENERALE
            If Not Me.CalcolaScaglioneValiditaAl(DBdata, DBdataTran, MigliorScaglione, elencoScaglioni, True, objProdotto, ValiditaAl, QuantitaScaglione, Valuta, TipoElemento, _
                                                 TipoOrdine, codElemento, codClieFatt, CategoriaElemento, _
                                                 CodiceConsorzio, CodiceAssociazione, "", _
                                                 RecuperaScontiCategorieProdotti, "", codMagazzino, UM, True, ChiaveListinoForzato) Then
                Throw New Exception("er_RecuperaScaglioneValiditaAl_Calcolo")
            End If

            '*** NEL CASO LA FASE UNO E DUE NON DIANO NESSUN SCAGLIONE, RESTITUISCE UN'OGGETTO NULLO
            Dim mScaglione As New Scaglione
            ' An empty result list yields a new, blank Scaglione. Only the first collected entry
            ' is returned.
            If elencoScaglioni.Count > 0 Then
                mScaglione = elencoScaglioni.Item(0)
            End If

            Return mScaglione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads one tier for a single price-list key. Rows must belong to the current company or to
    ''' none, match the product, and have a validity range containing ValiditaAl. If the product has
    ''' no row and its CodiceParte1 differs from its own code, the same search is repeated for
    ''' CodiceParte1. RecuperaScaglione_CalcolaScontiIncondizionati is then applied to the result,
    ''' whether or not a row was found.
    ''' </summary>
    Private Function RecuperaScaglione_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveListino As Integer, _
                                            ByVal objProdotto As FunzioniProdotti.Prodotto, ByVal ValiditaAl As Integer, ByVal QuantitaScaglione As Decimal, _
                                            ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal Entita As String, ByVal UM As String, _
                                            ByVal codClieFatt As String, ByVal CodiceAssociazione As String) As Scaglione
        Try
            Dim rowScaglione As New Scaglione
            ' Chiave -1 marks "no row found yet". The fallback search below runs only while this
            ' marker is still in place, and the marker is still set on the result if neither
            ' search finds a row.
            rowScaglione.Chiave = -1

            '*** PREPARA IL SELECT PER RECUPERARE IL LISTINO
            Dim strSelect As String = "SELECT * FROM dt_listin_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" &
                " AND CHIAVELISTINO=" & ChiaveListino &
                " AND PRODOTTO=?" &
                " AND VALIDITADA<=" & ValiditaAl &
                " AND VALIDITAA>=" & ValiditaAl
            ' A blank UM adds no unit filter, so rows of every unit of measure qualify. Otherwise
            ' the unit is embedded in the text after passing through Utility.ValidateString.
            If If(UM, "").Trim <> "" Then
                strSelect &= " AND UNITAMISURA = '" & Utility.ValidateString(UM, TelnoVan.TelnoVan.MatchType.comparabile) & "'"
            End If

            ' With a positive quantity, the query keeps tiers at or below it and takes the largest
            ' first. For example, with tiers at 0, 10 and 50 and a quantity of 25, tiers 0 and 10
            ' remain and 10 comes first. With a quantity of zero or less, the smallest tier comes
            ' first.
            If QuantitaScaglione > 0 Then
                ' Decimal.ToString follows the current culture, so a comma decimal separator is
                ' swapped for a dot to keep the SQL literal valid. For example, 12,5 becomes 12.5.
                strSelect &= " AND QUANTITASCAGLIONE<=" & QuantitaScaglione.ToString().Replace(",", ".")
                strSelect &= " ORDER BY QUANTITASCAGLIONE DESC"
            Else
                strSelect &= " ORDER BY QUANTITASCAGLIONE ASC"
            End If

            '*** Cerca il LISTINO IDENTIFICATO DA CODICE + PRODOTTO + PERIODO VALIDITA' e prima tra i suoi  valori che hanno lo scaglione più alto rispetto alla quantita
            Dim dbCommand As OdbcCommand = Nothing
            ' When the caller holds an open transaction, the command must be enlisted in it;
            ' ADO.NET rejects a command run on a connection with a pending transaction otherwise.
            If DBdataTran Is Nothing Then
                dbCommand = New System.Data.Odbc.OdbcCommand(strSelect, DBdata)
            Else
                dbCommand = New System.Data.Odbc.OdbcCommand(strSelect, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, not by name. These two values must be added in
            ' the same order as the ? marks in the query: DITTA first, then PRODOTTO.
            dbCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            dbCommand.Parameters.AddWithValue("@PRODOTTO", If(objProdotto.Codice, ""))
            Dim dbAdapter As OdbcDataAdapter = New OdbcDataAdapter(dbCommand)
            Dim dbDatatable As DataTable = New DataTable
            dbAdapter.Fill(dbDatatable)

            ' The loop reads only the first row of the ordered result and exits. That row is the
            ' best tier for the quantity under the ORDER BY above.
            Dim enumRighe As IEnumerator = dbDatatable.Rows.GetEnumerator()
            While enumRighe.MoveNext()
                rowScaglione = RiempiStrutturaScaglione(DBdata, DBdataTran, enumRighe, RecuperaScontiCategorieProdotti)
                Exit While
            End While

            '*** CIclo dei due cicli specifici con cui si cerca il PRODOTTO SEMPLICE specifico di una cornice
            If rowScaglione.Chiave = -1 Then
                ' Fallback for when the product's own code has no row. It runs only when
                ' CodiceParte1 is non-blank and different from the product code, so a product
                ' whose CodiceParte1 equals its own code is not queried twice.
                If (objProdotto.CodiceParte1.Trim <> "" AndAlso objProdotto.CodiceParte1.Trim <> objProdotto.Codice.Trim) Then

                    '*** PREPARA IL SELECT PER RECUPERARE IL LISTINO
                    strSelect = "SELECT * FROM dt_listin_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" &
                        " AND CHIAVELISTINO=" & ChiaveListino &
                        " AND PRODOTTO='" & Utility.ValidateString(If(objProdotto.CodiceParte1.Trim(), ""), TelnoVan.TelnoVan.MatchType.comparabile) & "'" &
                        " AND VALIDITADA<=" & ValiditaAl &
                        " AND VALIDITAA>=" & ValiditaAl
                    If If(UM, "").Trim <> "" Then
                        strSelect &= " AND UNITAMISURA = '" & Utility.ValidateString(UM, TelnoVan.TelnoVan.MatchType.comparabile) & "'"
                    End If
                    ' The same tier rule applies: at or below a positive quantity and largest
                    ' first, or smallest first for a quantity of zero or less.
                    If QuantitaScaglione > 0 Then
                        strSelect &= " AND QUANTITASCAGLIONE<=" & QuantitaScaglione.ToString().Replace(",", ".")
                        strSelect &= " ORDER BY QUANTITASCAGLIONE DESC"
                    Else
                        strSelect &= " ORDER BY QUANTITASCAGLIONE ASC"
                    End If

                    '*** Cerca il LISTINO IDENTIFICATO DA CODICE + PRODOTTO + PERIODO VALIDITA' e prima tra i suoi  valori che hanno lo scaglione più alto rispetto alla quantita

                    If DBdataTran Is Nothing Then
                        dbCommand = New System.Data.Odbc.OdbcCommand(strSelect, DBdata)
                    Else
                        dbCommand = New System.Data.Odbc.OdbcCommand(strSelect, DBdata, DBdataTran)
                    End If
                    ' Only one positional parameter is needed here, because the product code is
                    ' already embedded in the query text.
                    dbCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                    dbAdapter = New OdbcDataAdapter(dbCommand)
                    dbDatatable = New DataTable
                    dbAdapter.Fill(dbDatatable)

                    ' Again only the first ordered row is taken. If this query is empty too,
                    ' rowScaglione keeps Chiave -1.
                    enumRighe = dbDatatable.Rows.GetEnumerator()
                    While enumRighe.MoveNext()
                        rowScaglione = RiempiStrutturaScaglione(DBdata, DBdataTran, enumRighe, RecuperaScontiCategorieProdotti)
                        Exit While
                    End While

                End If

            End If

            '*** VERIFICA SE ESISTONO SCONTI INCONDIZIONATI PER IL RECUPERO DI UN'ESECUZIONE SPECIALE
            Me.RecuperaScaglione_CalcolaScontiIncondizionati(DBdata, DBdataTran, rowScaglione, Entita, codClieFatt, CodiceAssociazione)

            '*** CONCLUDE OPERAZIONI
            Return rowScaglione

        Catch ex As Exception
            ' An error in either query or in the discount step returns Nothing, not the -1
            ' sentinel.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString and delegates to the five-argument
    ''' overload with no transaction and the flag set to False.
    ''' </summary>
    Public Function RecuperaListiniElemento(ByVal codElemento As String, ByVal ValiditaAl As Integer) As ArrayList
        Dim DBdata As New OdbcConnection()

        ' On success the connection is closed before returning. On failure control reaches the
        ' final Return Nothing, and Finally closes the connection if it is still open.
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim returnValue As ArrayList
            returnValue = RecuperaListiniElemento(DBdata, Nothing, codElemento, ValiditaAl, False)

            DBdata.Close()
            Return returnValue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection without a transaction, with the flag set to False. The
    ''' caller keeps ownership of the connection and must close it.
    ''' </summary>
    Public Function RecuperaListiniElemento(ByRef DBdata As OdbcConnection, ByVal codElemento As String, ByVal ValiditaAl As Integer) As ArrayList
        Try
            Return RecuperaListiniElemento(DBdata, Nothing, codElemento, ValiditaAl, False)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Passes the caller's transaction through so that the read sees that transaction's uncommitted
    ''' changes. The flag is False, as in the other standard variants.
    ''' </summary>
    Public Function RecuperaListiniElemento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal codElemento As String, ByVal ValiditaAl As Integer) As ArrayList
        Try
            Return RecuperaListiniElemento(DBdata, DBdataTran, codElemento, ValiditaAl, False)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Same as the connection-opening RecuperaListiniElemento, except the five-argument overload
    ''' receives True as its last argument.
    ''' </summary>
    Public Function RecuperaListiniElementoPMV(ByVal codElemento As String, ByVal ValiditaAl As Integer) As ArrayList
        Dim DBdata As New OdbcConnection()

        ' Errors are logged and fall through to Return Nothing, and Finally closes the private
        ' connection if it is still open.
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim returnValue As ArrayList
            returnValue = RecuperaListiniElemento(DBdata, Nothing, codElemento, ValiditaAl, True)

            DBdata.Close()
            Return returnValue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' PMV variant on the caller's connection, outside any transaction; it passes True where
    ''' RecuperaListiniElemento passes False.
    ''' </summary>
    Public Function RecuperaListiniElementoPMV(ByRef DBdata As OdbcConnection, ByVal codElemento As String, ByVal ValiditaAl As Integer) As ArrayList
        Try
            Return RecuperaListiniElemento(DBdata, Nothing, codElemento, ValiditaAl, True)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' PMV variant within the caller's transaction. Apart from the final True argument, it matches
    ''' the transactional RecuperaListiniElemento.
    ''' </summary>
    Public Function RecuperaListiniElementoPMV(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal codElemento As String, ByVal ValiditaAl As Integer) As ArrayList
        Try
            Return RecuperaListiniElemento(DBdata, DBdataTran, codElemento, ValiditaAl, True)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Nothing
    End Function

End Class
