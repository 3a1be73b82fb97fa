' Queues label records in dt_label for one document line named by the request, covering only the
' quantity that has no labels yet. It reads the reference type, row key, optional header key and
' label type from the query string, then takes a pack size from the quantity most often used by
' the line's existing labels. Each reference type loads its own record and feeds product, lot,
' unit, keys and a month/year text into the same loop, which calls
' FunzioniEtichette.InserisciEtichetta once per pack. When the label type's SOGGETTOALOTTO flag is
' true and the line has picks, quantities are counted and labelled per lot instead of per line.
' Every read and insert shares one transaction: it is committed only if all steps succeed and is
' rolled back otherwise.
Imports System.Data.Odbc
Imports PWNet.Log4NetLogger
Imports System.Web.UI.WebControls
Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

#Region "Sub"

#Region "Stampe"

#Region "Stampa Etichette"
    ''' <summary>
    ''' Works from request parameters alone. tiporigariferimento and tabattuale must be integer
    ''' text, while rigariferimento and testatariferimento may be blank and then count as 0.
    ''' Failures are not passed back to the caller: they are logged and the transaction is undone,
    ''' so a failed call leaves no labels from this run.
    ''' </summary>
    Public Sub AggiungiEtichette()
        ' Opened inside the Try. It is closed after the commit or, on any other path, by the
        ' Finally block.
        Dim ConnAz As New System.Data.Odbc.OdbcConnection
        ' Starts as Nothing so the Catch can tell whether a transaction was ever begun. A failure
        ' while opening the connection therefore skips the rollback.
        Dim TrnAz As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            ConnAz.ConnectionString = Login.DBAziendaString
            ConnAz.Open()

            ' Every query and every InserisciEtichetta call below receives this transaction. Sums
            ' of already printed quantity therefore see labels inserted earlier in this same call,
            ' and all inserts are kept or discarded together.
            TrnAz = ConnAz.BeginTransaction

            'Rileggo l'eventuale chiave del rigo riferimento
            Dim ChiaveRigoRiferimento As Integer = 0
            ' A blank or missing parameter leaves the key at 0. A non-numeric value fails the
            ' implicit conversion to Integer and ends in the Catch.
            If (Request("rigariferimento") & "").Trim <> "" Then
                ChiaveRigoRiferimento = Request("rigariferimento")
            End If

            'Rileggo l'eventuale chiave della testata di riferimento
            Dim ChiaveTestataRiferimento As Integer = 0
            ' Same rule as the row key. A value of 0 keeps the header out of every dt_label filter
            ' built below.
            If (Request("testatariferimento") & "").Trim <> "" Then
                ChiaveTestataRiferimento = Request("testatariferimento")
            End If

            ' Reused for each SQL text built in this method, including the per-branch sum queries.
            Dim CmdSQLTempErogato As String = ""

            'Verifico se nella tabella delle etichette esiste già o meno la riga di destinazione del prelievo
            CmdSQLTempErogato = "SELECT QUANTITA FROM dt_label"
            ' Integer.Parse makes a missing or non-numeric reference type throw here, before any
            ' label is read. Everything after this point can rely on tiporigariferimento being
            ' integer text.
            CmdSQLTempErogato = CmdSQLTempErogato & " WHERE TIPORIFERIMENTO=" & Integer.Parse(Request("tiporigariferimento"))
            ' Without a header key, rows match on reference type and row key alone, whatever
            ' header they carry.
            If ChiaveTestataRiferimento > 0 Then
                CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVETESTATARIFERIMENTO=" & ChiaveTestataRiferimento
            End If
            ' The row key is always part of the filter, even when it is 0.
            CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVERIGARIFERIMENTO=" & ChiaveRigoRiferimento
            ' Narrows the pack-size lookup to one label type when one is given. An empty value
            ' still ends in the Catch, because the label type is parsed unconditionally a few
            ' lines below.
            If (Request("tabattuale") & "").Trim <> "" Then
                CmdSQLTempErogato = CmdSQLTempErogato & " AND TIPOETICHETTA=" & Integer.Parse(Request("tabattuale"))
            End If

            ' Grouping by quantity and ordering by group size puts the most frequent label
            ' quantity first, and ExecuteScalar returns that first cell. Example: existing labels
            ' of 10, 10, 10 and 4 give a pack size of 10. When two quantities have equal counts,
            ' the query does not fix which one comes first.
            CmdSQLTempErogato = CmdSQLTempErogato & " GROUP BY QUANTITA"
            CmdSQLTempErogato = CmdSQLTempErogato & " ORDER BY COUNT(*) DESC"

            Dim DaEseguire As New Data.Odbc.OdbcCommand(CmdSQLTempErogato, ConnAz, TrnAz)

            ' With no matching rows ExecuteScalar returns Nothing, which converts to 0 and is
            ' handled by the check below.
            Dim QuantitaPacco As Decimal = DaEseguire.ExecuteScalar
            ' When the line has no labels yet, or the usual quantity is not positive, there is no
            ' pack size, so the whole remainder goes on a single label.
            If QuantitaPacco <= 0 Then QuantitaPacco = Decimal.MaxValue

            ' Enum value passed to every InserisciEtichetta call. Any run that gets past this line
            ' has a numeric tabattuale, which the later sum queries append as text.
            Dim TipoEtichetta As PWKernel.FunzioniEtichette.TipoEtichetta = CType(Integer.Parse((Request("tabattuale") & "").Trim()), PWKernel.FunzioniEtichette.TipoEtichetta)

            ' Selects per-lot counting in the Allestimenti, sales delivery note and sales invoice
            ' branches. The other branches never read it.
            Dim AccorpaPeso As Boolean = False
            'Leggo il soggetto alotto da an_etichette
            If (Request("tabattuale") & "").Trim <> "" Then
                'Se ci sono le condizioni per l'accorpamento del peso sul soggetto alotto
                Dim TempSoggettoAlLotto As String = Utility.GetCodeValue(Login.DBAziendaString, "an_etichette", Integer.Parse((Request("tabattuale") & "").Trim()), "CODICE", "SOGGETTOALOTTO", True, Nothing, "") & ""
                ' Boolean.Parse accepts only True or False, in any letter case, so other non-blank
                ' text throws and ends in the Catch. A blank or missing value leaves per-lot
                ' counting off.
                If (TempSoggettoAlLotto & "").Trim <> "" AndAlso Boolean.Parse(TempSoggettoAlLotto) Then
                    AccorpaPeso = True
                End If
            End If

            ' Despite its name, this holds the full quantity of the referenced line or movement.
            ' Each branch sets it, and the quantity already printed is subtracted from it.
            Dim UltimaQuantitaPacco As Decimal = 0

            'Conto le pezzature di ogni riga evasa
            'A seconda del tipo di riferimento verifico o meno il modulo

            Select Case Request("tiporigariferimento")
                ' Select Case compares the request text with integer cases, so the value parsed
                ' earlier picks the branch. A value with no matching case inserts nothing, and the
                ' empty transaction is committed.
                Case 1
                    'Carico di Magazzino

                    'Recupero la riga del carico di magazzino
                    Dim RigaDDTFornitore As PWKernel.FunzioniDDTFornitore.RigaDDT = FunzioniDDTFornitore.RecuperaRigaDDTFornitore(ConnAz, TrnAz, ChiaveRigoRiferimento, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)

                    ' A key of 0 or less is how the retrieval reports that no row was found. The
                    ' code string becomes the message of the exception that the Catch logs.
                    If RigaDDTFornitore.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaDDTFornitore")
                    End If

                    ' Goods receipt lines are never split per lot: the whole row quantity is the
                    ' target.
                    UltimaQuantitaPacco = RigaDDTFornitore.Quantita

                    ' Turns the yyyyMMdd document date into month/year text printed with each
                    ' label. A date stored in any other format throws FormatException.
                    Dim NuovaData As String = Date.ParseExact(RigaDDTFornitore.DataDDT, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("MM/yyyy")

                    ' Unlike the pack-size query, this one has no GROUP BY, so with no matching
                    ' labels SUM returns a single DBNull value.
                    CmdSQLTempErogato = "SELECT SUM(QUANTITA) FROM dt_label"
                    CmdSQLTempErogato = CmdSQLTempErogato & " WHERE TIPORIFERIMENTO=" & Request("tiporigariferimento")
                    If ChiaveTestataRiferimento > 0 Then
                        CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVETESTATARIFERIMENTO=" & ChiaveTestataRiferimento
                    End If
                    CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVERIGARIFERIMENTO=" & ChiaveRigoRiferimento
                    CmdSQLTempErogato = CmdSQLTempErogato & " AND TIPOETICHETTA=" & Request("tabattuale")

                    DaEseguire = New Data.Odbc.OdbcCommand(CmdSQLTempErogato, ConnAz, TrnAz)

                    Dim GiaStampato As Decimal = 0
                    Dim TempErogato As Object = DaEseguire.ExecuteScalar

                    ' Either Nothing or DBNull means nothing has been labelled yet, and
                    ' GiaStampato stays 0.
                    If Not TempErogato Is Nothing AndAlso Not TempErogato Is DBNull.Value Then
                        GiaStampato = Decimal.Parse(TempErogato)
                    End If

                    ' Example: line quantity 25, nothing printed yet, pack size 10 gives labels of
                    ' 10, 10 and 5. With 12 already printed, the remainder of 13 gives labels of
                    ' 10 and 3. A remainder of 0 or less inserts nothing.
                    Dim DaStampareQta As Decimal = Decimal.Subtract(UltimaQuantitaPacco, GiaStampato)

                    'Inserimento dell'etichetta in coda
                    While DaStampareQta > 0
                        ' A full-pack label is cut while more than one pack remains. The final
                        ' label, which may be partial, takes the whole remainder, and setting the
                        ' remainder to 0 ends the loop. With a pack size of Decimal.MaxValue this
                        ' condition is never true, so a single label is inserted.
                        If DaStampareQta > QuantitaPacco Then
                            ' Goods receipt labels carry the row's own lot header, the reference
                            ' type CaricoMagazzino, the row and delivery note keys, and the
                            ' supplier. A result of 0 or less from InserisciEtichetta counts as a
                            ' failure.
                            If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                    RigaDDTFornitore.Prodotto, RigaDDTFornitore.ChiaveTestataLotto, _
                                                                    RigaDDTFornitore.UnitaMisura, QuantitaPacco, _
                                                                    PWKernel.FunzioniEtichette.TipoRiferimento.CaricoMagazzino, _
                                                                    RigaDDTFornitore.Chiave, RigaDDTFornitore.ChiaveDDT, RigaDDTFornitore.Fornitore, _
                                                                    NuovaData, "") <= 0 Then
                                ' The throw reaches the Catch, which rolls back every label this
                                ' call has already inserted.
                                Throw New Exception("er_InserisciEtichetta")
                            Else
                                ' The remainder is reduced only after a successful insert, so it
                                ' always equals the quantity not yet labelled.
                                DaStampareQta = Decimal.Subtract(DaStampareQta, QuantitaPacco)
                            End If
                        Else
                            If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                    RigaDDTFornitore.Prodotto, RigaDDTFornitore.ChiaveTestataLotto, _
                                                                    RigaDDTFornitore.UnitaMisura, DaStampareQta, _
                                                                    PWKernel.FunzioniEtichette.TipoRiferimento.CaricoMagazzino, _
                                                                    RigaDDTFornitore.Chiave, RigaDDTFornitore.ChiaveDDT, RigaDDTFornitore.Fornitore, _
                                                                    NuovaData, "") <= 0 Then
                                Throw New Exception("er_InserisciEtichetta")
                            Else
                                DaStampareQta = 0
                            End If
                        End If
                    End While

                ' Allestimenti lines follow the same flow, except that the quantity can be split
                ' per lot using the picks recorded against the line.
                Case 2
                    'Allestimenti

                    'Recupero la riga dell'allestimento
                    Dim RigaAllestimento As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(ConnAz, TrnAz, ChiaveRigoRiferimento, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)

                    ' The line must exist before its date, picks or quantity are read.
                    If RigaAllestimento.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaAllestimentoVendita")
                    End If

                    ' The month/year text comes from the Allestimenti date.
                    Dim NuovaData As String = Date.ParseExact(RigaAllestimento.DataAllestimento, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("MM/yyyy")

                    ' Picks are fetched for this line's key and warehouse. A null or empty list
                    ' sends the line to the whole-line branch further down.
                    Dim ListaPrelieviAllestimento As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(ConnAz, TrnAz, FunzioniControlloQualita.TipoDestinazionePrelievo.AllestimentoVendita, RigaAllestimento.Chiave, RigaAllestimento.Magazzino, 0)
                    ' Read only by the whole-line branch. The per-lot branch uses the summed pick
                    ' quantities instead.
                    UltimaQuantitaPacco = RigaAllestimento.Quantita

                    ' Per-lot counting needs all three conditions: a list, at least one pick, and
                    ' the SOGGETTOALOTTO flag.
                    If Not ListaPrelieviAllestimento Is Nothing AndAlso ListaPrelieviAllestimento.Count > 0 AndAlso AccorpaPeso Then

                        ' Maps each lot header key to the total picked quantity for that lot.
                        Dim ListaLottiPrelievo As Hashtable = New Hashtable

                        For Each TempPrelievo As PWKernel.FunzioniControlloQualita.Prelievo In ListaPrelieviAllestimento
                            ' Example: picks of 4 and 6 from lot A and 5 from lot B give A = 10
                            ' and B = 5, so each lot gets its own labels. The += is resolved at
                            ' run time on the Object value stored in the Hashtable.
                            If ListaLottiPrelievo.ContainsKey(TempPrelievo.ChiaveTestataLotto) Then
                                ListaLottiPrelievo(TempPrelievo.ChiaveTestataLotto) += TempPrelievo.Quantita
                            Else
                                ListaLottiPrelievo.Add(TempPrelievo.ChiaveTestataLotto, TempPrelievo.Quantita)
                            End If
                        Next

                        'Scorro su ogni prelievo evaso dell'allestimento
                        Dim ElencoLotti As IEnumerator = ListaLottiPrelievo.GetEnumerator
                        ' Hashtable enumeration order is not defined, so lots are labelled in no
                        ' fixed order. Each lot is still counted independently, because every
                        ' query filters on its own lot.
                        While ElencoLotti.MoveNext

                            CmdSQLTempErogato = "SELECT SUM(QUANTITA) FROM dt_label"
                            CmdSQLTempErogato = CmdSQLTempErogato & " WHERE TIPORIFERIMENTO=" & Request("tiporigariferimento")
                            If ChiaveTestataRiferimento > 0 Then
                                CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVETESTATARIFERIMENTO=" & ChiaveTestataRiferimento
                            End If
                            CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVERIGARIFERIMENTO=" & ChiaveRigoRiferimento
                            ' The lot filter makes GiaStampato the quantity already labelled for
                            ' this one lot on this line.
                            CmdSQLTempErogato &= " AND CHIAVETESTATALOTTO=" & ElencoLotti.Current.key
                            CmdSQLTempErogato = CmdSQLTempErogato & " AND TIPOETICHETTA=" & Request("tabattuale")

                            DaEseguire = New Data.Odbc.OdbcCommand(CmdSQLTempErogato, ConnAz, TrnAz)

                            Dim GiaStampato As Decimal = 0
                            Dim TempErogato As Object = DaEseguire.ExecuteScalar

                            If Not TempErogato Is Nothing AndAlso Not TempErogato Is DBNull.Value Then
                                GiaStampato = Decimal.Parse(TempErogato)
                            End If

                            ' Per-lot remainder: the lot's picked total minus what is already
                            ' labelled for it. The subtraction is late bound on the entry value.
                            Dim DaStampareQta As Decimal = ElencoLotti.Current.value - GiaStampato

                            'Inserimento dell'etichetta in coda
                            While DaStampareQta > 0
                                ' Same cutting rule as the whole-line loop, but every label
                                ' carries the lot key of the current entry.
                                If DaStampareQta > QuantitaPacco Then
                                    ' Allestimenti labels use the RigoAllestimento reference type
                                    ' and the line and Allestimenti keys. They pass CodiceElemento
                                    ' where goods receipts pass the supplier.
                                    If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                            RigaAllestimento.Prodotto, CInt(ElencoLotti.Current.key), _
                                                                            RigaAllestimento.UnitaMisura, QuantitaPacco, _
                                                                            PWKernel.FunzioniEtichette.TipoRiferimento.RigoAllestimento, _
                                                                            RigaAllestimento.Chiave, RigaAllestimento.ChiaveAllestimento, RigaAllestimento.CodiceElemento, _
                                                                            NuovaData, "") <= 0 Then
                                        Throw New Exception("er_InserisciEtichetta")
                                    Else
                                        DaStampareQta = Decimal.Subtract(DaStampareQta, QuantitaPacco)
                                    End If
                                Else
                                    If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                            RigaAllestimento.Prodotto, CInt(ElencoLotti.Current.key), _
                                                                            RigaAllestimento.UnitaMisura, DaStampareQta, _
                                                                            PWKernel.FunzioniEtichette.TipoRiferimento.RigoAllestimento, _
                                                                            RigaAllestimento.Chiave, RigaAllestimento.ChiaveAllestimento, RigaAllestimento.CodiceElemento, _
                                                                            NuovaData, "") <= 0 Then
                                        Throw New Exception("er_InserisciEtichetta")
                                    Else
                                        DaStampareQta = 0
                                    End If
                                End If
                            End While
                        End While

                    Else

                        'Cerco cosa è già stato fatto come etichetta
                        CmdSQLTempErogato = "SELECT SUM(QUANTITA) FROM dt_label"
                        ' Whole-line branch: there is no lot filter, so every label of this type
                        ' on the line counts, whatever lot it carries.
                        CmdSQLTempErogato = CmdSQLTempErogato & " WHERE TIPORIFERIMENTO=" & Request("tiporigariferimento")
                        If ChiaveTestataRiferimento > 0 Then
                            CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVETESTATARIFERIMENTO=" & ChiaveTestataRiferimento
                        End If
                        CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVERIGARIFERIMENTO=" & ChiaveRigoRiferimento
                        CmdSQLTempErogato = CmdSQLTempErogato & " AND TIPOETICHETTA=" & Request("tabattuale")

                        DaEseguire = New Data.Odbc.OdbcCommand(CmdSQLTempErogato, ConnAz, TrnAz)

                        Dim GiaStampato As Decimal = 0
                        Dim TempErogato As Object = DaEseguire.ExecuteScalar

                        If Not TempErogato Is Nothing AndAlso Not TempErogato Is DBNull.Value Then
                            GiaStampato = Decimal.Parse(TempErogato)
                        End If

                        ' Line quantity minus the quantity already labelled. Example: 30 on the
                        ' line with 30 printed leaves 0, and no label is added.
                        Dim DaStampareQta As Decimal = Decimal.Subtract(UltimaQuantitaPacco, GiaStampato)

                        'Inserimento dell'etichetta in coda
                        While DaStampareQta > 0
                            If DaStampareQta > QuantitaPacco Then
                                ' Lot key 0 is passed because no per-lot split was made.
                                If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                        RigaAllestimento.Prodotto, 0, _
                                                                        RigaAllestimento.UnitaMisura, QuantitaPacco, _
                                                                        PWKernel.FunzioniEtichette.TipoRiferimento.RigoAllestimento, _
                                                                        RigaAllestimento.Chiave, RigaAllestimento.ChiaveAllestimento, RigaAllestimento.CodiceElemento, _
                                                                        NuovaData, "") <= 0 Then
                                    Throw New Exception("er_InserisciEtichetta")
                                Else
                                    DaStampareQta = Decimal.Subtract(DaStampareQta, QuantitaPacco)
                                End If
                            Else
                                If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                        RigaAllestimento.Prodotto, 0, _
                                                                        RigaAllestimento.UnitaMisura, DaStampareQta, _
                                                                        PWKernel.FunzioniEtichette.TipoRiferimento.RigoAllestimento, _
                                                                        RigaAllestimento.Chiave, RigaAllestimento.ChiaveAllestimento, RigaAllestimento.CodiceElemento, _
                                                                        NuovaData, "") <= 0 Then
                                    Throw New Exception("er_InserisciEtichetta")
                                Else
                                    DaStampareQta = 0
                                End If
                            End If
                        End While

                    End If

                ' The sales delivery note branch mirrors Allestimenti, using the delivery note
                ' row, its picks and its holder code.
                Case 3
                    'DDT di vendita

                    'Recupero la riga del documento di trasporto vendita
                    Dim RigaDDTVendita As PWKernel.FunzioniDDTVendita.RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(ConnAz, TrnAz, ChiaveRigoRiferimento, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)

                    ' A missing delivery note row stops the run before any label is inserted.
                    If RigaDDTVendita.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaDDTVendita")
                    End If

                    ' The month/year text comes from the delivery note date.
                    Dim NuovaData As String = Date.ParseExact(RigaDDTVendita.DataDDT, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("MM/yyyy")

                    ' Picks are requested with the RigaDocumentoMagazzinoVendita destination for
                    ' this row's key and warehouse.
                    Dim ListaPrelieviDDT As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(ConnAz, TrnAz, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaDocumentoMagazzinoVendita, RigaDDTVendita.Chiave, RigaDDTVendita.Magazzino, 0)
                    UltimaQuantitaPacco = RigaDDTVendita.Quantita

                    ' The same three conditions as in Allestimenti decide between per-lot and
                    ' whole-line counting.
                    If Not ListaPrelieviDDT Is Nothing AndAlso ListaPrelieviDDT.Count > 0 AndAlso AccorpaPeso Then

                        Dim ListaLottiPrelievo As Hashtable = New Hashtable

                        For Each TempPrelievo As PWKernel.FunzioniControlloQualita.Prelievo In ListaPrelieviDDT
                            If ListaLottiPrelievo.ContainsKey(TempPrelievo.ChiaveTestataLotto) Then
                                ' Several picks from one lot collapse into a single summed entry,
                                ' so each lot gets one run of labels.
                                ListaLottiPrelievo(TempPrelievo.ChiaveTestataLotto) += TempPrelievo.Quantita
                            Else
                                ListaLottiPrelievo.Add(TempPrelievo.ChiaveTestataLotto, TempPrelievo.Quantita)
                            End If
                        Next

                        'Scorro su ogni prelievo evaso del documento di trasporto
                        Dim ElencoLotti As IEnumerator = ListaLottiPrelievo.GetEnumerator
                        ' Each lot entry gets its own sum query and its own insert loop.
                        While ElencoLotti.MoveNext

                            CmdSQLTempErogato = "SELECT SUM(QUANTITA) FROM dt_label"
                            CmdSQLTempErogato = CmdSQLTempErogato & " WHERE TIPORIFERIMENTO=" & Request("tiporigariferimento")
                            If ChiaveTestataRiferimento > 0 Then
                                CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVETESTATARIFERIMENTO=" & ChiaveTestataRiferimento
                            End If
                            CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVERIGARIFERIMENTO=" & ChiaveRigoRiferimento
                            ' Restricting the sum to the current lot keeps labels of other lots
                            ' from reducing this lot's remainder.
                            CmdSQLTempErogato &= " AND CHIAVETESTATALOTTO=" & ElencoLotti.Current.key
                            CmdSQLTempErogato = CmdSQLTempErogato & " AND TIPOETICHETTA=" & Request("tabattuale")

                            DaEseguire = New Data.Odbc.OdbcCommand(CmdSQLTempErogato, ConnAz, TrnAz)

                            Dim GiaStampato As Decimal = 0
                            Dim TempErogato As Object = DaEseguire.ExecuteScalar

                            If Not TempErogato Is Nothing AndAlso Not TempErogato Is DBNull.Value Then
                                GiaStampato = Decimal.Parse(TempErogato)
                            End If

                            ' Example: lot total 12, 5 already labelled, pack size 5 gives two new
                            ' labels of 5 and 2.
                            Dim DaStampareQta As Decimal = ElencoLotti.Current.value - GiaStampato

                            'Inserimento dell'etichetta in coda
                            While DaStampareQta > 0
                                If DaStampareQta > QuantitaPacco Then
                                    ' Delivery note labels carry the DocumentoMagazzinoVendita
                                    ' reference type, the row and delivery note keys, and
                                    ' CodiceIntestatario.
                                    If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                            RigaDDTVendita.Prodotto, CInt(ElencoLotti.Current.key), _
                                                                            RigaDDTVendita.UnitaMisura, QuantitaPacco, _
                                                                            PWKernel.FunzioniEtichette.TipoRiferimento.DocumentoMagazzinoVendita, _
                                                                            RigaDDTVendita.Chiave, RigaDDTVendita.ChiaveDDT, RigaDDTVendita.CodiceIntestatario, _
                                                                            NuovaData, "") <= 0 Then
                                        Throw New Exception("er_InserisciEtichetta")
                                    Else
                                        DaStampareQta = Decimal.Subtract(DaStampareQta, QuantitaPacco)
                                    End If
                                Else
                                    If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                            RigaDDTVendita.Prodotto, CInt(ElencoLotti.Current.key), _
                                                                            RigaDDTVendita.UnitaMisura, DaStampareQta, _
                                                                            PWKernel.FunzioniEtichette.TipoRiferimento.DocumentoMagazzinoVendita, _
                                                                            RigaDDTVendita.Chiave, RigaDDTVendita.ChiaveDDT, RigaDDTVendita.CodiceIntestatario, _
                                                                            NuovaData, "") <= 0 Then
                                        Throw New Exception("er_InserisciEtichetta")
                                    Else
                                        DaStampareQta = 0
                                    End If
                                End If
                            End While
                        End While

                    Else

                        'Cerco cosa è già stato fatto come etichetta
                        CmdSQLTempErogato = "SELECT SUM(QUANTITA) FROM dt_label"
                        ' Counts all labels of this type on the row, across lots.
                        CmdSQLTempErogato = CmdSQLTempErogato & " WHERE TIPORIFERIMENTO=" & Request("tiporigariferimento")
                        If ChiaveTestataRiferimento > 0 Then
                            CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVETESTATARIFERIMENTO=" & ChiaveTestataRiferimento
                        End If
                        CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVERIGARIFERIMENTO=" & ChiaveRigoRiferimento
                        CmdSQLTempErogato = CmdSQLTempErogato & " AND TIPOETICHETTA=" & Request("tabattuale")

                        DaEseguire = New Data.Odbc.OdbcCommand(CmdSQLTempErogato, ConnAz, TrnAz)

                        Dim GiaStampato As Decimal = 0
                        Dim TempErogato As Object = DaEseguire.ExecuteScalar

                        If Not TempErogato Is Nothing AndAlso Not TempErogato Is DBNull.Value Then
                            GiaStampato = Decimal.Parse(TempErogato)
                        End If

                        ' The row quantity is the target when no per-lot split applies.
                        Dim DaStampareQta As Decimal = Decimal.Subtract(UltimaQuantitaPacco, GiaStampato)

                        'Inserimento dell'etichetta in coda
                        While DaStampareQta > 0
                            If DaStampareQta > QuantitaPacco Then
                                ' Lot key 0 again marks labels that were not split by lot.
                                If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                        RigaDDTVendita.Prodotto, 0, _
                                                                        RigaDDTVendita.UnitaMisura, QuantitaPacco, _
                                                                        PWKernel.FunzioniEtichette.TipoRiferimento.DocumentoMagazzinoVendita, _
                                                                        RigaDDTVendita.Chiave, RigaDDTVendita.ChiaveDDT, RigaDDTVendita.CodiceIntestatario, _
                                                                        NuovaData, "") <= 0 Then
                                    Throw New Exception("er_InserisciEtichetta")
                                Else
                                    DaStampareQta = Decimal.Subtract(DaStampareQta, QuantitaPacco)
                                End If
                            Else
                                If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                        RigaDDTVendita.Prodotto, 0, _
                                                                        RigaDDTVendita.UnitaMisura, DaStampareQta, _
                                                                        PWKernel.FunzioniEtichette.TipoRiferimento.DocumentoMagazzinoVendita, _
                                                                        RigaDDTVendita.Chiave, RigaDDTVendita.ChiaveDDT, RigaDDTVendita.CodiceIntestatario, _
                                                                        NuovaData, "") <= 0 Then
                                    Throw New Exception("er_InserisciEtichetta")
                                Else
                                    DaStampareQta = 0
                                End If
                            End If
                        End While

                    End If

                ' No work is done for this reference type: control goes straight to the commit
                ' with no labels inserted.
                Case 4
                    'Ordini clienti

                Case 5
                    'Fattura di vendita

                    'Recupero la riga della fattura di vendita
                    Dim RigaFatturaVendita As PWKernel.FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(ConnAz, TrnAz, ChiaveRigoRiferimento, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)

                    ' A missing invoice row aborts the whole run.
                    If RigaFatturaVendita.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaFatturaVendita")
                    End If

                    ' The month/year text comes from the invoice date.
                    Dim NuovaData As String = Date.ParseExact(RigaFatturaVendita.DataFattura, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("MM/yyyy")

                    ' Picks for the invoice row use the RigaFatturaVendita destination type and
                    ' the row's warehouse.
                    Dim ListaPrelieviFattura As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(ConnAz, TrnAz, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaFatturaVendita, RigaFatturaVendita.Chiave, RigaFatturaVendita.Magazzino, 0)
                    ' Read only when the whole-line branch runs.
                    UltimaQuantitaPacco = RigaFatturaVendita.Quantita

                    ' Per-lot counting applies only with picks present and the SOGGETTOALOTTO flag
                    ' set.
                    If Not ListaPrelieviFattura Is Nothing AndAlso ListaPrelieviFattura.Count > 0 AndAlso AccorpaPeso Then

                        Dim ListaLottiPrelievo As Hashtable = New Hashtable

                        For Each TempPrelievo As PWKernel.FunzioniControlloQualita.Prelievo In ListaPrelieviFattura
                            If ListaLottiPrelievo.ContainsKey(TempPrelievo.ChiaveTestataLotto) Then
                                ' Lot totals are built before any query runs, so each lot is
                                ' queried once.
                                ListaLottiPrelievo(TempPrelievo.ChiaveTestataLotto) += TempPrelievo.Quantita
                            Else
                                ListaLottiPrelievo.Add(TempPrelievo.ChiaveTestataLotto, TempPrelievo.Quantita)
                            End If
                        Next

                        'Scorro su ogni prelievo evaso della fattura
                        Dim ElencoLotti As IEnumerator = ListaLottiPrelievo.GetEnumerator
                        ' Lots are processed in Hashtable order, which is not defined.
                        While ElencoLotti.MoveNext

                            CmdSQLTempErogato = "SELECT SUM(QUANTITA) FROM dt_label"
                            CmdSQLTempErogato = CmdSQLTempErogato & " WHERE TIPORIFERIMENTO=" & Request("tiporigariferimento")
                            If ChiaveTestataRiferimento > 0 Then
                                CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVETESTATARIFERIMENTO=" & ChiaveTestataRiferimento
                            End If
                            CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVERIGARIFERIMENTO=" & ChiaveRigoRiferimento
                            ' The lot filter scopes the already-printed sum to the current lot.
                            CmdSQLTempErogato &= " AND CHIAVETESTATALOTTO=" & ElencoLotti.Current.key
                            CmdSQLTempErogato = CmdSQLTempErogato & " AND TIPOETICHETTA=" & Request("tabattuale")

                            DaEseguire = New Data.Odbc.OdbcCommand(CmdSQLTempErogato, ConnAz, TrnAz)

                            Dim GiaStampato As Decimal = 0
                            Dim TempErogato As Object = DaEseguire.ExecuteScalar

                            If Not TempErogato Is Nothing AndAlso Not TempErogato Is DBNull.Value Then
                                GiaStampato = Decimal.Parse(TempErogato)
                            End If

                            ' A lot already fully labelled gives 0 or less, and its loop is
                            ' skipped.
                            Dim DaStampareQta As Decimal = ElencoLotti.Current.value - GiaStampato

                            'Inserimento dell'etichetta in coda
                            While DaStampareQta > 0
                                If DaStampareQta > QuantitaPacco Then
                                    ' Invoice labels carry the FatturaVendita reference type, the
                                    ' row and invoice keys, and CodiceIntestatario.
                                    If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                            RigaFatturaVendita.Prodotto, CInt(ElencoLotti.Current.key), _
                                                                            RigaFatturaVendita.UnitaMisura, QuantitaPacco, _
                                                                            PWKernel.FunzioniEtichette.TipoRiferimento.FatturaVendita, _
                                                                            RigaFatturaVendita.Chiave, RigaFatturaVendita.ChiaveFattura, RigaFatturaVendita.CodiceIntestatario, _
                                                                            NuovaData, "") <= 0 Then
                                        Throw New Exception("er_InserisciEtichetta")
                                    Else
                                        DaStampareQta = Decimal.Subtract(DaStampareQta, QuantitaPacco)
                                    End If
                                Else
                                    If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                            RigaFatturaVendita.Prodotto, CInt(ElencoLotti.Current.key), _
                                                                            RigaFatturaVendita.UnitaMisura, DaStampareQta, _
                                                                            PWKernel.FunzioniEtichette.TipoRiferimento.FatturaVendita, _
                                                                            RigaFatturaVendita.Chiave, RigaFatturaVendita.ChiaveFattura, RigaFatturaVendita.CodiceIntestatario, _
                                                                            NuovaData, "") <= 0 Then
                                        Throw New Exception("er_InserisciEtichetta")
                                    Else
                                        DaStampareQta = 0
                                    End If
                                End If
                            End While
                        End While

                    Else

                        'Cerco cosa è già stato fatto come etichetta
                        CmdSQLTempErogato = "SELECT SUM(QUANTITA) FROM dt_label"
                        ' Whole-line invoice branch: the sum covers every lot.
                        CmdSQLTempErogato = CmdSQLTempErogato & " WHERE TIPORIFERIMENTO=" & Request("tiporigariferimento")
                        If ChiaveTestataRiferimento > 0 Then
                            CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVETESTATARIFERIMENTO=" & ChiaveTestataRiferimento
                        End If
                        CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVERIGARIFERIMENTO=" & ChiaveRigoRiferimento
                        CmdSQLTempErogato = CmdSQLTempErogato & " AND TIPOETICHETTA=" & Request("tabattuale")

                        DaEseguire = New Data.Odbc.OdbcCommand(CmdSQLTempErogato, ConnAz, TrnAz)

                        Dim GiaStampato As Decimal = 0
                        Dim TempErogato As Object = DaEseguire.ExecuteScalar

                        If Not TempErogato Is Nothing AndAlso Not TempErogato Is DBNull.Value Then
                            GiaStampato = Decimal.Parse(TempErogato)
                        End If

                        ' Example: invoice row of 8, pack size 10 gives one label of 8.
                        Dim DaStampareQta As Decimal = Decimal.Subtract(UltimaQuantitaPacco, GiaStampato)

                        'Inserimento dell'etichetta in coda
                        While DaStampareQta > 0
                            If DaStampareQta > QuantitaPacco Then
                                ' Lot key 0 is passed, as in the other whole-line branches.
                                If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                        RigaFatturaVendita.Prodotto, 0, _
                                                                        RigaFatturaVendita.UnitaMisura, QuantitaPacco, _
                                                                        PWKernel.FunzioniEtichette.TipoRiferimento.FatturaVendita, _
                                                                        RigaFatturaVendita.Chiave, RigaFatturaVendita.ChiaveFattura, RigaFatturaVendita.CodiceIntestatario, _
                                                                        NuovaData, "") <= 0 Then
                                    Throw New Exception("er_InserisciEtichetta")
                                Else
                                    DaStampareQta = Decimal.Subtract(DaStampareQta, QuantitaPacco)
                                End If
                            Else
                                If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                        RigaFatturaVendita.Prodotto, 0, _
                                                                        RigaFatturaVendita.UnitaMisura, DaStampareQta, _
                                                                        PWKernel.FunzioniEtichette.TipoRiferimento.FatturaVendita, _
                                                                        RigaFatturaVendita.Chiave, RigaFatturaVendita.ChiaveFattura, RigaFatturaVendita.CodiceIntestatario, _
                                                                        NuovaData, "") <= 0 Then
                                    Throw New Exception("er_InserisciEtichetta")
                                Else
                                    DaStampareQta = 0
                                End If
                            End If
                        End While

                    End If

                ' Production deposit: the quantity comes from the deposit, while product, unit,
                ' date and lot come from the production order the deposit points to.
                Case 6
                    'Versamento Produzione

                    'Recupero il versamento in produzione
                    Dim VersamentoProd As PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione = FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(ConnAz, TrnAz, ChiaveRigoRiferimento)

                    ' The deposit must be found before its order key can be followed.
                    If VersamentoProd.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaVersamentoProduzione")
                    End If

                    'Recupero l'ordine di produzione associato
                    Dim OrdineProd As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(ConnAz, TrnAz, VersamentoProd.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)

                    ' A deposit whose order cannot be loaded stops the run.
                    If OrdineProd.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOrdineProduzione")
                    End If

                    ' The month/year text comes from the order date, not from the deposit.
                    Dim NuovaData As String = Date.ParseExact(OrdineProd.DataOrdine, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("MM/yyyy")

                    'Recupero il prettolotto
                    Dim Pretlotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(ConnAz, TrnAz, OrdineProd.CodiceProdotto, FunzioniControlloQualita.TipoLotto.InterfogliaOrdine, OrdineProd.NumeroOrdine, "")

                    ' The lot is looked up from the product, lot type InterfogliaOrdine and the
                    ' order number. Without it, no label is made.
                    If Pretlotto.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataLottoDaLottoEsterno")
                    End If

                    ' The deposit quantity, not the order quantity, is the target.
                    UltimaQuantitaPacco = VersamentoProd.Quantita

                    'Cerco cosa è già stato fatto come etichetta
                    CmdSQLTempErogato = "SELECT SUM(QUANTITA) FROM dt_label"
                    ' Filters on the deposit key passed as the row key.
                    CmdSQLTempErogato = CmdSQLTempErogato & " WHERE TIPORIFERIMENTO=" & Request("tiporigariferimento")
                    If ChiaveTestataRiferimento > 0 Then
                        CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVETESTATARIFERIMENTO=" & ChiaveTestataRiferimento
                    End If
                    CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVERIGARIFERIMENTO=" & ChiaveRigoRiferimento
                    CmdSQLTempErogato = CmdSQLTempErogato & " AND TIPOETICHETTA=" & Request("tabattuale")

                    DaEseguire = New Data.Odbc.OdbcCommand(CmdSQLTempErogato, ConnAz, TrnAz)

                    Dim GiaStampato As Decimal = 0
                    Dim TempErogato As Object = DaEseguire.ExecuteScalar

                    If Not TempErogato Is Nothing AndAlso Not TempErogato Is DBNull.Value Then
                        GiaStampato = Decimal.Parse(TempErogato)
                    End If

                    ' Every label for a deposit uses the same lot, so no per-lot split is needed.
                    Dim DaStampareQta As Decimal = Decimal.Subtract(UltimaQuantitaPacco, GiaStampato)


                    'Inserimento dell'etichetta in coda
                    While DaStampareQta > 0
                        If DaStampareQta > QuantitaPacco Then
                            ' Reference keys are the deposit and its order. No third-party code is
                            ' passed.
                            If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                    OrdineProd.CodiceProdotto, Pretlotto.Chiave, _
                                                                    OrdineProd.UnitaMisura, QuantitaPacco, _
                                                                    PWKernel.FunzioniEtichette.TipoRiferimento.VersamentoProduzione, _
                                                                    VersamentoProd.Chiave, OrdineProd.Chiave, "", _
                                                                    NuovaData, "") <= 0 Then
                                Throw New Exception("er_InserisciEtichetta")
                            Else
                                DaStampareQta = Decimal.Subtract(DaStampareQta, QuantitaPacco)
                            End If
                        Else
                            If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                    OrdineProd.CodiceProdotto, Pretlotto.Chiave, _
                                                                    OrdineProd.UnitaMisura, DaStampareQta, _
                                                                    PWKernel.FunzioniEtichette.TipoRiferimento.VersamentoProduzione, _
                                                                    VersamentoProd.Chiave, OrdineProd.Chiave, "", _
                                                                    NuovaData, "") <= 0 Then
                                Throw New Exception("er_InserisciEtichetta")
                            Else
                                DaStampareQta = 0
                            End If
                        End If
                    End While

                ' Inventory deduction: the lot comes from the inventory row, and the unit of
                ' measure comes from the product record.
                Case 7
                    'Detrazione da inventario

                    'Recupero il movimento da inventario
                    Dim DetrazioneRigaInventario As PWKernel.FunzioniMagazzino.RigaInventario = FunzioniMagazzino.RecuperaRigaInventario(ConnAz, TrnAz, ChiaveRigoRiferimento)

                    ' A missing inventory row aborts the run.
                    If DetrazioneRigaInventario.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaInventario")
                    End If

                    ' Stays empty when the row's lot date is not a valid date, so such labels
                    ' carry no month/year text.
                    Dim DataLottoLocale As String = ""

                    If Utility.IsDate(DetrazioneRigaInventario.DataLotto) Then
                        DataLottoLocale = Date.ParseExact(DetrazioneRigaInventario.DataLotto, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("MM/yyyy")
                    End If

                    ' The unit of measure is looked up in an_prod by product code. The lookup
                    ' receives the connection string, not the open connection and transaction used
                    ' elsewhere.
                    Dim UnimisProd As String = Utility.GetCodeValue(Login.DBAziendaString, "an_prod", DetrazioneRigaInventario.CodiceProdotto, "CODICE", "UM", True, Nothing, "")

                    ' The inventory row quantity is the target.
                    UltimaQuantitaPacco = DetrazioneRigaInventario.Quantita

                    'Cerco cosa è già stato fatto come etichetta
                    CmdSQLTempErogato = "SELECT SUM(QUANTITA) FROM dt_label"
                    ' Same already-printed sum, keyed on the inventory row.
                    CmdSQLTempErogato = CmdSQLTempErogato & " WHERE TIPORIFERIMENTO=" & Request("tiporigariferimento")
                    If ChiaveTestataRiferimento > 0 Then
                        CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVETESTATARIFERIMENTO=" & ChiaveTestataRiferimento
                    End If
                    CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVERIGARIFERIMENTO=" & ChiaveRigoRiferimento
                    CmdSQLTempErogato = CmdSQLTempErogato & " AND TIPOETICHETTA=" & Request("tabattuale")

                    DaEseguire = New Data.Odbc.OdbcCommand(CmdSQLTempErogato, ConnAz, TrnAz)

                    Dim GiaStampato As Decimal = 0
                    Dim TempErogato As Object = DaEseguire.ExecuteScalar

                    If Not TempErogato Is Nothing AndAlso Not TempErogato Is DBNull.Value Then
                        GiaStampato = Decimal.Parse(TempErogato)
                    End If

                    ' Remainder for the inventory row; no labels are added once it reaches 0.
                    Dim DaStampareQta As Decimal = Decimal.Subtract(UltimaQuantitaPacco, GiaStampato)


                    'Inserimento dell'etichetta in coda
                    While DaStampareQta > 0
                        If DaStampareQta > QuantitaPacco Then
                            ' Labels use the row's ChiaveTestataLottoEsistente lot and the
                            ' InventarioEsterno reference type, with header key 0 and no
                            ' third-party code.
                            If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                    DetrazioneRigaInventario.CodiceProdotto, DetrazioneRigaInventario.ChiaveTestataLottoEsistente, _
                                                                    UnimisProd, QuantitaPacco, _
                                                                    PWKernel.FunzioniEtichette.TipoRiferimento.InventarioEsterno, _
                                                                    DetrazioneRigaInventario.Chiave, 0, "", _
                                                                    DataLottoLocale, "") <= 0 Then
                                Throw New Exception("er_InserisciEtichetta")
                            Else
                                DaStampareQta = Decimal.Subtract(DaStampareQta, QuantitaPacco)
                            End If
                        Else
                            If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                    DetrazioneRigaInventario.CodiceProdotto, DetrazioneRigaInventario.ChiaveTestataLottoEsistente, _
                                                                    UnimisProd, DaStampareQta, _
                                                                    PWKernel.FunzioniEtichette.TipoRiferimento.InventarioEsterno, _
                                                                    DetrazioneRigaInventario.Chiave, 0, "", _
                                                                    DataLottoLocale, "") <= 0 Then
                                Throw New Exception("er_InserisciEtichetta")
                            Else
                                DaStampareQta = 0
                            End If
                        End If
                    End While

                ' Warehouse movement between warehouses: one movement record supplies every value.
                Case 8
                    'Varie a magazzino tra magazzini

                    'Recupero il movimento a magazzino
                    Dim MovimentoMagazzino As PWKernel.FunzioniMagazzino.MovimentoMagazzino = FunzioniMagazzino.RecuperaMovimentoMagazzino(ConnAz, TrnAz, ChiaveRigoRiferimento)

                    ' A missing movement aborts the run.
                    If MovimentoMagazzino.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaMovimentoMagazzino")
                    End If

                    ' The month/year text comes from the movement date, in the same yyyyMMdd form
                    ' as the documents.
                    Dim NuovaData As String = Date.ParseExact(MovimentoMagazzino.Data, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("MM/yyyy")

                    ' The movement quantity is the target.
                    UltimaQuantitaPacco = MovimentoMagazzino.Quantita

                    'Cerco cosa è già stato fatto come etichetta
                    CmdSQLTempErogato = "SELECT SUM(QUANTITA) FROM dt_label"
                    ' Same already-printed sum, keyed on the movement.
                    CmdSQLTempErogato = CmdSQLTempErogato & " WHERE TIPORIFERIMENTO=" & Request("tiporigariferimento")
                    If ChiaveTestataRiferimento > 0 Then
                        CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVETESTATARIFERIMENTO=" & ChiaveTestataRiferimento
                    End If
                    CmdSQLTempErogato = CmdSQLTempErogato & " AND CHIAVERIGARIFERIMENTO=" & ChiaveRigoRiferimento
                    CmdSQLTempErogato = CmdSQLTempErogato & " AND TIPOETICHETTA=" & Request("tabattuale")

                    DaEseguire = New Data.Odbc.OdbcCommand(CmdSQLTempErogato, ConnAz, TrnAz)

                    Dim GiaStampato As Decimal = 0
                    Dim TempErogato As Object = DaEseguire.ExecuteScalar

                    If Not TempErogato Is Nothing AndAlso Not TempErogato Is DBNull.Value Then
                        GiaStampato = Decimal.Parse(TempErogato)
                    End If

                    ' Example: movement of 40 with 40 already printed leaves 0, and nothing is
                    ' inserted.
                    Dim DaStampareQta As Decimal = Decimal.Subtract(UltimaQuantitaPacco, GiaStampato)


                    'Inserimento dell'etichetta in coda
                    While DaStampareQta > 0
                        If DaStampareQta > QuantitaPacco Then
                            ' Labels carry the movement's own lot and the VariaMagazzino reference
                            ' type, with header key 0 and no third-party code.
                            If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                    MovimentoMagazzino.Prodotto, MovimentoMagazzino.ChiaveTestataLotto, _
                                                                    MovimentoMagazzino.UnitaMisura, QuantitaPacco, _
                                                                    PWKernel.FunzioniEtichette.TipoRiferimento.VariaMagazzino, _
                                                                    MovimentoMagazzino.Chiave, 0, "", _
                                                                    NuovaData, "") <= 0 Then
                                Throw New Exception("er_InserisciEtichetta")
                            Else
                                DaStampareQta = Decimal.Subtract(DaStampareQta, QuantitaPacco)
                            End If
                        Else
                            If FunzioniEtichette.InserisciEtichetta(ConnAz, TrnAz, TipoEtichetta, _
                                                                    MovimentoMagazzino.Prodotto, MovimentoMagazzino.ChiaveTestataLotto, _
                                                                    MovimentoMagazzino.UnitaMisura, DaStampareQta, _
                                                                    PWKernel.FunzioniEtichette.TipoRiferimento.VariaMagazzino, _
                                                                    MovimentoMagazzino.Chiave, 0, "", _
                                                                    NuovaData, "") <= 0 Then
                                Throw New Exception("er_InserisciEtichetta")
                            Else
                                DaStampareQta = 0
                            End If
                        End If
                    End While

            End Select

            ' Reached only when every step of the chosen branch succeeded. All labels inserted in
            ' this call become permanent here.
            TrnAz.Commit()
            ConnAz.Close()
        Catch ex As Exception
            ' Rolls back only when a transaction was begun, undoing every insert made in this
            ' call.
            If Not TrnAz Is Nothing Then
                TrnAz.Rollback()
            End If
            ' The exception is logged with the current user and not rethrown, so the caller gets
            ' no error signal.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection when the Try block left it open, as happens after an
            ' exception.
            If ConnAz.State <> ConnectionState.Closed Then
                ConnAz.Close()
            End If
        End Try
    End Sub
#End Region

#End Region

#End Region

End Class
