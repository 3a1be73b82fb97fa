' Rebuilds the rows of the "dt_legami" link table for the sales cycle. Each method does this
' inside one ODBC transaction opened on the passed connection, so the connection must already be
' open. The offer method starts from an offer. It gathers the orders built from its rows, the DDT,
' invoice, proforma and allestimento documents of those orders, and the offer's revisions and
' same-project offers. It then clears the offer's Figlio links and inserts one link per gathered
' key. The order method starts from an order. It gathers parent offers, commesse and program
' parent orders from its rows, clears its Padre links, then relinks them and its complaints. A
' failed step throws, and the Catch logs it, rolls back and returns False.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniLegami

    ''' <summary>
    ''' Returns True only after the commit. It works in two phases: first every related key is
    ''' collected into a de-duplicated list per document kind, then the old links are deleted and
    ''' new ones inserted, all within the same transaction.
    ''' </summary>
    Public Function RicalcolaLegamiCicloAtt_OffVen_Forward(ByRef DBData As OdbcConnection, ByVal ChiaveOfferta As Integer) As Boolean

        Dim Transazione As OdbcTransaction = Nothing
        Dim FunzVen As FunzioniOrdiniVendita
        Dim FunzDDT As FunzioniDDTVendita
        Dim FunzFat As FunzioniFattureVendita
        Dim FunzFatPro As FunzioniFattureProforma
        Dim FunzAll As FunzioniAllestimentiVendita
        Dim FunzOff As FunzioniOfferteVendita

        Dim Ordini As ArrayList
        Dim DDT As ArrayList
        Dim Fatture As ArrayList
        Dim Proforme As ArrayList
        Dim Allestimenti As ArrayList
        Dim Preventivi As ArrayList

        Dim ChiaviRevisioni As List(Of Integer)

        Try

            Transazione = DBData.BeginTransaction

            FunzVen = New FunzioniOrdiniVendita(Login)
            FunzDDT = New FunzioniDDTVendita(Login)
            FunzFat = New FunzioniFattureVendita(Login)
            FunzFatPro = New FunzioniFattureProforma(Login)
            FunzAll = New FunzioniAllestimentiVendita(Login)
            FunzOff = New FunzioniOfferteVendita(Login)

            Ordini = New ArrayList
            DDT = New ArrayList
            Fatture = New ArrayList
            Proforme = New ArrayList
            Allestimenti = New ArrayList
            Preventivi = New ArrayList
            ChiaviRevisioni = New List(Of Integer)

            ' DBData and Transazione are not passed to this lookup. Only a Nothing result is an
            ' error; an empty list simply leaves Ordini empty, and the offer then gets only
            ' proforma and revision links.
            Dim RigheOrdine As ArrayList = FunzVen.RecuperaRigheOrdineVenditaDaChiaveOfferta(ChiaveOfferta)
            If RigheOrdine Is Nothing Then
                Throw New Exception("er_RecuperaRigheOrdineVenditaDaChiaveOfferta_" & ChiaveOfferta)
            End If

            For Each Riga As FunzioniOrdiniVendita.RigaOrdine In RigheOrdine

                ' A zero order key is skipped, and Contains keeps one entry per order. For
                ' example, rows with ChiaveOrdine 5, 5, 0 and 7 give Ordini = {5, 7}.
                If Riga.ChiaveOrdine <> 0 AndAlso Not Ordini.Contains(Riga.ChiaveOrdine) Then Ordini.Add(Riga.ChiaveOrdine)

            Next

            Dim RigheDDT As New ArrayList
            Dim RigheFatture As New ArrayList
            Dim RigheFatturePro As New ArrayList
            Dim RigheAllestimento As New ArrayList

            ' Rows of all four document kinds are accumulated across every order. If a lookup
            ' returns Nothing, ArrayList.AddRange throws ArgumentNullException, which reaches the
            ' Catch and rolls back.
            For Each ChiaveOrdine In Ordini

                RigheDDT.AddRange(FunzDDT.RecuperaRigheDDTVenditaDaChiaveOrdine(DBData, Transazione, ChiaveOrdine))
                RigheFatture.AddRange(FunzFat.RecuperaRigheFatturaVenditaDaChiaveOrdine(DBData, Transazione, ChiaveOrdine))
                RigheFatturePro.AddRange(FunzFatPro.RecuperaRigheFatturaProformaDaChiaveOrdine(DBData, Transazione, ChiaveOrdine))
                RigheAllestimento.AddRange(FunzAll.RecuperaRigheAllestimentoVenditaDaChiaveOrdine(DBData, Transazione, ChiaveOrdine))


            Next

            ' Proforma rows tied directly to the offer are added as well, so a proforma can be
            ' linked without any order; a proforma found both ways is collapsed by the loop below.
            RigheFatturePro.AddRange(FunzFatPro.RecuperaRigheFatturaProformaDaChiaveOfferta(DBData, Transazione, ChiaveOfferta))

            If RigheDDT Is Nothing Then
                Throw New Exception("er_RecuperaRigheAllestimentoVenditaDaChiaveOrdine_Offerta_" & ChiaveOfferta)
            End If

            ' Each list below keeps one key per distinct document, however many of its rows were
            ' returned.
            For Each Riga1 As FunzioniDDTVendita.RigaDDT In RigheDDT
                If Not DDT.Contains(Riga1.ChiaveDDT) Then DDT.Add(Riga1.ChiaveDDT)
            Next

            If RigheFatture Is Nothing Then
                Throw New Exception("er_RecuperaRigheAllestimentoVenditaDaChiaveOrdine_Offerta_" & ChiaveOfferta)
            End If
            For Each Riga1 As FunzioniFattureVendita.RigaFattura In RigheFatture
                If Not Fatture.Contains(Riga1.ChiaveFattura) Then Fatture.Add(Riga1.ChiaveFattura)
            Next

            If RigheFatturePro Is Nothing Then
                Throw New Exception("er_RecuperaRigheAllestimentoVenditaDaChiaveOrdine_Offerta_" & ChiaveOfferta)
            End If
            For Each Riga1 As FunzioniFattureProforma.RigaFatturaProforma In RigheFatturePro
                If Not Proforme.Contains(Riga1.ChiaveFattura) Then Proforme.Add(Riga1.ChiaveFattura)
            Next

            If RigheAllestimento Is Nothing Then
                Throw New Exception("er_RecuperaRigheAllestimentoVenditaDaChiaveOrdine_Offerta_" & ChiaveOfferta)
            End If
            For Each Riga1 As FunzioniAllestimentiVendita.RigaAllestimento In RigheAllestimento
                If Not Allestimenti.Contains(Riga1.ChiaveAllestimento) Then Allestimenti.Add(Riga1.ChiaveAllestimento)
            Next

            ' The revision keys returned here replace the empty list created above, and
            ' same-project offers are merged into them next.
            ChiaviRevisioni = FunzOff.RecuperaChiaviRevisioniOfferta(DBData, Transazione, ChiaveOfferta)
            If ChiaviRevisioni Is Nothing Then
                Throw New Exception("er_RecuperaChiaviRevisioniOfferta_" & ChiaveOfferta)
            End If

            ' The subquery reads this offer's NUMEROPROGETTO. If it is empty, the "<> ''" test
            ' excludes every row; if it is NULL, the equality matches nothing. So an offer without
            ' a project number adds no keys. ChiaveOfferta is an Integer, so only digits are
            ' concatenated.
            Dim Query As String = "SELECT CHIAVE FROM dt_offven_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND NUMEROPROGETTO <> '' AND NUMEROPROGETTO = (SELECT NUMEROPROGETTO FROM dt_offven_head WHERE CHIAVE = " & ChiaveOfferta & ") ORDER BY CHIAVE"
            Dim Comando As New OdbcCommand(Query, DBData, Transazione)
            ' ODBC binds parameters by position to the single "?", so the name is only a label.
            ' Appending "" turns a Nothing company into an empty string.
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim CMD As OdbcDataAdapter = New OdbcDataAdapter(Comando)
            Dim DT As New DataTable

            CMD.Fill(DT)

            For Each MyRow In DT.Rows

                Dim Chiave As Integer = MyRow("CHIAVE")

                ' A key already present from the revision lookup is not added twice.
                If Not ChiaviRevisioni.Contains(Chiave) Then ChiaviRevisioni.Add(Chiave)

            Next

            ' The offer itself is matched by its own project query, so it is dropped here;
            ' otherwise the last loop would link it to itself.
            If ChiaviRevisioni.Contains(ChiaveOfferta) Then ChiaviRevisioni.Remove(ChiaveOfferta)

            ' All of the offer's Figlio links are cleared before reinsertion, so a rerun rebuilds
            ' the same set. A negative count is failure; zero deletions are accepted.
            If EliminaLegame(DBData, Transazione, "dt_legami", ChiaveOfferta, "OFFERTAVENDITA", FunzioniLegami.TipiLegami.Figlio, "", "", FunzioniLegami.FiltroLegame.Uguaglianza, False) < 0 Then
                Throw New Exception("er_EliminaLegame_OffertaFiglio_" & ChiaveOfferta)
            End If

            For Each Chiave In DDT
                ' Each loop passes the related document key first and the offer key second, with
                ' the type strings in the same order.
                If Not InserisciLegame(DBData, Transazione, "dt_legami", Chiave, ChiaveOfferta, "DDTVENDITA", "OFFERTAVENDITA", False) Then
                    Throw New Exception("er_InserisciLegame OFFERTAVENDITA:" & ChiaveOfferta & " DDTVENDITA:" & Chiave & "")
                End If
            Next


            For Each Chiave In Fatture
                If Not InserisciLegame(DBData, Transazione, "dt_legami", Chiave, ChiaveOfferta, "FATTURAVENDITA", "OFFERTAVENDITA", False) Then
                    Throw New Exception("er_InserisciLegame OFFERTAVENDITA:" & ChiaveOfferta & " FATTURAVENDITA:" & Chiave & "")
                End If
            Next

            For Each Chiave In Proforme
                If Not InserisciLegame(DBData, Transazione, "dt_legami", Chiave, ChiaveOfferta, "FATTURAPROFORMA", "OFFERTAVENDITA", False) Then
                    Throw New Exception("er_InserisciLegame OFFERTAVENDITA:" & ChiaveOfferta & " FATTURAPROFORMA:" & Chiave & "")
                End If
            Next


            For Each Chiave In Allestimenti
                If Not InserisciLegame(DBData, Transazione, "dt_legami", Chiave, ChiaveOfferta, "ALLESTIMENTOVENDITA", "OFFERTAVENDITA", False) Then
                    Throw New Exception("er_InserisciLegame OFFERTAVENDITA:" & ChiaveOfferta & " ALLESTIMENTOVENDITA:" & Chiave & "")
                End If
            Next

            For Each Chiave In Ordini
                If Not InserisciLegame(DBData, Transazione, "dt_legami", Chiave, ChiaveOfferta, "ORDINEVENDITA", "OFFERTAVENDITA", False) Then
                    Throw New Exception("er_InserisciLegame OFFERTAVENDITA:" & ChiaveOfferta & " ORDINEVENDITA:" & Chiave & "")
                End If
            Next

            ' Revisions and same-project offers are linked as OFFERTAVENDITA on both sides, the
            ' related offer first.
            For Each Chiave In ChiaviRevisioni
                If Not InserisciLegame(DBData, Transazione, "dt_legami", Chiave, ChiaveOfferta, "OFFERTAVENDITA", "OFFERTAVENDITA", False) Then
                    Throw New Exception("er_InserisciLegame OFFERTAVENDITA:" & Chiave & " OFFERTAVENDITA:" & ChiaveOfferta)
                End If
            Next

            ' Reached only when the delete and every insert succeeded, so the links are never left
            ' half rebuilt.
            Transazione.Commit()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' Transazione is still Nothing if BeginTransaction itself threw, hence the check
            ' before Rollback.
            If Transazione IsNot Nothing Then Transazione.Rollback()

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns True after committing the order's rebuilt links, False on any failure. It reads the
    ''' header, causale and rows once, then deletes the order's Padre links and writes offer,
    ''' commessa, parent order and complaint links in that order.
    ''' </summary>
    Public Function RicalcolaLegamiCicloAtt_OrdVen(ByRef DBData As OdbcConnection, ByVal ChiaveOrdine As Integer) As Boolean


        Dim Transazione As OdbcTransaction = Nothing
        Dim OrdV As FunzioniOrdiniVendita
        Dim FunzReclami As FunzioniReclami
        Dim elencoCommesseInterne As ArrayList

        Try

            Transazione = DBData.BeginTransaction
            OrdV = New FunzioniOrdiniVendita(Login)
            FunzReclami = New FunzioniReclami(Login, Nothing)

            Dim ListaChiaviOffertePadre As New ArrayList
            Dim ListaChiaviOrdiniPadre As New ArrayList
            elencoCommesseInterne = New ArrayList

            Dim TestataOrdine As FunzioniOrdiniVendita.TestataOrdineVendita = OrdV.RecuperaTestataOrdineVendita(DBData, Transazione, ChiaveOrdine)
            ' A key of zero or less means the header was not found.
            If TestataOrdine.Chiave <= 0 Then
                Throw New Exception("Er_RecuperaTestataOrdineVendita_" & ChiaveOrdine)
            End If

            Dim FunzAnag As FunzioniAnagrafiche = New FunzioniAnagrafiche(Login)
            ' The causale's TipoCausale later decides in which direction program parent orders are
            ' linked; an empty Codice is treated as not found.
            Dim Causale As FunzioniAnagrafiche.CausaleVendita = FunzAnag.RecuperaCausaleVendita(DBData, Transazione, TestataOrdine.Causale)

            If (Causale.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & TestataOrdine.Chiave)
            End If

            Dim RigheOrdine As ArrayList = OrdV.RecuperaRigheOrdineVendita(DBData, Transazione, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "", "", "", 0, 0)

            ' Each row can contribute up to three keys: an offer above zero, a non-empty commessa
            ' and a ChiaveOrdPrgOri above zero. Each list is de-duplicated, so rows with
            ' ChiaveOfferta 3, 3 and 0 give {3}.
            For Each Riga As FunzioniOrdiniVendita.RigaOrdine In RigheOrdine

                If Riga.ChiaveOfferta > 0 AndAlso Not ListaChiaviOffertePadre.Contains(Riga.ChiaveOfferta) Then ListaChiaviOffertePadre.Add(Riga.ChiaveOfferta)

                If (Riga.Commessa <> "") Then
                    If Not elencoCommesseInterne.Contains(Riga.Commessa) Then elencoCommesseInterne.Add(Riga.Commessa)
                End If
                If (Riga.ChiaveOrdPrgOri > 0) Then
                    If Not ListaChiaviOrdiniPadre.Contains(Riga.ChiaveOrdPrgOri) Then ListaChiaviOrdiniPadre.Add(Riga.ChiaveOrdPrgOri)
                End If
            Next

            ' Only this order's Padre links are cleared; links stored under other documents are
            ' untouched, which is why parent orders are checked before inserting below.
            If EliminaLegame(DBData, Transazione, "dt_legami", ChiaveOrdine, "ORDINEVENDITA", FunzioniLegami.TipiLegami.Padre, "", "", FunzioniLegami.FiltroLegame.Uguaglianza, False) < 0 Then
                Throw New Exception("er_EliminaLegame_OrdinePadre_" & ChiaveOrdine)
            End If

            'aggiorna legami Offerta Padre <-> Ordine Figlio

            For Each ChiaveOfferta As Integer In ListaChiaviOffertePadre
                If Not InserisciLegame(DBData, Transazione, "dt_legami", ChiaveOrdine, ChiaveOfferta, "ORDINEVENDITA", "OFFERTAVENDITA", False) Then
                    Throw New Exception("er_InserisciLegame ORDINEVENDITA:" & ChiaveOrdine & " OFFERTAVENDITA:" & ChiaveOfferta & "")
                End If
            Next

            'commessa inserita manualemente dall'utente nell'ordine.

            For Each commessaInterna As String In elencoCommesseInterne
                ' The commessa is passed as its string code where the other calls pass integer
                ' keys.
                If Not InserisciLegame(DBData, Transazione, "dt_legami", ChiaveOrdine, commessaInterna, "ORDINEVENDITA", "COMMESSA", False) Then
                    Throw New Exception("er_InserisciLegame ORDINEVENDITA:" & ChiaveOrdine & " COMMESSA:" & commessaInterna & "")
                End If
            Next

            'aggiorna legami Ordine Padre <-> Ordine figlio

            Dim legamiPadre As ArrayList = Nothing
            Dim legame As Legame = New Legame()
            Dim trovato = False
            For Each ChiaveOrdPadre As Integer In ListaChiaviOrdiniPadre
                ' For a ProgrammaVendite causale, the link is written with this order first. For
                ' any other causale, it is written with the parent first, and only if it is
                ' absent.
                If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.ProgrammaVendite Then
                    If Not InserisciLegame(DBData, Transazione, "dt_legami", ChiaveOrdine, ChiaveOrdPadre, "ORDINEVENDITA", "ORDINEVENDITA", False) Then
                        Throw New Exception("er_InserisciLegame ORDINEVENDITA:" & ChiaveOrdine & " ORDINEVENDITA_PRG:" & ChiaveOrdPadre & "")
                    End If
                Else
                    ' Reset for each parent so that a match found for an earlier parent does not
                    ' suppress the insert for this one.
                    trovato = False
                    ' The parent's existing links are read because the delete above did not touch
                    ' them, so inserting blindly could duplicate a link that already exists.
                    legamiPadre = RecuperaLegame(DBData, Transazione, "dt_legami", ChiaveOrdPadre, "ORDINEVENDITA", FunzioniLegami.TipiLegami.Padre, FunzioniLegami.FiltroLegame.Uguaglianza, "ORDINEVENDITA")
                    If legamiPadre Is Nothing Then
                        Throw New Exception("er_RecuperaLegame_ORDINEVENDITA_PRG " & ChiaveOrdPadre)
                    End If

                    For Each legamePadre1 As Legame In legamiPadre
                        legame = legamePadre1
                        ' Example: parent 12 and order 40. If any of order 12's returned links has
                        ' Relazione Figlio and Codice 40, nothing is inserted; otherwise the pair
                        ' (12, 40) is added.
                        If legame.Relazione = FunzioniLegami.TipiLegami.Figlio AndAlso legame.Codice = ChiaveOrdine Then
                            trovato = True
                            Exit For
                        End If
                    Next
                    If Not trovato Then
                        If Not InserisciLegame(DBData, Transazione, "dt_legami", ChiaveOrdPadre, ChiaveOrdine, "ORDINEVENDITA", "ORDINEVENDITA", False) Then
                            Throw New Exception("er_InserisciLegame ORDINEVENDITA_PRG:" & ChiaveOrdPadre & " ORDINEVENDITA:" & ChiaveOrdine & "")
                        End If
                    End If
                End If
            Next
            'Inserisce i legami tra ordine e reclamo/relativi esiti
            Dim listaReclami As ArrayList = FunzReclami.RecuperaListaReclamiDaOrdVen(DBData, Transazione, ChiaveOrdine)
            ' Unlike the other lookups, a Nothing or empty complaint list is not an error; it just
            ' means no complaint links.
            If listaReclami IsNot Nothing AndAlso listaReclami.Count > 0 Then
                For Each reclamo As FunzioniReclami.Reclamo In listaReclami
                    If Not InserisciLegame(DBData, Transazione, "dt_legami", ChiaveOrdine, reclamo.Chiave, "ORDINEVENDITA", "RECLAMO", False) Then
                        Throw New Exception("er_InserisciLegame ORDINEVENDITA:" & ChiaveOrdine & " RECLAMO:" & reclamo.Chiave & "")
                    End If
                Next
            End If

            ' Commits all deletions and inserts together; any exception before this point leaves
            ' dt_legami as it was.
            Transazione.Commit()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If Transazione IsNot Nothing Then Transazione.Rollback()

            Return False

        End Try

    End Function

End Class
