' Creates one production order and every record that hangs off it, through the caller's ODBC
' connection and transaction: the order row, its number counter, notes, a request linked to a job
' order, in-process stock, bill-of-materials components, cycle phases with optional production
' programs, packaging and automatic confirmation. Later steps need the key returned by the order
' insert, so the order of steps is fixed: header first, then notes and links, then components,
' then phases, then confirmation and progress. Some reads go through the separate DBdataRead
' connection. Any failing step throws a coded message that the single Catch logs before returning
' -1.
Imports System.Data.Odbc
Imports System.Collections.Generic
Imports System.Globalization
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.Web.HttpUtility
Imports PWKernel.FunzioniPegasoWeb
Imports System.Collections.Specialized
Partial Public Class FunzioniOrdiniProduzione

#Region "Metodi pubblici - Ordini Produzione"

    ''' <summary>
    ''' Inserisce un nuovo ordine di produzione per il prodotto e la linea indicati, con note, richieste, componenti di distinta e fasi del ciclo.
    ''' Restituisce la chiave dell'ordine inserito oppure -1 in caso di errore.
    ''' </summary> 
    Public Function InserisciRigaOrdineProduzione(ByRef DBdataRead As OdbcConnection, _
                                                  ByRef DBdata As OdbcConnection, _
                                                  ByRef DBdataTran As OdbcTransaction, _
                                                  NumeroOrdine As String, _
                                                  DataOrdine As Integer, _
                                                  CodiceProdotto As String, _
                                                  Magazzino As String, _
                                                  Quantita As Double, _
                                                  CodiceLineaProduzione As String, _
                                                  Reparto As String, _
                                                  DataConsegnaRichiesta As Integer, _
                                                  DataInizioProdPrevista As Integer, _
                                                  DataFineProdPrevista As Integer, _
                                                  CodiceCommessa As String, _
                                                  Optional Nota As String = "", Optional TipoNota As TipoNotaRigaOrdineProduzione = TipoNotaRigaOrdineProduzione.Utente, _
                                                  Optional RiportaNotaSuOrdine As Boolean = False, _
                                                  Optional AggiornaQuantitaInOrdine As Boolean = True, _
                                                  Optional GeneraImpegniXProduz As Boolean = False, _
                                                  Optional GeneraOrdineConSingolaFase As Boolean = False, _
                                                  Optional RicalcolaAutoImballiOrdine As Boolean = False, _
                                                  Optional ChiaveComponente As Integer = 0, _
                                                  Optional GeneraCiclo As Boolean = True) As Integer
        ' Every check below raises an exception whose message starts with "er_" and names the
        ' failing step. The Catch at the end turns any of them, and any unexpected error, into a
        ' logged -1, so a caller sees success only as a positive order key.
        Try
            ' The helper objects all share the current Login, whose company parameters, user and
            ' language drive several branches further down.
            Dim FunProdotti As New FunzioniProdotti(Login)
            Dim FunCommesse As New FunzioniCommessa(Login)
            Dim FunMagazzino As New FunzioniMagazzino(Login)
            Dim FunRichieste As New FunzioniRichieste(Login)
            Dim FunAnagrafiche As New FunzioniAnagrafiche(Login)
            ' Set to True only when a production program is created for a phase. At the end it
            ' decides whether order progress is recalculated.
            Dim OperazioneProduzione As Boolean = False
            ' The product is read inside the transaction, and the two False arguments are passed
            ' as they stand. Its unit of measure, conversion ratio, family and weight feed most
            ' later steps.
            Dim prodotto As FunzioniProdotti.Prodotto = FunProdotti.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
            ' Job order codes VARIE and ARCHIVIO let an order pass even when the product lookup
            ' returns no code. For any other code, including an empty one, a missing product
            ' aborts the whole insert.
            If CodiceCommessa <> "VARIE" AndAlso CodiceCommessa <> "ARCHIVIO" Then
                If (prodotto.Codice Is Nothing OrElse prodotto.Codice.Trim() = "") Then
                    Throw New Exception("er_PrelevaProdotto_" + CodiceProdotto)
                End If
            End If
            ' Application parameters of the production-order module, read once here. They are
            ' consulted later only for the FORZAARROTONDAMENTODISTINTAUM rounding switch on
            ' component quantities.
            Dim dictionaryGop As Dictionary(Of String, String) = Utility.GetParameters("GestioneOrdiniProduzione", "", True)

            ' When the company parameter CHECKPESOARTICOLO holds a comma-separated list of users,
            ' a product with zero weight sends each listed user a notification. The order is still
            ' created, so this is a warning and not a block.
            If Login.ParametriAziendali.ContainsKey("CHECKPESOARTICOLO") AndAlso (Login.ParametriAziendali("CHECKPESOARTICOLO") & "").Trim <> "" Then
                'Controlla Il Peso Dell'articolo
                Dim dizionario As Dictionary(Of String, String) = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneOrdiniProduzione\Dictionary", "application")
                ' Only an exact zero weight triggers the notification. Any other value, negative
                ' included, skips it.
                If prodotto.Peso = 0 Then
                    Dim FunzionePW As New FunzioniPegasoWeb(Login)
                    'Invio Notifica
                    For Each utenti As String In (Login.ParametriAziendali("CHECKPESOARTICOLO") & "").Trim.Split(",")
                        ' Blank entries from the split, such as the one after a trailing comma,
                        ' are skipped so no notification goes to an empty user.
                        If (utenti & "").Trim <> "" Then
                            Dim pesotitolo As String
                            ' Title and text come from the application dictionary in the user's
                            ' language when the keys exist, otherwise fixed fallback texts are
                            ' used. The product code is appended to the title in both cases, with
                            ' a separating space only in the fallback.
                            If dizionario.ContainsKey("notificapesotitolo") Then
                                pesotitolo = dizionario.Item("notificapesotitolo") & prodotto.Codice
                            Else
                                pesotitolo = "PesoArticolo0" & " " & prodotto.Codice
                            End If
                            Dim pesomessaggio As String
                            If dizionario.ContainsKey("notificapesodescrizione") Then
                                pesomessaggio = dizionario.Item("notificapesodescrizione")
                            Else
                                pesomessaggio = "PesoArticolo0"
                            End If

                            'CHIAMO LA FUNZIONE PER LA NOTIFICA PW e chiamata per chi fa la notifica con l'email (vedi: tipo della notifica)
                            FunzionePW.InserisciNotifica(pesotitolo, pesomessaggio, utenti, Date.Now(), prodotto.Codice, Login.TitoloApplicazioneDelTab, "", FunzioniPegasoWeb.SendMail.DaInviare, TipoNotifica.Generica, False, False)
                        End If
                    Next
                End If
            End If
            'Ricava Linea Di Produzione
            Dim lineaProduzione As FunzioniAnagrafiche.LineaProduzione = FunAnagrafiche.RecuperaLineaProduzione(DBdata, DBdataTran, CodiceLineaProduzione)
            ' A production line is always required, whatever the job order code, because its code,
            ' operation type, flags and warehouses drive components, phases and confirmation.
            If (lineaProduzione.Codice Is Nothing OrElse lineaProduzione.Codice.Trim() = "") Then
                Throw New Exception("er_LineaProduzione_" + CodiceLineaProduzione)
            End If
            'Recupero Stato Ordine
            Dim statoOrdine As StatoOrdineProduzione = StatoOrdineProduzione.NonIniziato
            'Recupero Approv.
            Dim appro As FunzioniProdotti.ApprovigionamentoProdotto = FunProdotti.RecuperaApprovigionamentoProdottoDaTipoLinea(DBdata, DBdataTran, prodotto.Codice, FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneInterna, lineaProduzione.Codice)
            ' DataConsegnaRichiesta is an integer in yyyyMMdd form, converted to text for parsing.
            ' A value that is not a valid date in that form throws, and the method returns -1. The
            ' year and week of the requested delivery are stored on the order next to the raw
            ' integer.
            Dim DataConsegna As Date = Date.ParseExact(DataConsegnaRichiesta, "yyyyMMdd", New DateTimeFormatInfo)
            Dim AnnoConsegnaRichiesta As Integer = DataConsegna.Year
            Dim SettimanaConsegnaRichiesta As Integer = Utility.WeekOfYear(DataConsegna)
            'Inserisce Ordine
            Dim CodiceOrdine As Integer = InserisciOrdineProduzione_Dati(DBdata, DBdataTran, _
                                    NumeroOrdine, DataOrdine, "I", CodiceProdotto, Magazzino, prodotto.UnitaMisura, CDec(Quantita), 0, 0, _
                                    0, 0, 0, 0, CodiceLineaProduzione, Reparto, 0, 0, AnnoConsegnaRichiesta, SettimanaConsegnaRichiesta, _
                                    FunzioniAnagrafiche.Priorita.Normale, statoOrdine, DataConsegnaRichiesta, DataInizioProdPrevista, _
                                    DataFineProdPrevista, 0, 0, 0, 0, 0, 0, CodiceCommessa, False)
            ' InserisciOrdineProduzione_Dati writes the order with the literal "I", normal
            ' priority, not-started state and zeros for the many other quantities. Its result is
            ' the new order key, and every following record is attached to that key.
            If CodiceOrdine <= 0 Then
                Throw New Exception("er_InserisciOrdineProduzione_Dati")
            End If
            'Aggiorna Contatore
            If (Not SettaContatoreNumeroOrdineProduzione(DBdata, DBdataTran, NumeroOrdine, True)) Then
                ' The counter for NumeroOrdine is advanced only after the order row exists, so a
                ' failed order insert never advances it.
                Throw New Exception("er_SettaContatoreNumeroOrdineProduzione_" + NumeroOrdine)
            End If

            'Note
            If Nota.Trim <> "" Then
                ' Inserisce nota impegno
                Dim ris As Integer = InserisciNotaRigaOrdine(DBdata, DBdataTran, CodiceOrdine, Nota, TipoNota, RiportaNotaSuOrdine)
                ' A caller note is stored only when it is not blank. TipoNota and
                ' RiportaNotaSuOrdine pass straight through, and a non-positive result means the
                ' note row was not created.
                If ris <= 0 Then
                    Throw New Exception("er_InserisciNotaRigaOrdine")
                End If
            End If

            ' Stays an empty structure when no component key is given, so its Chiave remains 0 and
            ' the plain job order branches below are taken.
            Dim RigaCommessa As New FunzioniCommessa.DettaglioRigaCommessa
            'Se Chiave componente è diversa da 0 allora cerca riga commessa.
            If ChiaveComponente > 0 Then
                RigaCommessa = FunCommesse.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveComponente)
                ' A component key that does not resolve to a job order detail row aborts the
                ' insert instead of falling back to the job order code.
                If RigaCommessa.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveComponente)
                End If
            End If

            'Inserimento richiesta
            Dim codRichiesta As Integer = 0
            ' A request can be linked in two ways. With a component key it comes from the job
            ' order detail row, using that row's product and unit. Otherwise it comes from
            ' CodiceCommessa alone, using the ordered product. Both ways add two automatic notes:
            ' the first holds the reference code, the second a readable text with quantity, user
            ' and today's date. Without either source, no request and no link are created.
            If RigaCommessa.Chiave > 0 Then
                codRichiesta = FunRichieste.InserisciRichiestaDaCommessa(DBdata, DBdataTran, RigaCommessa.Prodotto, RigaCommessa.UnitaMisura, Quantita, RigaCommessa.Chiave, RigaCommessa.CodiceCommessa, "")
                If codRichiesta <= 0 Then
                    Throw New Exception("er_InserisciRichiesta")
                End If
                Dim Note As String = RigaCommessa.CodiceCompleto
                ' Inserisce Nota.
                Dim ris As Integer = InserisciNotaRigaOrdine(DBdata, DBdataTran, CodiceOrdine, Note, TipoNotaRigaOrdineProduzione.Automatica1, False)
                If ris <= 0 Then
                    Throw New Exception("er_InserisciNotaRigaOrdine")
                End If
                ' The quantity is formatted with N2 in the current culture, so 12.5 appears as
                ' 12.50 or 12,50 depending on the server settings.
                Note = "Richiesta di " & Quantita.ToString("N2") & " pezzi fatta da " & Login.DescrizioneUtente & " il " & Date.Now.ToString("dd/MM/yyyy") & " per il componente " & RigaCommessa.CodiceCompleto
                ris = InserisciNotaRigaOrdine(DBdata, DBdataTran, CodiceOrdine, Note, TipoNotaRigaOrdineProduzione.Automatica2, False)
                If ris <= 0 Then
                    Throw New Exception("er_InserisciNotaRigaOrdine")
                End If
            Else
                If CodiceCommessa IsNot Nothing AndAlso CodiceCommessa.Trim <> "" Then
                    ' The product's own unit is preferred. When it is blank the company parameter
                    ' UMNUMERICA supplies it, and without that parameter the job order request
                    ' cannot be made, so the insert fails.
                    Dim um As String = (prodotto.UnitaMisura & "").Trim
                    If um Is Nothing OrElse um.Trim = "" Then
                        'Controlla parametro unita di misura numerica specificata sui parametri aziendali
                        If Login.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso (Login.ParametriAziendali("UMNUMERICA") & "").Trim <> "" Then
                            um = Login.ParametriAziendali("UMNUMERICA")
                        Else
                            Throw New Exception("er_UMNUMERICA")
                        End If
                    End If
                    'Richiesta di produzione per Commessa
                    codRichiesta = FunRichieste.InserisciRichiestaDaCommessa(DBdata, DBdataTran, CodiceProdotto, um, Quantita, 0, CodiceCommessa, "")
                    If codRichiesta <= 0 Then
                        Throw New Exception("er_InserisciRichiesta")
                    End If
                    Dim Note As String = CodiceCommessa
                    ' Inserisce Nota.
                    Dim ris As Integer = InserisciNotaRigaOrdine(DBdata, DBdataTran, CodiceOrdine, Note, TipoNotaRigaOrdineProduzione.Automatica1, False)
                    If ris <= 0 Then
                        Throw New Exception("er_InserisciNotaRigaOrdine")
                    End If
                    Note = "Richiesta di " & Quantita.ToString("N2") & " pezzi fatta da " & Login.DescrizioneUtente & " il " & Date.Now.ToString("dd/MM/yyyy") & " per il componente " & CodiceCommessa
                    ris = InserisciNotaRigaOrdine(DBdata, DBdataTran, CodiceOrdine, Note, TipoNotaRigaOrdineProduzione.Automatica2, False)
                    If ris <= 0 Then
                        Throw New Exception("er_InserisciNotaRigaOrdine")
                    End If
                End If
            End If
            ' Inserisce eventuali note presenti sul prodotto
            Dim elencoNotePrimaNota As ArrayList = FunProdotti.RecuperaNote(DBdata, DBdataTran, prodotto.Codice, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            For Each notaRiga As FunzioniCommenti.Nota In elencoNotePrimaNota
                If (notaRiga.CampiCodice.Item("TIPIDOCUMENTO").ToString.ListContains("ORDINEPRODUZIONE", ",")) Then
                    Dim ris As Integer = InserisciNotaRigaOrdine(DBdata, DBdataTran, CodiceOrdine, notaRiga.Nota, TipoNotaRigaOrdineProduzione.Prodotto, False)
                    If ris <= 0 Then
                        Throw New Exception("er_InserisciNotaRigaOrdine")
                    End If
                End If
            Next

            'Collega richiesta a rigo ordine.
            If codRichiesta > 0 Then
                ' The link carries the full ordered quantity, or zero when the line is marked not
                ' to update job order quantities. On such lines the link is still recorded, but
                ' without a quantity.
                Dim qtaPerLegame As Decimal = CDec(Quantita)
                If (lineaProduzione.NonAggiornareQuantitaCommessa) Then
                    qtaPerLegame = 0
                End If
                ' The request is linked to the new order as an ImpegniXProduz order type with the
                ' requested delivery date. A False result aborts.
                Dim legame As Boolean = FunRichieste.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, _
                                                    codRichiesta, CodiceOrdine, TipoOrdine.ImpegniXProduz, 0, qtaPerLegame, "", _
                                                    DataConsegnaRichiesta, 0, Nothing, 0, 0, Nothing, 0)
                If Not legame Then
                    Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")
                End If
            End If

            'Giacenze
            If AggiornaQuantitaInOrdine Then
                ' By default the product's in-process stock in the order warehouse is updated with
                ' the ordered quantity. Callers that handle stock themselves pass
                ' AggiornaQuantitaInOrdine as False.
                If Not FunMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, CodiceProdotto, Quantita, FunzioniMagazzino.TipologiaGiacenza.InLavorazione, False, 0) Then
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            End If

            'Genera Impegni X Produzione (Create Richieste)
            If GeneraImpegniXProduz Then
                ' radice is the ordered quantity in the product's technical unit and is the base
                ' for component quantities. When the two units differ and a ratio exists, the
                ' quantity is divided by it: 100 ordered with ratio 4 gives 25. With equal units
                ' or a zero ratio the quantity is used as it is.
                Dim radice As Decimal = CDec(Quantita)

                If prodotto.UnitaMisura <> prodotto.UnitaMisuraTecnica AndAlso prodotto.RapportoUnitaMisura <> 0 Then
                    radice = CDec(Quantita / prodotto.RapportoUnitaMisura)
                End If

                ' Components are numbered from 1 in insertion order. numerocomponentimontaggio
                ' counts only the rows that later set NUMCOMPONENTIDISTINTA.
                Dim numerocomponente As Integer = 1
                Dim numerocomponentimontaggio As Integer = 0
                Dim DistintaBase As New FunzioniDistintaBase(Login)
                Dim FunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                Dim righeDistinta As System.Collections.ArrayList = Nothing
                ' Cache of unit records keyed by unit code, so each unit is read once per call
                ' however many components share it.
                Dim UnitaMisuraTab As New Hashtable
                Dim filtroPreparato As String = ""

                Dim commessa As New FunzioniCommessa.TestataCommessa
                Dim infoelem As New FunzioniProdotti.Prodotto
                Dim infoOrigineModelloCliente As String = ""
                'Verifiche registrazione di rilavorazione\smontaggio
                If lineaProduzione.OperazioneLinea = FunzioniAnagrafiche.TipoOperazione.Rilavorazione Then
                    ' For a rework line the order gets a single component: the finished product
                    ' itself, taken from the line's operation warehouse with coefficient 1 and the
                    ' full quantity. No bill of materials is expanded and the counters are not
                    ' advanced, so NUMCOMPONENTIDISTINTA is not written. The year is the first
                    ' four characters of the yyyyMMdd start date.
                    If Not InserisciComponenteDistitaOrdineProd(DBdata, DBdataTran, CodiceOrdine, "", numerocomponente, prodotto.Codice, prodotto.Descrizione, lineaProduzione.MagaOperazione, lineaProduzione.Codice, "", DataInizioProdPrevista, DataInizioProdPrevista, 1, prodotto.UnitaMisura, Quantita, 0, 0, "", DataInizioProdPrevista.ToString.Substring(0, 4), Utility.WeekOfYear(DataInizioProdPrevista), "", False, RigaCommessa.Chiave) > 0 Then
                        Throw New Exception("er_InserisciComponenteDistitaOrdineProd")
                    End If
                Else
                    ' A disassembly line first adds the finished product itself as component 1 and
                    ' then still expands the bill of materials below, so those rows start at
                    ' number 2.
                    If lineaProduzione.OperazioneLinea = FunzioniAnagrafiche.TipoOperazione.Smontaggio Then
                        If Not InserisciComponenteDistitaOrdineProd(DBdata, DBdataTran, CodiceOrdine, "", numerocomponente, prodotto.Codice, prodotto.Descrizione, lineaProduzione.MagaOperazione, lineaProduzione.Codice, "", DataInizioProdPrevista, DataInizioProdPrevista, 1, prodotto.UnitaMisura, Quantita, 0, 0, "", DataInizioProdPrevista.ToString.Substring(0, 4), Utility.WeekOfYear(DataInizioProdPrevista), "", False, RigaCommessa.Chiave) > 0 Then
                            Throw New Exception("er_InserisciComponenteDistitaOrdineProd")
                        End If
                        numerocomponentimontaggio += 1
                        numerocomponente += 1
                    End If
                    ' Without a job order detail row the components come from the product's bill
                    ' of materials valid on the order date for this line. With one, they come from
                    ' that row's own detail rows.
                    If RigaCommessa.Chiave = 0 Then
                        ' Read through DBdataRead, outside the transaction. Nothing means the read
                        ' failed, while an empty list simply yields no components.
                        righeDistinta = DistintaBase.RecuperaFigli(DBdataRead, CodiceProdotto, DataOrdine, CodiceLineaProduzione, 1, False)
                        If righeDistinta Is Nothing Then
                            Throw New Exception("er_RecuperaFigli_" & CodiceProdotto & "_" & DataOrdine & "_" & CodiceLineaProduzione)
                        End If

                        For Each riga As FunzioniDistintaBase.DistintaBase In righeDistinta
                            'Log della Riga di smontaggio.
                            If lineaProduzione.OperazioneLinea = FunzioniAnagrafiche.TipoOperazione.Smontaggio Then
                                If (riga.Recupero) Then
                                    Continue For
                                End If
                                riga.Recupero = True
                            End If
                            'end log
                            infoelem = FunProdotti.PrelevaProdotto(DBdata, DBdataTran, riga.Codice, False, False)
                            If infoelem.Codice Is Nothing OrElse infoelem.Codice.Trim = "" Then
                                Throw New Exception("er_PrelevaProdotto_" + riga.Codice)
                            End If
                            'Prendo Tutti Gli Approvigionamenti Del Prodotto
                            'Per Ora Metto Il Primo Alla Produzione, Ma Dopo Devo Togliere Il Codice Commessa
                            Dim Appro2 As New FunzioniProdotti.ApprovigionamentoProdotto
                            ' Only the first supply record of the component is used. Its key stays
                            ' 0 when none exists, which also suppresses the component request
                            ' further down.
                            Dim ApproProd As ArrayList = FunProdotti.RecuperaApprovigionamentiProdotto(DBdata, DBdataTran, riga.Codice)
                            If ApproProd.Count > 0 Then
                                Appro2 = ApproProd.Item(0)
                            End If


                            'Gestione Deposito Componente
                            Dim MagazzinoComponentiPerProd As String = ""
                            ' The component's warehouse is the first non-empty of: the component's
                            ' own supply commitment warehouse, the finished product's
                            ' internal-production warehouse for components, the component's
                            ' default picking warehouse, and finally the order warehouse.
                            If Appro2.Chiave > 0 AndAlso Appro2.MagazzinoImpegno.IsNotEmpty Then
                                MagazzinoComponentiPerProd = Appro2.MagazzinoImpegno
                            ElseIf appro.Chiave > 0 AndAlso appro.MagazzinoImpegnoComponenti.IsNotEmpty Then
                                MagazzinoComponentiPerProd = appro.MagazzinoImpegnoComponenti
                            ElseIf infoelem.MagazzinoPrelievoDefault.IsNotEmpty Then
                                MagazzinoComponentiPerProd = infoelem.MagazzinoPrelievoDefault
                            Else
                                MagazzinoComponentiPerProd = Magazzino
                            End If

                            ' Reset for each row, so a customer warehouse found for one component
                            ' never carries over to the next.
                            infoOrigineModelloCliente = ""
                            'Elimino Eventuali Doppioni Nel Magazzino Dovuto Ai Miscelati
                            If (CodiceCommessa IsNot Nothing AndAlso CodiceCommessa.Trim() <> "") Then
                                commessa = FunCommesse.RecuperaTestataCommessa(DBdata, DBdataTran, CodiceCommessa.Trim(), False)
                                If (commessa.Codice IsNot Nothing AndAlso commessa.Codice.Trim <> "") Then
                                    'Gestione magazzini abbinati al cliente per prodotto
                                    If (commessa.TipoElemento & "").Trim = "CLIENTE" AndAlso (commessa.CodiceElemento & "").Trim <> "" Then
                                        ' ODBC binds the question marks by position, so parameters
                                        ' must be added in the same order as they appear. The
                                        ' names given to AddWithValue play no part in binding.
                                        filtroPreparato = "SELECT MAGAZZINO FROM an_confimpmaga where (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                                        filtroPreparato &= " AND CLIENTE=?"
                                        filtroPreparato &= " AND PRODOTTO=?"
                                        filtroPreparato &= " AND VALIDITADA<=? AND VALIDITAA>=?"
                                        Using scrimpmaga As New OdbcCommand(filtroPreparato, DBdata, DBdataTran)
                                            scrimpmaga.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                                            scrimpmaga.Parameters.AddWithValue("@CLIENTE", (commessa.CodiceElemento & "").Trim)
                                            scrimpmaga.Parameters.AddWithValue("@PRODOTTO", (infoelem.Codice & "").Trim)
                                            scrimpmaga.Parameters.AddWithValue("@VALIDITADA", DataInizioProdPrevista)
                                            scrimpmaga.Parameters.AddWithValue("@VALIDITAA", DataInizioProdPrevista)
                                            'Ottengo Info Componente
                                            infoOrigineModelloCliente = scrimpmaga.ExecuteScalar() & ""
                                        End Using
                                    End If
                                End If
                            End If
                            ' Applied after the priority chain, so a customer-specific warehouse
                            ' overrides every other source.
                            If infoOrigineModelloCliente.Trim <> "" Then MagazzinoComponentiPerProd = infoOrigineModelloCliente

                            'Recupero La UnitaMisura
                            Dim qtanec As Decimal = riga.Coefficiente * radice
                            If infoelem.UnitaMisuraTecnica <> infoelem.UnitaMisura Then
                                qtanec = qtanec * infoelem.RapportoUnitaMisura
                            End If

                            'Recupero unità di misura anagrafica
                            Dim derUM As New FunzioniAnagrafiche.UnitaMisura
                            ' A unit code missing from the unit registry aborts the insert. Units
                            ' that are found are cached for later rows.
                            If (UnitaMisuraTab.ContainsKey(infoelem.UnitaMisura)) Then
                                derUM = UnitaMisuraTab.Item(infoelem.UnitaMisura)
                            Else
                                derUM = FunAnagrafiche.RecuperaUnitaMisura(DBdata, DBdataTran, infoelem.UnitaMisura)
                                If (derUM.Codice Is Nothing OrElse derUM.Codice.Trim() = "") Then
                                    Throw New Exception("er_RecuperaUnitaMisura_" + infoelem.UnitaMisura)
                                End If
                                UnitaMisuraTab.Add(infoelem.UnitaMisura, derUM)
                            End If

                            ' Units with zero rounding decimals are rounded up by default, so 12.3
                            ' becomes 13. When FORZAARROTONDAMENTODISTINTAUM is true they are
                            ' rounded to whole numbers with halves away from zero, so 12.3 becomes
                            ' 12 and 12.5 becomes 13. Other units round to their own decimals,
                            ' halves away from zero. A parameter value Boolean.Parse cannot read
                            ' makes the insert return -1.
                            If derUM.DecimaliArrotondamento = 0 Then
                                If dictionaryGop.ContainsKey("FORZAARROTONDAMENTODISTINTAUM") AndAlso Boolean.Parse(dictionaryGop("FORZAARROTONDAMENTODISTINTAUM")) Then
                                    qtanec = Math.Round(qtanec, derUM.DecimaliArrotondamento, MidpointRounding.AwayFromZero)
                                Else
                                    qtanec = Math.Ceiling(qtanec)
                                End If
                            Else
                                qtanec = Math.Round(qtanec, derUM.DecimaliArrotondamento, MidpointRounding.AwayFromZero)
                            End If

                            ' A component with a supply record also gets a production request for
                            ' the rounded quantity. The request uses that record's production
                            ' line, this order and the planned start.
                            If Appro2.Chiave > 0 Then
                                'Inserisce richiesta
                                If FunRichieste.InserisciRichiestaPerOrdineProduzione(DBdata, DBdataTran, riga.Codice, infoelem.UnitaMisura, CDec(qtanec), CodiceOrdine, "", Appro2.LineaProduzione, DataInizioProdPrevista) <= 0 Then
                                    Throw New Exception("er_InserisciRichiestaPerOrdineProduzione")
                                End If
                            End If

                            ' Each component is stored with the order's line, the planned start as
                            ' both dates, the bill coefficient, the rounded quantity, the phase
                            ' named on the bill row, the recovered flag and a zero job order
                            ' detail key.
                            Dim ris As Integer = InserisciComponenteDistitaOrdineProd(DBdata, DBdataTran, _
                                                                   CodiceOrdine, "", numerocomponente, riga.Codice, infoelem.Descrizione, MagazzinoComponentiPerProd, _
                                                                   CodiceLineaProduzione, "", DataInizioProdPrevista, DataInizioProdPrevista, _
                                                                   riga.Coefficiente, infoelem.UnitaMisura, qtanec, 0, 0, "", _
                                                                   DataInizioProdPrevista.ToString.Substring(0, 4), Utility.WeekOfYear(DataInizioProdPrevista), _
                                                                   riga.FaseProduzioneAssociata, riga.Recupero, 0)
                            If ris <= 0 Then
                                Throw New Exception("er_InserisciComponenteDistitaOrdineProd")
                            End If
                            numerocomponentimontaggio += 1
                            numerocomponente += 1

                        Next
                    Else
                        'Recupera Distinta associata al dettaglio commessa.
                        righeDistinta = FunCommesse.RecuperaDettagliRigaCommessa(DBdataRead, RigaCommessa.CodiceCommessa, RigaCommessa.ChiaveRigaCommessa, RigaCommessa.Chiave, True)
                        If righeDistinta Is Nothing Then
                            Throw New Exception("er_RecuperaDettagliRigaCommessa_" & RigaCommessa.Chiave)
                        End If
                        For Each riga As FunzioniCommessa.DettaglioRigaCommessa In righeDistinta

                            ' Obsolete detail rows produce no component, no request and no job
                            ' order quantity update.
                            If riga.Obsoleto Then
                                Continue For
                            End If
                            'Log della Riga di smontaggio.
                            If lineaProduzione.OperazioneLinea = FunzioniAnagrafiche.TipoOperazione.Smontaggio Then
                                If (riga.Recupero) Then
                                    Continue For
                                End If
                                riga.Recupero = True
                            End If
                            'End log

                            infoelem = FunProdotti.PrelevaProdotto(DBdata, DBdataTran, riga.Prodotto, False, False)
                            If infoelem.Codice Is Nothing OrElse infoelem.Codice.Trim = "" Then
                                Throw New Exception("er_PrelevaProdotto_" + riga.Prodotto)
                            End If
                            'Prendo Tutti Gli Approvigionamenti Del Prodotto
                            'Per Ora Metto Il Primo Alla Produzione, Ma Dopo Devo Togliere Il Codice Commessa
                            Dim Appro2 As New FunzioniProdotti.ApprovigionamentoProdotto
                            Dim ApproProd As ArrayList = FunProdotti.RecuperaApprovigionamentiProdotto(DBdata, DBdataTran, riga.Prodotto)
                            If ApproProd.Count > 0 Then
                                Appro2 = ApproProd.Item(0)
                            End If

                            'Gestione Magazzino Deposito
                            Dim MagazzinoComponentiPerProd As String = ""
                            ' Same warehouse priority as for bill-of-materials components,
                            ' followed by the same customer override.
                            If Appro2.Chiave > 0 AndAlso Appro2.MagazzinoImpegno.IsNotEmpty Then
                                MagazzinoComponentiPerProd = Appro2.MagazzinoImpegno
                            ElseIf appro.Chiave > 0 AndAlso appro.MagazzinoImpegnoComponenti.IsNotEmpty Then
                                MagazzinoComponentiPerProd = appro.MagazzinoImpegnoComponenti
                            ElseIf infoelem.MagazzinoPrelievoDefault.IsNotEmpty Then
                                MagazzinoComponentiPerProd = infoelem.MagazzinoPrelievoDefault
                            Else
                                MagazzinoComponentiPerProd = Magazzino
                            End If

                            infoOrigineModelloCliente = ""
                            'Elimino Eventuali Doppioni Nel Magazzino Dovuto Ai Miscelati
                            If (CodiceCommessa IsNot Nothing AndAlso CodiceCommessa.Trim() <> "") Then
                                commessa = FunCommesse.RecuperaTestataCommessa(DBdata, DBdataTran, CodiceCommessa.Trim(), False)
                                If (commessa.Codice IsNot Nothing AndAlso commessa.Codice.Trim <> "") Then
                                    'Gestione magazzini abbinati al cliente per prodotto
                                    If (commessa.TipoElemento & "").Trim = "CLIENTE" AndAlso (commessa.CodiceElemento & "").Trim <> "" Then
                                        filtroPreparato = "SELECT MAGAZZINO FROM an_confimpmaga where (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                                        filtroPreparato &= " AND CLIENTE=?"
                                        filtroPreparato &= " AND PRODOTTO=?"
                                        filtroPreparato &= " AND VALIDITADA<=? AND VALIDITAA>=?"
                                        Using scrimpmaga As New OdbcCommand(filtroPreparato, DBdata, DBdataTran)
                                            scrimpmaga.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                                            scrimpmaga.Parameters.AddWithValue("@CLIENTE", (commessa.CodiceElemento & "").Trim)
                                            scrimpmaga.Parameters.AddWithValue("@PRODOTTO", (infoelem.Codice & "").Trim)
                                            scrimpmaga.Parameters.AddWithValue("@VALIDITADA", DataInizioProdPrevista)
                                            scrimpmaga.Parameters.AddWithValue("@VALIDITAA", DataInizioProdPrevista)
                                            'Ottengo Info Componente
                                            infoOrigineModelloCliente = scrimpmaga.ExecuteScalar() & ""
                                        End Using
                                    End If
                                End If
                            End If
                            If infoOrigineModelloCliente.Trim <> "" Then MagazzinoComponentiPerProd = infoOrigineModelloCliente

                            'Recupera Percentuale Del Coeff Della Riga Medesima da fissare sull'ordine.
                            Dim perc As Decimal = riga.Quantita / RigaCommessa.Quantita
                            Dim qtaordine As Decimal = perc * radice

                            'Aggiorna Quantità in commessa (in produzione)
                            If Not (lineaProduzione.NonAggiornareQuantitaCommessa) AndAlso Not FunCommesse.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, riga.Chiave, FunzioniCommessa.TipoQuantitaInCommessa.ImpegnataPerProduzione, qtaordine) Then
                                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & riga.Chiave)
                            End If

                            ' The request uses the unrounded share quantity on the component's own
                            ' supply line.
                            If Appro2.Chiave > 0 Then
                                'Inserisce richiesta
                                If FunRichieste.InserisciRichiestaPerOrdineProduzione(DBdata, DBdataTran, riga.Prodotto, _
                                                 infoelem.UnitaMisura, qtaordine, CodiceOrdine, "", Appro2.LineaProduzione, DataInizioProdPrevista) <= 0 Then
                                    Throw New Exception("er_InserisciRichiestaPerOrdineProduzione")
                                End If
                            End If

                            ' Here the stored coefficient is the share perc, no phase is
                            ' associated, and the detail row key is kept on the component so it
                            ' stays traceable to the job order.
                            Dim ris As Integer = InserisciComponenteDistitaOrdineProd(DBdata, DBdataTran, _
                                            CodiceOrdine, "", numerocomponente, riga.Prodotto, infoelem.Descrizione, MagazzinoComponentiPerProd, _
                                            CodiceLineaProduzione, "", DataInizioProdPrevista, DataInizioProdPrevista, _
                                            perc, infoelem.UnitaMisura, qtaordine, 0, 0, "", _
                                            DataInizioProdPrevista.ToString.Substring(0, 4), Utility.WeekOfYear(DataInizioProdPrevista), _
                                            "", riga.Recupero, riga.Chiave)
                            If ris <= 0 Then
                                Throw New Exception("er_InserisciComponenteDistitaOrdineProd")
                            End If
                            numerocomponentimontaggio += 1
                            numerocomponente += 1
                        Next
                    End If
                End If
                ' The count of inserted components is written to NUMCOMPONENTIDISTINTA of the
                ' dt_ordprz row whose CHIAVE is the new order. Any result from Utility.SetFlag
                ' other than 1 aborts. On rework lines the count stays 0, so this step is skipped.
                If numerocomponentimontaggio > 0 Then
                    'Aggiorno NumComponenti Distinta
                    Dim campichiave As New StringCollection
                    campichiave.Add("CHIAVE=" & CodiceOrdine)
                    Dim esito As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_ordprz", numerocomponentimontaggio, "NUMCOMPONENTIDISTINTA", campichiave)
                    If esito <> 1 Then
                        Throw New Exception("er_NUMCOMPONENTIDISTINTA")
                    End If
                End If
            End If

            ' Phases are built in one of three ways. An operation line with an operation phase
            ' gets that single phase. When GeneraOrdineConSingolaFase is set, the whole cycle
            ' becomes planned phases. Otherwise the cycle phases valid today are used, plus a
            ' storage phase.
            If GeneraCiclo Then

                'Recupero Tempo Da Riga Ordine Di Produzione
                Dim FaseStoccaggio As String = FunAnagrafiche.RecuperaCodiceAnagraficaFasediProduzioneDefaultStoccaggio(DBdataRead)
                If (FaseStoccaggio & "").Trim = "" Then
                    Throw New Exception("er_FASESTOCCAGGIOPRODUZIONEDEF")
                End If
                Dim tempoteo As Decimal = 0
                Dim InfoAnagraficaFasediProduzione As New FunzioniAnagrafiche.AnagraficaFasediProduzione
                ' A line with an operation type and an operation phase replaces the whole product
                ' cycle with that one phase, inserted with that phase's program name.
                If lineaProduzione.OperazioneLinea <> FunzioniAnagrafiche.TipoOperazione.Nessuna AndAlso (lineaProduzione.FaseOperazione & "").Trim <> "" Then
                    ' Read through DBdataRead. An unknown phase code on the line aborts the
                    ' insert.
                    Dim infofase As FunzioniAnagrafiche.AnagraficaFasediProduzione = FunAnagrafiche.RecuperaAnagraficaFasediProduzione(DBdataRead, lineaProduzione.FaseOperazione)
                    If infofase.Codice Is Nothing OrElse infofase.Codice.Trim() = "" Then
                        Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" + lineaProduzione.FaseOperazione)
                    End If
                    ' The line's operation warehouse takes precedence over the phase's own picking
                    ' warehouse.
                    Dim magazzinoprelievo As String = If((lineaProduzione.MagaOperazione & "").Trim <> "", lineaProduzione.MagaOperazione, infofase.MagazzinoPrelievo)
                    'Inserisce Fase Di Produzione
                    Dim ris As Integer = InserisciFaseDiProduzione(DBdata, DBdataTran, CodiceOrdine, infofase.Codice, _
                             CodiceProdotto, prodotto.UnitaMisura, Quantita, CodiceCommessa, ChiaveComponente, _
                             "", infofase.Impianto, infofase.CodiceAttrezzo, 0, 0, False, lineaProduzione.Codice, Reparto, _
                             DataInizioProdPrevista, DataFineProdPrevista, magazzinoprelievo, infofase.MagazzinoVersamento, infofase.SoggettaRilevazione, _
                             0, 0, 0, 0, (infofase.NomePrgPrz & "").Trim)
                    If ris <= 0 Then
                        Throw New Exception("er_InserisciFaseDiProduzione")
                    End If
                    'Controlla l'autoprogramma della fase della linea di produzione
                    If infofase.SoggettaRilevazione AndAlso (infofase.AutoProgramma AndAlso lineaProduzione.AutoProgramma) Then
                        ris = InserisciProgrammaProduzione(DBdataRead, DBdata, DBdataTran, CodiceOrdine, ris, CodiceProdotto, prodotto.UnitaMisura, Quantita, infofase.Impianto, lineaProduzione.Codice, lineaProduzione.Reparto, Date.ParseExact(DataInizioProdPrevista, "yyyyMMdd", New DateTimeFormatInfo), Date.ParseExact(DataFineProdPrevista, "yyyyMMdd", New DateTimeFormatInfo), _
                                                           "", 1, 1, "", CBool(infofase.TipoOperazione), StatoOrdineProduzione.Rilasciato, True, False, False, 1)
                        If ris <= 0 Then
                            Throw New Exception("er_InserisciProgrammaProduzione")
                        End If
                        OperazioneProduzione = True
                    End If
                Else
                    'Se richiesto genero l'ordine a partire dal ciclo attivo con le sole fasi previste.
                    If GeneraOrdineConSingolaFase Then
                        Dim conta As Integer = 0
                        Dim fasemarcastampigia As Boolean = False
                        Dim FunzioniCicliProduzione As New FunzioniCicliProduzione(Login)
                        Dim ciclofase As ArrayList = FunzioniCicliProduzione.RecuperaCicloProdotto(DBdataRead, CodiceProdotto, "")
                        If ciclofase.Count = 0 AndAlso (prodotto.Famiglia & "").Trim <> "" Then
                            ciclofase = FunzioniCicliProduzione.RecuperaCicloFamiglia(DBdataRead, prodotto.Famiglia.Trim(), "")
                        End If
                        If ciclofase IsNot Nothing AndAlso ciclofase.Count > 0 Then
                            Dim infofaseprod As New FunzioniAnagrafiche.AnagraficaFasediProduzione
                            For Each infociclo As FunzioniCicliProduzione.FaseCicloProduzione In ciclofase
                                If infociclo.Master Then
                                    Throw New Exception("er_generazione_ordine_ciclo_master_" & infociclo.Chiave)
                                End If
                                ' A cycle row without a phase code gets an empty registry entry,
                                ' so it can never count as a storage phase.
                                If (infociclo.FaseProduzione & "").Trim <> "" Then
                                    infofaseprod = FunAnagrafiche.RecuperaAnagraficaFasediProduzione(DBdataRead, infociclo.FaseProduzione.Trim)
                                    If (infofaseprod.Codice Is Nothing OrElse infofaseprod.Codice.Trim() = "") Then
                                        Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" + infociclo.FaseProduzione.Trim())
                                    End If
                                Else
                                    infofaseprod = New FunzioniAnagrafiche.AnagraficaFasediProduzione()
                                End If

                                'verifico se è una fase di stoccaggio
                                If (infofaseprod.Codice IsNot Nothing AndAlso infofaseprod.Codice.Trim <> "") AndAlso infofaseprod.isStoccaggio Then
                                    fasemarcastampigia = True
                                End If

                                'Calcola Tempi Teorici Di Produzione.
                                Dim tempoattr As Decimal = infociclo.TempoAttrezzaggio
                                ' Times scale per unit of the cycle's base quantity, while setup
                                ' is counted once. Example: setup 10, labour 2 and machine 1 per
                                ' base quantity 1, overlap 0.5 and quantity 50 give 100, 50 and
                                ' 25. The order's theoretical time then grows by 10 + 100 + 50 -
                                ' 25 = 135.
                                Dim tempoProdTot As Decimal = (infociclo.TempoManodopera / infociclo.QuantitaBase) * Quantita
                                Dim tempoMacchTot As Decimal = (infociclo.TempoMacchina / infociclo.QuantitaBase) * Quantita
                                Dim tempoSovraTot As Decimal = (infociclo.TempoSovrapposizione / infociclo.QuantitaBase) * Quantita
                                tempoteo += tempoattr + tempoProdTot + tempoMacchTot - tempoSovraTot

                                'Inserisce Fase Di Produzione
                                Dim ris As Integer = InserisciFaseDiProduzionePrevista(DBdata, DBdataTran, CodiceOrdine, infociclo.FaseProduzione, _
                                                            infociclo.CodiceProdotto, prodotto.UnitaMisura, CDec(Quantita), _
                                                            infociclo.CentroDiLavoro, tempoattr, tempoProdTot, CInt(infociclo.NumeroAddetti), _
                                                            tempoMacchTot, infociclo.NumeroMacchine, tempoSovraTot, _
                                                            infociclo.OperazioneEsterna, infociclo.CodiceAttrezzo, infociclo.DataInizio, _
                                                            infociclo.DataFine, infociclo.Sequenza, CodiceLineaProduzione, Reparto)
                                If ris <= 0 Then
                                    Throw New Exception("er_InserisciFaseDiProduzionePrevista")
                                End If
                                ' conta counts inserted phases. Each phase also gets the cycle
                                ' row's specifications through InserisciSpecificaSuFase.
                                conta += 1
                                If Not InserisciSpecificaSuFase(DBdataRead, DBdata, DBdataTran, CodiceOrdine, ris, infociclo) Then
                                    Throw New Exception("er_InserisciSpecificaSuFase_NuovoOrdine_SingolaFase")
                                End If
                            Next
                        End If
                        ' The phase count and the summed theoretical time are written on the order
                        ' only when at least one phase was inserted.
                        If conta > 0 Then
                            'Aggiorna Tempi Teorici di Produzione
                            If Not ModificaNoFasiTempiTeoOrdPrz(DBdata, DBdataTran, CodiceOrdine, conta, tempoteo) Then
                                Throw New Exception("er_ModificaNoFasiTempiTeoOrdPrz_" & CodiceOrdine)
                            End If
                        End If
                    Else
                        ' In this path the cycle is read inside the transaction and only phases
                        ' valid today are used. Each phase gets production times, dates and
                        ' warehouses, and may also get a program.
                        Dim conta As Integer = 0
                        Dim fasemarcastampigia As Boolean = False
                        Dim marcastampigia As String = ""
                        Dim FunzioniCicliProduzione As New FunzioniCicliProduzione(Login)
                        ' datafase carries the running start date from one phase to the next when
                        ' cycle times are used for scheduling.
                        Dim datafase As Integer = DataInizioProdPrevista

                        Dim ciclofase As ArrayList = FunzioniCicliProduzione.RecuperaCicloProdotto(DBdata, DBdataTran, CodiceProdotto, "")
                        If ciclofase.Count = 0 AndAlso (prodotto.Famiglia & "").Trim <> "" Then
                            ciclofase = FunzioniCicliProduzione.RecuperaCicloFamiglia(DBdata, DBdataTran, prodotto.Famiglia.Trim(), "")
                        End If
                        If ciclofase IsNot Nothing AndAlso ciclofase.Count > 0 Then
                            Dim infofaseprod As New FunzioniAnagrafiche.AnagraficaFasediProduzione
                            For Each infociclo As FunzioniCicliProduzione.FaseCicloProduzione In ciclofase
                                ' Validity is compared as yyyyMMdd numbers, so a phase whose range
                                ' does not contain today's date is left out and adds neither time
                                ' nor count.
                                If infociclo.DataInizio <= CDbl(Date.Now.ToString("yyyyMMdd")) AndAlso infociclo.DataFine >= CDbl(Date.Now.ToString("yyyyMMdd")) Then
                                    'verifico se è una fase di stoccaggio
                                    If (infociclo.FaseProduzione & "").Trim <> "" Then
                                        infofaseprod = FunAnagrafiche.RecuperaAnagraficaFasediProduzione(DBdataRead, infociclo.FaseProduzione.Trim)
                                        If (infofaseprod.Codice Is Nothing OrElse infofaseprod.Codice.Trim() = "") Then
                                            Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" + infociclo.FaseProduzione.Trim())
                                        End If
                                    Else
                                        infofaseprod = New FunzioniAnagrafiche.AnagraficaFasediProduzione()
                                    End If

                                    ' Finding any storage phase in the cycle stops the default
                                    ' storage phase from being appended after the loop.
                                    If (infofaseprod.Codice IsNot Nothing AndAlso infofaseprod.Codice.Trim <> "") AndAlso infofaseprod.isStoccaggio Then
                                        fasemarcastampigia = True
                                    End If
                                    Dim datafasedainserire As Integer = datafase
                                    Dim datafaseafinserire As Integer = 0
                                    ' With UTILIZZATEMPICICLOXCALCOLOMRP true, each phase starts
                                    ' at the running date and its end is computed from the cycle.
                                    ' That end becomes the next phase's start, so phases follow
                                    ' one another. Otherwise every phase gets the order's whole
                                    ' planned window. A value Boolean.Parse cannot read fails the
                                    ' insert.
                                    If Login.ParametriAziendali.ContainsKey("UTILIZZATEMPICICLOXCALCOLOMRP") AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZATEMPICICLOXCALCOLOMRP")) Then
                                        'Determina Data Inzio e Fine Fase di Produzione
                                        If Not CalcolaDataInizioFineFaseProdDaDataInizio(DBdata, DBdataTran, CodiceProdotto, Quantita, infociclo, datafasedainserire, datafaseafinserire) Then
                                            Throw New Exception("er_CalcolaDataInizioFineFaseProdDaDataInizio")
                                        End If
                                        datafase = datafaseafinserire
                                    Else
                                        datafasedainserire = DataInizioProdPrevista
                                        datafaseafinserire = DataFineProdPrevista
                                    End If
                                    'Calcola Tempi Teorici Di Produzione.
                                    Dim tempoattr As Decimal = infociclo.TempoAttrezzaggio
                                    Dim tempoMacchTot As Decimal = (infociclo.TempoMacchina / infociclo.QuantitaBase) * Quantita
                                    Dim tempoProdTot As Decimal = (infociclo.TempoManodopera / infociclo.QuantitaBase) * Quantita
                                    Dim tempoSovraTot As Decimal = (infociclo.TempoSovrapposizione / infociclo.QuantitaBase) * Quantita
                                    tempoteo += tempoattr + tempoMacchTot + tempoProdTot - tempoSovraTot

                                    'Inserisce Fase Di Produzione
                                    If (infociclo.FaseProduzione & "").Trim <> "" Then
                                        ' When a cycle phase has no phase code, the value loaded
                                        ' for an earlier phase is kept. Its program name then
                                        ' carries over to this phase.
                                        InfoAnagraficaFasediProduzione = FunAnagrafiche.RecuperaAnagraficaFasediProduzione(DBdataRead, infociclo.FaseProduzione.Trim)
                                        If (InfoAnagraficaFasediProduzione.Codice Is Nothing OrElse InfoAnagraficaFasediProduzione.Codice.Trim() = "") Then
                                            Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" + infociclo.FaseProduzione.Trim())
                                        End If
                                    End If

                                    ' The phase is written with its scaled times, its dates and
                                    ' the program name of the last phase registry entry loaded.
                                    Dim ris As Integer = InserisciFaseDiProduzione(DBdata, DBdataTran, CodiceOrdine, infociclo.FaseProduzione, _
                                                            CodiceProdotto, prodotto.UnitaMisura, Quantita, CodiceCommessa, ChiaveComponente, _
                                                            "", infociclo.CentroDiLavoro, infociclo.CodiceAttrezzo, infociclo.NumeroAddetti, infociclo.NumeroMacchine, _
                                                            infociclo.OperazioneEsterna, CodiceLineaProduzione, Reparto, datafasedainserire, datafaseafinserire, _
                                                            infociclo.MagazzinoPrelievo, infociclo.MagazzinoVersamento, infociclo.SoggettaRilevazione, tempoattr, tempoMacchTot, tempoProdTot, tempoSovraTot, _
                                                            (InfoAnagraficaFasediProduzione.NomePrgPrz & "").Trim)
                                    If ris <= 0 Then
                                        Throw New Exception("er_InserisciFaseDiProduzione")
                                    End If
                                    conta += 1
                                    ' The last non-empty deposit warehouse among the inserted
                                    ' phases becomes the picking warehouse of the appended storage
                                    ' phase.
                                    If (infociclo.MagazzinoVersamento & "").Trim <> "" Then
                                        marcastampigia = infociclo.MagazzinoVersamento
                                    End If
                                    'Controlla l'autoprogramma della fase della linea di produzione
                                    If infociclo.SoggettaRilevazione AndAlso (infociclo.AutoProgramma AndAlso lineaProduzione.AutoProgramma) Then
                                        'Controlla il centro di lavoro della fase di produzione
                                        Dim centrolavoro As String = ""
                                        ' When the cycle row has no work centre, the first code of
                                        ' the line's comma-separated plant list is used. If that
                                        ' list is blank, the code stays empty.
                                        If (infociclo.CentroDiLavoro & "").Trim = "" Then
                                            Dim elencolavoro As String = FunAnagrafiche.RecuperaCodiceImpiantoDaLineaProduzione(DBdata, DBdataTran, lineaProduzione.Codice)
                                            If elencolavoro.Trim <> "" Then
                                                'Prendo solo il primo centro di lavoro
                                                centrolavoro = elencolavoro.Trim.Split(",")(0)
                                            End If
                                        Else
                                            centrolavoro = (infociclo.CentroDiLavoro & "").Trim
                                        End If
                                        ' The program runs on the chosen centre with the phase's
                                        ' own dates, operators, machines and external flag.
                                        Dim risProgramma As Integer = InserisciProgrammaProduzione(DBdataRead, DBdata, DBdataTran, CodiceOrdine, ris, CodiceProdotto, prodotto.UnitaMisura, Quantita, centrolavoro, lineaProduzione.Codice, lineaProduzione.Reparto, Date.ParseExact(datafasedainserire, "yyyyMMdd", New DateTimeFormatInfo), Date.ParseExact(datafaseafinserire, "yyyyMMdd", New DateTimeFormatInfo), _
                                                                                                   "", infociclo.NumeroAddetti, infociclo.NumeroMacchine, "", infociclo.OperazioneEsterna, StatoOrdineProduzione.Rilasciato, True, False, False, 1)
                                        If risProgramma <= 0 Then
                                            Throw New Exception("er_InserisciProgrammaProduzione")
                                        End If
                                        OperazioneProduzione = True
                                    End If

                                    ' Specifications are copied for every inserted phase, whether
                                    ' or not a program was created.
                                    If Not InserisciSpecificaSuFase(DBdataRead, DBdata, DBdataTran, CodiceOrdine, ris, infociclo) Then
                                        Throw New Exception("er_InserisciSpecificaSuFase_NuovoOrdine_CicloProd")
                                    End If
                                End If
                            Next
                        End If

                        ' When no storage phase was seen, the default one is appended. It picks
                        ' from the last deposit warehouse of the cycle, empty if there is none,
                        ' deposits into the order warehouse and carries no times. With an empty or
                        ' out-of-date cycle it is the only phase.
                        If Not fasemarcastampigia Then
                            Dim infotit As FunzioniAnagrafiche.AnagraficaFasediProduzione = FunAnagrafiche.RecuperaAnagraficaFasediProduzione(DBdataRead, FaseStoccaggio)
                            If infotit.Codice Is Nothing OrElse infotit.Codice.Trim() = "" Then
                                Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" + FaseStoccaggio)
                            End If
                            Dim impiante As String = ""
                            ' The storage phase's own plant is preferred. Otherwise the first
                            ' plant of the line is used, read through DBdataRead.
                            If infotit.Impianto Is Nothing OrElse infotit.Impianto.Trim = "" Then
                                'Prendo Il Primo Centro Dell'impianto
                                Dim elenco As String = FunAnagrafiche.RecuperaCodiceImpiantoDaLineaProduzione(DBdataRead, lineaProduzione.Codice)
                                If elenco.Trim <> "" Then
                                    impiante = elenco.Trim.Split(",")(0)
                                End If
                            Else
                                'Prendo Dalla Fase Stoccaggio
                                impiante = infotit.Impianto.Trim
                            End If

                            'Inserisce Fase Di Produzione
                            Dim ris As Integer = InserisciFaseDiProduzione(DBdata, DBdataTran, CodiceOrdine, _
                                            FaseStoccaggio, CodiceProdotto, prodotto.UnitaMisura, Quantita, CodiceCommessa, ChiaveComponente, _
                                            "", impiante, infotit.CodiceAttrezzo, 0, 0, False, CodiceLineaProduzione, Reparto, _
                                            DataInizioProdPrevista, DataFineProdPrevista, marcastampigia, Magazzino, infotit.SoggettaRilevazione, 0, 0, 0, 0, (infotit.NomePrgPrz & "").Trim)
                            If ris <= 0 Then
                                Throw New Exception("er_InserisciFaseDiProduzione")
                            End If
                            conta += 1

                            'Controlla l'autoprogramma della fase della linea di produzione
                            If infotit.SoggettaRilevazione AndAlso (infotit.AutoProgramma AndAlso lineaProduzione.AutoProgramma) Then
                                ris = InserisciProgrammaProduzione(DBdataRead, DBdata, DBdataTran, CodiceOrdine, ris, CodiceProdotto, prodotto.UnitaMisura, Quantita, impiante, lineaProduzione.Codice, lineaProduzione.Reparto, Date.ParseExact(DataInizioProdPrevista, "yyyyMMdd", New DateTimeFormatInfo), Date.ParseExact(DataFineProdPrevista, "yyyyMMdd", New DateTimeFormatInfo), _
                                                                   "", 1, 1, "", CBool(infotit.TipoOperazione), StatoOrdineProduzione.Rilasciato, True, False, False, 1)
                                If ris <= 0 Then
                                    Throw New Exception("er_InserisciProgrammaProduzione")
                                End If
                                OperazioneProduzione = True
                            End If
                        End If

                        ' The appended storage phase counts as a phase but adds nothing to
                        ' tempoteo.
                        If conta > 0 Then
                            'Aggiorna Tempi Teorici di Produzione
                            If Not ModificaNoFasiTempiTeoOrdPrz(DBdata, DBdataTran, CodiceOrdine, conta, tempoteo) Then
                                Throw New Exception("er_ModificaNoFasiTempiTeoOrdPrz_" & CodiceOrdine)
                            End If
                        End If
                    End If
                End If
            End If

            'Ricalcolo imballi
            If RicalcolaAutoImballiOrdine AndAlso Not RicalcolaGruppoImballiOrdine(DBdata, DBdataTran, CodiceOrdine) Then
                Throw New Exception("er_RicalcolaGruppoImballiOrdine")
            End If

            'VERIFICA SE ATTIVARE L'ORDINE COMMESSA CON CONFERMA
            If lineaProduzione.ConfermaAutomaticaOrdini AndAlso (appro.Chiave > 0 AndAlso appro.Confermato) Then
                'gestione del numero ordine come numero lotto
                Dim parametriGop As Dictionary(Of String, String) = Utility.GetParameters("GestioneOrdiniProduzione", "", True)
                Dim usanumordpcomenumlotto As Boolean = parametriGop.GetFlag("USANUMORDPCOMENUMLOTTO", False)

                If Not ConfermaOrdineProduzione(DBdata, DBdataTran, CodiceOrdine, usanumordpcomenumlotto) Then
                    Throw New Exception("er_ConfermaOrdineProduzione_" + NumeroOrdine)
                End If
            End If

            ' Progress and the forecast end date are recomputed only if at least one program was
            ' created above.
            If OperazioneProduzione Then
                'Aggiorna Data Fine Prevista di Modulistica
                If Not AggiornaAvanzamentoOrdineProduzione(DBdataRead, DBdata, DBdataTran, CodiceOrdine, False) Then
                    Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione_" & CodiceOrdine)
                End If
            End If

            ' The positive key of the new order. All writes went through DBdataTran, which this
            ' method neither commits nor rolls back.
            Return CodiceOrdine

        Catch ex As Exception
            ' Any exception, including the coded "er_" ones, is logged with the current user. Rows
            ' written before the failure stay in the caller's transaction, so the caller decides
            ' what to do with them when -1 comes back.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region

End Class
