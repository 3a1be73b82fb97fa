' Keeps the cashflow exclusion table dt_cashflow_escl and the ESCLUSO flag of dt_cashflow in step
' for one cashflow record, which is identified by a long list of matching columns (EntUsc, Conto,
' Data, amounts, document fields and more). Rows that open an exclusion get a new
' CHIAVEESCLUSIONE, and rows that close one (ESCLUSO = 0) reuse the key of the open exclusion they
' end. AggiornaEsclusioneRecordCashflow turns the record's exclusion periods into merged DATACALC
' ranges and rewrites the flag. The public entry points open their own connection, and the private
' helpers work inside the caller's connection and transaction. Each method catches its exceptions,
' logs them and returns a failure value.
Imports PWKernel
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.IO
Imports System.Web.HttpUtility
Imports Ionic.Zip
Imports GarnoTec.FunzioniCashflow

Namespace Global.PWKernel
Partial Public Class FunzioniCashflow

#Region "Cashflow: Elaborazioni contabili - Esclusione record cashflow"

    ''' <summary>
    ''' Aggiorna il flag di esclusone dei record di un periodo di esclusione
    ''' </summary>
    Private Function AggiornaEsclusioneRecordCashflow(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, RecordEscl As EsclusioneRecordCashflow) As Boolean
        ' Runs in three stages. It builds the equality filter that identifies the record's
        ' dt_cashflow rows, turns the record's exclusion periods into a merged list of (start,
        ' end) DATACALC ranges, then clears ESCLUSO on every matching row and sets it again only
        ' inside those ranges. A value of 0 in a range means that side is open.
        Try
            ' Componiamo il filtro di base per aggiornare lo stato di esclusione
            Dim DatiFiltro As New Collections.Specialized.StringCollection
            ' Each entry is one equality condition on an identifying column of the record. String
            ' fields are trimmed and concatenated with "" first, so a Nothing value becomes an
            ' empty literal instead of failing.
            Dim FiltroBase_Array As New Collections.Specialized.StringCollection
            FiltroBase_Array.Add("ENTUSC = " & RecordEscl.EntUsc)
            FiltroBase_Array.Add("CONTO = '" & Utility.ValidateSQL((RecordEscl.Conto & "").Trim) & "'")
            FiltroBase_Array.Add("TIPOCONTO = '" & Utility.ValidateSQL((RecordEscl.TipoConto & "").Trim) & "'")
            FiltroBase_Array.Add("DATA = " & Utility.ValidateSQL(RecordEscl.Data))
            FiltroBase_Array.Add("SETTIMANA = " & Utility.ValidateSQL(RecordEscl.Settimana))
            FiltroBase_Array.Add("ANNO = " & Utility.ValidateSQL(RecordEscl.Anno))
            FiltroBase_Array.Add("MESE = " & Utility.ValidateSQL(RecordEscl.Mese))
            FiltroBase_Array.Add("TRIMESTRE = " & Utility.ValidateSQL(RecordEscl.Trimestre))
            FiltroBase_Array.Add("VALUTA = '" & Utility.ValidateSQL((RecordEscl.Valuta & "").Trim) & "'")
            ' Doubles are rounded to 6 decimals, and any comma from the current culture is
            ' replaced with a dot so the literal is valid SQL. All four query builders in this
            ' file format these three amounts the same way.
            FiltroBase_Array.Add("CAMBIO = " & Math.Round(RecordEscl.Cambio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", "."))
            FiltroBase_Array.Add("RESIDUO = " & Math.Round(RecordEscl.Residuo, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", "."))
            FiltroBase_Array.Add("RESIDUOVA = " & Math.Round(RecordEscl.ResiduoVA, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", "."))
            FiltroBase_Array.Add("KDOC = " & Utility.ValidateSQL(RecordEscl.KDoc))
            FiltroBase_Array.Add("NUMDOC = '" & Utility.ValidateSQL((RecordEscl.NumDoc & "").Trim) & "'")
            FiltroBase_Array.Add("DATADOC = " & Utility.ValidateSQL(RecordEscl.DataDoc))
            FiltroBase_Array.Add("NOTA = '" & Utility.ValidateSQL((RecordEscl.Nota & "").Trim) & "'")
            FiltroBase_Array.Add("RATE = '" & Utility.ValidateSQL((RecordEscl.Rate & "").Trim) & "'")
            FiltroBase_Array.Add("BANCAAPP = '" & Utility.ValidateSQL((RecordEscl.BancaApp & "").Trim) & "'")
            FiltroBase_Array.Add("TIPOCALCOLO = " & Utility.ValidateSQL(RecordEscl.TipoCalcolo))

            ' DatiFiltro now refers to the same collection as FiltroBase_Array, so anything added
            ' to it would also change the base filter. For this reason the loop further down
            ' copies it before it adds date conditions.
            DatiFiltro = FiltroBase_Array

            ' Scorriamo tutti i periodi esclusi di questo record e ne selezioniamo gli intervalli con data di inizio / fine, ottimizzati per il filtro base
            Dim PeriodiEsclusione As List(Of PeriodoEsclusione) = RecuperaListaPeriodiEsclusioneRecordDaRecord(DBData, DBDataTran, RecordEscl)
            ' Nothing means the lookup failed, while an empty list is valid. The exception makes
            ' the method log the error and return False.
            If PeriodiEsclusione Is Nothing Then
                Throw New Exception("er_RecuperaListaPeriodiEsclusioneRecordDaRecord")
            End If

            ' Start and end dates go into separate sorted sets, so duplicates collapse and both
            ' come out ascending. They are then paired by rank, not by the period they came from.
            Dim DateInizioPeriodiEsclusione As New SortedSet(Of Integer)
            Dim DateFinePeriodiEsclusione As New SortedSet(Of Integer)
            For Each PeriodoEsclusione As PeriodoEsclusione In PeriodiEsclusione
                ' A period whose start fails Utility.IsDate adds only its end date. The pairing
                ' below then usually turns that end into an open-start range.
                If Utility.IsDate(PeriodoEsclusione.DataInizioEsclusione) Then
                    If Not DateInizioPeriodiEsclusione.Contains(PeriodoEsclusione.DataInizioEsclusione) Then
                        DateInizioPeriodiEsclusione.Add(PeriodoEsclusione.DataInizioEsclusione)
                    End If
                End If

                If Utility.IsDate(PeriodoEsclusione.DataFineEsclusione) Then
                    If Not DateFinePeriodiEsclusione.Contains(PeriodoEsclusione.DataFineEsclusione) Then
                        DateFinePeriodiEsclusione.Add(PeriodoEsclusione.DataFineEsclusione)
                    End If
                End If
            Next


            ' Creiamo un set di intervalli ottimizzati
            Dim IndiceDateInizio As Integer = 0
            Dim IndiceDateFine As Integer = 0
            Dim IntervalliOttimizzati As New List(Of System.Tuple(Of Integer, Integer))
            ' Walks both sorted sets with two cursors. When a start is not after the current end
            ' they form a closed range and both cursors advance. Otherwise the end becomes an
            ' open-start range (0, end). Example: starts {100, 300} and ends {200, 250} give
            ' (100,200), then (0,250) because 300 > 250, then (300,0) once the ends are used up.
            Do While IndiceDateInizio < DateInizioPeriodiEsclusione.Count OrElse IndiceDateFine < DateFinePeriodiEsclusione.Count

                If IndiceDateInizio < DateInizioPeriodiEsclusione.Count AndAlso IndiceDateFine < DateFinePeriodiEsclusione.Count Then

                    If DateInizioPeriodiEsclusione(IndiceDateInizio) <= DateFinePeriodiEsclusione(IndiceDateFine) Then
                        ' Aggiungiamo l'intervallo
                        IntervalliOttimizzati.Add(System.Tuple.Create(DateInizioPeriodiEsclusione(IndiceDateInizio), DateFinePeriodiEsclusione(IndiceDateFine)))
                        IndiceDateInizio += 1
                        IndiceDateFine += 1

                    Else
                        IntervalliOttimizzati.Add(System.Tuple.Create(0, DateFinePeriodiEsclusione(IndiceDateFine)))
                        IndiceDateFine += 1
                        ' Aggiungiamo il periodo incrementando soltanto il cursore delle date di fine periodo
                    End If

                Else

                    ' One set is exhausted. Leftover ends become open-start ranges and leftover
                    ' starts become open-ended ranges (start, 0). The loop stops when both cursors
                    ' reach their counts.
                    If IndiceDateFine < DateFinePeriodiEsclusione.Count Then
                        ' Aggiungiamo il periodo incrementando soltanto il cursore delle date di fine periodo
                        IntervalliOttimizzati.Add(System.Tuple.Create(0, DateFinePeriodiEsclusione(IndiceDateFine)))
                        IndiceDateFine += 1
                    Else
                        ' Aggiungiamo il periodo incrementando soltanto il cursore delle date di inizio periodo
                        IntervalliOttimizzati.Add(System.Tuple.Create(DateInizioPeriodiEsclusione(IndiceDateInizio), 0))
                        IndiceDateInizio += 1
                    End If

                End If

            Loop

            ' Sorts by start and then by end. Open-start ranges (start 0) therefore come first,
            ' which the merge below relies on to build ranges from left to right.
            IntervalliOttimizzati.Sort(Function(a, b) As Integer
                                           Dim Risultato As Integer = a.Item1.CompareTo(b.Item1)
                                           If Risultato = 0 Then
                                               Return a.Item2.CompareTo(b.Item2)
                                           Else
                                               Return Risultato
                                           End If
                                       End Function)

            ' Uniamo tra loro gli intervalli che si sovrappongono
            Dim IntervalliOttimizzatiUniti As New List(Of System.Tuple(Of Integer, Integer))
            ' Merges each range into the last one kept when they touch or overlap. Continuing the
            ' example, the sorted list (0,250), (100,200), (300,0) merges into (0,250) and
            ' (300,0), because 100 < 251 but 300 >= 251.
            For Each IntervalloCorrente In IntervalliOttimizzati
                If IntervalliOttimizzatiUniti.Count = 0 Then
                    IntervalliOttimizzatiUniti.Add(IntervalloCorrente)
                Else
                    ' Carichiamo l'ultimo elemento
                    Dim IntervalloPrecedente As System.Tuple(Of Integer, Integer) = IntervalliOttimizzatiUniti.Last()

                    ' Poniamo gli estremi come valori compresi tra 0 e integer.maxvalue
                    Dim PrecedenteInizio As Integer = IntervalloPrecedente.Item1, PrecedenteFine As Integer = If(IntervalloPrecedente.Item2 = 0, Integer.MaxValue, IntervalloPrecedente.Item2)
                    ' An end of 0 means open, so it is treated as Integer.MaxValue here. This
                    ' keeps comparisons correct and ensures an open-ended range absorbs every
                    ' later start.
                    Dim CorrenteInizio As Integer = IntervalloCorrente.Item1, CorrenteFine As Integer = If(IntervalloCorrente.Item2 = 0, Integer.MaxValue, IntervalloCorrente.Item2)

                    ' Verifichiamo l'intersezione
                    Dim EstremoSuperioreIntervalloIntorno As Integer = PrecedenteFine
                    ' The end is exclusive, so only touching ranges merge: (100,200) and (200,300)
                    ' become (100,300), while a start of 201 stays separate. The +1 is skipped at
                    ' Integer.MaxValue, where it would overflow.
                    If EstremoSuperioreIntervalloIntorno < Integer.MaxValue Then EstremoSuperioreIntervalloIntorno = EstremoSuperioreIntervalloIntorno + 1
                    If CorrenteInizio >= EstremoSuperioreIntervalloIntorno Then
                        ' Gli intervalli non si intersecano
                        IntervalliOttimizzatiUniti.Add(IntervalloCorrente)
                    Else
                        ' Gli intervalli si intersecano, pertanto li uniamo individuando i due estremi
                        Dim NuovoInizio As Integer = Math.Min(PrecedenteInizio, CorrenteInizio)
                        ' The merged start is the minimum, so an open start (0) is kept. The
                        ' merged end goes back to 0 if either range was open-ended; otherwise it
                        ' is the larger real end.
                        Dim NuovoFine As Integer = If(IntervalloPrecedente.Item2 = 0 Or IntervalloCorrente.Item2 = 0, 0, Math.Max(PrecedenteFine, CorrenteFine))
                        ' Sovrascriviamo l'ultimo elemento con quello unito
                        IntervalliOttimizzatiUniti(IntervalliOttimizzatiUniti.Count - 1) = System.Tuple.Create(NuovoInizio, NuovoFine)
                    End If

                End If
            Next

            ' Resettiamo lo stato di esclusione dei movimenti nel filtro di base
            If Utility.SetFlag(DBData, DBDataTran, "dt_cashflow", False, "ESCLUSO", DatiFiltro) < 0 Then
                ' The reset comes first, so that rows no longer covered by any range end up
                ' included. Only a negative result from SetFlag counts as failure, and zero
                ' affected rows is accepted.
                Throw New Exception("er_ResetFlagEscluso")
            End If

            ' Scorriamo i vari intervalli unificati ed effettuiamo la selezione dei movimenti sul filtro di base
            For Each Intervallo In IntervalliOttimizzatiUniti
                ' A fresh copy for each range stops date conditions from piling up in the shared
                ' base filter across iterations.
                Dim Filtro As New Collections.Specialized.StringCollection
                For Each CondizioneBase As String In DatiFiltro
                    Filtro.Add(CondizioneBase)
                Next
                ' The start is inclusive and the end exclusive. A range of (0,0) adds no date
                ' condition, so every row matching the base filter is marked excluded.
                If Intervallo.Item1 <> 0 AndAlso Intervallo.Item2 <> 0 Then
                    Filtro.Add("DATACALC >= " & Intervallo.Item1 & " AND DATACALC < " & Intervallo.Item2)
                ElseIf Intervallo.Item1 <> 0 Then
                    Filtro.Add("DATACALC >= " & Intervallo.Item1)
                ElseIf Intervallo.Item2 <> 0 Then
                    Filtro.Add("DATACALC < " & Intervallo.Item2)
                End If

                If Utility.SetFlag(DBData, DBDataTran, "dt_cashflow", True, "ESCLUSO", Filtro) < 0 Then
                    Throw New Exception("er_SetFlagEscluso_" & Intervallo.Item1 & " " & Intervallo.Item2)
                End If
            Next

            Return True
        Catch ex As Exception
            ' Errors are logged with the current user and reported only through the False return.
            ' The caller owns the transaction, so updates already made are not undone here.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserisce o rimuove un record dalla tabella di esclusione cashflow
    ''' </summary>
    ''' <param name="DBData">Connessione al database da utilizzare</param>
    ''' <param name="DBDataTran">Transazione database in corso</param>
    ''' <param name="ObjRecord">Oggetto del record da inserire</param>
    ''' <param name="Escludi">True se vogliamo aggiungere o modificare l'occorrenza in tabella, false se vi vogliamo rimuovere</param>
    Private Function InserisciInclEsclRecordCashflow(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ObjRecord As EsclusioneRecordCashflow, Escludi As Boolean) As Boolean
        Try
            ' The column list must stay aligned, one by one, with the VALUES built below. The
            ' first eight columns hold session and audit data from Login, with INUSE 0 and an
            ' empty STATO.
            Dim SQLExec As String = "INSERT INTO dt_cashflow_escl (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEESCLUSIONE,ENTUSC,CODGRUPPO,CONTO,TIPOCONTO,"
            SQLExec &= "DATA,SETTIMANA,ANNO,MESE,TRIMESTRE,VALUTA,CAMBIO,RESIDUO,RESIDUOVA,KDOC,NUMDOC,DATADOC,NOTA,RATE,BANCAAPP,TIPOCALCOLO,CENTRODICOSTO,VOCEDICOSTO,ESCLUSO,DATAESCLUSIONE) VALUES "
            SQLExec &= "(0, '" & Utility.ValidateSQL(Login.SessionID) & "', '', CURRENT_TIMESTAMP, '" & Utility.ValidateSQL(Login.Utente) & "', '" & Utility.ValidateSQL(Login.ApplicazioneDelTab) & "', '" & Utility.ValidateSQL(Login.Azienda) & "', '',"
            ' CHIAVE is computed inside the INSERT as the table maximum plus one, and the result
            ' is 1 when the table is empty.
            SQLExec &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_cashflow_escl AS NEWK),"
            ' An exclusion (Escludi True) starts a new group with the next free CHIAVEESCLUSIONE.
            ' An inclusion reuses the key of the open exclusion it closes, so both rows share one
            ' group.
            If Escludi = True Then
                SQLExec &= "(SELECT COALESCE(MAX(CHIAVEESCLUSIONE)+1,1) FROM dt_cashflow_escl AS NEWKESCL),"
            Else
                Dim ChiaveEsclusione As Integer = CalcolaChiaveEsclusione(DBData, DBDataTran, ObjRecord)
                ' CalcolaChiaveEsclusione returns -1 on any failure, including when no open
                ' exclusion matches. In that case no inclusion row is written.
                If ChiaveEsclusione <= 0 Then
                    Throw New Exception("er_CalcolaChiaveEsclusione")
                End If

                SQLExec &= ChiaveEsclusione & ","
            End If
            SQLExec &= ObjRecord.EntUsc & ","
            SQLExec &= "'" & Utility.ValidateSQL((ObjRecord.CodGruppo & "").Trim) & "',"
            SQLExec &= "'" & Utility.ValidateSQL((ObjRecord.Conto & "").Trim) & "',"
            SQLExec &= "'" & Utility.ValidateSQL((ObjRecord.TipoConto & "").Trim) & "',"
            SQLExec &= ObjRecord.Data & ","
            SQLExec &= ObjRecord.Settimana & ","
            SQLExec &= ObjRecord.Anno & ","
            SQLExec &= ObjRecord.Mese & ","
            SQLExec &= ObjRecord.Trimestre & ","
            SQLExec &= "'" & Utility.ValidateSQL((ObjRecord.Valuta & "").Trim) & "',"
            SQLExec &= Math.Round(ObjRecord.Cambio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            SQLExec &= Math.Round(ObjRecord.Residuo, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            SQLExec &= Math.Round(ObjRecord.ResiduoVA, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            SQLExec &= ObjRecord.KDoc & ","
            SQLExec &= "'" & Utility.ValidateSQL((ObjRecord.NumDoc & "").Trim) & "',"
            SQLExec &= ObjRecord.DataDoc & ","
            SQLExec &= "'" & Utility.ValidateSQL((ObjRecord.Nota & "").Trim) & "',"
            SQLExec &= "'" & Utility.ValidateSQL((ObjRecord.Rate & "").Trim) & "',"
            SQLExec &= "'" & Utility.ValidateSQL((ObjRecord.BancaApp & "").Trim) & "',"
            SQLExec &= ObjRecord.TipoCalcolo & ","
            SQLExec &= "'" & Utility.ValidateSQL((ObjRecord.CentroDiCosto & "").Trim) & "',"
            SQLExec &= "'" & Utility.ValidateSQL((ObjRecord.VoceDiCosto & "").Trim) & "',"
            ' ESCLUSO stores whether this row opens (1) or closes (0) an exclusion.
            ' CalcolaChiaveEsclusione uses this flag to tell open groups from closed ones.
            SQLExec &= Escludi.ToSqlInt & ","
            SQLExec &= ObjRecord.DataEsclusione
            SQLExec &= ");"
            Dim Comando As New Odbc.OdbcCommand(SQLExec, DBData, DBDataTran)
            ' Zero affected rows is treated as a failure, so the caller gets False even though no
            ' exception came from the driver.
            If Comando.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_INSERT INTO dt_cashflow_escl")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Private Function CalcolaChiaveEsclusione(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ObjRecord As EsclusioneRecordCashflow) As Integer
        Try
            ' Finds the exclusion group an inclusion should close. Only rows for the current
            ' company, or with no company, are considered, and every identifying column must match
            ' the record exactly.
            Dim SQLQuery As String = "SELECT CHIAVEESCLUSIONE FROM dt_cashflow_escl dce WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Utility.ValidateSQL(Login.Azienda) & "') AND "
            SQLQuery &= "ENTUSC = " & ObjRecord.EntUsc & " AND "
            SQLQuery &= "CONTO = '" & Utility.ValidateSQL((ObjRecord.Conto & "").Trim) & "' AND "
            SQLQuery &= "TIPOCONTO = '" & Utility.ValidateSQL((ObjRecord.TipoConto & "").Trim) & "' AND "
            SQLQuery &= "DATA = " & ObjRecord.Data & " AND "
            SQLQuery &= "SETTIMANA = " & ObjRecord.Settimana & " AND "
            SQLQuery &= "ANNO = " & ObjRecord.Anno & " AND "
            SQLQuery &= "MESE = " & ObjRecord.Mese & " AND "
            SQLQuery &= "TRIMESTRE = " & ObjRecord.Trimestre & " AND "
            SQLQuery &= "VALUTA = '" & Utility.ValidateSQL((ObjRecord.Valuta & "").Trim) & "' AND "
            SQLQuery &= "CAMBIO = " & Math.Round(ObjRecord.Cambio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & " AND "
            SQLQuery &= "RESIDUO = " & Math.Round(ObjRecord.Residuo, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & " AND "
            SQLQuery &= "RESIDUOVA = " & Math.Round(ObjRecord.ResiduoVA, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & " AND "
            SQLQuery &= "KDOC = " & ObjRecord.KDoc & " AND "
            SQLQuery &= "NUMDOC = '" & Utility.ValidateSQL((ObjRecord.NumDoc & "").Trim) & "' AND "
            SQLQuery &= "DATADOC = " & ObjRecord.DataDoc & " AND "
            SQLQuery &= "NOTA = '" & Utility.ValidateSQL((ObjRecord.Nota & "").Trim) & "' AND "
            SQLQuery &= "RATE = '" & Utility.ValidateSQL((ObjRecord.Rate & "").Trim) & "' AND "
            SQLQuery &= "BANCAAPP = '" & Utility.ValidateSQL((ObjRecord.BancaApp & "").Trim) & "' AND "
            SQLQuery &= "TIPOCALCOLO = " & ObjRecord.TipoCalcolo & " AND "
            SQLQuery &= "DATAESCLUSIONE <= " & ObjRecord.DataEsclusione & " AND "
            SQLQuery &= "ESCLUSO = 1 AND "
            ' It keeps only exclusion rows dated on or before the record's DATAESCLUSIONE whose
            ' group has no ESCLUSO = 0 row yet, meaning the group is still open. The newest is
            ' ordered first, and ExecuteScalar reads only the first column of the first row.
            SQLQuery &= "NOT EXISTS (SELECT 1 FROM dt_cashflow_escl dce1 WHERE dce1.ESCLUSO = 0 AND dce1.CHIAVEESCLUSIONE = dce.CHIAVEESCLUSIONE) ORDER BY DATAESCLUSIONE DESC" & Utility.SQL_Paginate(0, 1)
            Dim Comando As New Odbc.OdbcCommand(SQLQuery, DBData, DBDataTran)
            Dim ChiaveEsclusione As Object = Comando.ExecuteScalar
            ' No row, or a NULL key, becomes an exception, so callers see -1 and can test for a
            ' value of 0 or below.
            If ChiaveEsclusione Is Nothing OrElse ChiaveEsclusione Is DBNull.Value Then
                Throw New Exception("er_CalcolaChiaveEsclusione")
            End If

            Return CInt(ChiaveEsclusione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    Private Function EliminaInclEsclRecordCashflow(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ObjRecord As EsclusioneRecordCashflow) As Boolean
        Try
            ' Removes the one dt_cashflow_escl row that matches every identifying column and
            ' exactly this DATAESCLUSIONE, for the current company or a blank one.
            Dim SQLQuery As String = "DELETE FROM dt_cashflow_escl WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Utility.ValidateSQL(Login.Azienda) & "') AND "
            SQLQuery &= "ENTUSC = " & ObjRecord.EntUsc & " AND "
            SQLQuery &= "CONTO = '" & Utility.ValidateSQL((ObjRecord.Conto & "").Trim) & "' AND "
            SQLQuery &= "TIPOCONTO = '" & Utility.ValidateSQL((ObjRecord.TipoConto & "").Trim) & "' AND "
            SQLQuery &= "DATA = " & ObjRecord.Data & " AND "
            SQLQuery &= "SETTIMANA = " & ObjRecord.Settimana & " AND "
            SQLQuery &= "ANNO = " & ObjRecord.Anno & " AND "
            SQLQuery &= "MESE = " & ObjRecord.Mese & " AND "
            SQLQuery &= "TRIMESTRE = " & ObjRecord.Trimestre & " AND "
            SQLQuery &= "VALUTA = '" & Utility.ValidateSQL((ObjRecord.Valuta & "").Trim) & "' AND "
            SQLQuery &= "CAMBIO = " & Math.Round(ObjRecord.Cambio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & " AND "
            SQLQuery &= "RESIDUO = " & Math.Round(ObjRecord.Residuo, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & " AND "
            SQLQuery &= "RESIDUOVA = " & Math.Round(ObjRecord.ResiduoVA, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & " AND "
            SQLQuery &= "KDOC = " & ObjRecord.KDoc & " AND "
            SQLQuery &= "NUMDOC = '" & Utility.ValidateSQL((ObjRecord.NumDoc & "").Trim) & "' AND "
            SQLQuery &= "DATADOC = " & ObjRecord.DataDoc & " AND "
            SQLQuery &= "NOTA = '" & Utility.ValidateSQL((ObjRecord.Nota & "").Trim) & "' AND "
            SQLQuery &= "RATE = '" & Utility.ValidateSQL((ObjRecord.Rate & "").Trim) & "' AND "
            SQLQuery &= "BANCAAPP = '" & Utility.ValidateSQL((ObjRecord.BancaApp & "").Trim) & "' AND "
            SQLQuery &= "TIPOCALCOLO = " & ObjRecord.TipoCalcolo & " AND "
            SQLQuery &= "DATAESCLUSIONE = " & ObjRecord.DataEsclusione
            Dim Comando As New Odbc.OdbcCommand(SQLQuery, DBData, DBDataTran)
            ' Exactly one deleted row counts as success. If zero or several rows were removed, the
            ' method returns False, and the caller's transaction decides what happens to the
            ' delete.
            If Comando.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_DELETE FROM dt_cashflow_escl")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region "Controllo presenza esclusione record"

    ''' <summary>
    ''' Opens its own connection with no transaction, and returns Presente, NonTrovato or Errore. An
    ''' Errore from the inner call is rethrown only so it gets logged together with the key, and
    ''' Finally closes the connection on every path.
    ''' </summary>
    Public Function ControllaPresenzaEsclusioneRecord(Chiave As Integer) As stResult
        Dim DBData As New Odbc.OdbcConnection
        Dim ris As stResult
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ris = ControllaPresenzaEsclusioneRecord(DBData, Nothing, Chiave)
            If ris = stResult.Errore Then
                Throw New Exception("er_ControllaPresenzaEsclusioneRecord_" & Chiave)
            End If

            DBData.Close()
            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same check on a connection the caller has already opened, with no transaction.
    ''' </summary>
    Public Function ControllaPresenzaEsclusioneRecord(ByRef DBData As Odbc.OdbcConnection, Chiave As Integer) As stResult
        Try
            Return ControllaPresenzaEsclusioneRecord(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try
    End Function

    Public Function ControllaPresenzaEsclusioneRecord(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Chiave As Integer) As stResult
        Try
            ' Loads the dt_cashflow row by key. A returned Chiave of 0 or below means it was not
            ' found, which is reported as Errore rather than NonTrovato.
            Dim Record As RecordCashflow = RecuperaRecordCashflow(DBData, DBDataTran, Chiave)
            If Record.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRecordCashflow_" & Chiave)
            End If

            Return ControllaPresenzaEsclusioneRecord(DBData, DBDataTran, EsclusioneRecordCashflow.FromRecord(Record))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Controlla se esistono dei record di esclusione coerenti con questo
    ''' </summary>
    Private Function ControllaPresenzaEsclusioneRecord(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ObjRecord As EsclusioneRecordCashflow) As stResult
        Try
            ' Counts exclusion rows that match every identifying column and exactly this
            ' DATAESCLUSIONE, for the current company or a blank one.
            Dim SQLQuery As String = "SELECT COUNT(*) FROM dt_cashflow_escl WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Utility.ValidateSQL(Login.Azienda) & "') AND "
            SQLQuery &= "ENTUSC = " & ObjRecord.EntUsc & " AND "
            SQLQuery &= "CONTO = '" & Utility.ValidateSQL((ObjRecord.Conto & "").Trim) & "' AND "
            SQLQuery &= "TIPOCONTO = '" & Utility.ValidateSQL((ObjRecord.TipoConto & "").Trim) & "' AND "
            SQLQuery &= "DATA = " & ObjRecord.Data & " AND "
            SQLQuery &= "SETTIMANA = " & ObjRecord.Settimana & " AND "
            SQLQuery &= "ANNO = " & ObjRecord.Anno & " AND "
            SQLQuery &= "MESE = " & ObjRecord.Mese & " AND "
            SQLQuery &= "TRIMESTRE = " & ObjRecord.Trimestre & " AND "
            SQLQuery &= "VALUTA = '" & Utility.ValidateSQL((ObjRecord.Valuta & "").Trim) & "' AND "
            SQLQuery &= "CAMBIO = " & Math.Round(ObjRecord.Cambio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & " AND "
            SQLQuery &= "RESIDUO = " & Math.Round(ObjRecord.Residuo, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & " AND "
            SQLQuery &= "RESIDUOVA = " & Math.Round(ObjRecord.ResiduoVA, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & " AND "
            SQLQuery &= "KDOC = " & ObjRecord.KDoc & " AND "
            SQLQuery &= "NUMDOC = '" & Utility.ValidateSQL((ObjRecord.NumDoc & "").Trim) & "' AND "
            SQLQuery &= "DATADOC = " & ObjRecord.DataDoc & " AND "
            SQLQuery &= "NOTA = '" & Utility.ValidateSQL((ObjRecord.Nota & "").Trim) & "' AND "
            SQLQuery &= "RATE = '" & Utility.ValidateSQL((ObjRecord.Rate & "").Trim) & "' AND "
            SQLQuery &= "BANCAAPP = '" & Utility.ValidateSQL((ObjRecord.BancaApp & "").Trim) & "' AND "
            SQLQuery &= "TIPOCALCOLO = " & ObjRecord.TipoCalcolo & " AND "
            SQLQuery &= "DATAESCLUSIONE = " & ObjRecord.DataEsclusione
            Dim Comando As New Odbc.OdbcCommand(SQLQuery, DBData, DBDataTran)
            ' Any count above zero gives Presente, and zero gives NonTrovato. Query errors return
            ' Errore through the Catch block.
            Dim Risultato As stResult = If(Comando.ExecuteScalar > 0, stResult.Presente, stResult.NonTrovato)

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Elimina una esclusione di record cashflow;
    ''' i record inseriti in tabella vengono rimossi, e si ricalcola lo stato di esclusione dei record presenti in dt_cashflow
    ''' </summary>
    Public Function EliminaPeriodoEsclusione(ChiaveEsclusione As Integer) As Boolean
        ' Wraps the removal of an exclusion group in its own connection and transaction, so the
        ' table deletions and the dt_cashflow flag updates are committed together or not at all.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' Delegates to the overload that takes the connection and transaction. A False result
            ' is turned into an exception so that the rollback path runs.
            If Not EliminaPeriodoEsclusione(DBData, DBDataTran, ChiaveEsclusione) Then
                Throw New Exception("er_EliminaPeriodoEsclusione_" & ChiaveEsclusione)
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is Nothing if the failure happened before BeginTransaction, for
            ' example while opening the connection, so the rollback is skipped in that case.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


#End Region

End Class
End Namespace
