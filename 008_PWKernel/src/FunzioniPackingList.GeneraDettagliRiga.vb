' Builds packing-list content inside an ODBC connection and transaction. It copies header notes
' from linked preparation and sales DDT records, plus the item's own notes, and splits each
' packing-list row into one detail per package number with net and gross weights. It also passes
' counter and job requests through to FunzioniPegasoWeb. Each public overload without a connection
' opens one, starts a transaction, calls the worker that takes the connection, and commits only
' when that worker returns True. Workers log any exception and return False instead of throwing,
' so each caller checks the Boolean and throws an "er_" code, and that throw leads to the
' rollback.
Imports System.Data.Odbc
Partial Public Class FunzioniPackingList

    ''' <summary>
    ''' Runs in three phases sharing EscludiNote: preparation notes, then DDT notes, then the item's
    ''' own notes. The origin keys already inserted by one phase are skipped by the later ones, so a
    ''' note reached through several sources lands on the packing list once. It never commits or
    ''' rolls back; on failure it logs and returns False, leaving the caller's transaction to
    ''' decide.
    ''' </summary>
    Public Function InserisciNoteTestataDaElemento(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ChiavePkList As Integer, Elemento As String, Optional StrChiaviDDTVen As String = "", Optional StrChiaviAllVen As String = "") As Boolean
        Try
            Dim qS As String = ""
            Dim Comando As OdbcCommand = Nothing
            Dim Lettore As OdbcDataReader = Nothing
            Dim IfAggiungere As Boolean
            Dim Testo As String
            ' Comma-separated list of origin note keys already inserted; while a reader loop runs
            ' it always ends with a comma, and it is trimmed between phases.
            Dim EscludiNote As String = ""
            'Non includo le note che sono collegate all'elemento e che devo riportare sul packing list
            If StrChiaviAllVen <> "" Then
                ' The key list is spliced as text into IN (...) instead of being bound as a
                ' parameter, so only digits, commas, whitespace and hyphens are let through;
                ' anything else aborts the whole method with False.
                If Not System.Text.RegularExpressions.Regex.IsMatch(StrChiaviAllVen, "^[0-9,\s-]+$") Then Throw New Exception("er_ChiaviAllestimentoNonValide")
                ' DISTINCT covers all six columns, so the same origin note on two preparations
                ' still comes back as two rows (CHIAVEALLESTIMENTO differs); the KNOTAORIGINE
                ' check in the loop is what drops the second one.
                qS = "SELECT DISTINCT KNOTAORIGINE,NOTA,POSIZIONE,TIPONOTA,RIPORTAPKLIST,CHIAVEALLESTIMENTO " &
                     "FROM dt_allven_head_note WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                ' Only notes flagged for the packing list and with an empty or null STATO are
                ' read, in preparation-key order, which fixes the order in which notes are
                ' inserted.
                qS &= " AND CHIAVEALLESTIMENTO IN (" & StrChiaviAllVen & ") AND RIPORTAPKLIST=1"
                qS &= " ORDER BY CHIAVEALLESTIMENTO ASC "

                ' When a transaction is given, the command must be enlisted in it, because ADO.NET
                ' refuses to run a command on a connection that has a pending local transaction
                ' unless the command carries it.
                If DBDataTran Is Nothing Then
                    Comando = New OdbcCommand(qS, DBData)
                Else
                    Comando = New OdbcCommand(qS, DBData, DBDataTran)
                End If
                ' The single ? placeholder is positional under ODBC; the parameter name is not
                ' matched, only its order.
                Comando.Parameters.AddWithValue("@DITTA", Login.Azienda)
                Lettore = Comando.ExecuteReader
                While Lettore.Read
                    IfAggiungere = False
                    If CBool(Lettore.Item("RIPORTAPKLIST")) Then IfAggiungere = True
                    If IfAggiungere Then
                        ' The note text is passed through Utility.ValidateString with the
                        ' ValidaTestoFatture match type before it is stored.
                        Testo = Utility.ValidateString(Lettore.Item("NOTA") & "", TelnoVan.TelnoVan.MatchType.ValidaTestoFatture)
                        ' The insert runs only for keys not yet in the exclusion list below, so
                        ' each key is inserted once. A note with no origin key (0) is a note of its
                        ' own and is always inserted.
                        ' The list is wrapped in commas before the search so that key 12 does not
                        ' match inside 112. For example ",5,112," does not contain ",12,".
                        If CInt(Lettore.Item("KNOTAORIGINE")) = 0 OrElse Not ("," & EscludiNote).ToString.Contains("," & Lettore.Item("KNOTAORIGINE") & ",") Then
                            ' The origin key is stored with the inserted note; any insert failure
                            ' throws, so no partial note set is reported as success.
                            If InserisciNotaTestataPackingList(DBData, DBDataTran, ChiavePkList, Testo, CInt(Lettore.Item("KNOTAORIGINE")), False) = False Then Throw New Exception("er_InserisciNotaTestataPackingList")
                            ' Keys are appended with a trailing comma, e.g. after keys 5 and 112
                            ' the list is "5,112,". A zero origin key is also appended as "0,",
                            ' but that never blocks later zero-key notes because the zero test
                            ' comes first.
                            EscludiNote &= Lettore.Item("KNOTAORIGINE") & ","  'Aggiungo le note che ho trovato in questi DDT alla lista delle note da non includere
                        End If
                    End If
                End While
                ' The reader is closed and the command disposed before the next command runs on
                ' the same connection.
                Lettore.Close()
                Comando.Dispose()
            End If
            ' Drops the trailing comma so the list can go into a NOT IN clause, e.g. "5,112,"
            ' becomes "5,112".
            If EscludiNote.Length > 0 AndAlso EscludiNote.EndsWith(",") Then EscludiNote = EscludiNote.TrimEnd({","c})

            ' DDT notes follow the same rules as preparation notes, and origin keys already
            ' inserted from preparations are skipped here too.
            If StrChiaviDDTVen <> "" Then
                ' Same character check as for the preparation keys, since this list is also
                ' spliced into the SQL text.
                If Not System.Text.RegularExpressions.Regex.IsMatch(StrChiaviDDTVen, "^[0-9,\s-]+$") Then Throw New Exception("er_ChiaviDDTNonValide")
                qS = "SELECT DISTINCT KNOTAORIGINE,NOTA,POSIZIONE,TIPONOTA,RIPORTAPKLIST,CHIAVEDDT " &
                     "FROM dt_ddtven_head_note WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
                qS &= " AND CHIAVEDDT IN (" & StrChiaviDDTVen & ") AND RIPORTAPKLIST=1"
                qS &= " ORDER BY CHIAVEDDT ASC "
                If DBDataTran Is Nothing Then
                    Comando = New OdbcCommand(qS, DBData)
                Else
                    Comando = New OdbcCommand(qS, DBData, DBDataTran)
                End If
                Comando.Parameters.AddWithValue("@DITTA", Login.Azienda)
                Lettore = Comando.ExecuteReader
                While Lettore.Read
                    IfAggiungere = False
                    If CBool(Lettore.Item("RIPORTAPKLIST")) Then IfAggiungere = True
                    If IfAggiungere Then
                        Testo = Utility.ValidateString(Lettore.Item("NOTA") & "", TelnoVan.TelnoVan.MatchType.ValidaTestoFatture)
                        ' The list was trimmed just before, so commas are added on both sides:
                        ' "5,112" is searched as ",5,112," and key 12 still does not match inside
                        ' 112.
                        If CInt(Lettore.Item("KNOTAORIGINE")) = 0 OrElse Not ("," & EscludiNote & ",").ToString.Contains("," & Lettore.Item("KNOTAORIGINE") & ",") Then
                            If InserisciNotaTestataPackingList(DBData, DBDataTran, ChiavePkList, Testo, CInt(Lettore.Item("KNOTAORIGINE")), False) = False Then Throw New Exception("er_InserisciNotaTestataPackingList")
                            ' Restores the comma removed by the trim before appending, e.g.
                            ' "5,112" then key 7 gives "5,112,7,".
                            If EscludiNote <> "" AndAlso Not EscludiNote.EndsWith(",") Then EscludiNote &= ","
                            EscludiNote &= Lettore.Item("KNOTAORIGINE") & ","  'Aggiungo le note che ho trovato in questi DDT alla lista delle note da non includere
                        End If
                    End If
                End While
                Lettore.Close()
                Comando.Dispose()
            End If
            ' Trimmed again so the list is valid inside the NOT IN clause built below.
            If EscludiNote.Length > 0 AndAlso EscludiNote.EndsWith(",") Then EscludiNote = EscludiNote.TrimEnd({","c})

            'Devo estrarre i note collegate all'elemento 
            Dim ColWhere As New Specialized.StringCollection
            ' Item notes whose own key equals an origin key already inserted are left out. The
            ' clause is added only when the list is non-empty, because "NOT IN ()" would be
            ' invalid SQL.
            If EscludiNote <> "" Then
                ColWhere.Add("CHIAVE NOT IN (" & EscludiNote & ")")
            End If
            Dim Elementi As New FunzioniElementi(Login)
            ' Only item notes whose ARGOMENTONOTA is empty or 'SO' are fetched.
            ColWhere.Add("ARGOMENTONOTA IN ('','SO')")
            ' All item notes matching the two filters are returned as FunzioniCommenti.Nota
            ' objects in TextBox mode.
            Dim ColNote As ArrayList = Elementi.RecuperaNote(DBData, DBDataTran, Elemento, FunzioniCommenti.NoteDaRecuperare.Tutte, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, ColWhere)
            If ColNote.Count > 0 Then
                For Each NotaEvidenzaEstratta As FunzioniCommenti.Nota In ColNote
                    Dim TipoNota As FunzioniCommenti.TipoNota = FunzioniCommenti.TipoNota.RiportataDaElemento
                    ' TIPONOTA from the note's CampiCodice decides the type; anything other than
                    ' Commerciale stays RiportataDaElemento.
                    If NotaEvidenzaEstratta.CampiCodice.Item("TIPONOTA") = FunzioniCommenti.TipoNota.Commerciale Then TipoNota = FunzioniCommenti.TipoNota.Commerciale
                    ' AndAlso binds tighter than OrElse, so a note is inserted if it is
                    ' commercial, or if TIPIDOCUMENTO is non-blank and contains "PACKINGLIST". The
                    ' IndexOf search is case-sensitive, e.g. "DDT,PACKINGLIST" qualifies but
                    ' "packinglist" does not.
                    If TipoNota = FunzioniCommenti.TipoNota.Commerciale OrElse (NotaEvidenzaEstratta.CampiCodice.Item("TIPIDOCUMENTO") & "").trim <> "" AndAlso NotaEvidenzaEstratta.CampiCodice.Item("TIPIDOCUMENTO").ToString.IndexOf("PACKINGLIST") <> -1 Then
                        'Inserisco le note commerciali e quelle che devono essere riportate nel packinglist 
                        If Not InserisciNotaTestataPackingList(DBData, DBDataTran, ChiavePkList, NotaEvidenzaEstratta.pa, CInt(NotaEvidenzaEstratta.Chiave), False) Then Throw New Exception("er_InserisciNotaTestataPackingList")
                    End If
                Next
            End If

            ' Reached only when every insert in all three phases succeeded.
            Return True
        Catch ex As Exception
            ' The exception is logged with the current user; the transaction is left untouched for
            ' the caller.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Regenerates the details of every row of one packing list in a single transaction. Rows are
    ''' processed with header updating turned off, and the header is updated once at the end, so one
    ''' failing row rolls back every row already done.
    ''' </summary>
    Public Function GeneraDettagliRigaPackingListDaChiaveTestata(ChiaveTestata As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim Elaborazioneok As Boolean = False
            ' Rows are fetched inside the same transaction, so they reflect any uncommitted
            ' changes made earlier on it.
            Dim ColRighe As ArrayList = RecuperaRighePackingList(DBData, DBDataTran, ChiaveTestata, "")
            For Each Riga As FunzioniPackingList.RigaPackingList In ColRighe
                ' The failing row's key is added to the error code so the log shows which row
                ' stopped the batch.
                If GeneraDettagliRigaPackingList(DBData, DBDataTran, Riga, False) = False Then Throw New Exception("er_GeneraDettagliRigaPackingList_" & Riga.Chiave)
            Next

            ' Header totals are recalculated only after all rows have new details.
            If AggiornaTestataPackingList(DBData, DBDataTran, ChiaveTestata) = False Then Throw New Exception("er_AggiornaTestataPackingList")
            ' Commit happens only after every row and the header succeeded.
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is Nothing if Open or BeginTransaction failed, so rollback is attempted
            ' only when a transaction exists; the Finally block then closes the connection.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


    ''' <summary>
    ''' Regenerates the details of one row in its own transaction, passing True so the row update
    ''' also updates the packing-list header.
    ''' </summary>
    Public Function GeneraDettagliRigaPackingList(ChiaveRiga As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim Riga As RigaPackingList = RecuperaRigaPackingList(DBData, DBDataTran, ChiaveRiga)
            ' A key of zero or less means the row was not found, and the method stops before any
            ' delete.
            If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaPackingList")
            If GeneraDettagliRigaPackingList(DBData, DBDataTran, Riga, True) = False Then Throw New Exception("er_GeneraDettagliRigaPackingList")

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


    ''' <summary>
    ''' Replaces a row's details: existing details are deleted first, then one detail is inserted
    ''' for each package number from NumImballoDa to NumImballoA inclusive. Standard product rows
    ''' compute weights from product master data and packaging; other rows share the row's weights
    ''' out in proportion to quantity. The row is updated last.
    ''' </summary>
    Private Function GeneraDettagliRigaPackingList(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Riga As RigaPackingList, IfAggiornaTestataPackingList As Boolean) As Boolean
        Try
            ' Deleting first makes a rerun replace the details instead of adding a second set.
            Dim ColDettagliVecchi As List(Of DettaglioRigaPackingList) = RecuperaDettagliRigaPackingList(DBdata, DBdataTran, Riga.Chiave)
            For Each DettVecchio As DettaglioRigaPackingList In ColDettagliVecchi
                If EliminaDettaglioRigaPackingList(DBdata, DBdataTran, DettVecchio.Chiave, False, False) = False Then Throw New Exception("er_EliminaDettaglioRigaPackingList")
            Next
            ' Standard rows have a product code that is looked up in product master data; a
            ' missing product stops generation.
            If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Standard Then
                Dim Prod As New FunzioniProdotti(Login)
                Dim Prodotto As FunzioniProdotti.Prodotto
                Prodotto = Prod.PrelevaProdotto(DBdata, DBdataTran, Riga.CodiceProdotto, False, False)
                If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                ' Per-unit net weight of the product, converted by Utility.ConversionePesoProdotti
                ' from the product's weight unit.
                Dim ConversionePesoUnitario As Decimal = Utility.ConversionePesoProdotti(Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                ' Running remainders: quantity, net and gross weight are each reduced package by
                ' package, so the packages never add up to more than the row totals.
                Dim QuantitaTotale As Decimal = Riga.QuantitaAssociata
                Dim PesoNettoTotale As Decimal = Riga.PesoNetto
                Dim PesoLordoTotale As Decimal = Riga.PesoLordo
                ' Fills packages in order up to capacity, e.g. quantity 25, capacity 10 and
                ' packages 1..3 give 10, 10 and 5. Packages past the point where the quantity runs
                ' out get 0.
                For n As Integer = Riga.NumImballoDa To Riga.NumImballoA
                    Dim QuantitaProdottoPerCollo As Decimal = 0
                    If QuantitaTotale > Riga.CapacitaImballo Then
                        QuantitaProdottoPerCollo = Riga.CapacitaImballo
                    Else
                        QuantitaProdottoPerCollo = QuantitaTotale
                    End If
                    QuantitaTotale -= QuantitaProdottoPerCollo
                    ' Net weight is unit weight times quantity, capped at what remains, e.g. 0.5
                    ' kg x 10 = 5 kg, but only 3 kg if that is all that is left; the last package
                    ' absorbs any difference.
                    Dim PesoProdottoPerCollo As Decimal = (ConversionePesoUnitario * QuantitaProdottoPerCollo)
                    If PesoProdottoPerCollo > PesoNettoTotale Then PesoProdottoPerCollo = PesoNettoTotale
                    PesoNettoTotale -= PesoProdottoPerCollo
                    ' Gross weight starts from the package's net weight; packaging weight is added
                    ' below.
                    Dim PesoLordoPerCollo As Decimal = PesoProdottoPerCollo
                    'PWB-	PESO LORDO=PESONETTO PEZZO+(TARA GRUPPO * NUM PEZZI GRUPPO) + peso netto imballi interni (calcolati a gruppo) senza aggiungere l'imballo cliente
                    Dim NumeroPezziDaUsareCalcolo As Integer = 1
                    ' Packaging weight comes from the first source present: packaging on the DDT
                    ' row, then on the preparation row, then a packaging group from master data.
                    ' With none, gross equals net.
                    If Riga.ChiaveImballo > 0 AndAlso Riga.ChiaveRigaDDT > 0 Then
                        Dim Ven As New FunzioniDDTVendita(Login)
                        Dim Componente As New FunzioniDDTVendita.ImballoRigaDDT
                        Dim ColComponentiImballo As ArrayList = Ven.RecuperaListaComponentiImballoRigaDDT(DBdata, DBdataTran, Riga.ChiaveImballo)
                        ' The component with a blank code is the group's head record; its capacity
                        ' identifies the outer packaging, and without it generation stops.
                        For Each ComponenteIndex As FunzioniDDTVendita.ImballoRigaDDT In ColComponentiImballo
                            If (ComponenteIndex.CodiceComponente & "").Trim = "" Then
                                Componente = ComponenteIndex
                                Exit For
                            End If
                        Next
                        If Componente.Chiave <= 0 Then Throw New Exception("er_ComponenteGruppoImb")
                        For Each ComponenteIndex As FunzioniDDTVendita.ImballoRigaDDT In ColComponentiImballo
                            'Devo calcolare il peso lordo rispetto al singolo ProdottoDB
                            'Devo anche vedere se incide sull'imballaggio questo composto
                            If (ComponenteIndex.CodiceComponente & "").Trim <> "" Then
                                Dim ProdottoImballo As FunzioniProdotti.Prodotto = Prod.PrelevaProdotto(DBdata, DBdataTran, ComponenteIndex.CodiceComponente, False, False)
                                If (ProdottoImballo.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                                Dim ConversionePesoUnitarioImballo As Decimal = Utility.ConversionePesoProdotti(DBdata, DBdataTran, ProdottoImballo.UnitaMisuraPeso, ProdottoImballo.Peso)
                                ' How many of this packaging a package needs, e.g. 10 pieces with
                                ' component capacity 4 gives 2.5.
                                Dim NumeroImballiPerCollo As Decimal = (QuantitaProdottoPerCollo / ComponenteIndex.CapacitaImballo)
                                ' Rounds up to the rounding multiple, e.g. 2.5 with multiple 1
                                ' gives Truncate(2.5)x1+1 = 3, while an exact 2 stays 2. With no
                                ' multiple, a fractional count is kept.
                                If ComponenteIndex.MultiploArrotondamento > 0 Then
                                    If (NumeroImballiPerCollo Mod ComponenteIndex.MultiploArrotondamento) > 0 Then
                                        NumeroImballiPerCollo = (Math.Truncate(NumeroImballiPerCollo / ComponenteIndex.MultiploArrotondamento) * ComponenteIndex.MultiploArrotondamento) + ComponenteIndex.MultiploArrotondamento
                                    Else
                                        NumeroImballiPerCollo = (Math.Truncate(NumeroImballiPerCollo / ComponenteIndex.MultiploArrotondamento) * ComponenteIndex.MultiploArrotondamento)
                                    End If
                                End If
                                ' An external component whose capacity equals the head's counts as
                                ' exactly one per package instead of the computed number.
                                If Componente.CapacitaImballo = ComponenteIndex.CapacitaImballo AndAlso ComponenteIndex.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno Then NumeroImballiPerCollo = NumeroPezziDaUsareCalcolo
                                ' Weight of this packaging component added to the package's gross
                                ' weight.
                                PesoLordoPerCollo += (NumeroImballiPerCollo * ConversionePesoUnitarioImballo)
                            End If
                        Next
                    ElseIf Riga.ChiaveImballo > 0 AndAlso Riga.ChiaveRigaAllestimento > 0 Then
                        Dim Allest As New FunzioniAllestimentiVendita(Login)
                        Dim Componente As New FunzioniAllestimentiVendita.ImballoRigaAllestimento
                        Dim ColComponentiImballo As ArrayList = Allest.RecuperaListaComponentiImballoRigaAllestimento(DBdata, DBdataTran, Riga.ChiaveImballo)
                        For Each ComponenteIndex As FunzioniAllestimentiVendita.ImballoRigaAllestimento In ColComponentiImballo
                            If (ComponenteIndex.CodiceComponente & "").Trim = "" Then
                                Componente = ComponenteIndex
                                Exit For
                            End If
                        Next
                        If Componente.Chiave <= 0 Then Throw New Exception("er_ComponenteGruppoImb")
                        For Each ComponenteIndex As FunzioniAllestimentiVendita.ImballoRigaAllestimento In ColComponentiImballo
                            'Devo calcolare il peso lordo rispetto al singolo ProdottoDB
                            'Devo anche vedere se incide sull'imballaggio questo composto
                            If (ComponenteIndex.CodiceComponente & "").Trim <> "" Then
                                Dim ProdottoImballo As FunzioniProdotti.Prodotto = Prod.PrelevaProdotto(DBdata, DBdataTran, ComponenteIndex.CodiceComponente, False, False)
                                If (ProdottoImballo.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                                Dim ConversionePesoUnitarioImballo As Decimal = Utility.ConversionePesoProdotti(DBdata, DBdataTran, ProdottoImballo.UnitaMisuraPeso, ProdottoImballo.Peso)
                                Dim NumeroImballiPerCollo As Decimal = (QuantitaProdottoPerCollo / ComponenteIndex.CapacitaImballo)
                                If ComponenteIndex.MultiploArrotondamento > 0 Then
                                    If (NumeroImballiPerCollo Mod ComponenteIndex.MultiploArrotondamento) > 0 Then
                                        NumeroImballiPerCollo = (Math.Truncate(NumeroImballiPerCollo / ComponenteIndex.MultiploArrotondamento) * ComponenteIndex.MultiploArrotondamento) + ComponenteIndex.MultiploArrotondamento
                                    Else
                                        NumeroImballiPerCollo = (Math.Truncate(NumeroImballiPerCollo / ComponenteIndex.MultiploArrotondamento) * ComponenteIndex.MultiploArrotondamento)
                                    End If
                                End If
                                If Componente.CapacitaImballo = ComponenteIndex.CapacitaImballo AndAlso ComponenteIndex.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno Then NumeroImballiPerCollo = NumeroPezziDaUsareCalcolo
                                PesoLordoPerCollo += (NumeroImballiPerCollo * ConversionePesoUnitarioImballo)
                            End If
                        Next

                    ElseIf (Riga.GruppoImballo & "").Trim <> "" Then
                        Dim Ana As New FunzioniAnagrafiche(Login)
                        ' A blank group code in the result means the group was not found, which
                        ' stops generation.
                        Dim GruppoImb As FunzioniAnagrafiche.GruppoImballi = Ana.RecuperaGruppoImballi(DBdata, DBdataTran, Riga.GruppoImballo)
                        If (GruppoImb.Codice & "").Trim = "" Then Throw New Exception("er_ComponenteGruppoImb")
                        Dim ColCompGruppo As ArrayList = Ana.RecuperaListaComponentiGruppoImballi(DBdata, DBdataTran, Riga.GruppoImballo)
                        For Each ComponenteGruppo As FunzioniAnagrafiche.ComponenteGruppoImballi In ColCompGruppo
                            'Devo calcolare il peso lordo rispetto al singolo ProdottoDB
                            'Devo anche vedere se incide sull'imballaggio questo composto
                            If (ComponenteGruppo.Componente & "").Trim <> "" Then
                                Dim ProdottoImballo As FunzioniProdotti.Prodotto = Prod.PrelevaProdotto(DBdata, DBdataTran, ComponenteGruppo.Componente, False, False)
                                If (ProdottoImballo.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                                Dim ConversionePesoUnitarioImballo As Decimal = Utility.ConversionePesoProdotti(DBdata, DBdataTran, ProdottoImballo.UnitaMisuraPeso, ProdottoImballo.Peso)
                                ' Same count and rounding as above, using the group component's
                                ' CapacitaComponente.
                                Dim NumeroImballiPerCollo As Decimal = (QuantitaProdottoPerCollo / ComponenteGruppo.CapacitaComponente)
                                If ComponenteGruppo.MultiploArrotondamento > 0 Then
                                    If (NumeroImballiPerCollo Mod ComponenteGruppo.MultiploArrotondamento) > 0 Then
                                        NumeroImballiPerCollo = (Math.Truncate(NumeroImballiPerCollo / ComponenteGruppo.MultiploArrotondamento) * ComponenteGruppo.MultiploArrotondamento) + ComponenteGruppo.MultiploArrotondamento
                                    Else
                                        NumeroImballiPerCollo = (Math.Truncate(NumeroImballiPerCollo / ComponenteGruppo.MultiploArrotondamento) * ComponenteGruppo.MultiploArrotondamento)
                                    End If
                                End If
                                If GruppoImb.Capacita = ComponenteGruppo.CapacitaComponente AndAlso ComponenteGruppo.TipoComponente = FunzioniAnagrafiche.TipoComponenteGruppoImballi.Esterno Then NumeroImballiPerCollo = NumeroPezziDaUsareCalcolo
                                PesoLordoPerCollo += (NumeroImballiPerCollo * ConversionePesoUnitarioImballo)
                            End If
                        Next
                    End If
                    ' Gross weight is capped at the remaining gross total, in the same way as net
                    ' weight.
                    If PesoLordoPerCollo > PesoLordoTotale Then PesoLordoPerCollo = PesoLordoTotale
                    PesoLordoTotale -= PesoLordoPerCollo
                    ' A detail is inserted for package number n; a returned key of zero or less
                    ' means the insert failed.
                    Dim ChiaveNuovoDettaglio As Integer = InserisciDettaglioRigaPackingList(DBdata, DBdataTran, Riga.Chiave, Riga.ChiavePackingList, Riga.CodiceProdotto, Riga.ComponenteImballo, n, QuantitaProdottoPerCollo, Riga.UMPeso, PesoProdottoPerCollo, PesoLordoPerCollo, False, False)
                    If ChiaveNuovoDettaglio <= 0 Then Throw New Exception("er_InserisciDettaglioRigaPackingList")
                Next
            Else
                ' Rows that are not standard have no product master data, so weights come from the
                ' row itself.
                Dim QuantitaTotale As Decimal = Riga.QuantitaAssociata
                For n As Integer = Riga.NumImballoDa To Riga.NumImballoA
                    Dim QuantitaProdottoPerCollo As Decimal = 0
                    If QuantitaTotale > Riga.CapacitaImballo Then
                        QuantitaProdottoPerCollo = Riga.CapacitaImballo
                    Else
                        QuantitaProdottoPerCollo = QuantitaTotale
                    End If
                    QuantitaTotale -= QuantitaProdottoPerCollo
                    ' Weights are shared in proportion to quantity, e.g. net 12 over 24 pieces
                    ' gives 5 for a package of 10; no cap or rounding is applied.
                    Dim PesoProdottoPerCollo As Decimal = ((Riga.PesoNetto / Riga.QuantitaAssociata) * QuantitaProdottoPerCollo)
                    Dim PesoLordoPerCollo As Decimal = ((Riga.PesoLordo / Riga.QuantitaAssociata) * QuantitaProdottoPerCollo)
                    ' The description is stored in place of a product code for these rows.
                    Dim ChiaveNuovoDettaglio As Integer = InserisciDettaglioRigaPackingList(DBdata, DBdataTran, Riga.Chiave, Riga.ChiavePackingList, Riga.DescrizioneProdotto, Riga.ComponenteImballo, n, QuantitaProdottoPerCollo, Riga.UMPeso, PesoProdottoPerCollo, PesoLordoPerCollo, False, False)
                    If ChiaveNuovoDettaglio <= 0 Then Throw New Exception("er_InserisciDettaglioRigaPackingList")
                Next
            End If
            ' The row is updated after its details exist, and the header is updated too when the
            ' flag is True.
            If AggiornaRigaPackingList(DBdata, DBdataTran, Riga.Chiave, IfAggiornaTestataPackingList) = False Then Throw New Exception("er_AggiornaRigaPackingList")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Delegates counter setting to FunzioniPegasoWeb.SettaContatoreNumeroDoc within the caller's
    ''' transaction, turning its failure into a logged False.
    ''' </summary>
    Public Function SettaContatoreNumeroPackingList(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, NumeroPackingList As String, AnnoContatore As Integer, listConfNumDoc As ArrayList) As Boolean
        Try
            Dim Elab As New FunzioniPegasoWeb(Login)
            If Elab.SettaContatoreNumeroDoc(DBdata, DBdataTran, NumeroPackingList, AnnoContatore, listConfNumDoc) = False Then Throw New Exception("er_SettaContatoreNumeroDoc")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own transaction and commits when the worker returns True, or rolls back when it
    ''' returns False, so a failed unlock changes nothing.
    ''' </summary>
    Public Function SbloccaContatore(SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The default session value is the literal text "SessionID" when none is passed.
            Dim Elaborazioneok As Boolean = SbloccaContatore(DBData, DBDataTran, SbloccaInteroLogin, SessionID)
            If Elaborazioneok Then
                DBDataTran.Commit()
            Else
                DBDataTran.Rollback()
            End If
            DBData.Close()
            Return Elaborazioneok
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes the call through to FunzioniPegasoWeb.SbloccaContatore with an empty final argument,
    ''' logging and returning False on failure.
    ''' </summary>
    Public Function SbloccaContatore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Try
            Dim Elab As New FunzioniPegasoWeb(Login)
            Dim Risultato As Boolean = Elab.SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, SessionID, "")
            If Risultato = False Then Throw New Exception("er_SbloccaContatore")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lancia il sistema che aggiorna una base dati secondaria del wizard 
    ''' il sistema GIT_ExportPackingList disponibile su targhet git 
    ''' </summary>
    ''' <returns>La chiave del job attivato oppure -1 se non si è riusciti a caricare un job </returns>
    Public Function GeneraCSVScarpeScarpe(ChiavePackingList As Integer, ByRef Indirizzo As String) As Integer
        'Inserisco il job in coda che poi verrà spedito dal motore di api 
        'vedi avvio del batch BatchFornitoriOnline.Launch
        Try

            Dim Elab As New FunzioniPegasoWeb(Login)
            ' The job info is the packing-list key, a hyphen, then the address, e.g. key 42 gives
            ' "42-" followed by Indirizzo; Indirizzo is only read here.
            Dim sinfo As String = ChiavePackingList & "-"
            sinfo &= Indirizzo 'l'indirizzo web a cui caricare 
            ' Queues a system-type job tagged with the current company, user, time and session; a
            ' negative result is treated as failure.
            Dim Risultato As Integer = Elab.LanciaJob(0,
                                                       "GIT_ExportPackingList",
                                                       FunzioniPegasoWeb.jobsType.system, Login.Azienda, Login.Utente, Date.Now, Login.SessionID,
                                                       sinfo, "", "", "", True, 0D, 0D)
            If Risultato < 0 Then Throw New Exception("er_LanciaJob")
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


End Class
