Imports TelnoVan

Partial Public Class FunzioniCampagnePromozionali
#Region "Calcolo Prezzo"
    ''' <summary>
    ''' Funzione che, preso un dettaglio campagna, genera 3 valori (prezzo,provvigione agente,provvigione capozona) applicando le varie azioni
    ''' </summary>
    ''' <param name="PrezzoUnitario">prezzo base a cui verra' applicato l'eventuale azione sul prezzo unitario</param>
    ''' <param name="Sconto1">sconto 1 su cui applicare l'eventuale azione</param>
    ''' <param name="Sconto2">sconto 2 su cui applicare l'eventuale azione</param>
    ''' <param name="Sconto3">sconto 3 su cui applicare l'eventuale azione</param>
    ''' <param name="Sconto4">sconto 4 su cui applicare l'eventuale azione</param>
    ''' <param name="Sconto5">sconto 5 su cui applicare l'eventuale azione</param>
    ''' <param name="Sconto6">sconto 6 su cui applicare l'eventuale azione</param>
    ''' <param name="Sconto7">sconto 7 su cui applicare l'eventuale azione</param>
    ''' <param name="Sconto8">sconto 8 su cui applicare l'eventuale azione</param>
    ''' <param name="Sconto9">sconto 9 su cui applicare l'eventuale azione</param>
    ''' <param name="ProvvigioneAgente">provvigione agente base su cui applicare l'eventuale azione</param>
    ''' <param name="ProvvigioneCapozona">provvigione capozona base su cui applicare l'eventuale azione</param>
    ''' <param name="ProvvigioneNegozio">provvigione negozio base su cui applicare l'eventuale azione</param>
    ''' <param name="Dettaglio">dettaglio della campagna su cui, in base alle azioni settate, generera' i valori di prezzo e provvigione</param>
    ''' <returns>True in caso di successo nella creazione dei prezzi, False altrimenti</returns>
    Public Function CalcolaValoriDettaglioPromozione(ByRef PrezzoUnitario As Decimal, ByRef Sconto1 As Decimal, ByRef Sconto2 As Decimal, ByRef Sconto3 As Decimal,
                                                      ByRef Sconto4 As Decimal, ByRef Sconto5 As Decimal, ByRef Sconto6 As Decimal, ByRef Sconto7 As Decimal,
                                                      ByRef Sconto8 As Decimal, ByRef Sconto9 As Decimal, ByRef ProvvigioneAgente As Decimal, ByRef ProvvigioneCapozona As Decimal,
                                                      ByRef ProvvigioneNegozio As Decimal, ByVal Dettaglio As DettaglioCampagna) As Boolean


        Try
            ' A zero price in the detail means "leave the price alone" for both actions, so a
            ' campaign can never replace the price with zero. Action values other than Aggiungi
            ' and Sostituisci also leave the price unchanged.
            If Dettaglio.PrezzoUnitario <> 0 Then
                Select Case Dettaglio.AzionePrezzo
                    Case AzionePerPrezzoDettaglioCampagna.Aggiungi
                        PrezzoUnitario += Dettaglio.PrezzoUnitario 'Sommo al prezzo unitario l'eventuale valore del prezzo unitario presente nel dettaglio della campagna
                    Case AzionePerPrezzoDettaglioCampagna.Sostituisci
                        PrezzoUnitario = Dettaglio.PrezzoUnitario 'Sostituisco il prezzo unitario con l'eventuale valore di prezzo unitario predente nel dettaglio della campagna
                End Select
            End If

            Dim TipoPerDettaglioCampagna As TipoPerDettaglioCampagna = TipoPerDettaglioCampagna.Gadget 'inserito come valore di default.. poichè le azioni sugli sconti le gestisco sotto in maniera esterna in ogni situazione    

            ' Discount actions do not depend on Dettaglio.PrezzoUnitario. An action value that
            ' matches no Case leaves all nine discounts as they came in.
            Select Case Dettaglio.AzioneSconti
                Case AzionePerPrezzoDettaglioCampagna.Aggiungi
                    ' Free slots are collected once, from the incoming discounts, before any
                    ' campaign discount is placed. Placing a discount therefore never frees or
                    ' shifts a slot.
                    Dim PosizioniLibere As New ArrayList

                    If Sconto1 = 0 Then : PosizioniLibere.Add(1) : End If
                    If Sconto2 = 0 Then : PosizioniLibere.Add(2) : End If
                    If Sconto3 = 0 Then : PosizioniLibere.Add(3) : End If
                    If Sconto4 = 0 Then : PosizioniLibere.Add(4) : End If
                    If Sconto5 = 0 Then : PosizioniLibere.Add(5) : End If
                    If Sconto6 = 0 Then : PosizioniLibere.Add(6) : End If
                    If Sconto7 = 0 Then : PosizioniLibere.Add(7) : End If
                    If Sconto8 = 0 Then : PosizioniLibere.Add(8) : End If
                    If Sconto9 = 0 Then : PosizioniLibere.Add(9) : End If

                    ' Campaign discounts fill the free slots in order: the first non-zero detail
                    ' discount takes the lowest free slot, and so on. Example: incoming 10, 0, 5,
                    ' 0, … and detail 20, 3 gives 10, 20, 5, 3. Zero detail discounts are skipped
                    ' and use no slot.
                    If Dettaglio.Sconto1 <> 0 Then
                        ' When no free slot is left, the remaining non-zero detail discounts are
                        ' dropped without any error. The function still returns True.
                        If PosizioniLibere.Count > 0 Then
                            CalcolaValoriDettaglioPromozione_AggiungiSconti(PosizioniLibere.Item(0), Dettaglio.Sconto1, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)
                            PosizioniLibere.RemoveAt(0)
                        End If
                    End If
                    If Dettaglio.Sconto2 <> 0 Then
                        If PosizioniLibere.Count > 0 Then
                            CalcolaValoriDettaglioPromozione_AggiungiSconti(PosizioniLibere.Item(0), Dettaglio.Sconto2, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)
                            PosizioniLibere.RemoveAt(0)
                        End If
                    End If
                    If Dettaglio.Sconto3 <> 0 Then
                        If PosizioniLibere.Count > 0 Then
                            CalcolaValoriDettaglioPromozione_AggiungiSconti(PosizioniLibere.Item(0), Dettaglio.Sconto3, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)
                            PosizioniLibere.RemoveAt(0)
                        End If
                    End If
                    If Dettaglio.Sconto4 <> 0 Then
                        If PosizioniLibere.Count > 0 Then
                            CalcolaValoriDettaglioPromozione_AggiungiSconti(PosizioniLibere.Item(0), Dettaglio.Sconto4, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)
                            PosizioniLibere.RemoveAt(0)
                        End If
                    End If
                    If Dettaglio.Sconto5 <> 0 Then
                        If PosizioniLibere.Count > 0 Then
                            CalcolaValoriDettaglioPromozione_AggiungiSconti(PosizioniLibere.Item(0), Dettaglio.Sconto5, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)
                            PosizioniLibere.RemoveAt(0)
                        End If
                    End If
                    If Dettaglio.Sconto6 <> 0 Then
                        If PosizioniLibere.Count > 0 Then
                            CalcolaValoriDettaglioPromozione_AggiungiSconti(PosizioniLibere.Item(0), Dettaglio.Sconto6, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)
                            PosizioniLibere.RemoveAt(0)
                        End If
                    End If
                    If Dettaglio.Sconto7 <> 0 Then
                        If PosizioniLibere.Count > 0 Then
                            CalcolaValoriDettaglioPromozione_AggiungiSconti(PosizioniLibere.Item(0), Dettaglio.Sconto7, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)
                            PosizioniLibere.RemoveAt(0)
                        End If
                    End If
                    If Dettaglio.Sconto8 <> 0 Then
                        If PosizioniLibere.Count > 0 Then
                            CalcolaValoriDettaglioPromozione_AggiungiSconti(PosizioniLibere.Item(0), Dettaglio.Sconto8, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)
                            PosizioniLibere.RemoveAt(0)
                        End If
                    End If
                    If Dettaglio.Sconto9 <> 0 Then
                        If PosizioniLibere.Count > 0 Then
                            CalcolaValoriDettaglioPromozione_AggiungiSconti(PosizioniLibere.Item(0), Dettaglio.Sconto9, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)
                            PosizioniLibere.RemoveAt(0)
                        End If
                    End If

                ' Sostituisci also copies zeros. A detail slot at zero clears the line's discount
                ' in that position, unlike SostituisciPosizione below.
                Case AzionePerPrezzoDettaglioCampagna.Sostituisci
                    Sconto1 = Dettaglio.Sconto1
                    Sconto2 = Dettaglio.Sconto2
                    Sconto3 = Dettaglio.Sconto3
                    Sconto4 = Dettaglio.Sconto4
                    Sconto5 = Dettaglio.Sconto5
                    Sconto6 = Dettaglio.Sconto6
                    Sconto7 = Dettaglio.Sconto7
                    Sconto8 = Dettaglio.Sconto8
                    Sconto9 = Dettaglio.Sconto9

                ' Only non-zero detail positions overwrite; a zero in the detail keeps the line's
                ' own discount in that slot.
                Case AzionePerPrezzoDettaglioCampagna.SostituisciPosizione
                    If Dettaglio.Sconto1 <> 0 Then Sconto1 = Dettaglio.Sconto1
                    If Dettaglio.Sconto2 <> 0 Then Sconto2 = Dettaglio.Sconto2
                    If Dettaglio.Sconto3 <> 0 Then Sconto3 = Dettaglio.Sconto3
                    If Dettaglio.Sconto4 <> 0 Then Sconto4 = Dettaglio.Sconto4
                    If Dettaglio.Sconto5 <> 0 Then Sconto5 = Dettaglio.Sconto5
                    If Dettaglio.Sconto6 <> 0 Then Sconto6 = Dettaglio.Sconto6
                    If Dettaglio.Sconto7 <> 0 Then Sconto7 = Dettaglio.Sconto7
                    If Dettaglio.Sconto8 <> 0 Then Sconto8 = Dettaglio.Sconto8
                    If Dettaglio.Sconto9 <> 0 Then Sconto9 = Dettaglio.Sconto9
            End Select

            ' The three commissions follow the same rule as the price. A zero in the detail means
            ' no change, and each commission has its own action field.
            If Dettaglio.ProvvigioneAgente <> 0 Then
                Select Case Dettaglio.AzioneProAge
                    Case AzionePerPrezzoDettaglioCampagna.Aggiungi
                        ProvvigioneAgente = ProvvigioneAgente + Dettaglio.ProvvigioneAgente 'Sommo alla provvigione agente l'eventuale valore di provvigione agente presente nel dettaglio della campagna
                    Case AzionePerPrezzoDettaglioCampagna.Sostituisci
                        ProvvigioneAgente = Dettaglio.ProvvigioneAgente 'Sostituisco alla provvigione agente l'eventuale valore di provvigione agente presente nel dettaglio della campagna
                End Select
            End If

            If Dettaglio.ProvvigioneCapozona <> 0 Then
                Select Case Dettaglio.AzioneProCap
                    Case AzionePerPrezzoDettaglioCampagna.Aggiungi
                        ProvvigioneCapozona = ProvvigioneCapozona + Dettaglio.ProvvigioneCapozona 'Sommo alla provvigione capozona l'eventuale valore di provvigione capozona presente nel dettaglio della campagna
                    Case AzionePerPrezzoDettaglioCampagna.Sostituisci
                        ProvvigioneCapozona = Dettaglio.ProvvigioneCapozona 'Sostituisco alla provvigione capozona l'eventuale valore di provvigione capozona presente nel dettaglio della campagna
                End Select
            End If

            If Dettaglio.ProvvigioneNegozio <> 0 Then
                Select Case Dettaglio.AzioneProNeg
                    Case AzionePerPrezzoDettaglioCampagna.Aggiungi
                        ProvvigioneNegozio = ProvvigioneNegozio + Dettaglio.ProvvigioneNegozio 'Sommo alla provvigione negozio l'eventuale valore di provvigione negozio presente nel dettaglio della campagna
                    Case AzionePerPrezzoDettaglioCampagna.Sostituisci
                        ProvvigioneNegozio = Dettaglio.ProvvigioneNegozio 'Sostituisco alla provvigione negozio l'eventuale valore di provvigione negozio presente nel dettaglio della campagna
                End Select
            End If

            ' True is returned even when no action matched, so True only means that nothing threw.
            Return True
        Catch ex As Exception
            ' Errors are logged and reported as False. Values already assigned to the ByRef
            ' arguments before the failure are not restored.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Funzione di utilita' che imposta lo sconto passato nella variabile passata per riferimento secondo la posizione in esso inserita
    ''' </summary>
    ''' <param name="Posizione">Posizione in cui aggiungere lo sconto</param>
    ''' <param name="ScontoDaAggiungere">lo sconto da inserire</param>
    ''' <param name="Sconto1">Variabile passata per riferimento che ricevera' l'eventuale sconto da aggiungere nella posizione 1</param>
    ''' <param name="Sconto2">Variabile passata per riferimento che ricevera' l'eventuale sconto da aggiungere nella posizione 2</param>
    ''' <param name="Sconto3">Variabile passata per riferimento che ricevera' l'eventuale sconto da aggiungere nella posizione 3</param>
    ''' <param name="Sconto4">Variabile passata per riferimento che ricevera' l'eventuale sconto da aggiungere nella posizione 4</param>
    ''' <param name="Sconto5">Variabile passata per riferimento che ricevera' l'eventuale sconto da aggiungere nella posizione 5</param>
    ''' <param name="Sconto6">Variabile passata per riferimento che ricevera' l'eventuale sconto da aggiungere nella posizione 6</param>
    ''' <param name="Sconto7">Variabile passata per riferimento che ricevera' l'eventuale sconto da aggiungere nella posizione 7</param>
    ''' <param name="Sconto8">Variabile passata per riferimento che ricevera' l'eventuale sconto da aggiungere nella posizione 8</param>
    ''' <param name="Sconto9">Variabile passata per riferimento che ricevera' l'eventuale sconto da aggiungere nella posizione 9</param>
    ''' <returns>True in caso di successo, false altrimenti</returns>
    Public Function CalcolaValoriDettaglioPromozione_AggiungiSconti(ByVal Posizione As Integer, ByVal ScontoDaAggiungere As Decimal, _
                                                                    ByRef Sconto1 As Decimal, ByRef Sconto2 As Decimal, ByRef Sconto3 As Decimal, _
                                                                    ByRef Sconto4 As Decimal, ByRef Sconto5 As Decimal, ByRef Sconto6 As Decimal, _
                                                                    ByRef Sconto7 As Decimal, ByRef Sconto8 As Decimal, ByRef Sconto9 As Decimal) As Boolean
        Try
            ' A Posizione outside 1 to 9 changes nothing and still returns True.
            Select Case Posizione
                Case 1
                    Sconto1 = ScontoDaAggiungere
                Case 2
                    Sconto2 = ScontoDaAggiungere
                Case 3
                    Sconto3 = ScontoDaAggiungere
                Case 4
                    Sconto4 = ScontoDaAggiungere
                Case 5
                    Sconto5 = ScontoDaAggiungere
                Case 6
                    Sconto6 = ScontoDaAggiungere
                Case 7
                    Sconto7 = ScontoDaAggiungere
                Case 8
                    Sconto8 = ScontoDaAggiungere
                Case 9
                    Sconto9 = ScontoDaAggiungere
            End Select

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Creazione clausola where per dettagli campagne"
    ''' <summary>
    ''' Each comma-separated argument becomes a set, so duplicate codes collapse into one. Entries
    ''' are used exactly as split, with no trimming. A null or empty argument becomes Nothing, so
    ''' that criterion adds no branch.
    ''' </summary>
    Public Shared Function CreaWhereSqlDettaglio(TipoEntita As String, CodiceEntita As String, CategoriaElemento As String, ListaElementi As String, Associazione As String)
        Return CreaWhereSqlDettaglio(TipoEntita,
                                     If(String.IsNullOrEmpty(CodiceEntita), Nothing, New HashSet(Of String)(CodiceEntita.Split(","))),
                                         If(String.IsNullOrEmpty(CategoriaElemento), Nothing, New HashSet(Of String)(CategoriaElemento.Split(","))),
                                         ListaElementi,
                                         If(String.IsNullOrEmpty(Associazione), Nothing, New HashSet(Of String)(Associazione.Split(","))))
    End Function
    ''' <summary>
    ''' Builds the filter from the criteria stored on an existing detail row.
    ''' </summary>
    Public Shared Function CreaWhereSqlDettaglio(Riga As DettaglioCampagna)
        Return CreaWhereSqlDettaglio(Riga.TipoEntita, Riga.CodiciEntita, Riga.CategorieElemento, Riga.ListaElementi, Riga.Associazioni)
    End Function
    ''' <summary>
    ''' Each supplied criterion adds its own OR branch. Every branch requires the other four
    ''' criterion columns to be empty (LISTAELEMENTI = 0), so a row matches only through the one
    ''' kind of criterion it was defined with.
    ''' </summary>
    Public Shared Function CreaWhereSqlDettaglio(TipoEntita As String, CodiciEntita As HashSet(Of String), CategorieElemento As HashSet(Of String), ListaElementi As String, Associazioni As HashSet(Of String))
        Dim SQLWhere As String = "("
        Dim SqlWhereValido As Boolean = False
        ' TIPOENTITA PRIMA
        If TipoEntita <> "" Then
            SqlWhereValido = True
            ' Single quotes are doubled so the value stays inside its SQL string literal.
            SQLWhere = SQLWhere & " (TIPOENTITA = '" & TipoEntita.Replace("'", "''") & "' AND CODICEENTITA = '' AND CATEGORIAELEMENTO = '' AND LISTAELEMENTI = 0 AND ASSOCIAZIONI = '') OR"
        End If
        ' POI CODICE ENTITA
        If CodiciEntita IsNot Nothing AndAlso CodiciEntita.Count > 0 Then
            SqlWhereValido = True
            ' The column is wrapped in commas before the LIKE so only whole list items match.
            ' Example: '%,A1,%' matches "A1,B2" and "B2,A1" but not "A11".
            SQLWhere &= $" (TIPOENTITA = '' AND ({String.Join(" OR ", CodiciEntita.Select(Function(e) $" CONCAT(',',CODICEENTITA,',') LIKE '%,{e.Replace("'", "''")},%' "))}) AND CATEGORIAELEMENTO = '' AND LISTAELEMENTI = 0 AND ASSOCIAZIONI = '') OR"
        End If
        ' POI CATEGORIAELEMENTO
        If CategorieElemento IsNot Nothing AndAlso CategorieElemento.Count > 0 Then
            SqlWhereValido = True
            ' Same whole-item comma match as for CODICEENTITA, applied to the list of categories
            ' stored on the row.
            SQLWhere &= $" (TIPOENTITA = '' AND CODICEENTITA = '' AND ({String.Join(" OR ", CategorieElemento.Select(Function(e) $" CONCAT(',',CATEGORIAELEMENTO,',') LIKE '%,{e.Replace("'", "''")},%' "))}) AND LISTAELEMENTI = 0 AND ASSOCIAZIONI = '') OR"
        End If
        ' POI LISTA ELEMENTI
        If ListaElementi <> "" Then
            ' Each entry is trimmed, empty entries are dropped and the rest are parsed as Long
            ' with the invariant culture. Example: " 3, 07,,12" becomes "3,7,12". A non-numeric
            ' entry makes Long.Parse throw, and the exception leaves this function without being
            ' caught.
            Dim ElementiLista As String = String.Join(",", ListaElementi.Split(","c).Select(Function(e) e.Trim()).Where(Function(e) e <> "").Select(Function(e) Long.Parse(e, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)))
            SQLWhere = SQLWhere & " (TIPOENTITA = '' AND CODICEENTITA= '' AND CATEGORIAELEMENTO = '' AND LISTAELEMENTI IN (" & ElementiLista & ") AND ASSOCIAZIONI = '') OR"
            SqlWhereValido = True
        End If
        ' POI ASSOCIAZIONE
        If Associazioni IsNot Nothing AndAlso Associazioni.Count > 0 Then
            SqlWhereValido = True
            ' Associations use the same whole-item comma match, with the other four criterion
            ' columns required empty.
            SQLWhere &= $" (TIPOENTITA = ''" &
                                " AND CODICEENTITA = ''" &
                                " AND CATEGORIAELEMENTO = ''" &
                                " AND LISTAELEMENTI = 0" &
                                $" AND ({String.Join(" OR ", Associazioni.Select(Function(e) $"CONCAT(',',ASSOCIAZIONI,',') LIKE '%,{e.Replace("'", "''")},%'"))})) OR"
        End If
        ' Removes the trailing "OR" left by the last branch appended.
        If SQLWhere.EndsWith("OR") Then SQLWhere = SQLWhere.Remove(SQLWhere.Length - 2, 2)
        ' At least one criterion is required, because an empty filter would produce "()" in the
        ' query.
        If SqlWhereValido = False Then
            Throw New Exception("er_CreaWhereSqlDettaglio_serveunfiltro")
        End If
        Return SQLWhere & ")"
    End Function
#End Region

#Region "Metodi connessione automatica"
    ''' <summary>
    ''' Funzione connessione automatica che ricerca e recupera un dettaglio di una campagna promozionale data la chiave specificata
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga da recuperare</param>
    ''' <returns>Dettaglio della campagna promozionale recuperato in caso di successo, Nothing altrimenti</returns>
    Public Function RecuperaDettaglioCampagna(ByVal Chiave As Integer) As DettaglioCampagna
        ' This overload owns the connection. It opens the connection here and closes it in
        ' Finally, whether the read succeeds or not.
        Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBAziendaString)

        Try
            DBdata.Open()
            ' The inner overload logs its own errors and returns Nothing. A Nothing result
            ' therefore means either no row or a failure.
            Dim Ritorno As DettaglioCampagna = RecuperaDettaglioCampagna(DBdata, Nothing, Chiave)
            DBdata.Close()

            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Covers the path where an exception was thrown after Open and before the explicit
            ' Close.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
#End Region

#Region "Metodi connessione specificata"
    ''' <summary>
    ''' Funzione connessione specificata che ricerca e recupera un dettaglio di una campagna promozionale data la chiave specificata
    ''' </summary>
    ''' <param name="DBdata">Connessione al database gia aperta (non viene chiusa dalla funzione)</param>
    ''' <param name="Chiave">Chiave della riga da recuperare</param>
    ''' <returns>Dettaglio della campagna promozionale recuperato in caso di successo, Nothing altrimenti</returns>
    Public Function RecuperaDettaglioCampagna(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As DettaglioCampagna
        Try
            ' Passes Nothing as the transaction, so the read runs on the open connection outside
            ' any transaction.
            Return RecuperaDettaglioCampagna(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Funzione connessione specificata che ricerca e recupera un dettaglio di una campagna promozionale data la chiave specificata
    ''' </summary>
    ''' <param name="DBdata">Connessione al database gia aperta e con transazione gia iniziata (non viene chiusa dalla funzione)</param>
    ''' <param name="Chiave">Chiave della riga da recuperare</param>
    ''' <returns>Dettaglio della campagna promozionale recuperato in caso di successo, Nothing altrimenti</returns>
    Public Function RecuperaDettaglioCampagna(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As DettaglioCampagna
        Try
            Dim Ritorno As DettaglioCampagna
            Ritorno = Nothing
            ' Chiave is an Integer, so only a number is concatenated into the query.
            Dim Query As String = "SELECT * FROM dt_promo_dett WHERE CHIAVE=" & Chiave 'ELEMENTI RECUPERATI UGUALI ALLA CHIAVE PASSATA
            Dim Cursor As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Query)
            ' A Nothing cursor is turned into an exception whose message carries the query, and
            ' the Catch below logs it.
            If Cursor Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & Query)
            End If
            ' With no matching row, Ritorno stays Nothing. If several rows matched, the last one
            ' read would be returned.
            While (Cursor.MoveNext())
                ' The free gadgets are loaded per row, on the same connection and transaction,
                ' before the row is copied into the structure.
                Dim GadgetCampagna As ArrayList = RecuperaGadgetInOmaggioDettaglioCampagna(DBdata, DBdataTran, Cursor.Current.Item("CHIAVE"))
                Ritorno = RiempiStrutturaDettaglioCampagna(Cursor, GadgetCampagna)
            End While
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Metodi connessione automatica"
    ''' <summary>
    ''' Funzione connessione automatica che ricerca e recupera un dettaglio di una campagna promozionale data la chiave testata e la quantita che deve soddisfare
    ''' </summary>
    ''' <param name="Chiave">Chiave della testata padre alla riga da recuperare</param>
    ''' <param name="Qta">Quantita da soddisfare</param>
    ''' <returns>Dettaglio della campagna promozionale recuperato in caso di successo, Nothing altrimenti</returns>
    Public Function RecuperaScaglioneAdeguatoDettaglioCampagna(ByVal Chiave As Integer, ByVal Qta As Decimal) As DettaglioCampagna
        Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBAziendaString)

        Try
            DBdata.Open()
            ' Same ownership rule as RecuperaDettaglioCampagna: this overload opens the connection
            ' and always closes it.
            Dim Ritorno As DettaglioCampagna = RecuperaScaglioneAdeguatoDettaglioCampagna(DBdata, Nothing, Chiave, Qta)
            DBdata.Close()

            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
#End Region

#Region "Metodi connessione specificata"
    ''' <summary>
    ''' Funzione connessione specificata che ricerca e recupera un dettaglio di una campagna promozionale data la chiave testata e la quantita che deve soddisfare
    ''' </summary>
    ''' <param name="DBdata">Connessione al database gia aperta (non viene chiusa dalla funzione)</param>
    ''' <param name="Chiave">Chiave della testata padre alla riga da recuperare</param>
    ''' <param name="Qta">Quantita da soddisfare</param>
    ''' <returns>Dettaglio della campagna promozionale recuperato in caso di successo, Nothing altrimenti</returns>
    Public Function RecuperaScaglioneAdeguatoDettaglioCampagna(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer, ByVal Qta As Decimal) As DettaglioCampagna
        Try
            Return RecuperaScaglioneAdeguatoDettaglioCampagna(DBdata, Nothing, Chiave, Qta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Funzione connessione specificata che ricerca e recupera un dettaglio di una campagna promozionale data la chiave testata e la quantita che deve soddisfare
    ''' </summary>
    ''' <param name="DBdata">Connessione al database gia aperta e con transazione gia iniziata (non viene chiusa dalla funzione)</param>
    ''' <param name="Chiave">Chiave della testata padre alla riga da recuperare</param>
    ''' <param name="Qta">Quantita da soddisfare</param>
    ''' <returns>Dettaglio della campagna promozionale recuperato in caso di successo, Nothing altrimenti</returns>
    Public Function RecuperaScaglioneAdeguatoDettaglioCampagna(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Qta As Decimal) As DettaglioCampagna
        Try
            Dim Ritorno As DettaglioCampagna
            Ritorno = Nothing
            ' Here Chiave is matched against CHIAVEDETTAGLIO, not CHIAVE. It selects the tier rows
            ' of one detail rather than a single row.
            Dim Query As String = "SELECT * FROM dt_promo_dett WHERE CHIAVEDETTAGLIO=" & Chiave 'ELEMENTI RECUPERATI UGUALI ALLA CHIAVE PASSATA
            ' Qta.ToString follows the current culture. Replacing a decimal comma with a dot gives
            ' a SQL numeric literal. Example: 12,5 becomes 12.5.
            Query &= " AND QUANTITASCAGLIONE <= " & Qta.ToString.Replace(",", ".")
            ' With tiers 1, 10 and 50 and Qta = 25, the descending order puts 10 first. The first
            ' row is always the highest tier not above Qta.
            Query &= " ORDER BY QUANTITASCAGLIONE DESC "
            ' Only that first row may come back, because the loop below keeps the last row read.
            ' When Qta is below every tier, no row matches and Nothing is returned.
            Query &= Utility.SQL_Paginate(0, 1)

            Dim Cursor As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Query)
            If Cursor Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & Query)
            End If
            ' Like the single-row read, the free gadgets are loaded before the structure is
            ' filled.
            While Cursor.MoveNext()
                Dim GadgetCampagna As ArrayList = RecuperaGadgetInOmaggioDettaglioCampagna(DBdata, DBdataTran, Cursor.Current.Item("CHIAVE"))
                Ritorno = RiempiStrutturaDettaglioCampagna(Cursor, GadgetCampagna)
            End While
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Metodi connessione automatica"
    ''' <summary>
    ''' Funzione connessione automatica che ricerca e recupera un insieme di dettagli di una campagna promozionale legati ad un dato padre
    ''' </summary>
    ''' <param name="ChiaveCampagna">Chiave della testata della campagna promozionale padre di tutti gli elementi da recuperare</param>
    ''' <returns>ArrayList contenente le righe dei dettagli, oppure Nothing in caso di errore</returns>
    Public Function RecuperaDettagliCampagna(ByVal ChiaveCampagna As Integer, ByVal AllScaglioni As Boolean) As ArrayList
        Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBAziendaString)

        Try
            DBdata.Open()
            ' Same ownership rule: the connection is opened and always closed by this overload.
            Dim Ritorno As ArrayList = RecuperaDettagliCampagna(DBdata, Nothing, ChiaveCampagna, AllScaglioni)
            DBdata.Close()

            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
#End Region

#Region "Metodi connessione specificata"
    ''' <summary>
    ''' Funzione connessione specificata che ricerca e recupera un insieme di dettagli di una campagna promozionale legati ad un dato padre
    ''' </summary>
    ''' <param name="DBdata">Connessione al database gia aperta (non viene chiusa dalla funzione)</param>
    ''' <param name="ChiaveCampagna">Chiave della testata della campagna promozionale padre di tutti gli elementi da recuperare</param>
    ''' <returns>ArrayList contenente le righe dei dettagli, oppure Nothing in caso di errore</returns>
    Public Function RecuperaDettagliCampagna(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveCampagna As Integer, ByVal AllScaglioni As Boolean) As ArrayList
        Try
            Return RecuperaDettagliCampagna(DBdata, Nothing, ChiaveCampagna, AllScaglioni)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Funzione connessione specificata che ricerca e recupera un insieme di dettagli di una campagna promozionale legati ad un dato padre
    ''' </summary>
    ''' <param name="DBdata">Connessione al database gia aperta e con transazione gia aperta (non viene chiusa dalla funzione)</param>
    ''' <param name="ChiaveCampagna">Chiave della testata della campagna promozionale padre di tutti gli elementi da recuperare</param>
    ''' <returns>ArrayList contenente le righe dei dettagli, oppure Nothing in caso di errore</returns>
    Public Function RecuperaDettagliCampagna(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveCampagna As Integer, ByVal AllScaglioni As Boolean) As ArrayList
        Try
            ' With no matching rows the result is an empty list. Nothing is returned only on
            ' error.
            Dim Ritorno As New ArrayList
            Dim Query As String = "SELECT * FROM dt_promo_dett "
            ' Rows with no DITTA apply to every company, and rows with a non-empty STATO are
            ' excluded.
            Query = Query & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            Query = Query & "  AND CHIAVECAMPAGNA=" & ChiaveCampagna
            ' Without AllScaglioni only rows with NUMEROSCAGLIONE = 1 are read, which keeps one
            ' tier per detail. Use RecuperaScaglioneAdeguatoDettaglioCampagna to pick the tier
            ' that fits a quantity.
            If Not String.IsNullOrEmpty(Query) AndAlso AllScaglioni = False Then Query = Query & " AND NUMEROSCAGLIONE=1"

            ' Callers receive the rows grouped by TIPOENTITA and then ordered by CODICEPRODOTTO.
            Query = Query & " ORDER BY TIPOENTITA,CODICEPRODOTTO"

            Dim Cursor As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Query)
            If Cursor Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & Query)
            End If
            While (Cursor.MoveNext())
                ' Each row's free gadgets are read through the same connection and transaction
                ' while the cursor is still open.
                Dim GadgetCampagna As ArrayList = RecuperaGadgetInOmaggioDettaglioCampagna(DBdata, DBdataTran, Cursor.Current.Item("CHIAVE"))
                Ritorno.Add(RiempiStrutturaDettaglioCampagna(Cursor, GadgetCampagna))
            End While
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Metodi connessione automatica"
    ''' <summary>
    ''' Funzione connessione automatica che ricerca e recupera un dettaglio di una campagna promozionale dato la chiave della campagna promozionale padre, ed una quantita' di prodotti
    ''' </summary>
    ''' <param name="ChiaveCampagna">Chiave della campagna promozionale padre</param>
    ''' <param name="TipoElemento">Tipo di elemento</param>
    ''' <param name="CodElemento">Codice elemento</param>
    ''' <param name="CategoriaApp">Categoria appartenenza</param>
    ''' <param name="CodProdotto">Codice prodotto da cercare nei dettagli della campgna</param>
    ''' <returns>Struttura dati contenente i dati recuperati o un valore vuoto</returns>
    Public Function RecuperaDettaglioCampagnaDaKCampagna(ByVal ChiaveCampagna As Integer, ByVal TipoElemento As String, ByVal CodElemento As String, ByVal CategoriaApp As String, ByVal ListaApp As String, ByVal CodProdotto As String, ByVal Associazione As String) As DettaglioCampagna
        Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection(Login.DBAziendaString)

        Try
            DBdata.Open()
            ' Same ownership rule: this overload opens the connection and always closes it. All
            ' seven search values are passed on unchanged.
            Dim Ritorno As DettaglioCampagna = RecuperaDettaglioCampagnaDaKCampagna(DBdata, Nothing, ChiaveCampagna, TipoElemento, CodElemento, CategoriaApp, ListaApp, CodProdotto, Associazione)
            DBdata.Close()

            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
#End Region

#Region "Metodi connessione specificata"
    ''' <summary>
    ''' Funzione connessione specificata che ricerca e recupera un dettaglio di una campagna promozionale dato la chiave della campagna promozionale padre, ed una quantita' di prodotti
    ''' </summary>
    ''' <param name="DBdata">Connessione al database gia aperta (non viene chiusa dalla funzione)</param>
    ''' <param name="ChiaveCampagna">Chiave della campagna promozionale padre</param>
    ''' <param name="TipoElemento">Tipo di elemento</param>
    ''' <param name="CodElemento">Codice elemento</param>
    ''' <param name="CategoriaApp">Categoria appartenenza</param>
    ''' <param name="CodProdotto">Codice prodotto da cercare nei dettagli della campgna</param>
    ''' <returns>Struttura dati contenente i dati recuperati o un valore vuoto</returns>
    Public Function RecuperaDettaglioCampagnaDaKCampagna(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveCampagna As Integer, ByVal TipoElemento As String, ByVal CodElemento As String, ByVal CategoriaApp As String, ByVal ListaApp As String, ByVal CodProdotto As String, ByVal Associazione As String) As DettaglioCampagna
        Try
            ' Passes Nothing as the transaction and forwards the search values unchanged.
            Return RecuperaDettaglioCampagnaDaKCampagna(DBdata, Nothing, ChiaveCampagna, TipoElemento, CodElemento, CategoriaApp, ListaApp, CodProdotto, Associazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
