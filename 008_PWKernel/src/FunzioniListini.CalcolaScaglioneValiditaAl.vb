' Finds the price-list header in dt_listin_head that applies to a product and counterpart, loads
' its quantity tiers, and finds the tier that follows a given one in dt_listin_rows.
' CalcolaScaglioneValiditaAl runs a cascade of header queries: a forced key, the element's own
' code, the billing client, consortium, association, category and finally generic lists. It stops
' at the first header that yields tiers and returns them through the ByRef ChiaveListino and
' listaScaglioni. Every header query shares the company, currency, minimum-sale-price,
' processing-phase, list-code and warehouse filters. The two RecuperaProssimoScaglione overloads
' work as a pair: the first unpacks a Scaglione into key, product, ValiditaA and unit, and the
' second queries the next row and reports the outcome as an stResult.
Imports System.Data.Odbc
Imports System.IO
Imports System.Environment
Imports TelnoVan.TelnoVan
Imports Ionic.Zip

Partial Public Class FunzioniListini

#Region "Variabili"

#End Region

#Region "Funzioni calcolo prezzo"


    ''' <param name="singolo">True o False in base alla prima funzione che chiama questa. Se la chiamata arriva da CalcolaScaglioniValiditaAl, allora è False. Se arriva da CalcolaScaglioneValiditaAl, allora è True.</param>
    ''' <param name="ForzaCodiceListino">Stringa vuota per un qualsiasi scaglione. Diverso dalla stringa vuota per uno speciale.</param>
    Private Function CalcolaScaglioneValiditaAl(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                ByRef ChiaveListino As Integer, ByRef listaScaglioni As ArrayList, ByVal singolo As Boolean, _
                                                ByVal objProdotto As FunzioniProdotti.Prodotto, ByVal ValiditaAl As Integer, ByVal QuantitaScaglione As Decimal, _
                                                ByVal Valuta As String, ByVal TipoElemento As String, ByVal TipoOrdine As TipoOrdine, _
                                                ByVal codElemento As String, ByVal codClieFatt As String, ByVal CategoriaElemento As String, ByVal CodiceConsorzio As String, _
                                                ByVal CodiceAssociazione As String, ByVal codFaseLavorazione As String, _
                                                ByVal RecuperaScontiCategorieProdotti As Boolean, ByVal ForzaCodiceListino As String, ByVal codMagazzino As String, ByVal UM As String, _
                                                ByVal PrezzoMinimoVendita As Boolean, Optional ByVal ForzaChiaveListino As Integer = 0) As Boolean

        ' The query text, its positional parameter list, the command and the reader are rebuilt in
        ' each stage below. SQLReader starts as Nothing so the Catch block can tell whether any
        ' stage opened a reader.
        Dim SQLquery As String
        Dim SQLparametri As List(Of Object)
        Dim SQLcmd As OdbcCommand
        Dim SQLReader As OdbcDataReader = Nothing

        ' The function returns True whenever no exception escapes, even if no stage found a header
        ' or tiers. Callers must inspect ChiaveListino and listaScaglioni, which carry the result
        ' back by reference; False only means an exception was logged.
        Try

            ' A missing or blank unit of measure falls back to the product's own trimmed unit, and
            ' that value is then passed to every tier lookup below.
            If UM Is Nothing OrElse (UM Is Nothing OrElse UM.Trim = "") Then
                UM = Trim(objProdotto.UnitaMisura)
            End If

            ' Stage one: a positive ForzaChiaveListino looks up that header directly, still
            ' limited to the current company or to headers with no company, before any matching by
            ' element.
            If ForzaChiaveListino > 0 Then
                ' Each stage runs only while there is no usable result, meaning no positive key or
                ' an empty tier list. A caller that passes a positive key and a non-empty list
                ' therefore skips every stage and gets its own values back.
                If ChiaveListino <= 0 OrElse listaScaglioni.Count = 0 Then
                    SQLparametri = New List(Of Object)
                    SQLquery = "SELECT CHIAVE FROM dt_listin_head WHERE (DITTA IS NULL OR DITTA=? OR DITTA='')"
                    SQLparametri.Add(Login.Azienda)
                    ' The forced key is an Integer concatenated into the text, so SQLparametri
                    ' holds only the company code, matching the single placeholder.
                    SQLquery = SQLquery & " AND CHIAVE=" & ForzaChiaveListino
                    ' Without a transaction the command runs on the bare connection. With one, the
                    ' command is tied to it, as ODBC requires for commands on a connection with an
                    ' open transaction.
                    If DBdataTran Is Nothing Then
                        SQLcmd = New OdbcCommand(SQLquery, DBdata)
                    Else
                        SQLcmd = New OdbcCommand(SQLquery, DBdata, DBdataTran)
                    End If
                    ' ODBC parameters are positional, so values are added in exactly the order of
                    ' their ? placeholders. A Nothing entry is bound as an empty string.
                    For Each Parametro As Object In SQLparametri
                        SQLcmd.Parameters.AddWithValue("?", If(Parametro, ""))
                    Next
                    ' The reader stays open while RecuperaScaglione_Dati or RecuperaScaglioni_Dati
                    ' run inside the loop with the same connection and transaction.
                    SQLReader = SQLcmd.ExecuteReader()
                    ' More than one header can match. They are tried in the order the reader
                    ' returns them, and the first that produces at least one tier wins.
                    Do While SQLReader.Read()
                        ' The key is written to the ByRef argument at once. If no header yields
                        ' tiers, the caller is left with the last key read and an empty list.
                        ChiaveListino = CInt(SQLReader("CHIAVE"))
                        ' The list is replaced for every header, so tiers of an earlier header
                        ' never mix with those of the next.
                        listaScaglioni = New ArrayList
                        If ChiaveListino > 0 Then
                            ' With singolo True, one tier is fetched for QuantitaScaglione and
                            ' kept only when its Chiave is positive. Otherwise
                            ' RecuperaScaglioni_Dati returns a whole list and is called without
                            ' any quantity.
                            If singolo = True Then
                                Dim objScaglione As Scaglione = RecuperaScaglione_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, QuantitaScaglione, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                                If objScaglione.Chiave > 0 Then
                                    listaScaglioni.Add(objScaglione)
                                End If
                            Else
                                listaScaglioni = RecuperaScaglioni_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                            End If
                        End If
                        ' Exit Do stops at the first header with tiers; the reader is still closed
                        ' right after the loop.
                        If listaScaglioni.Count > 0 Then
                            Exit Do
                        End If
                    Loop
                    ' The reader is closed explicitly because the next stage reuses SQLReader and
                    ' the connection. On an exception the Catch block closes it instead.
                    SQLReader.Close()
                End If
            End If

            ' Stages two and three need an element code. With a blank codElemento the search goes
            ' straight on to the consortium, association, category and generic stages.
            If Not (codElemento Is Nothing OrElse codElemento.Trim = "") Then

                ' Stage two: a header owned by this exact element, with consortium, association
                ' and category blank, so only element-specific lists match. Like stage one, it
                ' does not reset ChiaveListino, so with no rows the incoming key survives.
                If ChiaveListino <= 0 OrElse listaScaglioni.Count = 0 Then
                    ' Each stage starts a fresh parameter list so placeholders and values stay in
                    ' step. Appending to the previous list would shift every value.
                    SQLparametri = New List(Of Object)
                    SQLquery = "SELECT CHIAVE FROM dt_listin_head WHERE (DITTA IS NULL OR DITTA=? OR DITTA='')"
                    SQLparametri.Add(Login.Azienda)
                    SQLquery = SQLquery & " AND TIPOELEMENTO=?"
                    SQLparametri.Add(TipoElemento)
                    SQLquery = SQLquery & " AND CODICEELEMENTO=?"
                    SQLparametri.Add(codElemento)
                    SQLquery = SQLquery & " AND CONSORZIO=''" 'Commentare per escludere il consorzio.
                    SQLquery = SQLquery & " AND ASSOCIAZIONE=''" 'Commentare per escludere l'associazione.
                    SQLquery = SQLquery & " AND CATEGORIAELEMENTO=''" 'Commentare per escludere le categorie.
                    ' Currency is always bound, so a header in another currency never matches at
                    ' any stage.
                    SQLquery = SQLquery & " AND VALUTA=?"
                    SQLparametri.Add(Valuta)
                    ' The minimum-sale-price flag is converted by Utility.Convert_BooleanToInt and
                    ' concatenated. It adds no entry to SQLparametri, so the parameter order stays
                    ' aligned with the placeholders.
                    SQLquery = SQLquery & " AND PREZZOMINIMOVENDITA=" & Utility.Convert_BooleanToInt(PrezzoMinimoVendita) 'Controllo validità
                    ' With a processing phase, only headers of that phase match. With none, only
                    ' headers whose phase is blank match, so a phase-specific list is never used
                    ' as a general one.
                    If Not (codFaseLavorazione Is Nothing OrElse codFaseLavorazione.Trim = "") Then
                        SQLquery = SQLquery & " AND FASELAVORAZIONE=?"
                        SQLparametri.Add(codFaseLavorazione)
                    Else
                        SQLquery = SQLquery & " AND FASELAVORAZIONE=''"
                    End If
                    ' A forced list code selects headers with that code whether or not they are
                    ' special. Without one, only headers with SPECIALE=0 are eligible.
                    If Not (ForzaCodiceListino Is Nothing OrElse ForzaCodiceListino.Trim = "") Then
                        SQLquery = SQLquery & " AND CODICE=?"
                        SQLparametri.Add(ForzaCodiceListino)
                    Else
                        SQLquery = SQLquery & " AND SPECIALE=0"
                    End If
                    ' A given warehouse accepts headers for that warehouse or for none; without
                    ' one, only headers with no warehouse match. For example, codMagazzino 'M1'
                    ' matches MAGAZZINO 'M1', '' or NULL, but not 'M2'.
                    If Not (codMagazzino Is Nothing OrElse codMagazzino.Trim = "") Then
                        SQLquery = SQLquery & " AND (MAGAZZINO=? OR MAGAZZINO IS NULL OR MAGAZZINO='')"
                        SQLparametri.Add(codMagazzino)
                    Else
                        SQLquery = SQLquery & " AND (MAGAZZINO IS NULL OR MAGAZZINO='')"
                    End If
                    If DBdataTran Is Nothing Then
                        SQLcmd = New OdbcCommand(SQLquery, DBdata)
                    Else
                        SQLcmd = New OdbcCommand(SQLquery, DBdata, DBdataTran)
                    End If
                    For Each Parametro As Object In SQLparametri
                        SQLcmd.Parameters.AddWithValue("?", If(Parametro, ""))
                    Next
                    SQLReader = SQLcmd.ExecuteReader()
                    Do While SQLReader.Read()
                        ChiaveListino = CInt(SQLReader("CHIAVE"))
                        listaScaglioni = New ArrayList
                        If ChiaveListino > 0 Then
                            If singolo = True Then
                                Dim objScaglione As Scaglione = RecuperaScaglione_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, QuantitaScaglione, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                                If objScaglione.Chiave > 0 Then
                                    listaScaglioni.Add(objScaglione)
                                End If
                            Else
                                listaScaglioni = RecuperaScaglioni_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                            End If
                        End If
                        If listaScaglioni.Count > 0 Then
                            Exit Do
                        End If
                    Loop
                    SQLReader.Close()
                End If

                ' Stage three retries the element-level lookup with codClieFatt in place of
                ' codElemento, but only for clients and only when stage two left no usable result.
                If ChiaveListino <= 0 OrElse listaScaglioni.Count = 0 Then
                    ' TipoElemento is compared case-insensitively here by upper-casing it, but it
                    ' is bound to TIPOELEMENTO exactly as passed.
                    If TipoElemento.ToUpper = "CLIENTE" Then
                        If Not (codClieFatt Is Nothing OrElse codClieFatt.Trim = "") Then
                            ' This stage is skipped when codClieFatt is blank or equal to
                            ' codElemento after trimming, since the query would repeat stage two.
                            ' For example, codElemento 'C1 ' and codClieFatt 'C1' are equal once
                            ' trimmed, so nothing runs.
                            If codClieFatt.Trim <> codElemento.Trim Then
                                ' The key is reset so that a positive key left by a stage-two
                                ' header without tiers does not survive if this query returns no
                                ' rows. That reset also lets the consortium and association stages
                                ' run.
                                ChiaveListino = 0
                                SQLparametri = New List(Of Object)
                                SQLquery = "SELECT CHIAVE FROM dt_listin_head WHERE (DITTA IS NULL OR DITTA=? OR DITTA='')"
                                SQLparametri.Add(Login.Azienda)
                                SQLquery = SQLquery & " AND TIPOELEMENTO=?"
                                SQLparametri.Add(TipoElemento)
                                SQLquery = SQLquery & " AND CODICEELEMENTO=?"
                                SQLparametri.Add(codClieFatt)
                                SQLquery = SQLquery & " AND CONSORZIO=''" 'Commentare per escludere il consorzio.
                                SQLquery = SQLquery & " AND ASSOCIAZIONE=''" 'Commentare per escludere l'associazione.
                                SQLquery = SQLquery & " AND CATEGORIAELEMENTO=''" 'Commentare per escludere le categorie.
                                SQLquery = SQLquery & " AND VALUTA=?"
                                SQLparametri.Add(Valuta)
                                SQLquery = SQLquery & " AND PREZZOMINIMOVENDITA=" & Utility.Convert_BooleanToInt(PrezzoMinimoVendita) 'Controllo validità
                                If Not (codFaseLavorazione Is Nothing OrElse codFaseLavorazione.Trim = "") Then
                                    SQLquery = SQLquery & " AND FASELAVORAZIONE=?"
                                    SQLparametri.Add(codFaseLavorazione)
                                Else
                                    SQLquery = SQLquery & " AND FASELAVORAZIONE=''"
                                End If
                                If Not (ForzaCodiceListino Is Nothing OrElse ForzaCodiceListino.Trim = "") Then
                                    SQLquery = SQLquery & " AND CODICE=?"
                                    SQLparametri.Add(ForzaCodiceListino)
                                Else
                                    SQLquery = SQLquery & " AND SPECIALE=0"
                                End If
                                If Not (codMagazzino Is Nothing OrElse codMagazzino.Trim = "") Then
                                    SQLquery = SQLquery & " AND (MAGAZZINO=? OR MAGAZZINO IS NULL OR MAGAZZINO='')"
                                    SQLparametri.Add(codMagazzino)
                                Else
                                    SQLquery = SQLquery & " AND (MAGAZZINO IS NULL OR MAGAZZINO='')"
                                End If

                                If DBdataTran Is Nothing Then
                                    SQLcmd = New OdbcCommand(SQLquery, DBdata)
                                Else
                                    SQLcmd = New OdbcCommand(SQLquery, DBdata, DBdataTran)
                                End If
                                For Each Parametro As Object In SQLparametri
                                    SQLcmd.Parameters.AddWithValue("?", If(Parametro, ""))
                                Next
                                SQLReader = SQLcmd.ExecuteReader()
                                Do While SQLReader.Read()
                                    ChiaveListino = CInt(SQLReader("CHIAVE"))
                                    listaScaglioni = New ArrayList
                                    If ChiaveListino > 0 Then
                                        If singolo = True Then
                                            ' The tier lookups still receive codElemento and
                                            ' codClieFatt as separate arguments; in this stage
                                            ' only the header choice uses codClieFatt.
                                            Dim objScaglione As Scaglione = RecuperaScaglione_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, QuantitaScaglione, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                                            If objScaglione.Chiave > 0 Then
                                                listaScaglioni.Add(objScaglione)
                                            End If
                                        Else
                                            listaScaglioni = RecuperaScaglioni_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                                        End If
                                    End If
                                    If listaScaglioni.Count > 0 Then
                                        Exit Do
                                    End If
                                Loop
                                SQLReader.Close()
                            End If
                        End If
                    End If
                End If
            End If
            'Se il listino non è stato trovato e il prodotto appartiene a uno specifico consorzio, allora proviamo
            'a cercare, con il medesimo consorzio, senza intestatario.
            If Not (CodiceConsorzio Is Nothing OrElse CodiceConsorzio.Trim = "") AndAlso (ChiaveListino <= 0) Then
                ' The enclosing test requires only ChiaveListino <= 0. A header found earlier
                ' without tiers leaves a positive key, so this consortium stage is skipped in that
                ' case, while the category and generic stages also fire on an empty list.
                If ChiaveListino <= 0 OrElse listaScaglioni.Count = 0 Then
                    ChiaveListino = 0
                    ' Stage four: a header with no element code but the given consortium, with
                    ' association and category blank.
                    SQLparametri = New List(Of Object)
                    SQLquery = "SELECT CHIAVE FROM dt_listin_head WHERE (DITTA IS NULL OR DITTA=? OR DITTA='')"
                    SQLparametri.Add(Login.Azienda)
                    SQLquery = SQLquery & " AND TIPOELEMENTO=?"
                    SQLparametri.Add(TipoElemento)
                    SQLquery = SQLquery & " AND CODICEELEMENTO=''" 'Commentare per escludere l'intestatario.
                    SQLquery = SQLquery & " AND CONSORZIO=?"
                    SQLparametri.Add(CodiceConsorzio)
                    SQLquery = SQLquery & " AND ASSOCIAZIONE=''" 'Commentare per escludere l'associazione.
                    SQLquery = SQLquery & " AND CATEGORIAELEMENTO=''" 'Commentare per escludere le categorie.
                    SQLquery = SQLquery & " AND VALUTA=?"
                    SQLparametri.Add(Valuta)
                    SQLquery = SQLquery & " AND PREZZOMINIMOVENDITA=" & Utility.Convert_BooleanToInt(PrezzoMinimoVendita) 'Controllo validità
                    If Not (codFaseLavorazione Is Nothing OrElse codFaseLavorazione.Trim = "") Then
                        SQLquery = SQLquery & " AND FASELAVORAZIONE=?"
                        SQLparametri.Add(codFaseLavorazione)
                    Else
                        SQLquery = SQLquery & " AND FASELAVORAZIONE=''"
                    End If
                    If Not (ForzaCodiceListino Is Nothing OrElse ForzaCodiceListino.Trim = "") Then
                        SQLquery = SQLquery & " AND CODICE=?"
                        SQLparametri.Add(ForzaCodiceListino)
                    Else
                        SQLquery = SQLquery & " AND SPECIALE=0"
                    End If
                    If Not (codMagazzino Is Nothing OrElse codMagazzino.Trim = "") Then
                        SQLquery = SQLquery & " AND (MAGAZZINO=? OR MAGAZZINO IS NULL OR MAGAZZINO='')"
                        SQLparametri.Add(codMagazzino)
                    Else
                        SQLquery = SQLquery & " AND (MAGAZZINO IS NULL OR MAGAZZINO='')"
                    End If
                    If DBdataTran Is Nothing Then
                        SQLcmd = New OdbcCommand(SQLquery, DBdata)
                    Else
                        SQLcmd = New OdbcCommand(SQLquery, DBdata, DBdataTran)
                    End If
                    For Each Parametro As Object In SQLparametri
                        SQLcmd.Parameters.AddWithValue("?", If(Parametro, ""))
                    Next
                    SQLReader = SQLcmd.ExecuteReader()
                    Do While SQLReader.Read()
                        ChiaveListino = CInt(SQLReader("CHIAVE"))
                        listaScaglioni = New ArrayList
                        If ChiaveListino > 0 Then
                            If singolo = True Then
                                ' CodiceConsorzio is not passed to the tier lookups; they receive
                                ' the same arguments as in every other stage.
                                Dim objScaglione As Scaglione = RecuperaScaglione_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, QuantitaScaglione, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                                If objScaglione.Chiave > 0 Then
                                    listaScaglioni.Add(objScaglione)
                                End If
                            Else
                                listaScaglioni = RecuperaScaglioni_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                            End If
                        End If
                        If listaScaglioni.Count > 0 Then
                            Exit Do
                        End If
                    Loop
                    SQLReader.Close()
                End If
            End If

            'Se il listino non è stato trovato e il prodotto appartiene a una specifica associazione, allora proviamo
            'a cercare, con la medesima associazione, senza intestatario.
            If Not (CodiceAssociazione Is Nothing OrElse CodiceAssociazione.Trim = "") AndAlso (ChiaveListino <= 0) Then
                ' This stage has the same guard as the consortium stage: it runs only while
                ' ChiaveListino is not positive. A consortium header found without tiers therefore
                ' prevents this association lookup.
                If ChiaveListino <= 0 OrElse listaScaglioni.Count = 0 Then
                    ChiaveListino = 0
                    ' Stage five: a header with blank element and consortium and the given
                    ' association. The same CodiceAssociazione is also passed to the tier lookups
                    ' in every stage.
                    SQLparametri = New List(Of Object)
                    SQLquery = "SELECT CHIAVE FROM dt_listin_head WHERE (DITTA IS NULL OR DITTA=? OR DITTA='')"
                    SQLparametri.Add(Login.Azienda)
                    SQLquery = SQLquery & " AND TIPOELEMENTO=?"
                    SQLparametri.Add(TipoElemento)
                    SQLquery = SQLquery & " AND CODICEELEMENTO=''" 'Commentare per escludere l'intestatario.
                    SQLquery = SQLquery & " AND CONSORZIO=''" 'Commentare per escludere il consorzio.
                    SQLquery = SQLquery & " AND ASSOCIAZIONE=?"
                    SQLparametri.Add(CodiceAssociazione)
                    SQLquery = SQLquery & " AND CATEGORIAELEMENTO=''" 'Commentare per escludere le categorie.
                    SQLquery = SQLquery & " AND VALUTA=?"
                    SQLparametri.Add(Valuta)
                    SQLquery = SQLquery & " AND PREZZOMINIMOVENDITA=" & Utility.Convert_BooleanToInt(PrezzoMinimoVendita) 'Controllo validità
                    If Not (codFaseLavorazione Is Nothing OrElse codFaseLavorazione.Trim = "") Then
                        SQLquery = SQLquery & " AND FASELAVORAZIONE=?"
                        SQLparametri.Add(codFaseLavorazione)
                    Else
                        SQLquery = SQLquery & " AND FASELAVORAZIONE=''"
                    End If
                    If Not (ForzaCodiceListino Is Nothing OrElse ForzaCodiceListino.Trim = "") Then
                        SQLquery = SQLquery & " AND CODICE=?"
                        SQLparametri.Add(ForzaCodiceListino)
                    Else
                        SQLquery = SQLquery & " AND SPECIALE=0"
                    End If
                    If Not (codMagazzino Is Nothing OrElse codMagazzino.Trim = "") Then
                        SQLquery = SQLquery & " AND (MAGAZZINO=? OR MAGAZZINO IS NULL OR MAGAZZINO='')"
                        SQLparametri.Add(codMagazzino)
                    Else
                        SQLquery = SQLquery & " AND (MAGAZZINO IS NULL OR MAGAZZINO='')"
                    End If
                    If DBdataTran Is Nothing Then
                        SQLcmd = New OdbcCommand(SQLquery, DBdata)
                    Else
                        SQLcmd = New OdbcCommand(SQLquery, DBdata, DBdataTran)
                    End If
                    For Each Parametro As Object In SQLparametri
                        SQLcmd.Parameters.AddWithValue("?", If(Parametro, ""))
                    Next
                    SQLReader = SQLcmd.ExecuteReader()
                    Do While SQLReader.Read()
                        ChiaveListino = CInt(SQLReader("CHIAVE"))
                        listaScaglioni = New ArrayList
                        If ChiaveListino > 0 Then
                            If singolo = True Then
                                Dim objScaglione As Scaglione = RecuperaScaglione_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, QuantitaScaglione, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                                If objScaglione.Chiave > 0 Then
                                    listaScaglioni.Add(objScaglione)
                                End If
                            Else
                                listaScaglioni = RecuperaScaglioni_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                            End If
                        End If
                        If listaScaglioni.Count > 0 Then
                            Exit Do
                        End If
                    Loop
                    SQLReader.Close()
                End If
            End If

            'Se il listino non è stato trovato e il prodotto appartiene a una specifica categoria, allora proviamo
            'a cercare, con la medesima categoria, senza intestatario, consorzio e associazione.
            If Not (CategoriaElemento Is Nothing OrElse CategoriaElemento.Trim = "") Then
                ' Stage six covers category lists. Unlike stages four and five, its guard also
                ' fires when a header was found but gave no tiers, so a keyed but empty earlier
                ' result still falls through to here.
                If ChiaveListino <= 0 OrElse listaScaglioni.Count = 0 Then
                    ' The key is reset so a leftover key from an earlier header without tiers is
                    ' not reported if no category header matches.
                    ChiaveListino = 0
                    SQLparametri = New List(Of Object)
                    SQLquery = "SELECT CHIAVE FROM dt_listin_head WHERE (DITTA IS NULL OR DITTA=? OR DITTA='')"
                    SQLparametri.Add(Login.Azienda)
                    SQLquery = SQLquery & " AND TIPOELEMENTO=?"
                    SQLparametri.Add(TipoElemento)
                    SQLquery = SQLquery & " AND CODICEELEMENTO=''" 'Commentare per escludere l'intestatario.
                    SQLquery = SQLquery & " AND CONSORZIO=''" 'Commentare per escludere il consorzio.
                    SQLquery = SQLquery & " AND ASSOCIAZIONE=''" 'Commentare per escludere l'associazione.
                    SQLquery = SQLquery & " AND CATEGORIAELEMENTO=?"
                    SQLparametri.Add(CategoriaElemento)
                    SQLquery = SQLquery & " AND VALUTA=?"
                    SQLparametri.Add(Valuta)
                    SQLquery = SQLquery & " AND PREZZOMINIMOVENDITA=" & Utility.Convert_BooleanToInt(PrezzoMinimoVendita) 'Controllo validità
                    If Not (codFaseLavorazione Is Nothing OrElse codFaseLavorazione.Trim = "") Then
                        SQLquery = SQLquery & " AND FASELAVORAZIONE=?"
                        SQLparametri.Add(codFaseLavorazione)
                    Else
                        SQLquery = SQLquery & " AND FASELAVORAZIONE=''"
                    End If
                    If Not (ForzaCodiceListino Is Nothing OrElse ForzaCodiceListino.Trim = "") Then
                        SQLquery = SQLquery & " AND CODICE=?"
                        SQLparametri.Add(ForzaCodiceListino)
                    Else
                        SQLquery = SQLquery & " AND SPECIALE=0"
                    End If
                    If Not (codMagazzino Is Nothing OrElse codMagazzino.Trim = "") Then
                        SQLquery = SQLquery & " AND (MAGAZZINO=? OR MAGAZZINO IS NULL OR MAGAZZINO='')"
                        SQLparametri.Add(codMagazzino)
                    Else
                        SQLquery = SQLquery & " AND (MAGAZZINO IS NULL OR MAGAZZINO='')"
                    End If
                    If DBdataTran Is Nothing Then
                        SQLcmd = New OdbcCommand(SQLquery, DBdata)
                    Else
                        SQLcmd = New OdbcCommand(SQLquery, DBdata, DBdataTran)
                    End If
                    For Each Parametro As Object In SQLparametri
                        SQLcmd.Parameters.AddWithValue("?", If(Parametro, ""))
                    Next
                    SQLReader = SQLcmd.ExecuteReader()
                    Do While SQLReader.Read()
                        ChiaveListino = CInt(SQLReader("CHIAVE"))
                        listaScaglioni = New ArrayList
                        If ChiaveListino > 0 Then
                            If singolo = True Then
                                Dim objScaglione As Scaglione = RecuperaScaglione_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, QuantitaScaglione, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                                If objScaglione.Chiave > 0 Then
                                    listaScaglioni.Add(objScaglione)
                                End If
                            Else
                                listaScaglioni = RecuperaScaglioni_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                            End If
                        End If
                        If listaScaglioni.Count > 0 Then
                            Exit Do
                        End If
                    Loop
                    SQLReader.Close()
                End If
            End If

            'Se il listino non è stato trovato, allora proviamo
            'a cercare con intestatario sconosciuto.
            If ChiaveListino <= 0 OrElse listaScaglioni.Count = 0 Then
                ' Stage seven: a generic list for this TipoElemento with every owner column blank.
                ' It runs whether or not any optional code was supplied, so it is the fallback for
                ' a counterpart with no list of its own.
                ChiaveListino = 0
                SQLparametri = New List(Of Object)
                SQLquery = "SELECT CHIAVE FROM dt_listin_head WHERE (DITTA IS NULL OR DITTA=? OR DITTA='')"
                SQLparametri.Add(Login.Azienda)
                SQLquery = SQLquery & " AND TIPOELEMENTO=?"
                SQLparametri.Add(TipoElemento)
                SQLquery = SQLquery & " AND CODICEELEMENTO=''" 'Commentare per escludere l'intestatario.
                SQLquery = SQLquery & " AND CONSORZIO=''" 'Commentare per escludere il consorzio.
                SQLquery = SQLquery & " AND ASSOCIAZIONE=''" 'Commentare per escludere l'associazione.
                SQLquery = SQLquery & " AND CATEGORIAELEMENTO=''" 'Commentare per escludere le categorie.
                SQLquery = SQLquery & " AND VALUTA=?"
                SQLparametri.Add(Valuta)
                SQLquery = SQLquery & " AND PREZZOMINIMOVENDITA=" & Utility.Convert_BooleanToInt(PrezzoMinimoVendita) 'Controllo validità
                If Not (codFaseLavorazione Is Nothing OrElse codFaseLavorazione.Trim = "") Then
                    SQLquery = SQLquery & " AND FASELAVORAZIONE=?"
                    SQLparametri.Add(codFaseLavorazione)
                Else
                    SQLquery = SQLquery & " AND FASELAVORAZIONE=''"
                End If
                If Not (ForzaCodiceListino Is Nothing OrElse ForzaCodiceListino.Trim = "") Then
                    SQLquery = SQLquery & " AND CODICE=?"
                    SQLparametri.Add(ForzaCodiceListino)
                Else
                    SQLquery = SQLquery & " AND SPECIALE=0"
                End If
                If Not (codMagazzino Is Nothing OrElse codMagazzino.Trim = "") Then
                    SQLquery = SQLquery & " AND (MAGAZZINO=? OR MAGAZZINO IS NULL OR MAGAZZINO='')"
                    SQLparametri.Add(codMagazzino)
                Else
                    SQLquery = SQLquery & " AND (MAGAZZINO IS NULL OR MAGAZZINO='')"
                End If

                If DBdataTran Is Nothing Then
                    SQLcmd = New OdbcCommand(SQLquery, DBdata)
                Else
                    SQLcmd = New OdbcCommand(SQLquery, DBdata, DBdataTran)
                End If
                For Each Parametro As Object In SQLparametri
                    SQLcmd.Parameters.AddWithValue("?", If(Parametro, ""))
                Next
                SQLReader = SQLcmd.ExecuteReader()
                Do While SQLReader.Read()
                    ChiaveListino = CInt(SQLReader("CHIAVE"))
                    listaScaglioni = New ArrayList
                    If ChiaveListino > 0 Then
                        If singolo = True Then
                            Dim objScaglione As Scaglione = RecuperaScaglione_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, QuantitaScaglione, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                            If objScaglione.Chiave > 0 Then
                                listaScaglioni.Add(objScaglione)
                            End If
                        Else
                            listaScaglioni = RecuperaScaglioni_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                        End If
                    End If
                    If listaScaglioni.Count > 0 Then
                        Exit Do
                    End If
                Loop
                SQLReader.Close()
            End If

            'Se il listino non è stato trovato, allora proviamo a cercare, come caso finale,
            'con intestatario sconosciuto e tipo elemento ricavato dal tipo di ordine.
            If ChiaveListino <= 0 OrElse listaScaglioni.Count = 0 Then
                ' Stage eight runs only if stage seven also left no usable result. It resets the
                ' key, so when this query finds no rows the caller receives 0.
                ChiaveListino = 0
                SQLparametri = New List(Of Object)
                SQLquery = "SELECT CHIAVE FROM dt_listin_head WHERE (DITTA IS NULL OR DITTA=? OR DITTA='')"
                SQLparametri.Add(Login.Azienda)
                ' The element type comes from the order type here and is written as a literal, so
                ' the parameter list holds only company, currency and the optional codes. The
                ' three purchase kinds search 'FORNITORE' lists and Vendita searches 'CLIENTE'.
                ' Any other TipoOrdine adds no TIPOELEMENTO condition, so a generic header of any
                ' element type can match. For example, TipoElemento 'CLIENTE' with a purchase
                ' order falls back here to a generic supplier list.
                Select Case TipoOrdine
                    Case TelnoVan.TelnoVan.TipoOrdine.Acquisto, TelnoVan.TelnoVan.TipoOrdine.AcquistoContoLavoro, TelnoVan.TelnoVan.TipoOrdine.AcquistoContoDeposito
                        SQLquery = SQLquery & " AND TIPOELEMENTO='FORNITORE'"
                    Case TelnoVan.TelnoVan.TipoOrdine.Vendita
                        SQLquery = SQLquery & " AND TIPOELEMENTO='CLIENTE'"
                End Select
                SQLquery = SQLquery & " AND CODICEELEMENTO=''" 'Commentare per escludere l'intestatario.
                SQLquery = SQLquery & " AND CONSORZIO=''" 'Commentare per escludere il consorzio.
                SQLquery = SQLquery & " AND ASSOCIAZIONE=''" 'Commentare per escludere l'associazione.
                SQLquery = SQLquery & " AND CATEGORIAELEMENTO=''" 'Commentare per escludere le categorie.
                SQLquery = SQLquery & " AND VALUTA=?"
                SQLparametri.Add(Valuta)
                SQLquery = SQLquery & " AND PREZZOMINIMOVENDITA=" & Utility.Convert_BooleanToInt(PrezzoMinimoVendita) 'Controllo validità
                If Not (codFaseLavorazione Is Nothing OrElse codFaseLavorazione.Trim = "") Then
                    SQLquery = SQLquery & " AND FASELAVORAZIONE=?"
                    SQLparametri.Add(codFaseLavorazione)
                Else
                    SQLquery = SQLquery & " AND FASELAVORAZIONE=''"
                End If
                If Not (ForzaCodiceListino Is Nothing OrElse ForzaCodiceListino.Trim = "") Then
                    SQLquery = SQLquery & " AND CODICE=?"
                    SQLparametri.Add(ForzaCodiceListino)
                Else
                    SQLquery = SQLquery & " AND SPECIALE=0"
                End If
                If Not (codMagazzino Is Nothing OrElse codMagazzino.Trim = "") Then
                    SQLquery = SQLquery & " AND (MAGAZZINO=? OR MAGAZZINO IS NULL OR MAGAZZINO='')"
                    SQLparametri.Add(codMagazzino)
                Else
                    SQLquery = SQLquery & " AND (MAGAZZINO IS NULL OR MAGAZZINO='')"
                End If

                If DBdataTran Is Nothing Then
                    SQLcmd = New OdbcCommand(SQLquery, DBdata)
                Else
                    SQLcmd = New OdbcCommand(SQLquery, DBdata, DBdataTran)
                End If
                For Each Parametro As Object In SQLparametri
                    SQLcmd.Parameters.AddWithValue("?", If(Parametro, ""))
                Next
                SQLReader = SQLcmd.ExecuteReader()
                Do While SQLReader.Read()
                    ChiaveListino = CInt(SQLReader("CHIAVE"))
                    listaScaglioni = New ArrayList
                    If ChiaveListino > 0 Then
                        If singolo = True Then
                            Dim objScaglione As Scaglione = RecuperaScaglione_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, QuantitaScaglione, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                            If objScaglione.Chiave > 0 Then
                                listaScaglioni.Add(objScaglione)
                            End If
                        Else
                            listaScaglioni = RecuperaScaglioni_Dati(DBdata, DBdataTran, ChiaveListino, objProdotto, ValiditaAl, RecuperaScontiCategorieProdotti, codElemento, UM, codClieFatt, CodiceAssociazione)
                        End If
                    End If
                    If listaScaglioni.Count > 0 Then
                        Exit Do
                    End If
                Loop
                SQLReader.Close()
            End If

            ' Reaching this line means no exception, not that a list was found. If the last stage
            ' ran without success, ChiaveListino is 0 or the last header's key, and listaScaglioni
            ' is empty.
            Return True
        Catch ex As Exception
            ' A failure in any stage is logged against the current user and reported only through
            ' the False result. ChiaveListino and listaScaglioni may then hold values set by the
            ' failing stage.
            Utility.LogRecord(ex, Login.Utente)
            ' A reader left open by the failing stage is closed so the connection is not left with
            ' it. SQLReader is Nothing only if no stage reached ExecuteReader.
            If SQLReader IsNot Nothing AndAlso Not SQLReader.IsClosed Then
                SQLReader.Close()
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restituisce lo scaglione successivo a quello passato per parametro.
    ''' Lo scaglione restituisce l'esatta corrispondenza tra chiave, ValiditaDa e unità di misura.
    ''' </summary>
    ''' <remarks>
    ''' La funzione restituisce 1 nel caso di successo nel recupero e popolamento di <paramref name="ScaglioneOut"/>.
    ''' Restituisce 0 nel caso in cui non ci siano scaglioni successivi a quello passato per parametro.
    ''' Restituisce 2 in caso di errore e inserisce nell'object <paramref name="ScaglioneOut"/> un oggetto di tipo <seealso cref="Scaglione"/> vuoto.
    ''' </remarks>
    Public Function RecuperaProssimoScaglione(ByVal dbData As OdbcConnection, ByVal dbDataTran As OdbcTransaction, ByVal Scaglione As Scaglione, ByRef ScaglioneOut As Scaglione) As stResult
        Try
            ' The given tier's ValiditaA becomes the exclusive lower bound for the next row's
            ' VALIDITADA, within the same list key, product and unit of measure.
            Return RecuperaProssimoScaglione(dbData, dbDataTran, ScaglioneOut, Scaglione.ChiaveListino, Scaglione.Prodotto, Scaglione.ValiditaA, Scaglione.UnitaMisura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An exception raised here, before the inner overload resets ScaglioneOut, leaves
            ' ScaglioneOut as the caller passed it.
            Return stResult.stErrore
        End Try
    End Function

    ''' <summary>
    ''' Restituisce lo scaglione successivo a quello passato per parametro.
    ''' Lo scaglione restituisce l'esatta corrispondenza tra chiave, ValiditaDa e unità di misura.
    ''' </summary>
    ''' <remarks>
    ''' La funzione restituisce 1 nel caso di successo nel recupero e popolamento di <paramref name="ScaglioneOut"/>.
    ''' Restituisce 0 nel caso in cui non ci siano scaglioni successivi a quello passato per parametro.
    ''' Restituisce 2 in caso di errore e rende il parametro <paramref name="ScaglioneOut"/> un oggetto <see cref="Scaglione"/> vuoto.
    ''' </remarks>
    Public Function RecuperaProssimoScaglione(ByVal dbData As OdbcConnection, ByVal dbDataTran As OdbcTransaction, ByRef ScaglioneOut As Scaglione, ByVal ChiaveListino As Integer, _
                                              ByVal CodiceProdotto As String, ByVal ValiditaA As Integer, ByVal UM As String) As stResult
        Try
            ' ScaglioneOut is reset first so that both the no-row and the error outcomes hand back
            ' an empty Scaglione.
            ScaglioneOut = New Scaglione

            Dim SQLquery As String
            ' Only the company filter is bound as a parameter. The list key and ValiditaA are
            ' integers concatenated into the text, and product and unit are inlined as quoted
            ' strings.
            SQLquery = "SELECT * FROM dt_listin_rows WHERE (DITTA IS NULL OR DITTA=? OR DITTA='')"
            SQLquery = SQLquery & " AND CHIAVELISTINO=" & ChiaveListino
            ' Product and unit are passed through Utility.ValidateString with MatchType.Exact, and
            ' its result is what gets quoted into the query.
            SQLquery = SQLquery & " AND PRODOTTO = '" & Utility.ValidateString(CodiceProdotto, MatchType.Exact) & "'"
            ' The comparison is strictly greater, so a row starting at the same value as ValiditaA
            ' is not treated as the next tier. For example, with ValiditaA 100 and rows starting
            ' at 100, 101 and 150, only 101 and 150 qualify.
            SQLquery = SQLquery & " AND VALIDITADA>" & ValiditaA
            SQLquery = SQLquery & " AND UNITAMISURA='" & Utility.ValidateString(UM, MatchType.Exact) & "'"
            ' Ascending order puts the earliest following start first and, among rows with that
            ' start, the smallest quantity threshold. In the example above, the row starting at
            ' 101 with the lowest QUANTITASCAGLIONE comes first.
            SQLquery = SQLquery & " ORDER BY VALIDITADA ASC, QUANTITASCAGLIONE ASC"
            ' Utility.SQL_Paginate is called with 0 and 1; whatever clause it appends, the loop
            ' below uses only the first row.
            SQLquery = SQLquery & Utility.SQL_Paginate(0, 1)

            ' The command is built with dbDataTran whether or not it is Nothing, so it joins the
            ' caller's transaction when one is open.
            Dim cmd As New OdbcCommand(SQLquery, dbData, dbDataTran)
            ' Appending an empty string turns a Nothing company into an empty string for the
            ' single ? placeholder.
            cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            Dim da As New OdbcDataAdapter(cmd)
            Dim dt As New DataTable()
            ' Filling a DataTable reads the rows and closes its reader before
            ' RiempiStrutturaScaglione is called with the same connection and transaction.
            da.Fill(dt)

            ' The loop body returns on its first pass, so the loop only tests for at least one row
            ' and converts that row.
            For Each dr As DataRow In dt.Rows
                ScaglioneOut = RiempiStrutturaScaglione(dbData, dbDataTran, dr, False)
                ' stRidotto signals that a following tier was found and ScaglioneOut is filled.
                Return stResult.stRidotto
            Next

            ' No row means no following tier, and ScaglioneOut stays the empty Scaglione created
            ' at the start.
            Return stResult.stImpossibile
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The error is logged against the current user. ScaglioneOut is still the empty
            ' Scaglione, because it is assigned only after RiempiStrutturaScaglione returns.
            Return stResult.stErrore
        End Try
    End Function

#End Region

End Class
