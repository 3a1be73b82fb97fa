' Handles server-side actions of a production-planning user control whose orders live in two ODBC
' databases: Cn, opened from Login.DBAziendaString, and CnAS, opened from Login.DBAzienda2String,
' whose tables are addressed with the "lannetia_fil." prefix. ConfermaSimulazProgProd copies into
' CnAS the orders the browser posts as suspended and those it posts per plant and day. It then
' runs a stored procedure and a synchronisation routine before committing Cn.
' ConfermaSingoloProgProd changes the quantities of one order in Cn and writes client script to
' refresh it. GeneraWindowInfoOrdine builds a popup with one order's data; every order key arrives
' as "Chiave-SequenzaGenerazione".
Imports PWKernel
Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports WebWindow
Imports ControlliGrafici
Partial Public Class Melrotro_ProgProd
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Decimal count for the "N" format of quantities written back to the page; for example, 3
    ''' gives the format string "N3".
    ''' </summary>
    Dim NumeroDecimali As Integer
    ''' <summary>
    ''' Used to parse qtaord after its commas are turned into dots, so "12,5" reads as 12.5 only if
    ''' this format's decimal separator is a dot.
    ''' </summary>
    Dim FormatoDecimali As System.Globalization.NumberFormatInfo


#Region "Metodi"
    ''' <summary>
    ''' Runs in two phases over one pair of transactions. First it aligns CnAS with Cn for each
    ''' suspended key, with no plant or day. Then, for each plant of the posted department, it does
    ''' the same for the seven days from primogiorno, assigning plant, day and a running position.
    ''' CnAS commits before the stored procedure and SincronizzaOrdiniAS400 run; Cn commits only
    ''' after that sync succeeds. Any exception rolls back whichever transaction is still open, logs
    ''' the error and reloads the calendar with an error code.
    ''' </summary>
    Private Sub ConfermaSimulazProgProd()
        Dim Cn As New OdbcConnection
        Dim Tr As OdbcTransaction = Nothing
        Dim CnAS As New OdbcConnection
        Dim TrAS As OdbcTransaction = Nothing
        Try
            Dim sWhere1, strStringaSql As String
            Dim datadaAS, dataaAS As Integer

            ' OrdProd always holds rows read from CnAS, and nuovoord rows read from Cn; the last
            ' nuovoord loaded in either loop also supplies the department used after both loops.
            Dim OrdProd As PWKernel.FunzioniOrdiniProduzione.OrdineProduzioneMELROTRO = Nothing
            Dim nuovoord As PWKernel.FunzioniOrdiniProduzione.OrdineProduzioneMELROTRO = Nothing
            Dim ListaImpianti As ArrayList = Nothing


            Dim giorno As DateTime

            Dim chiaviriga() As String

            Dim ImpiantoDiCiclo As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = Nothing
            ' Position counter within one plant-day cell, reset for each cell in the second phase.
            Dim imp As Integer = 0

            Dim UpdPrePul As OdbcCommand
            Dim nrRecord As Integer

            ' Both connections and both transactions are opened before any lookup, because every
            ' read and write below takes either Cn with Tr or CnAS with TrAS.
            Cn.ConnectionString = Login.DBAziendaString
            Cn.Open()

            CnAS.ConnectionString = Login.DBAzienda2String
            CnAS.Open()
            TrAS = CnAS.BeginTransaction()

            Tr = Cn.BeginTransaction

            strStringaSql = ""
            sWhere1 = ""

            ListaImpianti = Nothing

            nuovoord = Nothing

            OrdProd = Nothing

            'CICLO_LISTA_EVENTI_SOSPESI
            chiaviriga = (Request("sospesi") & "").Trim.Split(",")

            ' Each entry is "Chiave-SequenzaGenerazione"; Split("-")(0) is the key and (1) the
            ' sequence, so an entry without "-" throws and the whole operation is rolled back.
            For Each riga In chiaviriga
                If (riga & "").Trim <> "" Then 'almeno una volta l'imput dice sospesi=,, quindi puo comparire uno spazio se non è razionalizzato
                    ' A Chiave of 0 or less means the order is not in the CnAS table read with the
                    ' "lannetia_fil." prefix.
                    OrdProd = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(CnAS, TrAS, (riga & "").Trim.Split("-")(0), (riga & "").Trim.Split("-")(1), "lannetia_fil.")
                    'RECUPERO OrdineMelrotro
                    If OrdProd.Chiave <= 0 Then
                        ' The order is missing from CnAS, so it is read from Cn, which must have
                        ' it, or the operation fails.
                        nuovoord = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(Cn, Tr, riga.Split("-")(0), riga.Split("-")(1), "")
                        If nuovoord.Chiave <= 0 Then
                            Throw New Exception("er_recuperaOrdineMelrotro_" & riga)
                        End If

                        ' A non-zero sequence means a subdivision. Key "500-2", for example, is
                        ' inserted into CnAS with empty plant, position 0 and day 0. A 500/0 row
                        ' in CnAS is then passed to ModificaSeqGenerazioneOrdine with 0 and 9999.
                        ' Only when no 0 row exists must a 500/9999 row already be present.
                        If nuovoord.SequenzaGenerazione <> 0 Then

                            ' The insert copies every field from the Cn row and passes 0 for the
                            ' time argument. The modify path below instead passes OraModifica and
                            ' the flag "S".
                            nrRecord = FunzioniOrdiniProduzione.InserisciOrdineProduzioneMELROTRO(CnAS, TrAS, nuovoord.Chiave, nuovoord.Reparto, nuovoord.Prodotto, nuovoord.DescProd, nuovoord.NumeroOrdine, nuovoord.NumeroRiga, nuovoord.DataOrdineClie, nuovoord.DataConsegnaRich, nuovoord.CodiceOrdine, nuovoord.Lotto, nuovoord.CodiceCommessa, nuovoord.CodCliente, nuovoord.RagioneSocialeClie, nuovoord.DataOrdineProd, "", 0, 0, nuovoord.ConfermaDef, nuovoord.QtaOrdine, nuovoord.QtaConsegnata, nuovoord.Disponibilità, nuovoord.Scorta, nuovoord.DscImballo, nuovoord.NrImballi, nuovoord.CapacImballi, nuovoord.Nota1, nuovoord.Nota2, nuovoord.Nota3, nuovoord.Nota4, nuovoord.Nota5, nuovoord.ValiditaDB, nuovoord.ProdRaffinato, nuovoord.SchieraAllergeni, nuovoord.SchieraIncompatibilita, nuovoord.SchieraImpConsentiti, nuovoord.SchieraImpEsclusi, nuovoord.RigaValida, nuovoord.FlagErrore, nuovoord.DescErrore, Now.ToString("yyyyMMdd"), 0, nuovoord.FlagModificato, nuovoord.TollTipColonnaSospesi, nuovoord.TooltipCalendario, nuovoord.QtaXLotto, nuovoord.PresenzaInterm, nuovoord.SequenzaGenerazione, "lannetia_fil.")
                            ' A non-positive count from the insert is treated as failure, aborting
                            ' everything.
                            If nrRecord <= 0 Then
                                Throw New Exception("er_InserisciOrdineProduzioneMELROTRO_AS400_" & riga)
                            End If

                            'aggiornamento variabili
                            '10/12/2009 se un ordine viene spostato quella che viene modificato è la riga con sequenza generazione = 0
                            'per cui devo poi aggiornare il record del suo progetto
                            OrdProd = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(CnAS, TrAS, (riga & "").Trim.Split("-")(0), 0, "lannetia_fil.")
                            ' No row at sequence 0 is tolerated only if the 9999 row already
                            ' exists.
                            If OrdProd.Chiave <= 0 Then
                                OrdProd = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(CnAS, TrAS, (riga & "").Trim.Split("-")(0), 9999, "lannetia_fil.")
                                If OrdProd.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaOrdineProduzioneMELROTRO_AS400_" & ((riga & "").Trim.Split("-")(0)) & "-9999")
                                End If
                            Else
                                ' The row found at sequence 0 is renumbered using its own Chiave
                                ' with 0 and 9999.
                                If Not FunzioniOrdiniProduzione.ModificaSeqGenerazioneOrdine(CnAS, TrAS, OrdProd.Chiave, 0, 9999) Then
                                    Throw New Exception("er_ModificaSeqGenerazioneOrdine_" & ((riga & "").Trim.Split("-")(0)) & "-0")
                                End If
                            End If
                        Else
                            ' Sequence 0 coming from Cn. A 9999 row must exist in CnAS; the key's
                            ' subdivisions there are deleted, then ModificaSeqGenerazioneOrdine
                            ' runs with 9999 and 0. The Cn row itself is not copied in this path.
                            OrdProd = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(CnAS, TrAS, (riga & "").Trim.Split("-")(0), 9999, "lannetia_fil.")
                            If OrdProd.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaOrdineProduzioneMELROTRO_AS400_" & ((riga & "").Trim.Split("-")(0)) & "- 9999")
                            End If

                            'CANCELLA RECORD ORDPROD
                            If Not FunzioniOrdiniProduzione.EliminaSuddivisioniOrdProdMELROTRO_AS400(CnAS, TrAS, (riga & "").Trim.Split("-")(0)) Then
                                Throw New Exception("er_EliminaSuddivisioniOrdProdMELROTRO_AS400_" & ((riga & "").Trim.Split("-")(0)) & "")
                            End If

                            ' The key text is passed here, where the branch above passes
                            ' OrdProd.Chiave; both come from the same key.
                            If Not FunzioniOrdiniProduzione.ModificaSeqGenerazioneOrdine(CnAS, TrAS, (riga & "").Trim.Split("-")(0), 9999, 0) Then
                                Throw New Exception("er_ModificaSeqGenerazioneOrdine_" & ((riga & "").Trim.Split("-")(0)) & "-0")
                            End If
                        End If

                    Else
                        ' The order already exists in CnAS, so its CnAS row is overwritten with
                        ' the current Cn values.
                        nuovoord = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(Cn, Tr, riga.Split("-")(0), riga.Split("-")(1), "")
                        If nuovoord.Chiave <= 0 Then
                            Throw New Exception("er_recuperaOrdineMelrotro_" & riga)
                        End If
                        ' Suspended orders get an empty plant, position 0 and day 0, today's date
                        ' as yyyyMMdd, Cn's OraModifica and the flag "S".
                        If Not FunzioniOrdiniProduzione.ModificaOrdineProduzioneMELROTRO(CnAS, TrAS, nuovoord.Chiave, nuovoord.Reparto, nuovoord.Prodotto, nuovoord.DescProd, nuovoord.NumeroOrdine, nuovoord.NumeroRiga, nuovoord.DataOrdineClie, nuovoord.DataConsegnaRich, nuovoord.CodiceOrdine, nuovoord.Lotto, nuovoord.CodiceCommessa, nuovoord.CodCliente, nuovoord.RagioneSocialeClie, nuovoord.DataOrdineProd, "", 0, 0, nuovoord.ConfermaDef, nuovoord.QtaOrdine, nuovoord.QtaConsegnata, nuovoord.Disponibilità, nuovoord.Scorta, nuovoord.DscImballo, nuovoord.NrImballi, nuovoord.CapacImballi, nuovoord.Nota1, nuovoord.Nota2, nuovoord.Nota3, nuovoord.Nota4, nuovoord.Nota5, nuovoord.ValiditaDB, nuovoord.ProdRaffinato, nuovoord.SchieraAllergeni, nuovoord.SchieraIncompatibilita, nuovoord.SchieraImpConsentiti, nuovoord.SchieraImpEsclusi, nuovoord.RigaValida, nuovoord.FlagErrore, nuovoord.DescErrore, Now.ToString("yyyyMMdd"), nuovoord.OraModifica, "S", nuovoord.TollTipColonnaSospesi, nuovoord.TooltipCalendario, nuovoord.QtaXLotto, nuovoord.PresenzaInterm, nuovoord.SequenzaGenerazione, "lannetia_fil.") Then
                            Throw New Exception("er_ModificaOrdProgMelrotro_" & nuovoord.Chiave & "-" & nuovoord.SequenzaGenerazione)
                        End If

                    End If

                End If

            Next


            '----- prendo data primo giorno visualizzato  ----
            giorno = Date.ParseExact((Request("primogiorno") & "").Trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)

            ' giorno, parsed just above from primogiorno in the exact form yyyyMMdd, is the first
            ' of the seven days scanned per plant. Any other form throws and rolls both
            ' transactions back.
            ListaImpianti = Nothing

            ' Without repartoprod no plant list is loaded, so the plant phase is skipped and only
            ' the suspended orders are processed.
            If (Request("repartoprod") & "").Trim <> "" Then
                'per livello impianti
                ListaImpianti = FunzioniAnagrafiche.RecuperaListaImpiantiDaReparto(Cn, Tr, (Request("repartoprod") & "").Trim)
            End If

            ' datada and dataa default to 0 when absent. With dataa absent no day can pass the
            ' range check, because every yyyyMMdd value exceeds 0.
            datadaAS = 0
            If (Request("datada") & "").Trim <> "" Then
                datadaAS = Integer.Parse(Request("datada"))
            End If
            dataaAS = 0
            If (Request("dataa") & "").Trim <> "" Then
                dataaAS = Integer.Parse(Request("dataa"))
            End If

            'per livello impianto
            If Not ListaImpianti Is DBNull.Value AndAlso Not ListaImpianti Is Nothing AndAlso ListaImpianti.Count > 0 Then
                ' Plants with a blank code are skipped.
                For Each objImpianto In ListaImpianti
                    ImpiantoDiCiclo = objImpianto

                    If (ImpiantoDiCiclo.Codice & "").Trim <> "" Then
                        ' Scans giorno plus 0 to 6 days. A day is used only when its yyyyMMdd
                        ' value lies between datada and dataa inclusive.
                        For ii = 0 To 6
                            'QUI NON HO IL REPARTO PER LEGGERE DA AS400 E NEACHE IL GIORNODIPRODUZIONE  - è MEGLIO IL PRIMO GIORNODIVISUALIZZATO
                            If (giorno.AddDays(ii).ToString("yyyyMMdd") >= datadaAS) AndAlso giorno.AddDays(ii).ToString("yyyyMMdd") <= dataaAS Then
                                ' The cell's keys arrive in a field named "<plant
                                ' code>_Data<yyyyMMdd>" as a comma-separated list.
                                If (Request(ImpiantoDiCiclo.Codice & "_Data" & giorno.AddDays(ii).ToString("yyyyMMdd")) & "").Trim <> "" Then

                                    ' imp restarts at 0 for each plant-day, so the first processed
                                    ' key in a cell gets position 0, the next 1, and so on.
                                    imp = 0
                                    ' Blank items, such as those produced by trailing commas, are
                                    ' ignored by the check below.
                                    For Each numerori In (Request(ImpiantoDiCiclo.Codice & "_Data" & giorno.AddDays(ii).ToString("yyyyMMdd")) & "").Trim.Split(",")

                                        If (numerori & "").Trim <> "" Then
                                            '--------------------------------------------------------------------------------------------------------------------------------------
                                            '------------ prima cosa se esiste una riga in ordiniprodAS400 gestisco l'ordine con AS400, se ho alcuni ordini ancora orfani in AS400 li sistemo---------------------------------------------------------
                                            '---------------------------------------------------------------------------------------------------------------------------------------
                                            OrdProd = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(CnAS, TrAS, (numerori & "").Trim.Split("-")(0), (numerori & "").Trim.Split("-")(1), "lannetia_fil.")
                                            ' Same decision as in the suspended loop. Here the
                                            ' insert and modify calls carry the current plant
                                            ' code, imp and the day as yyyyMMdd instead of "", 0
                                            ' and 0.
                                            If OrdProd.Chiave <= 0 Then
                                                nuovoord = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(Cn, Tr, numerori.Split("-")(0), numerori.Split("-")(1), "")
                                                If nuovoord.Chiave <= 0 Then
                                                    Throw New Exception("er_recuperaOrdineMelrotro_" & numerori)
                                                End If
                                                If nuovoord.SequenzaGenerazione <> 0 Then
                                                    ' Key "500-2" missing from CnAS is inserted there
                                                    ' with this cell's plant, position and day.
                                                    nrRecord = FunzioniOrdiniProduzione.InserisciOrdineProduzioneMELROTRO(CnAS, TrAS, nuovoord.Chiave, nuovoord.Reparto, nuovoord.Prodotto, nuovoord.DescProd, nuovoord.NumeroOrdine, nuovoord.NumeroRiga, nuovoord.DataOrdineClie, nuovoord.DataConsegnaRich, nuovoord.CodiceOrdine, nuovoord.Lotto, nuovoord.CodiceCommessa, nuovoord.CodCliente, nuovoord.RagioneSocialeClie, nuovoord.DataOrdineProd, ImpiantoDiCiclo.Codice, imp, giorno.AddDays(ii).ToString("yyyyMMdd"), nuovoord.ConfermaDef, nuovoord.QtaOrdine, nuovoord.QtaConsegnata, nuovoord.Disponibilità, nuovoord.Scorta, nuovoord.DscImballo, nuovoord.NrImballi, nuovoord.CapacImballi, nuovoord.Nota1, nuovoord.Nota2, nuovoord.Nota3, nuovoord.Nota4, nuovoord.Nota5, nuovoord.ValiditaDB, nuovoord.ProdRaffinato, nuovoord.SchieraAllergeni, nuovoord.SchieraIncompatibilita, nuovoord.SchieraImpConsentiti, nuovoord.SchieraImpEsclusi, nuovoord.RigaValida, nuovoord.FlagErrore, nuovoord.DescErrore, Now.ToString("yyyyMMdd"), 0, nuovoord.FlagModificato, nuovoord.TollTipColonnaSospesi, nuovoord.TooltipCalendario, nuovoord.QtaXLotto, nuovoord.PresenzaInterm, nuovoord.SequenzaGenerazione, "lannetia_fil.")
                                                    If nrRecord <= 0 Then
                                                        Throw New Exception("er_InserisciOrdineProduzioneMELROTRO_AS400_" & numerori)
                                                    End If

                                                    'aggiornamento variabili
                                                    '10/12/2009 se un ordine viene spostato viene modificato il record con sequenza generazione = 0
                                                    'per cui devo aggiornare il record a cui appartine il suo progetto
                                                    OrdProd = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(CnAS, TrAS, (numerori & "").Trim.Split("-")(0), 0, "lannetia_fil.")
                                                    If OrdProd.Chiave <= 0 Then
                                                        OrdProd = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(CnAS, TrAS, (numerori & "").Trim.Split("-")(0), 9999, "lannetia_fil.")
                                                        If OrdProd.Chiave <= 0 Then
                                                            Throw New Exception("er_RecuperaOrdineProduzioneMELROTRO_AS400_" & ((numerori & "").Trim.Split("-")(0)))
                                                        End If
                                                    Else
                                                        If Not FunzioniOrdiniProduzione.ModificaSeqGenerazioneOrdine(CnAS, TrAS, OrdProd.Chiave, 0, 9999) Then
                                                            Throw New Exception("er_ModificaSeqGenerazioneOrdine_" & ((numerori & "").Trim.Split("-")(0)) & "-0")
                                                        End If

                                                    End If
                                                    ' The position advances after the insert path and
                                                    ' after the modify path below. The sequence-0 path
                                                    ' leaves imp unchanged, so the next key in the cell
                                                    ' receives the same number.
                                                    imp += 1
                                                Else
                                                    ' Sequence 0: a 9999 row must exist, its
                                                    ' subdivisions are deleted, and the sequence is
                                                    ' moved with 9999 and 0, exactly as for suspended
                                                    ' orders.
                                                    OrdProd = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(CnAS, TrAS, (numerori & "").Trim.Split("-")(0), 9999, "lannetia_fil.")
                                                    If OrdProd.Chiave <= 0 Then
                                                        Throw New Exception("er_RecuperaOrdineProduzioneMELROTRO_AS400")
                                                    End If

                                                    'CANCELLA RECORD ORDPROD
                                                    If Not FunzioniOrdiniProduzione.EliminaSuddivisioniOrdProdMELROTRO_AS400(CnAS, TrAS, (numerori & "").Trim.Split("-")(0)) Then
                                                        Throw New Exception("er_EliminaSuddivisioniOrdProdMELROTRO_AS400_" & ((numerori & "").Trim.Split("-")(0)) & "")
                                                    End If

                                                    If Not FunzioniOrdiniProduzione.ModificaSeqGenerazioneOrdine(CnAS, TrAS, (numerori & "").Trim.Split("-")(0), 9999, 0) Then
                                                        Throw New Exception("er_ModificaSeqGenerazioneOrdine_" & ((numerori & "").Trim.Split("-")(0)) & "-0")
                                                    End If
                                                End If


                                            Else
                                                ' Existing CnAS row: refreshed from Cn with this
                                                ' cell's plant, position and day, the flag "S", and
                                                ' Cn's OraModifica.
                                                nuovoord = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(Cn, Tr, numerori.Split("-")(0), numerori.Split("-")(1), "")
                                                If nuovoord.Chiave <= 0 Then
                                                    Throw New Exception("er_recuperaOrdineMelrotro_" & numerori)
                                                End If
                                                If Not FunzioniOrdiniProduzione.ModificaOrdineProduzioneMELROTRO(CnAS, TrAS, nuovoord.Chiave, nuovoord.Reparto, nuovoord.Prodotto, nuovoord.DescProd, nuovoord.NumeroOrdine, nuovoord.NumeroRiga, nuovoord.DataOrdineClie, nuovoord.DataConsegnaRich, nuovoord.CodiceOrdine, nuovoord.Lotto, nuovoord.CodiceCommessa, nuovoord.CodCliente, nuovoord.RagioneSocialeClie, nuovoord.DataOrdineProd, ImpiantoDiCiclo.Codice, imp, giorno.AddDays(ii).ToString("yyyyMMdd"), nuovoord.ConfermaDef, nuovoord.QtaOrdine, nuovoord.QtaConsegnata, nuovoord.Disponibilità, nuovoord.Scorta, nuovoord.DscImballo, nuovoord.NrImballi, nuovoord.CapacImballi, nuovoord.Nota1, nuovoord.Nota2, nuovoord.Nota3, nuovoord.Nota4, nuovoord.Nota5, nuovoord.ValiditaDB, nuovoord.ProdRaffinato, nuovoord.SchieraAllergeni, nuovoord.SchieraIncompatibilita, nuovoord.SchieraImpConsentiti, nuovoord.SchieraImpEsclusi, nuovoord.RigaValida, nuovoord.FlagErrore, nuovoord.DescErrore, Now.ToString("yyyyMMdd"), nuovoord.OraModifica, "S", nuovoord.TollTipColonnaSospesi, nuovoord.TooltipCalendario, nuovoord.QtaXLotto, nuovoord.PresenzaInterm, nuovoord.SequenzaGenerazione, "lannetia_fil.") Then
                                                    Throw New Exception("er_ModificaOrdProgMelrotro_ " & nuovoord.Chiave & "-" & nuovoord.SequenzaGenerazione)
                                                End If
                                                imp += 1
                                            End If

                                        End If
                                    Next

                                End If
                            End If
                        Next
                    End If
                Next

            End If
            ' CnAS is committed here, before the procedure and the sync. Once committed,
            ' TrAS.Connection is Nothing, so a failure later rolls back only Tr and leaves the
            ' CnAS changes in place.
            TrAS.Commit()

            'implementazione per aggiornare il campo prepulizia anche in seguito ad una riorganizzazione di un ordine
            'devo creare la stringa per il richiamo del pgm as400 prepulizia
            Dim reparto As String
            strStringaSql = ""
            ' Only the department of the last order loaded from Cn in either loop is used for the
            ' procedure call and the synchronisation below.
            reparto = nuovoord.Reparto
            ' Single quotes are doubled inside the literal, so a department O'X is sent as 'O''X'.
            strStringaSql = "CALL LANNETIA_OBJV3.PDPRO00C('" & (reparto & "").Replace("'", "''") & "')"
            ' The CALL runs on CnAS without a transaction, since TrAS is already committed.
            UpdPrePul = New OdbcCommand(strStringaSql, CnAS)
            nrRecord = 0
            nrRecord = UpdPrePul.ExecuteNonQuery()

            ' The sync receives Cn with its open transaction Tr and CnAS with none. A True result
            ' commits Tr; False raises an error, so the catch rolls Tr back.
            Dim SintesiOk As Boolean = FunzioniOrdiniProduzione.SincronizzaOrdiniAS400(Cn, Tr, CnAS, Nothing, nuovoord.Reparto)

            If SintesiOk = True Then
                Tr.Commit()

            Else
                Throw New Exception("er_SincronizzaOrdiniAS400_" & nuovoord.Reparto)
            End If

            ' Closing here is on the success path; the Finally block covers the failure path.
            Cn.Close()

            CnAS.Close()


            ' Empty code on success; the catch passes "er_confermasimulazioneprogprod" instead.
            RicaricaCalendario("")
        Catch ex As Exception

            ' A committed or rolled-back OdbcTransaction has Connection Nothing, so this test
            ' skips a transaction that has already completed.
            If Not (Tr Is Nothing) AndAlso Not (Tr.Connection Is Nothing) Then
                Tr.Rollback()
            End If

            If Not TrAS Is Nothing AndAlso Not TrAS.Connection Is Nothing Then
                TrAS.Rollback()
            End If

            ' The error is logged for the current user before the calendar is reloaded with the
            ' error code.
            Utility.LogRecord(ex, Login.Utente)

            RicaricaCalendario("er_confermasimulazioneprogprod")


        Finally

            ' Closes whichever connection an exception left open; on success both are already
            ' closed, and this test then does nothing.
            If CnAS.State <> Data.ConnectionState.Closed Then
                CnAS.Close()
            End If

            If Cn.State <> Data.ConnectionState.Closed Then
                Cn.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Applies new quantities to one order in Cn inside a single transaction. It then adds a script
    ''' that rewrites the order's cell text and, when vaia names a subdivision action, a second
    ''' script that posts that action for the same order into container2. Errors roll back, are
    ''' logged, and reload the calendar with an error code.
    ''' </summary>
    Private Sub ConfermaSingoloProgProd()
        Dim Cn As New OdbcConnection
        Dim tr As OdbcTransaction = Nothing
        Try
            Dim qtaord As Decimal
            Dim giacenzaord As Integer
            Dim chiavecarico As String
            Dim CaricoDiLavoro As PWKernel.FunzioniOrdiniProduzione.OrdineProduzioneMELROTRO

            Cn.ConnectionString = Login.DBAziendaString
            Cn.Open()
            tr = Cn.BeginTransaction

            ' Missing qtaord leaves 0. Otherwise commas become dots before parsing with
            ' FormatoDecimali, so "12,5" gives 12.5.
            qtaord = 0
            If (Request("qtaord") & "").Trim <> "" Then
                qtaord = Decimal.Parse((Request("qtaord") & "").Trim.Replace(",", "."), FormatoDecimali)
            End If

            giacenzaord = 0
            ' qtalotto must be a whole number; a value such as "2.5" makes Integer.Parse throw,
            ' and the catch handles it.
            If (Request("qtalotto") & "").Trim <> "" Then
                giacenzaord = Integer.Parse((Request("qtalotto") & "").Trim)
            End If

            chiavecarico = ""
            ' chiavecarico is required; without it the error message ends with an empty key.
            If (Request("chiavecarico") & "").Trim <> "" Then
                chiavecarico = (Request("chiavecarico") & "").Trim
            Else
                Throw New Exception("er_recuperaOrdineMelrotro_" & (Request("chiavecarico") & "").Trim)
            End If

            CaricoDiLavoro = Nothing

            'strada se proviene da ordini sospesi
            'recupero ordine
            CaricoDiLavoro = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(Cn, tr, chiavecarico.Split("-")(0), chiavecarico.Split("-")(1), "")
            ' Key "123-4" splits into Chiave "123" and sequence "4"; a non-positive Chiave means
            ' no such order in Cn.
            If CaricoDiLavoro.Chiave <= 0 Then
                Throw New Exception("er_recuperaOrdineMelrotro_" & chiavecarico)
            End If


            ' Passes the Chiave and SequenzaGenerazione read back from Cn rather than the raw
            ' request text.
            If Not FunzioniOrdiniProduzione.ModificaQtaOrdProdMELROTRO(Cn, tr, CaricoDiLavoro.Chiave, qtaord, giacenzaord, CaricoDiLavoro.SequenzaGenerazione) Then
                Throw New Exception("er_ModificaOrdProgMelrotro_" & CaricoDiLavoro.Chiave)
            End If



            ' Committed before any script is built, so a later error no longer rolls back:
            ' tr.Connection is Nothing by then.
            tr.Commit()
            Cn.Close()


            Dim scriptelm As HtmlGenericControl
            scriptelm = New HtmlGenericControl("script")
            '21-02-2011 correzione bug vipera 0001293: in provenienza sospesi la cella col numero non cambiava testo
            If (Request("provenienza") & "").Trim = "sospesi" Then
                ' qtaord is turned to text and parsed again, then formatted with "N" plus
                ' NumeroDecimali: 12.5 with 2 decimals shows as "12.50". idli is
                ' JavaScript-encoded before being placed in the string.
                scriptelm.InnerHtml &= "CambiaDescULSingolo('" & System.Web.HttpUtility.JavaScriptStringEncode((Request("idli") & "").Trim) & "','" & Decimal.Parse(qtaord).ToString("N" & NumeroDecimali) & "');"
            Else
                scriptelm.InnerHtml &= "CambiaDescULSingolo('" & System.Web.HttpUtility.JavaScriptStringEncode((Request("idli") & "").Trim) & "','" & Decimal.Parse(qtaord).ToString("N" & NumeroDecimali) & "');"
            End If


            ' The refresh script is added whether or not a follow-up action is requested.
            Me.Controls.Add(scriptelm)


            ' Without vaia, only the refresh script is sent.
            If (Request("vaia") & "").Trim <> "" Then
                ' se lo sposto nel container2
                If (Request("vaia") & "").Trim = "eliminasuddivisione" Then

                    scriptelm = New HtmlGenericControl("script")

                    Dim url As String
                    url = "app=" & Request("app")
                    url &= "&page=" & Request("page")

                    url &= "&azione=eliminasuddivisione"
                    ' The key in the follow-up request is rebuilt from the loaded order, in the
                    ' same "Chiave-SequenzaGenerazione" form the method reads.
                    url &= "&chiavecarico=" & CaricoDiLavoro.Chiave & "-" & CaricoDiLavoro.SequenzaGenerazione
                    url &= "&idli=" & (Request("idli") & "").Trim
                    url &= "&provenienza=" & Request("provenienza")
                    url &= "&idul=" & Request("idul")

                    GeneraUrl(url, True, True, True)
                    ' Posts the built URL through AjaxExecute, targeting the element named by
                    ' container2, which is JavaScript-encoded.
                    scriptelm.InnerHtml &= "AjaxExecute('" & url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"
                    Me.Controls.Add(scriptelm)

                ElseIf (Request("vaia") & "").Trim = "suddividiordine" Then

                    scriptelm = New HtmlGenericControl("script")

                    Dim url As String
                    url = "app=" & Request("app")
                    url &= "&page=" & Request("page")

                    url &= "&azione=suddividiordine"
                    ' Same follow-up request as the branch above, differing only in
                    ' azione=suddividiordine.
                    url &= "&chiavecarico=" & CaricoDiLavoro.Chiave & "-" & CaricoDiLavoro.SequenzaGenerazione
                    url &= "&idli=" & (Request("idli") & "").Trim
                    url &= "&provenienza=" & Request("provenienza")
                    url &= "&idul=" & Request("idul")

                    GeneraUrl(url, True, True, True)
                    scriptelm.InnerHtml &= "AjaxExecute('" & url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"
                    Me.Controls.Add(scriptelm)

                End If

            End If

        Catch ex As Exception
            If Not (tr Is Nothing) AndAlso Not (tr.Connection Is Nothing) Then
                tr.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)

            RicaricaCalendario("er_confermasimulazioneprogprod")

        Finally
            If Cn.State <> Data.ConnectionState.Closed Then
                Cn.Close()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Shows one order's details in a popup window. The order is read from Cn without a
    ''' transaction, and the window gets keyboard handling plus two empty containers, Container4 and
    ''' Container5. Errors are only logged, so on failure no window and no error reload reach the
    ''' page.
    ''' </summary>
    Private Sub GeneraWindowInfoOrdine()
        Dim Cn As New OdbcConnection
        Try

            Cn.ConnectionString = Login.DBAziendaString
            Cn.Open()

            ' The id "windowinfoordine" must match the one in OnCloseWindow and in the
            ' KeyboardManager below, so that closing the window deactivates the same key lists.
            Dim WindowPadre As New WebWindow.WebWindow(Login, "windowinfoordine", True, Request("container2"))

            ' When the language table lacks the entry, the key text itself becomes the title.
            If Language.ContainsKey("infoordine") Then
                WindowPadre.Title = Language("infoordine")
            Else
                WindowPadre.Title = ("infoordine")
            End If

            WindowPadre.Width = 800
            WindowPadre.Height = 310
            ' Closing the window deactivates both key lists registered below, by the same two ids.
            WindowPadre.OnCloseWindow = "DeActivateActionKeyList('windowinfoordine');DeActivateFunctionKeyList('toolwindowinfoordine');"

            Dim CaricoDiLavoro As PWKernel.FunzioniOrdiniProduzione.OrdineProduzioneMELROTRO
            CaricoDiLavoro = Nothing

            Dim chiavecarico As String

            chiavecarico = ""
            If (Request("chiavecarico") & "").Trim <> "" Then
                chiavecarico = (Request("chiavecarico") & "").Trim
            Else
                Throw New Exception("er_RecuperaOrdineProduzioneMELROTRO_" & (Request("chiavecarico") & "").Trim)
            End If

            ' Read-only lookup through the overload without a transaction; key "123-4" gives
            ' Chiave "123" and sequence "4".
            CaricoDiLavoro = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(Cn, chiavecarico.Split("-")(0), chiavecarico.Split("-")(1), "")
            If CaricoDiLavoro.Chiave <= 0 Then
                Throw New Exception("er_RecuperaOrdineProduzioneMELROTRO_" & chiavecarico)
            End If

            ' The order's data table is filled in before the window is added to the control tree.
            GeneraWindowInfoOrdine_Tabella_Dati(WindowPadre, CaricoDiLavoro)
            Me.Controls.Add(WindowPadre)

            Dim actions As KeyboardManager.KeyboardButtonsListAction
            actions = New KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the element whose id is this control's ClientID followed by
            ' "_ButtonConferma".
            actions.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim oeventgest As New KeyboardManager(Login, actions, "windowinfoordine")
            Me.Controls.Add(oeventgest)

            ' Function-key list for the tool window, registered under the id that OnCloseWindow
            ' deactivates.
            Dim kb2 As New KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowinfoordine")
            Me.Controls.Add(kb2)

            ' Container4 and Container5 are added empty, each with a fixed ID.
            Dim DivToolWindow As New HtmlGenericControl("DIV")
            DivToolWindow.ID = "Container4"
            Me.Controls.Add(DivToolWindow)

            DivToolWindow = New HtmlGenericControl("DIV")
            DivToolWindow.ID = "Container5"
            Me.Controls.Add(DivToolWindow)

            ' The connection is closed here on success; the Finally block closes it after an
            ' error.
            Cn.Close()
        Catch ex As Exception
            ' Only logs; unlike the other two methods, no calendar reload with an error code
            ' follows.
            Utility.LogRecord(ex, Login.Utente)

        Finally
            If Cn.State <> Data.ConnectionState.Closed Then
                Cn.Close()
            End If
        End Try

    End Sub

#End Region
End Class
