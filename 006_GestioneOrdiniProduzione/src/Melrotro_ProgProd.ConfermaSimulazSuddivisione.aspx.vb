' Confirms a simulated production schedule inside a single ODBC transaction, in two passes. The
' first pass rewrites each order listed in the "sospesi" request field with an empty plant code
' and zero progressive and day. The second pass walks every plant of the requested department and
' each of seven days from "primogiorno", limited to the datada–dataa range. It writes the orders
' posted for each plant and day into that slot with an increasing progressive. Orders whose key
' prefix matches "chiavecaricoori" are written as a whole split group. Any failure rolls
' everything back, logs the error and reloads the calendar with an error code.
Imports System.Globalization
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class Melrotro_ProgProd
    Inherits System.Web.UI.UserControl

#Region "Metodi e Funzioni generiche Form"

    ''' <summary>
    ''' All reads and writes share one connection and transaction, so either every suspension and
    ''' every assignment is committed, or none is.
    ''' </summary>
    Private Sub ConfermaSimulazProgProdSuddivisione()
        ' DBTransaction starts as Nothing so the Catch block can tell whether BeginTransaction was
        ' reached before rolling back.
        Dim DBConnection As New Odbc.OdbcConnection
        Dim DBTransaction As Odbc.OdbcTransaction = Nothing

        Dim Messaggio As String
        Dim EsitoDuplica As String
        Try
            DBConnection.ConnectionString = Login.DBAziendaString
            DBConnection.Open()
            DBTransaction = DBConnection.BeginTransaction

            Messaggio = ""
            EsitoDuplica = ""

            ' ****************************************************
            ' portare a sospesi l'uuid dell'ordine selezionato dall'elenco sospesi
            ' -altrimenti recupero l'ordine sospeso

            ' *********************************************************************
            ' modifico la voce del sospeso
            ' *********************************************************************
            Dim ordRecoprodSusp As OrdineProduzioneMELROTRO = Nothing
            ' Each entry has the form "key-sequence", for example "1234-2" gives key 1234 and
            ' sequence 2. A missing or empty field splits into one empty entry, which the trim
            ' check below skips.
            Dim listaSospesiToMod As String() = (If(Request("sospesi"), "")).Trim.Split(",")
            For Each sop As String In listaSospesiToMod
                ' ******************************************************************
                ' Se è Suddivisione    ***Suddivisione***    Suddivisione
                ' ******************************************************************
                ' se ho una suddivisione allora lui ha l'uuid e deve tornare in sospesi

                ' se ho una suddivisione allora devo recuperare tutte le suddivisioni che fanno parte delle stessa chiuffa di split
                ' UUId di separazione
                If ((If(sop, "")).Trim <> "") Then
                    ' Recupera l'uuid del selezionato dal sospeso che adesso è già nuovamente sospeso
                    If ((If(Request("chiavecaricoori"), "")).Trim <> "" AndAlso
                        (If(sop.Split("-")(0), "")).Trim() = If(Request("chiavecaricoori"), "").Trim().ToString().Split("-")(0)) Then
                        ' SuddivisioneLinkata
                        Dim listaSuddivisioni As System.Collections.ArrayList = FunzioniOrdiniProduzione.RecuperaListaSuddivisioni(DBConnection, DBTransaction, If(Request("chiavecaricoori"), "").Trim().Split("-")(0))
                        ' Riporto della linkata, se è linkata la riporto anche sul produzione 
                        If (Not listaSuddivisioni Is Nothing AndAlso Not listaSuddivisioni Is DBNull.Value) Then
                            ' When the entry's key prefix equals the prefix of "chiavecaricoori",
                            ' every split returned for that prefix is rewritten, not just the
                            ' listed one. Each matching entry in the list repeats this group
                            ' rewrite with the same values.
                            If (listaSuddivisioni.Count > 0) Then
                                ' Elements are cast to OrdineProduzioneMELROTRO; any other element
                                ' type throws and rolls back.
                                For Each suddiv As OrdineProduzioneMELROTRO In listaSuddivisioni
                                    ' The call copies every field from the loaded split, sets the
                                    ' modification date to today's yyyyMMdd, and passes "", 0, 0
                                    ' in the three slots that the scheduling pass below fills with
                                    ' plant code, progressive and day.
                                    Dim ritorno As Boolean = FunzioniOrdiniProduzione.ModificaOrdineProduzioneMELROTRO(DBConnection, DBTransaction, suddiv.Chiave, suddiv.Reparto, suddiv.Prodotto, suddiv.DescProd,
                                                                      suddiv.NumeroOrdine, suddiv.NumeroRiga, suddiv.DataOrdineClie, suddiv.DataConsegnaRich,
                                                                      suddiv.CodiceOrdine, suddiv.Lotto, suddiv.CodiceCommessa, suddiv.CodCliente, suddiv.RagioneSocialeClie,
                                                                      suddiv.DataOrdineProd, "", 0, 0,
                                                                      suddiv.ConfermaDef, suddiv.QtaOrdine, suddiv.QtaConsegnata, suddiv.Disponibilità, suddiv.Scorta,
                                                                      suddiv.DscImballo, suddiv.NrImballi, suddiv.CapacImballi,
                                                                      suddiv.Nota1, suddiv.Nota2, suddiv.Nota3, suddiv.Nota4, suddiv.Nota5,
                                                                      suddiv.ValiditaDB,
                                                                      suddiv.ProdRaffinato, suddiv.SchieraAllergeni, suddiv.SchieraIncompatibilita, suddiv.SchieraImpConsentiti, suddiv.SchieraImpEsclusi,
                                                                      suddiv.RigaValida, suddiv.FlagErrore, suddiv.DescErrore, DateTime.Now.ToString("yyyyMMdd"), suddiv.OraModifica,
                                                                      "S", suddiv.TollTipColonnaSospesi, suddiv.TooltipCalendario, suddiv.QtaXLotto, suddiv.PresenzaInterm, suddiv.SequenzaGenerazione,
                                                                      "")
                                    ' A false return is turned into an exception carrying key and
                                    ' sequence, so the Catch block rolls back every change made so
                                    ' far.
                                    If (Not ritorno) Then
                                        Throw New Exception("er_ModificaOrdProgMelrotro_" & suddiv.Chiave & "-" & suddiv.SequenzaGenerazione)
                                    End If
                                Next
                            End If
                        End If
                    Else
                        ' tolgo dal sospeso
                        ordRecoprodSusp = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(DBConnection, DBTransaction, CInt(sop.Split("-")(0)), CInt(sop.Split("-")(1)), "")
                        ' A record with a key that is not positive is treated as not found. A
                        ' non-numeric part or a missing "-sequence" part makes CInt or the index
                        ' throw first, with the same rollback.
                        If (Not ordRecoprodSusp.Chiave > 0) Then
                            Throw New Exception("er_recuperaOrdineMelrotro_" & sop)
                        End If
                        ' Same rewrite as for a split group, applied to this single order only:
                        ' fields copied, today as modification date, and plant, progressive and
                        ' day cleared.
                        Dim ritorno As Boolean = FunzioniOrdiniProduzione.ModificaOrdineProduzioneMELROTRO(DBConnection, DBTransaction, ordRecoprodSusp.Chiave, ordRecoprodSusp.Reparto, ordRecoprodSusp.Prodotto, ordRecoprodSusp.DescProd,
                                                                    ordRecoprodSusp.NumeroOrdine, ordRecoprodSusp.NumeroRiga, ordRecoprodSusp.DataOrdineClie, ordRecoprodSusp.DataConsegnaRich,
                                                                    ordRecoprodSusp.CodiceOrdine, ordRecoprodSusp.Lotto, ordRecoprodSusp.CodiceCommessa, ordRecoprodSusp.CodCliente, ordRecoprodSusp.RagioneSocialeClie,
                                                                    ordRecoprodSusp.DataOrdineProd, "", 0, 0,
                                                                    ordRecoprodSusp.ConfermaDef, ordRecoprodSusp.QtaOrdine, ordRecoprodSusp.QtaConsegnata, ordRecoprodSusp.Disponibilità, ordRecoprodSusp.Scorta,
                                                                    ordRecoprodSusp.DscImballo, ordRecoprodSusp.NrImballi, ordRecoprodSusp.CapacImballi, ordRecoprodSusp.Nota1, ordRecoprodSusp.Nota2, ordRecoprodSusp.Nota3, ordRecoprodSusp.Nota4, ordRecoprodSusp.Nota5,
                                                                    ordRecoprodSusp.ValiditaDB,
                                                                    ordRecoprodSusp.ProdRaffinato, ordRecoprodSusp.SchieraAllergeni, ordRecoprodSusp.SchieraIncompatibilita, ordRecoprodSusp.SchieraImpConsentiti, ordRecoprodSusp.SchieraImpEsclusi,
                                                                    ordRecoprodSusp.RigaValida, ordRecoprodSusp.FlagErrore, ordRecoprodSusp.DescErrore, DateTime.Now.ToString("yyyyMMdd"), ordRecoprodSusp.OraModifica,
                                                                    "S", ordRecoprodSusp.TollTipColonnaSospesi, ordRecoprodSusp.TooltipCalendario, ordRecoprodSusp.QtaXLotto, ordRecoprodSusp.PresenzaInterm, ordRecoprodSusp.SequenzaGenerazione,
                                                                    "")
                        ' The error message identifies the failing order by key and generation
                        ' sequence for the log.
                        If (Not ritorno) Then
                            Throw New Exception("er_ModificaOrdProgMelrotro_" & ordRecoprodSusp.Chiave & "-" & ordRecoprodSusp.SequenzaGenerazione)
                        End If
                    End If
                End If
            Next

            ' ****************************************************
            ' portare a produzione i sospesi creati
            ' ****************************************************
            Dim data As Date = DateTime.ParseExact((If(Request("primogiorno"), "")).Trim(), "yyyyMMdd", New DateTimeFormatInfo)

            ' The week start parsed just above must be an exact yyyyMMdd string. A missing or
            ' malformed value throws and rolls back the suspensions already written.
            Dim listaImpianti As System.Collections.ArrayList = Nothing
            ' Without a department the plant list stays Nothing. The scheduling pass is then
            ' skipped and only the suspensions are committed.
            If ((If(Request("repartoprod"), "")).Trim <> "") Then
                listaImpianti = FunzioniAnagrafiche.RecuperaListaImpiantiDaReparto(DBConnection, DBTransaction, (If(Request("repartoprod"), "")).Trim)
            End If

            ' Days are compared as eight-digit yyyyMMdd integers, which sort in calendar order. If
            ' "dataa" is absent it stays 0, no day can pass the upper bound, and nothing is
            ' scheduled.
            Dim datadaProgex As Integer = 0
            If ((If(Request("datada"), "")).Trim <> "") Then
                ' Integer.Parse receives the untrimmed value, so surrounding spaces or non-digits
                ' throw and roll back the whole confirmation.
                datadaProgex = Integer.Parse(Request("datada"))
            End If

            Dim dataaProgex As Integer = 0
            If ((If(Request("dataa"), "")).Trim <> "") Then
                dataaProgex = Integer.Parse(Request("dataa"))
            End If

            ' The list is checked against both DBNull and Nothing before Count is read, so an
            ' empty or missing plant list simply skips scheduling.
            If (Not listaImpianti Is DBNull.Value AndAlso Not listaImpianti Is Nothing AndAlso listaImpianti.Count > 0) Then
                Dim impianto As ImpiantoProduzione
                Dim ordRecoprod As OrdineProduzioneMELROTRO = Nothing
                ' Each ArrayList element is cast to ImpiantoProduzione; an element of any other
                ' type throws and rolls back.
                For Each impiantoCella As ImpiantoProduzione In listaImpianti
                    impianto = impiantoCella

                    ' Plants with a blank code are skipped, because the code is needed to build
                    ' the request field names below.
                    If ((If(impianto.Codice, "")).Trim() <> "") Then
                        ' Ciclare per tutte le date
                        For i As Integer = 0 To 6
                            ' Of the seven days from the week start, only those inside
                            ' datada–dataa are processed. If the range covers just the first three
                            ' days, offsets 3 to 6 are ignored.
                            If (CInt(data.AddDays(i).ToString("yyyyMMdd")) >= datadaProgex AndAlso CInt(data.AddDays(i).ToString("yyyyMMdd")) <= dataaProgex) Then
                                ' The posted field name is the plant code followed by "_Data" and
                                ' the day as yyyyMMdd. Its value is a comma list of "key-sequence"
                                ' entries in their displayed order.
                                If ((If(Request((impianto.Codice) & "_Data" & data.AddDays(i).ToString("yyyyMMdd")), "")).Trim() <> "") Then
                                    ' The progressive restarts at 0 for each plant and day and
                                    ' grows by one per order written. For example, a single order
                                    ' then a three-split group get 0, then 1, 2 and 3.
                                    Dim progressivo As Integer = 0
                                    For Each su As String In (If(Request((impianto.Codice) & "_Data" & data.AddDays(i).ToString("yyyyMMdd")), "")).Trim().Split(",")
                                        ' Empty entries, such as those produced by a trailing
                                        ' comma, are ignored and do not consume a progressive.
                                        If (Not (If(su, "")).Trim = "") Then
                                            ' ****************************************************
                                            ' per ogni suddivisione selezionata TUTTE DA INSERIRE INSIEME
                                            ' ****************************************************
                                            ' trovare tutti i parametri del corrispettivo codice ordine
                                            ' recuperarmi le information per la suddivisione da inserire
                                            If ((If(Request("chiavecaricoori"), "")).Trim <> "" AndAlso
                                                (If(su.Split("-")(0), "")).Trim() = If(Request("chiavecaricoori"), "").Trim().ToString().Split("-")(0)) Then
                                                ' SuddivisioneLinkata o quella che altrimenti va su produzione

                                                ' Riporto della linkata, se è linkata la riporto anche sul produzione 
                                                Dim listaSuddivisioni As System.Collections.ArrayList = FunzioniOrdiniProduzione.RecuperaListaSuddivisioni(DBConnection, DBTransaction, If(Request("chiavecaricoori"), "").Trim().Split("-")(0))
                                                ' Riporto della linkata, se è linkata la riporto anche sul produzione 
                                                If (Not listaSuddivisioni Is Nothing AndAlso Not listaSuddivisioni Is DBNull.Value) Then
                                                    ' All splits sharing the "chiavecaricoori" prefix
                                                    ' are moved together into this plant and day. If the
                                                    ' prefix appears more than once in the list, the
                                                    ' group is written again with later progressives.
                                                    If (listaSuddivisioni.Count > 0) Then
                                                        For Each suddiv As OrdineProduzioneMELROTRO In listaSuddivisioni
                                                            ' Unlike the suspension pass, this call passes the
                                                            ' plant code, the current progressive and the day as
                                                            ' an integer yyyyMMdd. All other fields are copied
                                                            ' unchanged, apart from the modification date.
                                                            Dim ritorno As Boolean = FunzioniOrdiniProduzione.ModificaOrdineProduzioneMELROTRO(DBConnection, DBTransaction, suddiv.Chiave, suddiv.Reparto, suddiv.Prodotto, suddiv.DescProd,
                                                                              suddiv.NumeroOrdine, suddiv.NumeroRiga, suddiv.DataOrdineClie, suddiv.DataConsegnaRich,
                                                                              suddiv.CodiceOrdine, suddiv.Lotto, suddiv.CodiceCommessa, suddiv.CodCliente, suddiv.RagioneSocialeClie,
                                                                              suddiv.DataOrdineProd, impianto.Codice, progressivo, CInt(data.AddDays(i).ToString("yyyyMMdd")),
                                                                              suddiv.ConfermaDef, suddiv.QtaOrdine, suddiv.QtaConsegnata, suddiv.Disponibilità, suddiv.Scorta,
                                                                              suddiv.DscImballo, suddiv.NrImballi, suddiv.CapacImballi,
                                                                              suddiv.Nota1, suddiv.Nota2, suddiv.Nota3, suddiv.Nota4, suddiv.Nota5,
                                                                              suddiv.ValiditaDB,
                                                                              suddiv.ProdRaffinato, suddiv.SchieraAllergeni, suddiv.SchieraIncompatibilita, suddiv.SchieraImpConsentiti, suddiv.SchieraImpEsclusi,
                                                                              suddiv.RigaValida, suddiv.FlagErrore, suddiv.DescErrore, DateTime.Now.ToString("yyyyMMdd"), suddiv.OraModifica,
                                                                              "S", suddiv.TollTipColonnaSospesi, suddiv.TooltipCalendario, suddiv.QtaXLotto, suddiv.PresenzaInterm, suddiv.SequenzaGenerazione,
                                                                              "")
                                                            ' A failed update aborts the whole confirmation
                                                            ' through the Catch block.
                                                            If (Not ritorno) Then
                                                                Throw New Exception("er_ModificaOrdProgMelrotro_" & suddiv.Chiave & "-" & suddiv.SequenzaGenerazione)
                                                            End If
                                                            ' Each split in the group takes its own consecutive
                                                            ' progressive within the slot.
                                                            progressivo += 1
                                                        Next
                                                    End If
                                                End If
                                            Else
                                                ' An entry outside the linked group is loaded by its
                                                ' own key and sequence. Malformed entries make CInt
                                                ' or the index throw, which rolls back.
                                                ordRecoprod = FunzioniOrdiniProduzione.RecuperaOrdineProduzioneMELROTRO(DBConnection, DBTransaction, CInt(su.Split("-")(0)), CInt(su.Split("-")(1)), "")
                                                ' A record whose key is not positive counts as not
                                                ' found and stops the confirmation.
                                                If (Not ordRecoprod.Chiave > 0) Then
                                                    Throw New Exception("er_recuperaOrdineMelrotro_" & su)
                                                End If
                                                ' The single order is written into this plant and
                                                ' day with the current progressive, keeping all its
                                                ' other loaded fields.
                                                Dim ritorno As Boolean = FunzioniOrdiniProduzione.ModificaOrdineProduzioneMELROTRO(DBConnection, DBTransaction, ordRecoprod.Chiave, ordRecoprod.Reparto, ordRecoprod.Prodotto, ordRecoprod.DescProd,
                                                                         ordRecoprod.NumeroOrdine, ordRecoprod.NumeroRiga, ordRecoprod.DataOrdineClie, ordRecoprod.DataConsegnaRich,
                                                                         ordRecoprod.CodiceOrdine, ordRecoprod.Lotto, ordRecoprod.CodiceCommessa, ordRecoprod.CodCliente, ordRecoprod.RagioneSocialeClie,
                                                                         ordRecoprod.DataOrdineProd, impianto.Codice, progressivo, CInt(data.AddDays(i).ToString("yyyyMMdd")),
                                                                         ordRecoprod.ConfermaDef, ordRecoprod.QtaOrdine, ordRecoprod.QtaConsegnata, ordRecoprod.Disponibilità, ordRecoprod.Scorta,
                                                                         ordRecoprod.DscImballo, ordRecoprod.NrImballi, ordRecoprod.CapacImballi, ordRecoprod.Nota1, ordRecoprod.Nota2, ordRecoprod.Nota3, ordRecoprod.Nota4, ordRecoprod.Nota5,
                                                                         ordRecoprod.ValiditaDB,
                                                                         ordRecoprod.ProdRaffinato, ordRecoprod.SchieraAllergeni, ordRecoprod.SchieraIncompatibilita, ordRecoprod.SchieraImpConsentiti, ordRecoprod.SchieraImpEsclusi,
                                                                         ordRecoprod.RigaValida, ordRecoprod.FlagErrore, ordRecoprod.DescErrore, DateTime.Now.ToString("yyyyMMdd"), ordRecoprod.OraModifica,
                                                                         "S", ordRecoprod.TollTipColonnaSospesi, ordRecoprod.TooltipCalendario, ordRecoprod.QtaXLotto, ordRecoprod.PresenzaInterm, ordRecoprod.SequenzaGenerazione,
                                                                         "")
                                                ' Stops the confirmation, and the Catch block rolls
                                                ' back every change made so far.
                                                If (Not ritorno) Then
                                                    Throw New Exception("er_ModificaOrdProgMelrotro_ " & ordRecoprod.Chiave & "-" & ordRecoprod.SequenzaGenerazione)
                                                End If
                                                ' The next order in the same plant and day follows
                                                ' this one in sequence.
                                                progressivo += 1
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                Next
            End If

            ' ****************************************************
            ' commit del db
            ' ****************************************************

            DBTransaction.Commit()
            ' The connection is closed right after the commit. The Finally block checks the state,
            ' so it does not close it a second time.
            DBConnection.Close()

            ' On success the calendar reload receives an empty code; the Catch block passes an
            ' error key instead.
            RicaricaCalendario("")
        Catch ex As Exception
            ' An exception can arise before the transaction exists, for example if opening the
            ' connection fails, so rollback runs only when one was started.
            If Not DBTransaction Is Nothing Then
                DBTransaction.Rollback()
            End If
            ' The exception is logged with the current user before the calendar is reloaded with
            ' the confirmation error key.
            Utility.LogRecord(ex, Login.Utente)
            RicaricaCalendario("er_confermasimulazioneprogprod")
        Finally
            ' On the error path the connection may still be open after the rollback. Closing it
            ' here covers both outcomes.
            If (DBConnection.State <> ConnectionState.Closed) Then
                DBConnection.Close()
            End If
        End Try
    End Sub

#End Region

End Class
