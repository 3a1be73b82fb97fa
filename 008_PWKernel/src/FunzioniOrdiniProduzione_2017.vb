' Spreads production-order time and quantity over the working days of a work centre's production
' calendar, rebuilds those day loads when production is recorded, and reads a lot-change recording
' by key. RicalcolaCaricoProduzionePrevistoFase turns a phase's planned times into forecast loads.
' AggiornaAvanzProdCarichiProdProgr turns closed recordings into recorded loads and deletes
' programmed loads dated before the last recorded day. It then hands the next programmed load to
' RiproporCaricoProduzione and recalculates the forecast for the unprogrammed rest.
' RiproporCaricoProduzione deletes a load and its later siblings and respreads the remaining
' quantity day by day at a quantity-per-hour rate. Overloads without connection arguments open
' their own connection and transaction and commit or roll back, while overloads that take them
' leave transaction control to the caller and signal failure only by returning False or Nothing
' after logging.
Imports System.Globalization
Partial Public Class FunzioniOrdiniProduzione


#Region " Semilavorati "


#Region " Carichi "


#Region "Funzioni Private per operazioni su Database"


    ''' <summary>
    ''' Replaces the forecast loads of a phase: it drops the existing ones, then fills the planned
    ''' work centre's working days between DataInizioFase and DataFineFase in date order until the
    ''' phase time for QuantitaApprovvigionamento is used up. It runs inside the caller's
    ''' transaction and returns False after logging on any failure, so the caller must roll back.
    ''' When the phase has no planned work centre nothing is inserted, yet the old loads are still
    ''' deleted.
    ''' </summary>
    Public Function RicalcolaCaricoProduzionePrevistoFase(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                    ByVal FasepProd As FasediProduzione, ByVal QuantitaApprovvigionamento As Decimal,
                                                    ByVal DataInizioFase As Integer, ByVal DataFineFase As Integer) As Boolean
        Try


            ' Old forecast loads are removed first, so each call rebuilds the set from scratch
            ' rather than adding to it.
            If Not EliminaCaricoProduzionePrevistoFase(DBdata, DBdataTran, FasepProd.Chiave) Then
                Throw New Exception("er_EliminaCaricoProduzionePrevistoFase")
            End If

            Dim TempoPrevistoTotale As New Decimal
            TempoPrevistoTotale = 0

            ' Setup time counts only while nothing of the phase is programmed yet; once some
            ' quantity is programmed it is left out.
            If FasepProd.QuantitaProgrammata = 0 Then
                TempoPrevistoTotale += FasepProd.TempoAttrezzaggioPrev
            End If

            ' Machine and labour times refer to the whole phase quantity, so they are scaled to
            ' the supplied quantity, less the overlap share. Example: Quantita 100, machine 10,
            ' labour 5, overlap 0, supply 50, setup 2 with nothing programmed gives 2 + 5 + 2.5 =
            ' 9.5 hours. With Quantita zero only the setup time remains and no division is done.
            If FasepProd.Quantita > 0 Then
                TempoPrevistoTotale += (FasepProd.TempoMacchinaPrev / FasepProd.Quantita) * QuantitaApprovvigionamento
                TempoPrevistoTotale += (FasepProd.TempoManodoperaPrev / FasepProd.Quantita) * QuantitaApprovvigionamento

                TempoPrevistoTotale -= (FasepProd.TempoSovrapposizionePrev / FasepProd.Quantita) * QuantitaApprovvigionamento
            End If

            ' Hours still to place, decreased day by day; the unrounded total is kept for the
            ' quantity-per-hour split below.
            Dim TempoPrevistoResiduo As Decimal = Math.Round(TempoPrevistoTotale, 2)


            Dim GGInseriti As Boolean = False

            If (FasepProd.CentroDiLavoroPrevisto & "").Trim <> "" Then
                'Carico Produzione Previsto

                Dim ChiaveCaricoProd As Integer = 0

                Dim QuantitaResidua As Decimal = QuantitaApprovvigionamento


                ' Only working days (type 'L' with positive hours) of the planned work centre,
                ' bounded by the phase window in the integer form of DATA, sorted ascending so the
                ' earliest days are filled first.
                Dim ListaGiorniLavorativi As String = "SELECT DATA, ORELAVORATIVE" _
                 & " FROM dt_calendar_prz" _
                 & " WHERE IMPIANTO=?" _
                 & " AND TIPOGIORNO='L' AND ORELAVORATIVE>0" _
                 & " AND DATA>=" & DataInizioFase
                ListaGiorniLavorativi &= " AND DATA<=" & DataFineFase
                ListaGiorniLavorativi &= " ORDER BY DATA"

                Dim CmdGiorniLavorativi As New Odbc.OdbcCommand(ListaGiorniLavorativi, DBdata, DBdataTran)
                CmdGiorniLavorativi.Parameters.AddWithValue("@IMPIANTO", FasepProd.CentroDiLavoroPrevisto)
                Dim MyDAGiorniLavorativi As New Odbc.OdbcDataAdapter(CmdGiorniLavorativi)
                Dim RigaGL As DataRow
                Dim RigheGiorniLavorativi As New DataTable
                MyDAGiorniLavorativi.Fill(RigheGiorniLavorativi)

                ' If the window holds no working day, nothing is inserted and the method still
                ' returns True.
                For Each RigaGL In RigheGiorniLavorativi.Rows
                    GGInseriti = True
                    Dim OreCarico As Decimal = 0
                    ' Hours for the day are the smaller of the day's working hours and the hours
                    ' still to place.
                    If RigaGL.Item("ORELAVORATIVE") > TempoPrevistoResiduo Then
                        OreCarico = TempoPrevistoResiduo
                    Else
                        OreCarico = RigaGL.Item("ORELAVORATIVE")
                    End If

                    Dim TempoDaDistribuire As Decimal = 0


                    ' The day's quantity is proportional to its hours: supply divided by total
                    ' time, times hours. Continuing the example, an 8-hour day gets 50 / 9.5 * 8 =
                    ' 42.11 and the next day, with 1.5 hours left, gets 7.89. With zero total time
                    ' the whole supply goes on the first day.
                    If TempoPrevistoTotale > 0 Then
                        TempoDaDistribuire = (QuantitaApprovvigionamento / TempoPrevistoTotale) * (OreCarico)
                    Else
                        TempoDaDistribuire = QuantitaApprovvigionamento
                    End If
                    TempoDaDistribuire = Math.Round(TempoDaDistribuire, 2)

                    ' Rounding can exceed what is left, so the day's quantity is capped at the
                    ' remaining quantity and the remainder never goes negative.
                    If QuantitaResidua < TempoDaDistribuire Then
                        TempoDaDistribuire = QuantitaResidua
                    End If


                    QuantitaResidua -= TempoDaDistribuire


                    ' A day is written if it carries a rounded quantity or any hours; the hours
                    ' are subtracted only when a row is actually inserted.
                    If Math.Round(TempoDaDistribuire, 0) > 0 OrElse Math.Round(OreCarico, 2) > 0 Then


                        ' ChiaveCaricoProd ends up holding the key of the last inserted load,
                        ' which is the one adjusted after the loop.
                        ChiaveCaricoProd = InserisciCaricoProduzione(DBdata, DBdataTran, TipoRigaCaricoProduzione.OridineProduzionePrevisione,
                                                                             RigaGL.Item("DATA"), FasepProd.ChiaveOrdine, FasepProd.Chiave, 0,
                                                                             FasepProd.CodiceProdotto, FasepProd.UnitaMisura,
                                                                           TempoDaDistribuire, OreCarico,
                                                                           FasepProd.CentroDiLavoroPrevisto, FasepProd.LineaProduzione, FasepProd.Reparto)

                        If ChiaveCaricoProd <= 0 Then
                            Throw New Exception("er_InserisciCaricoProduzione")
                        End If


                        TempoPrevistoResiduo -= OreCarico
                    End If

                    ' Stop as soon as the time is used up; the remaining days in the window get no
                    ' row.
                    If TempoPrevistoResiduo <= 0 Then
                        Exit For
                    End If

                Next


                ' When the window runs out of days before all the time is placed, the last
                ' inserted load absorbs the leftover hours and quantity; if no load was inserted
                ' the leftover is not written anywhere.
                If TempoPrevistoResiduo > 0 AndAlso ChiaveCaricoProd > 0 Then
                    'se non è stata completamente ridistribuita la quantità, POSSO modificare il carico più consistente h

                    If Not ModificaTempoCaricoProduzione(DBdata, DBdataTran, ChiaveCaricoProd, TempoPrevistoResiduo, QuantitaResidua) Then
                        Throw New Exception("er_ModificaTempoCaricoProduzione")
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            ' Failures are logged under the current user and reported only as False; no rollback
            ' happens here.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection on the company database, runs the whole update in one transaction
    ''' and commits only if every step succeeded.
    ''' </summary>
    Public Function AggiornaAvanzProdCarichiProdProgr(ByVal ChiaveProgramma As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            '–---------- CARICHO PROGRAMMA RILEVAZIONE -------------------
            If Not AggiornaAvanzProdCarichiProdProgr(DBdata, DBdataTran, ChiaveProgramma) Then
                Throw New Exception("er_AggiornaAvanzProdCarichiProdProgr")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            ' The rollback undoes all deletions and insertions made by the nested calls, since
            ' they share this transaction.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Makes sure the connection is closed whether the method returned normally or failed.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the production program by key and delegates to the overload that works on the program
    ''' object, within the caller's transaction; a key that resolves to no program counts as a
    ''' failure.
    ''' </summary>
    Public Function AggiornaAvanzProdCarichiProdProgr(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                               ByVal ChiaveProgramma As Integer) As Boolean


        Try

            Dim ProgrammaDB As ProgrammaProduzione = RecuperaProgrammaProduzione(DBdata, DBdataTran, ChiaveProgramma)
            If ProgrammaDB.Chiave <= 0 Then
                Throw New Exception("er_RecuperaProgrammaProduzione")
            End If
            If Not AggiornaAvanzProdCarichiProdProgr(DBdata, DBdataTran, ProgrammaDB) Then
                Throw New Exception("er_AggiornaAvanzProdCarichiProdProgr")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds a program's loads from its shop-floor recordings: recorded loads are inserted per
    ''' recorded day, programmed loads before the latest recorded day are deleted, the next
    ''' programmed load is respread from that day, and the forecast for the phase's unprogrammed
    ''' quantity is recomputed. A program with no work centre is left untouched and the method still
    ''' returns True.
    ''' </summary>
    Public Function AggiornaAvanzProdCarichiProdProgr(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                               ByVal ProgrammaOrigine As ProgrammaProduzione) As Boolean


        Try

            If (ProgrammaOrigine.Impianto & "").Trim <> "" Then


                ' The phase's forecast loads are dropped up front; they are rebuilt at the end
                ' only if something was recorded and the phase still has unprogrammed quantity.
                If Not EliminaCaricoProduzionePrevistoFase(DBdata, DBdataTran, ProgrammaOrigine.ChiaveFase) Then
                    Throw New Exception("er_EliminaCaricoProduzionePrevistoOrdine")
                End If

                'RECUPERO FASE 
                Dim Fase As FasediProduzione = RecuperaFasediProduzione(DBdata, DBdataTran, ProgrammaOrigine.ChiaveFase)
                If Fase.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaFasediProduzione")
                End If

                'ELIMINO CARICHI PROGRAMMATI NON VALIDI 
                Dim ElencoCarichiProgrammati As ArrayList = RecuperaListaCarichiProduzioneDaProgrammaTipo(DBdata, DBdataTran, ProgrammaOrigine.Chiave, TipoRigaCaricoProduzione.OrdineProduzioneProgrammato)


                ' This program's rows with TIPORIGA 'OR' are deleted before the closed recordings
                ' are turned into loads below.
                Dim SQLQuery As String = "DELETE FROM dt_ordprz_prog_gg " _
                 & " WHERE DITTA=?"
                SQLQuery &= " AND CHIAVEPROGRAMMA=" & ProgrammaOrigine.Chiave
                SQLQuery &= " AND TIPORIGA='OR'"
                Dim CmdDelete As New Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
                CmdDelete.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

                Dim RigheDel As Integer = CmdDelete.ExecuteNonQuery

                '---------------------------------------
                'CARICO RILEVAZIONE 
                '---------------------------------------
                Dim TotaleQTA As Decimal = 0
                Dim TotaleOre As Decimal = 0

                Dim CaricoRileveCORRETTO As New CaricoProduzione

                ' Only finished recordings (end time set) count. They are grouped by start date
                ' and end date, summing quantity and net hours (total minus pause), so a recording
                ' that crosses midnight forms its own group and adds a second load on its start
                ' day.
                SQLQuery = "SELECT " & Utility.SQL_DateTimeToDate("DATAORAINIZIO") & " AS DATAINIZIO," & Utility.SQL_DateTimeToDate("DATAORAFINE") & " AS DATAFINE,SUM(QUANTITA) AS QUANTITA,SUM(TOTALEORE-TOTOREPAUSAOR) AS TOTORE FROM dt_ordprz_ril"
                SQLQuery &= " WHERE CHIAVEPROGRAMMA=" & ProgrammaOrigine.Chiave
                SQLQuery &= " AND DATAORAFINE IS NOT NULL"
                SQLQuery &= " GROUP BY " & Utility.SQL_DateTimeToDate("DATAORAINIZIO") & "," & Utility.SQL_DateTimeToDate("DATAORAFINE")
                CmdDelete = New Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
                Dim MyDaRil As New Odbc.OdbcDataAdapter(CmdDelete)
                Dim RigheDatiRil As New DataTable

                MyDaRil.Fill(RigheDatiRil)
                Dim RigaRil As DataRow
                For Each RigaRil In RigheDatiRil.Rows
                    Dim QTA As Decimal = RigaRil.Item("QUANTITA")
                    TotaleQTA += QTA
                    Dim Ore As Decimal = RigaRil.Item("TOTORE")
                    TotaleOre += Ore
                    ' The database date is read as text, parsed with the current culture and
                    ' turned into the integer yyyyMMdd form used for load dates.
                    Dim DataCarico As Integer = Integer.Parse(Date.Parse(CStr(RigaRil.Item("DATAINIZIO"))).ToString("yyyyMMdd"))
                    Dim ChiaveCaricoIns As Integer = InserisciCaricoProduzione(DBdata, DBdataTran, TipoRigaCaricoProduzione.OridineProduzioneRilevato, DataCarico,
                                                                                ProgrammaOrigine.ChiaveOrdine, ProgrammaOrigine.ChiaveFase, ProgrammaOrigine.Chiave,
                                                                                ProgrammaOrigine.CodiceProdotto, ProgrammaOrigine.UM, QTA, Ore,
                                                                                ProgrammaOrigine.Impianto, ProgrammaOrigine.LineaProduzione, ProgrammaOrigine.Reparto)
                    If ChiaveCaricoIns <= 0 Then
                        Throw New Exception("er_InserisciCaricoProduzione")
                    End If

                    ' CaricoRileveCORRETTO only marks that at least one recorded load exists
                    ' (Chiave 1) and keeps the latest recorded date; its time and quantity are
                    ' overwritten by each row and end with the last row's values.
                    If DataCarico > CaricoRileveCORRETTO.Data Then
                        CaricoRileveCORRETTO.Data = DataCarico
                    End If
                    CaricoRileveCORRETTO.Chiave = 1
                    CaricoRileveCORRETTO.TempoTotale = Ore
                    CaricoRileveCORRETTO.Quantita = QTA

                Next

                Dim Rilevato As Decimal = TotaleQTA
                Dim TotORE As Decimal = TotaleOre

                '-----------
                'se c'è almeno un carico rilevato
                If CaricoRileveCORRETTO.Chiave > 0 Then

                    '----------------
                    'delete dei carichi programmati prima di questo
                    Dim ChiaveCaricoProgMax As Integer = 0
                    ' Programmed loads dated before the latest recorded day are deleted. The walk
                    ' stops at the first load on or after that day, so the cut follows dates only
                    ' when the list comes back in date order.
                    For Each ca As CaricoProduzione In ElencoCarichiProgrammati
                        If ca.Data < CaricoRileveCORRETTO.Data Then
                            If Not EliminaCaricoProduzione(DBdata, DBdataTran, ca.Chiave) Then
                                Throw New Exception("er_delete_CaricoOri_" & ca.Chiave)
                            End If
                            Continue For
                        ElseIf ca.Data = CaricoRileveCORRETTO.Data Then
                            ChiaveCaricoProgMax = ca.Chiave
                            Exit For
                        Else
                            ChiaveCaricoProgMax = ca.Chiave
                            Exit For
                        End If
                    Next
                    ' The first programmed load that was not deleted is respread starting from the
                    ' latest recorded day, counting other work-centre loads only on that start
                    ' day.
                    If ChiaveCaricoProgMax > 0 Then
                        ' The integer date is parsed back as yyyyMMdd with a fresh format
                        ' provider, giving midnight of that day.
                        Dim DataProp As Date = Date.ParseExact(CaricoRileveCORRETTO.Data, "yyyyMMdd", New DateTimeFormatInfo)
                        If Not RiproporCaricoProduzione(DBdata, DBdataTran, ChiaveCaricoProgMax, False, DataProp) Then
                            Throw New Exception("er_RiproporCaricoProduzione")
                        End If
                    End If

                    ' Only quantity not yet programmed is forecast, and never more than is still
                    ' to produce. Example: Quantita 100, programmed 60 and produced 70 gives 40,
                    ' capped to 30.
                    If Fase.Quantita > Fase.QuantitaProgrammata Then
                        Dim QtNew As Decimal = Fase.Quantita - Fase.QuantitaProgrammata
                        If QtNew > (Fase.Quantita - Fase.QuantitaProdotta) Then
                            QtNew = Fase.Quantita - Fase.QuantitaProdotta
                        End If
                        'ricalcolo carichi previsoti
                        If Not RicalcolaCaricoProduzionePrevistoFase(DBdata, DBdataTran, Fase, QtNew, Fase.DataInizioProgr, Fase.DataFineProgr) Then
                            Throw New Exception("er_RicalcolaCaricoProduzionePrevistoFase")
                        End If
                    End If
                End If


            End If


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and transaction around the respread, committing on success and
    ''' rolling back on any failure.
    ''' </summary>
    Public Function RiproporCaricoProduzione(ByVal ChiaveCarico As Integer, ByVal ConsideraAltriCarichi As Boolean, ByVal dataInizio As Date) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not RiproporCaricoProduzione(DBdata, DBdataTran, ChiaveCarico, ConsideraAltriCarichi, dataInizio) Then
                Throw New Exception("er_RiproporCaricoProduzione")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a load and respreads its quantity over the work centre's free calendar days, at a
    ''' quantity-per-hour rate taken from the program's actual output or else from the phase's
    ''' planned times. For a programmed load, the program's loads dated after it are deleted as well
    ''' and the program's quantity still to produce is placed; otherwise the whole phase quantity is
    ''' placed.
    ''' </summary>
    Public Function RiproporCaricoProduzione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                             ByVal ChiaveCarico As Integer, ByVal ConsideraAltriCarichi As Boolean, ByVal dataInizio As Date) As Boolean
        Try
            'RECUPERO CARICO ORIGINE 
            Dim CaricoOrigine As CaricoProduzione = RecuperaCaricoProduzione(DBdata, DBdataTran, ChiaveCarico)
            If CaricoOrigine.Chiave <= 0 Then
                Throw New Exception("er_CaricoOrigine")
            End If

            Dim ElencoCarichi As New ArrayList

            Dim Fase As New FasediProduzione
            Dim Programma As New ProgrammaProduzione
            Dim Programmato As Boolean = False
            Dim RapportoProgrammato As Decimal = 0

            ' Only a programmed load tied to a program brings the program's loads and actual
            ' output into play; other loads go straight to the phase.
            If CaricoOrigine.TipoRiga = TipoRigaCaricoProduzione.OrdineProduzioneProgrammato AndAlso CaricoOrigine.ChiaveProgramma > 0 Then
                ElencoCarichi = RecuperaListaCarichiProduzioneDaProgramma(DBdata, DBdataTran, CaricoOrigine.ChiaveProgramma)

                'RECUPERO PROGRAMMA
                Programma = RecuperaProgrammaProduzione(DBdata, DBdataTran, CaricoOrigine.ChiaveProgramma)
                If Programma.Chiave <= 0 Then
                    Throw New Exception("er_ProgrammaOrigine")
                End If


                ' The rate comes from actual output: quantity produced divided by total hours, so
                ' 60 pieces in 5 hours gives 12 per hour. Programmato then also stops other
                ' work-centre loads from being counted on days after the start day.
                If Programma.QuantitaProdotta > 0 Then
                    Dim VeraQtaProgrammata As Decimal = Programma.QuantitaProdotta
                    If VeraQtaProgrammata > 0 Then
                        Programmato = True
                    End If
                    Dim VeraTotaleOre = Programma.TotaleOre

                    RapportoProgrammato = VeraQtaProgrammata / VeraTotaleOre
                End If

            End If
            ' The phase is read when there is no program or no actual rate yet; otherwise Fase
            ' stays an empty instance, and its fields are read later only in the cases that loaded
            ' it.
            If Programma.Chiave <= 0 OrElse RapportoProgrammato = 0 Then
                Fase = RecuperaFasediProduzione(DBdata, DBdataTran, CaricoOrigine.ChiaveFase)
                If Fase.Chiave <= 0 Then
                    Throw New Exception("er_FaseOrigine")
                End If
            End If
            ' The fallback rate comes from planned times: phase quantity over machine plus labour
            ' minus overlap hours, e.g. 120 / (8 + 4 - 2) = 12 per hour. If machine plus labour is
            ' zero, the rate stays 0.
            If RapportoProgrammato = 0 Then
                If Fase.TempoMacchinaPrev + Fase.TempoManodoperaPrev > 0 Then
                    RapportoProgrammato = Fase.Quantita / (Fase.TempoMacchinaPrev + Fase.TempoManodoperaPrev - Fase.TempoSovrapposizionePrev)
                End If
            End If

            ' Load dates are integer yyyyMMdd; the cursor is moved back to dataInizio when that is
            ' earlier than the load date.
            Dim DataRipropCar As Date = Date.ParseExact(CaricoOrigine.Data, "yyyyMMdd", New DateTimeFormatInfo)
            If Integer.Parse(dataInizio.ToString("yyyyMMdd")) < Integer.Parse(DataRipropCar.ToString("yyyyMMdd")) Then
                DataRipropCar = dataInizio
            End If

            ' When starting today, a start time that has already passed is moved to now, so hours
            ' already elapsed today are not offered.
            If dataInizio.ToString("yyyyMMdd") = Date.Now.ToString("yyyyMMdd") Then
                If Date.Now > dataInizio Then
                    dataInizio = Date.Now
                End If
            End If

            Dim QtNomoCaricoPRG As Decimal = 0

            ' The origin load is deleted before free capacity is measured, so its own hours are
            ' not counted against any day.
            If Not EliminaCaricoProduzione(DBdata, DBdataTran, CaricoOrigine.Chiave) Then
                Throw New Exception("er_EliminaCaricoProduzione")
            End If

            ' Only the program's loads dated after the origin are removed; those on the same day
            ' or earlier are kept.
            For Each Carico As CaricoProduzione In ElencoCarichi
                If Carico.Data > CaricoOrigine.Data Then
                    If Not EliminaCaricoProduzione(DBdata, DBdataTran, Carico.Chiave) Then
                        Throw New Exception("er_EliminaCaricoProduzione")
                    End If
                End If
            Next

            ' The quantity to place is what the program still has to produce, or the whole phase
            ' quantity when there is no program.
            If Programma.Chiave > 0 Then
                QtNomoCaricoPRG = Programma.Quantita - Programma.QuantitaProdotta
            Else
                QtNomoCaricoPRG = Fase.Quantita
            End If

            If QtNomoCaricoPRG > 0 Then

                Dim FunzCal As New FunzioniCalendario(Login)
                Dim Giorni As Integer = 0

                Dim MediaOre As Decimal = 0
                Dim SkipCarichiNonFiniti As Boolean = False

                '----------------------------------------------------------------------------------------
                'A partire dalla data dei carichi del programma, individuo i giorni che sono liberi
                '----------------------------------------------------------------------------------------
                Do

                    ' Days before dataInizio's date are stepped over. Since DataRipropCar starts
                    ' at the earlier of the two dates, the first day that can receive a load is
                    ' always dataInizio's day.
                    If Integer.Parse(dataInizio.ToString("yyyyMMdd")) <= Integer.Parse(DataRipropCar.ToString("yyyyMMdd")) Then


                        ' Every visited day must exist in the work centre's calendar; a missing
                        ' day throws and the whole respread fails.
                        Dim GG As FunzioniCalendario.GiornoCalendarioProduzione = FunzCal.RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, DataRipropCar.ToString("yyyyMMdd"), CaricoOrigine.Impianto)
                        If GG.Chiave <= 0 Then
                            Throw New Exception("er_GG_" & DataRipropCar.ToString("yyyyMMdd") & "_" & CaricoOrigine.Impianto)
                        End If

                        ' Non-working days and days without hours get no load.
                        If GG.TipoGiorno <> FunzioniCalendario.TipoGiornoCalendario.Lavorativo OrElse GG.OreLavorative <= 0 Then
                            GoTo GiornoSucc
                        End If

                        'CALCOLO ORE LAVORABILI 
                        Dim SpanInizio As TimeSpan = GG.OraInizio
                        ' On the start day, capacity is reduced by the time between the calendar
                        ' start and the actual start. Example: calendar start 08:00, 8 working
                        ' hours, dataInizio at 10:30 gives 8 - 2.5 = 5.5 hours.
                        If GG.Data = CDbl(dataInizio.ToString("yyyyMMdd")) Then
                            If dataInizio.Hour > SpanInizio.Hours OrElse dataInizio.Hour = SpanInizio.Hours AndAlso dataInizio.Minute > SpanInizio.Minutes Then
                                SpanInizio = New TimeSpan(dataInizio.Hour, dataInizio.Minute, dataInizio.Second)
                            End If
                        End If
                        Dim TempoRestanteOreLavorGG As Decimal = GG.OreLavorative
                        If SpanInizio >= GG.OraInizio Then
                            TempoRestanteOreLavorGG -= SpanInizio.Subtract(GG.OraInizio).TotalHours
                        End If

                        Dim ElencoCarichiProduzione As New ArrayList

                        '-------------------------------------------
                        'se ci sono altri carchi programmati lo verifico
                        '-----------------------------------------
                        If (ConsideraAltriCarichi AndAlso Not (Programmato OrElse SkipCarichiNonFiniti)) OrElse Integer.Parse(dataInizio.ToString("yyyyMMdd")) = Integer.Parse(DataRipropCar.ToString("yyyyMMdd")) Then

                            ElencoCarichiProduzione = RecuperaCaricoProduzioneImpianto(DBdata, DBdataTran, CaricoOrigine.Impianto, DataRipropCar.ToString("yyyyMMdd"))


                            For Each Car As CaricoProduzione In ElencoCarichiProduzione
                                If Car.Chiave <> CaricoOrigine.Chiave Then
                                    ' Only programmed and forecast loads take capacity; recorded
                                    ' loads do not.
                                    If Car.TipoRiga = TipoRigaCaricoProduzione.OrdineProduzioneProgrammato OrElse Car.TipoRiga = TipoRigaCaricoProduzione.OridineProduzionePrevisione Then
                                        TempoRestanteOreLavorGG = TempoRestanteOreLavorGG - Car.TempoTotale
                                    End If
                                End If
                            Next
                        End If

                        'se il giorno è libero... lo proponiamo
                        If TempoRestanteOreLavorGG > 0.15 Then

                            ' Each new load copies type, order, phase, program, product, unit,
                            ' work centre, line and department from the deleted origin; only date,
                            ' quantity and hours are new.
                            Dim ChiaveNewCar As Integer

                            ' The day's quantity is free hours times the rate, rounded to whole
                            ' units and capped at what is left; the hours are then derived back
                            ' from that quantity and capped at the free hours. Example: 5.5 hours
                            ' at 12 per hour gives 66, capped to 40 if 40 remain, taking 40 / 12 =
                            ' 3.33 hours.
                            Dim TempoRimasto As Decimal = TempoRestanteOreLavorGG * RapportoProgrammato
                            TempoRimasto = Math.Round(TempoRimasto, 0)

                            If TempoRimasto > QtNomoCaricoPRG Then
                                TempoRimasto = QtNomoCaricoPRG
                            End If
                            QtNomoCaricoPRG -= TempoRimasto

                            Dim OreRipko As Decimal = TempoRimasto / RapportoProgrammato
                            If OreRipko > TempoRestanteOreLavorGG Then
                                OreRipko = TempoRestanteOreLavorGG
                            End If


                            '-----------------------------------------------------
                            '        INSERISCO NUOVO CARICO 
                            '-----------------------------------------------------
                            ChiaveNewCar = InserisciCaricoProduzione(DBdata, DBdataTran, CaricoOrigine.TipoRiga, DataRipropCar.ToString("yyyyMMdd"), CaricoOrigine.ChiaveOrdine,
                                                         CaricoOrigine.ChiaveFase, CaricoOrigine.ChiaveProgramma, CaricoOrigine.CodiceProdotto,
                                                         CaricoOrigine.UM, TempoRimasto, OreRipko, CaricoOrigine.Impianto, CaricoOrigine.LineaProduzione, CaricoOrigine.Reparto)
                            If ChiaveNewCar <= 0 Then
                                Throw New Exception("er_InserisciCaricoProduzione")
                            End If
                            SkipCarichiNonFiniti = True
                        End If

                    End If
GiornoSucc:
                    DataRipropCar = DataRipropCar.AddDays(1)
                    Giorni += 1

                    ' The loop ends only when the whole quantity is placed or an exception is
                    ' thrown, so it keeps walking the calendar one day at a time until then.
                    If QtNomoCaricoPRG <= 0 Then
                        Exit Do
                    End If
                Loop

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region


#End Region

#End Region

#Region "Cambio Lotto Componente da Terminale"
    ''' <summary>
    ''' Copies the row the enumerator currently points at into a new structure, so the caller must
    ''' already have moved the enumerator onto a row. Any failure while reading or converting a
    ''' column is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRilevazioneCambioLottoComponenteGALDANEX(ByVal RigheDati As Generic.IEnumerator(Of DataRow)) As RilevazioneCambioLottoComponenteGALDANEX
        Try

            Dim ElementiApp As New RilevazioneCambioLottoComponenteGALDANEX

            With ElementiApp

                .Chiave = RigheDati.Current("CHIAVE")
                .ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
                .ChiaveRilevazioneCambio = RigheDati.Current("CHIAVERILEVAZIONECAMBIO")
                .NumeroStampata = RigheDati.Current("NUMEROSTAMPATA")
                .Utente = RigheDati.Current("UTENTE")
                .DataOra = RigheDati.Current("DATAORA")


                .Componente = RigheDati.Current("COMPONENTE")
                .Prodotto = RigheDati.Current("PRODOTTO")
                .NumeroLottoInterno = RigheDati.Current("NUMEROLOTTOINTERNO")


                Return ElementiApp
            End With

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads one recording by key on a connection it opens and closes itself, without a
    ''' transaction.
    ''' </summary>
    Public Function RecuperaRilevazioneCambioLottoComponenteGALDANEX(ByVal Chiave As Integer) As RilevazioneCambioLottoComponenteGALDANEX
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            '-----------------------------------------------
            '  PRENDO I DATI DA RESTITUIRE
            '------------------------------------------------
            Dim Struttura As RilevazioneCambioLottoComponenteGALDANEX = RecuperaRilevazioneCambioLottoComponenteGALDANEX(DBdata, Nothing, Chiave)

            DBdata.Close()

            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads on a connection the caller has already opened, outside any transaction.
    ''' </summary>
    Public Function RecuperaRilevazioneCambioLottoComponenteGALDANEX(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As RilevazioneCambioLottoComponenteGALDANEX
        Try
            Dim Struttura As RilevazioneCambioLottoComponenteGALDANEX = RecuperaRilevazioneCambioLottoComponenteGALDANEX(DBdata, Nothing, Chiave)

            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The command is built with the transaction only when one is given. With no matching row it
    ''' returns an empty new structure rather than Nothing, so Nothing means a failure; if several
    ''' rows matched, the last one read would be returned.
    ''' </summary>
    Public Function RecuperaRilevazioneCambioLottoComponenteGALDANEX(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                               ByVal Chiave As Integer) As RilevazioneCambioLottoComponenteGALDANEX
        Try
            Dim ElementiApp As New RilevazioneCambioLottoComponenteGALDANEX
            '------------------------
            ' Istruzione di Query
            '------------------------
            Dim SQLQuery As String = "SELECT * FROM galdanex_ordprz_rilottoc"
            SQLQuery &= " WHERE CHIAVE=" & Chiave

            '---------------------------
            ' Esecuzione della Query
            '---------------------------
            Dim MyCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                MyCommand = New Odbc.OdbcCommand(SQLQuery, DBdata)
            Else
                MyCommand = New Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If

            Dim MyDA As New Odbc.OdbcDataAdapter(MyCommand)
            Dim TabDati As New DataTable
            MyDA.Fill(TabDati)

            Dim RigheDati As Generic.IEnumerator(Of DataRow) = TabDati.Rows.GetEnumerator
            While RigheDati.MoveNext
                ElementiApp = RiempiStrutturaRilevazioneCambioLottoComponenteGALDANEX(RigheDati)
            End While
            Return ElementiApp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
