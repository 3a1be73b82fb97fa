' Deletes a cashflow exclusion period and defines the value types and enums that the cashflow
' calculations pass around. EliminaPeriodoEsclusione loads a period by key, deletes its
' dt_cashflow_escl row inside the caller's transaction, then turns the period back into an
' EsclusioneRecordCashflow and hands it to AggiornaEsclusioneRecordCashflow. Parametro keeps one
' comma-separated code string and one include/exclude mode per filter kind; ListaFiltriApplicabili
' decides which kinds count for its TipoCalc. RecordCashflow.InPeriodo places a record before,
' inside or after a report column at the chosen grouping. EsclusioneRecordCashflow and
' PeriodoEsclusione copy fields between the record, exclusion and period forms, and
' DocApertiRaggrBudget holds twelve monthly values with a running total and addition.
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Runtime.InteropServices

Partial Public Class FunzioniCashflow
    ''' <summary>
    ''' Returns True only when the lookup, the delete and the update all succeed. Any exception is
    ''' logged and turned into False. The connection and transaction belong to the caller, and
    ''' nothing here commits or rolls back, so the caller must do that based on the result.
    ''' </summary>
    Public Function EliminaPeriodoEsclusione(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveEsclusione As Integer) As Boolean
        Try
            Dim ObjPeriodoEsclusione As PeriodoEsclusione = RecuperaPeriodoEsclusioneRecord(DBData, DBDataTran, ChiaveEsclusione)
            ' A key of zero or below on the loaded period means no row was found. Throwing here
            ' sends control to the Catch, so the method logs the key and returns False without
            ' deleting anything.
            If ObjPeriodoEsclusione.ChiaveEsclusione <= 0 Then Throw New Exception("er_RecuperaPeriodoEsclusioneRecord_" & ChiaveEsclusione)

            ' Only a negative result from DeleteRecord counts as failure. A result of zero rows
            ' still lets the method go on to the update.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_cashflow_escl", New Collections.Specialized.StringCollection From {"CHIAVEESCLUSIONE=" & ObjPeriodoEsclusione.ChiaveEsclusione}, True) < 0 Then Throw New Exception("er_DeleteRecord dt_cashflow_escl " & ObjPeriodoEsclusione.ChiaveEsclusione)
            ' ToEsclusione does not copy Chiave, Escluso or DataEsclusione. The record passed on
            ' therefore has Chiave 0, Escluso False and DataEsclusione 0.
            Dim ObjEsclusioneRecord As EsclusioneRecordCashflow = ObjPeriodoEsclusione.ToEsclusione
            If Not AggiornaEsclusioneRecordCashflow(DBData, DBDataTran, ObjEsclusioneRecord) Then Throw New Exception("er_AggiornaEsclusioneRecordCashflow_Periodo_" & ObjPeriodoEsclusione.ChiaveEsclusione)
            Return True
        Catch ex As Exception
            ' The exception is logged with the current user and swallowed. Callers only see the
            ' Boolean result.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' These numeric values order the keys of the SortedDictionary built by Parametro.ValoriFiltri.
    ''' A dictionary holding Banca and ModalitaPagamento lists ModalitaPagamento (0) first.
    ''' </summary>
    Public Enum FiltroApplicabile
        ModalitaPagamento = 0
        Causale = 1
        Banca = 2
        ContoRiepilogo = 3
        Categoria = 4
    End Enum
    ''' <summary>
    ''' Tells whether the codes of a filter select matching values (Includi) or drop them (Escludi).
    ''' </summary>
    Public Enum ModalitaFiltro
        Includi = 0
        Escludi = 1
    End Enum
    ''' <summary>
    ''' Holds the settings for one calculation type. Each filter kind has a comma-separated code
    ''' string paired with a ModalitaFiltro that sets how those codes are applied.
    ''' </summary>
    Public Structure Parametro
        Public Chiave As Integer
        Public TipoCalc As TipoCalc
        Public CodGruppo As String
        Public Segno As Segno
        Public PosticipoScad As Integer
        Public TipoPosticipoScad As TipoPosticipoScadenze
        Public PercRisc As Decimal
        Public CodGruppoIva As String
        ''' <summary>
        ''' Comma-separated codes for the ModalitaPagamento filter. They are split without trimming,
        ''' so "A, B" yields "A" and " B".
        ''' </summary>
        Public TipoModPag As String
        Public ModalitaModPag As ModalitaFiltro
        Public Causali As String
        Public ModalitaCausali As ModalitaFiltro
        Public Banche As String
        Public ModalitaBanche As ModalitaFiltro
        Public ContiRiepilogo As String
        Public ModalitaContiRiepilogo As ModalitaFiltro
        Public Categorie As String
        Public ModalitaCategorie As ModalitaFiltro
        ''' <summary>
        ''' Builds a new list from ListaFiltriApplicabili on every read, keyed on the current
        ''' TipoCalc. The list holds only the Tipo of each configuration.
        ''' </summary>
        Public ReadOnly Property FiltriApplicabili() As List(Of FiltroApplicabile)
            Get
                Return ListaFiltriApplicabili(Me.TipoCalc).Select(Function(c) c.Tipo).ToList

            End Get
        End Property
        ''' <summary>
        ''' True when every applicable filter has a non-empty code string. If the TipoCalc has no
        ''' applicable filters, the loop never runs and the result is True.
        ''' </summary>
        Public ReadOnly Property FiltriCompleti() As Boolean
            Get
                For Each FiltroApp In FiltriApplicabili
                    If String.IsNullOrEmpty(FiltroDaTipo(FiltroApp)) Then Return False
                Next
                Return True

            End Get
        End Property

        ''' <summary>
        ''' Default indexed property. It maps each applicable filter to its mode and its split
        ''' codes. Example: Causali = "A,B" and ModalitaCausali = Escludi give Causale -&gt;
        ''' {Escludi, {"A","B"}}. When escludiVuote is False, an empty or Nothing string is still
        ''' added as a one-element array holding "".
        ''' </summary>
        Default Public ReadOnly Property ValoriFiltri(ByVal escludiVuote As Boolean) As SortedDictionary(Of FunzioniCashflow.FiltroApplicabile, FunzioniCashflow.ValoreFiltro)
            Get
                Dim toRet As New SortedDictionary(Of FiltroApplicabile, ValoreFiltro)
                For Each FiltroApp In FiltriApplicabili
                    If escludiVuote AndAlso String.IsNullOrEmpty(FiltroDaTipo(FiltroApp)) Then Continue For
                    toRet.Add(FiltroApp, New ValoreFiltro With {
                        .Modalita = ModalitaFiltroDaTipo(FiltroApp),
                        .Valore = If(FiltroDaTipo(FiltroApp), "").Split(",")
                        })
                Next
                Return toRet
            End Get
        End Property

        ''' <summary>
        ''' Maps a filter kind to its mode field. Any value outside the five defined kinds falls
        ''' back to Includi.
        ''' </summary>
        Private Function ModalitaFiltroDaTipo(ByVal filtro As FunzioniCashflow.FiltroApplicabile) As FunzioniCashflow.ModalitaFiltro
            Select Case filtro
                Case FunzioniCashflow.FiltroApplicabile.ModalitaPagamento : Return Me.ModalitaModPag
                Case FunzioniCashflow.FiltroApplicabile.Causale : Return Me.ModalitaCausali
                Case FunzioniCashflow.FiltroApplicabile.Banca : Return Me.ModalitaBanche
                Case FunzioniCashflow.FiltroApplicabile.ContoRiepilogo : Return Me.ModalitaContiRiepilogo
                Case FunzioniCashflow.FiltroApplicabile.Categoria : Return Me.ModalitaCategorie
                Case Else : Return ModalitaFiltro.Includi
            End Select
        End Function
        ''' <summary>
        ''' Maps a filter kind to its code string field. Any undefined kind returns "", which
        ''' FiltriCompleti treats as incomplete and ValoriFiltri(True) skips.
        ''' </summary>
        Private Function FiltroDaTipo(ByVal filtro As FunzioniCashflow.FiltroApplicabile) As String
            Select Case filtro
                Case FunzioniCashflow.FiltroApplicabile.ModalitaPagamento : Return Me.TipoModPag
                Case FunzioniCashflow.FiltroApplicabile.Causale : Return Me.Causali
                Case FunzioniCashflow.FiltroApplicabile.Banca : Return Me.Banche
                Case FunzioniCashflow.FiltroApplicabile.ContoRiepilogo : Return Me.ContiRiepilogo
                Case FunzioniCashflow.FiltroApplicabile.Categoria : Return Me.Categorie
                Case Else : Return ""
            End Select
        End Function
    End Structure
    Public Structure ValoreFiltro
        Public Modalita As FunzioniCashflow.ModalitaFiltro
        Public Valore As String()
    End Structure
    ''' <summary>
    ''' One computed cashflow line. Its period fields (Data, Settimana, Mese, Trimestre, Anno) are
    ''' what InPeriodo compares against a report column.
    ''' </summary>
    Public Structure RecordCashflow
        Public Chiave As Integer
        Public EntUsc As InpOut
        Public CodGruppo As String
        Public Conto As String
        Public TipoConto As String
        Public Data As Integer
        Public Settimana As Integer
        Public Mese As Integer
        Public Trimestre As TelnoVan.TelnoVan.Trimestre
        Public Anno As Integer
        Public Valuta As String
        Public Cambio As Decimal
        Public Residuo As Decimal
        Public ResiduoVA As Decimal
        Public KDoc As Integer
        Public NumDoc As String
        Public DataDoc As Integer
        Public Nota As String
        Public Rate As String
        Public BancaApp As String
        Public TipoCalcolo As TipoCalc
        Public DataCalc As Integer

        Public Cancellabile As Boolean
        Public CentroDiCosto As String
        Public VoceDiCosto As String
        Public Escluso As Boolean
        ''' <summary>
        ''' Compares only the fields of the chosen grouping. Giorno uses Data alone. Settimana, Mese
        ''' and Trimestre compare Anno first, then the sub-period. Example with Mese: a record for
        ''' month 11 of year Y-1 against a column for month 3 of year Y gives Prima True, because
        ''' the year alone decides.
        ''' </summary>
        Public Function InPeriodo(ByVal TipoRaggruppamento As TipoRaggr, ByVal Periodo As TipoPeriodo, ByVal Data As Integer, ByVal Settimana As Integer, ByVal Mese As Integer, ByVal Trimestre As TelnoVan.TelnoVan.Trimestre, ByVal Anno As Integer) As Boolean
            Select Case TipoRaggruppamento
                Case TipoRaggr.Giorno
                    Select Case Periodo
                        Case TipoPeriodo.Prima
                            ' Day grouping compares the raw Data integers. Before and after are
                            ' only correct if Data grows with time.
                            Return Me.Data < Data
                        Case TipoPeriodo.Colonna
                            Return Me.Data = Data
                        Case TipoPeriodo.Dopo
                            Return Me.Data > Data
                    End Select
                Case TipoRaggr.Settimana
                    Select Case Periodo
                        Case TipoPeriodo.Prima
                            Return Me.Anno < Anno OrElse (Me.Anno = Anno AndAlso Me.Settimana < Settimana)
                        Case TipoPeriodo.Colonna
                            Return Me.Anno = Anno AndAlso Me.Settimana = Settimana
                        Case TipoPeriodo.Dopo
                            Return Me.Anno > Anno OrElse (Me.Anno = Anno AndAlso Me.Settimana > Settimana)
                    End Select
                Case TipoRaggr.Mese
                    Select Case Periodo
                        Case TipoPeriodo.Prima
                            Return Me.Anno < Anno OrElse (Me.Anno = Anno AndAlso Me.Mese < Mese)
                        Case TipoPeriodo.Colonna
                            Return Me.Anno = Anno AndAlso Me.Mese = Mese
                        Case TipoPeriodo.Dopo
                            Return Me.Anno > Anno OrElse (Me.Anno = Anno AndAlso Me.Mese > Mese)
                    End Select
                Case TipoRaggr.Trimestre
                    Select Case Periodo
                        Case TipoPeriodo.Prima
                            ' Quarters are ordered by the numeric value of the Trimestre enum.
                            Return Me.Anno < Anno OrElse (Me.Anno = Anno AndAlso CInt(Me.Trimestre) < CInt(Trimestre))
                        Case TipoPeriodo.Colonna
                            Return Me.Anno = Anno AndAlso Me.Trimestre = Trimestre
                        Case TipoPeriodo.Dopo
                            Return Me.Anno > Anno OrElse (Me.Anno = Anno AndAlso CInt(Me.Trimestre) > CInt(Trimestre))
                    End Select
            End Select
            ' Reached when the grouping or period value matches no case. Such a record counts as
            ' being in no period.
            Return False
        End Function
    End Structure
    ''' <summary>
    ''' Read-only description of where a filter's codes come from: which database, which table, and
    ''' which code, description and company fields. Optional Filtro/Valore give an extra condition,
    ''' and Enable is a flag.
    ''' </summary>
    Public Structure ConfigFiltroApplicabile
        Public ReadOnly Tipo As FunzioniCashflow.FiltroApplicabile
        Public ReadOnly DB As TelnoVan.TelnoVan.DBSelection
        Public ReadOnly Tabella As String
        Public ReadOnly CampoCodice As String
        Public ReadOnly CampoDescrizione As String
        Public ReadOnly CampoDitta As String
        Public ReadOnly Filtro As String
        Public ReadOnly Valore As String
        Public ReadOnly Enable As Boolean
        ''' <summary>
        ''' Fields left out get the defaults CODICE, DESCRIZIONE and DITTA, an empty filter and
        ''' value, and Enable True.
        ''' </summary>
        Public Sub New(ByVal _tipo As FunzioniCashflow.FiltroApplicabile, ByVal _db As TelnoVan.TelnoVan.DBSelection, ByVal _tabella As String, Optional ByVal _codice As String = "CODICE", Optional ByVal _descrizione As String = "DESCRIZIONE", Optional ByVal _ditta As String = "DITTA", Optional ByVal _filtro As String = "", Optional ByVal _valore As String = "", Optional ByVal _enable As Boolean = True)
            Tipo = _tipo
            DB = _db
            Tabella = _tabella
            CampoCodice = _codice
            CampoDescrizione = _descrizione
            CampoDitta = _ditta
            Filtro = _filtro
            Valore = _valore
            Enable = _enable
        End Sub
        ''' <summary>
        ''' Returns a copy pointing at another table. Valore is always reset to "" and Enable to
        ''' True, whatever this instance holds.
        ''' </summary>
        Public Function CopyWith(ByVal table As String) As ConfigFiltroApplicabile
            Return New ConfigFiltroApplicabile(Tipo, DB, table, CampoCodice, CampoDescrizione, CampoDitta, Filtro, "", True)
        End Function
    End Structure
    ''' <summary>
    ''' An exclusion entry for a cashflow line. DataEsclusione holds one date whose meaning depends
    ''' on Escluso, as FromEsclusione shows.
    ''' </summary>
    Public Structure EsclusioneRecordCashflow
        Public Chiave As Integer
        Public ChiaveEsclusione As Integer
        Public EntUsc As InpOut
        Public CodGruppo As String
        Public Conto As String
        Public TipoConto As String
        Public Data As Integer
        Public Settimana As Integer
        Public Mese As Integer
        Public Trimestre As TelnoVan.TelnoVan.Trimestre
        Public Anno As Integer
        Public Valuta As String
        Public Cambio As Decimal
        Public Residuo As Decimal
        Public ResiduoVA As Decimal
        Public KDoc As Integer
        Public NumDoc As String
        Public DataDoc As Integer
        Public Nota As String
        Public Rate As String
        Public BancaApp As String
        Public TipoCalcolo As TipoCalc
        Public CentroDiCosto As String
        Public VoceDiCosto As String
        Public Escluso As Boolean
        Public DataEsclusione As Integer
        ''' <summary>
        ''' Copies the shared fields of a record. Chiave, ChiaveEsclusione, Escluso and
        ''' DataEsclusione keep their defaults (0/False), and DataCalc and Cancellabile are not
        ''' carried over, so the caller must set them.
        ''' </summary>
        Public Shared Function FromRecord(ByVal ObjRecord As RecordCashflow) As EsclusioneRecordCashflow
            Return New EsclusioneRecordCashflow With {
                .EntUsc = ObjRecord.EntUsc,
                .CodGruppo = ObjRecord.CodGruppo,
                .Conto = ObjRecord.Conto,
                .TipoConto = ObjRecord.TipoConto,
                .Data = ObjRecord.Data,
                .Settimana = ObjRecord.Settimana,
                .Mese = ObjRecord.Mese,
                .Trimestre = ObjRecord.Trimestre,
                .Anno = ObjRecord.Anno,
                .Valuta = ObjRecord.Valuta,
                .Cambio = ObjRecord.Cambio,
                .Residuo = ObjRecord.Residuo,
                .ResiduoVA = ObjRecord.ResiduoVA,
                .KDoc = ObjRecord.KDoc,
                .NumDoc = ObjRecord.NumDoc,
                .DataDoc = ObjRecord.DataDoc,
                .Nota = ObjRecord.Nota,
                .Rate = ObjRecord.Rate,
                .BancaApp = ObjRecord.BancaApp,
                .TipoCalcolo = ObjRecord.TipoCalcolo,
                .CentroDiCosto = ObjRecord.CentroDiCosto,
                .VoceDiCosto = ObjRecord.VoceDiCosto}
        End Function
    End Structure
    ''' <summary>
    ''' Period view of an exclusion that splits its single date into a start date and an end date.
    ''' </summary>
    Public Structure PeriodoEsclusione
        Public ChiaveEsclusione As Integer
        Public EntUsc As InpOut
        Public CodGruppo As String
        Public Conto As String
        Public TipoConto As String
        Public Data As Integer
        Public Settimana As Integer
        Public Mese As Integer
        Public Trimestre As TelnoVan.TelnoVan.Trimestre
        Public Anno As Integer
        Public Valuta As String
        Public Cambio As Decimal
        Public Residuo As Decimal
        Public ResiduoVA As Decimal
        Public KDoc As Integer
        Public NumDoc As String
        Public DataDoc As Integer
        Public Nota As String
        Public Rate As String
        Public BancaApp As String
        Public TipoCalcolo As TipoCalc
        Public CentroDiCosto As String
        Public VoceDiCosto As String
        Public DataInizioEsclusione As Integer
        Public DataFineEsclusione As Integer
        ''' <summary>
        ''' Sends DataEsclusione into one of the two period dates by Escluso and leaves the other at
        ''' 0. Example: Escluso True with DataEsclusione D gives start D and end 0. Escluso False
        ''' gives start 0 and end D. Chiave is not copied.
        ''' </summary>
        Public Shared Function FromEsclusione(ByVal ObjRecord As EsclusioneRecordCashflow) As PeriodoEsclusione
            Return New PeriodoEsclusione With {
                .ChiaveEsclusione = ObjRecord.ChiaveEsclusione,
                .EntUsc = ObjRecord.EntUsc,
                .CodGruppo = ObjRecord.CodGruppo,
                .Conto = ObjRecord.Conto,
                .TipoConto = ObjRecord.TipoConto,
                .Data = ObjRecord.Data,
                .Settimana = ObjRecord.Settimana,
                .Mese = ObjRecord.Mese,
                .Trimestre = ObjRecord.Trimestre,
                .Anno = ObjRecord.Anno,
                .Valuta = ObjRecord.Valuta,
                .Cambio = ObjRecord.Cambio,
                .Residuo = ObjRecord.Residuo,
                .ResiduoVA = ObjRecord.ResiduoVA,
                .KDoc = ObjRecord.KDoc,
                .NumDoc = ObjRecord.NumDoc,
                .DataDoc = ObjRecord.DataDoc,
                .Nota = ObjRecord.Nota,
                .Rate = ObjRecord.Rate,
                .BancaApp = ObjRecord.BancaApp,
                .TipoCalcolo = ObjRecord.TipoCalcolo,
                .CentroDiCosto = ObjRecord.CentroDiCosto,
                .VoceDiCosto = ObjRecord.VoceDiCosto,
                .DataInizioEsclusione = If(ObjRecord.Escluso, ObjRecord.DataEsclusione, 0),
                .DataFineEsclusione = If(ObjRecord.Escluso, 0, ObjRecord.DataEsclusione)}
        End Function
        ''' <summary>
        ''' The reverse conversion copies only the shared fields. Start and end dates are not folded
        ''' back into DataEsclusione/Escluso, so a round trip through FromEsclusione loses them.
        ''' </summary>
        Public Function ToEsclusione() As EsclusioneRecordCashflow
            Return New EsclusioneRecordCashflow With {
                .ChiaveEsclusione = Me.ChiaveEsclusione,
                .EntUsc = Me.EntUsc,
                .CodGruppo = Me.CodGruppo,
                .Conto = Me.Conto,
                .TipoConto = Me.TipoConto,
                .Data = Me.Data,
                .Settimana = Me.Settimana,
                .Mese = Me.Mese,
                .Trimestre = Me.Trimestre,
                .Anno = Me.Anno,
                .Valuta = Me.Valuta,
                .Cambio = Me.Cambio,
                .Residuo = Me.Residuo,
                .ResiduoVA = Me.ResiduoVA,
                .KDoc = Me.KDoc,
                .NumDoc = Me.NumDoc,
                .DataDoc = Me.DataDoc,
                .Nota = Me.Nota,
                .Rate = Me.Rate,
                .BancaApp = Me.BancaApp,
                .TipoCalcolo = Me.TipoCalcolo,
                .CentroDiCosto = Me.CentroDiCosto,
                .VoceDiCosto = Me.VoceDiCosto}
        End Function
    End Structure
    ''' <summary>
    ''' Cashflow group settings. InpOut sets the direction and TipoTotale sets how the group is
    ''' totalled.
    ''' </summary>
    Public Structure Gruppo
        Public Codice As String
        Public Descrizione As String
        Public InpOut As InpOut
        Public TipoTotale As TipoTotale
        Public Ordine As Integer
        Public CodGruppoStorno As String
        Public Escluso As Boolean
        Public UsaCdCVdC As Boolean
    End Structure
    ''' <summary>
    ''' Links an account code to a group, with its sign and due-date shift settings. ExtraCont
    ''' chooses the LettConto reading mode.
    ''' </summary>
    Public Structure Mastrino
        Public CodiceConto As String
        Public CodiceGruppo As String
        Public Segno As Segno
        Public BancaRate As String
        Public TipoPosticipoScad As TipoPosticipoScadenze
        Public PosticipoScad As Integer
        Public ExtraCont As LettConto
    End Structure
    Public Structure ParametriGenerici
        Public Chiave As Integer
        Public BancaAppIva As String
        Public Imputazione As Imputazione
        Public GGPagIva As Integer
        Public ContoStdVen As String
        Public ContoStdAcq As String
        Public ModCalcProvv As ModCalcoloProvv
        Public DataSaldi As DataSaldi
    End Structure
    ''' <summary>
    ''' Unlike the other structures here, these dates are held as strings.
    ''' </summary>
    Public Structure LiquidProvv
        Public Chiave As Integer
        Public DataDa As String
        Public DataA As String
        Public DataLiquid As String
    End Structure
    Public Structure PrevProvv
        Public Chiave As Integer
        Public Agente As String
        Public DataInizio As Integer
        Public DataFine As Integer
        Public DataPrevista As Integer
        Public Importo As Decimal
        Public PercProvv As Decimal
        Public Valore As Decimal
        Public Esitato As Boolean
        Public RifFattura As String
        Public DataPagamento As Integer
    End Structure
    ''' <summary>
    ''' Budget totals per month for one budget key and origin. Valore01..Valore12 are the twelve
    ''' monthly slots.
    ''' </summary>
    Public Structure DocApertiRaggrBudget
        Public ChiaveBudget As Integer
        Public Origine As OrigineDocAperto
        Public Valore01 As Decimal
        Public Valore02 As Decimal
        Public Valore03 As Decimal
        Public Valore04 As Decimal
        Public Valore05 As Decimal
        Public Valore06 As Decimal
        Public Valore07 As Decimal
        Public Valore08 As Decimal
        Public Valore09 As Decimal
        Public Valore10 As Decimal
        Public Valore11 As Decimal
        Public Valore12 As Decimal
        ''' <summary>
        ''' Slot 0 is always 0, so index i matches ValoreNN for months 1 to 12 and
        ''' ListaValoriProgressivi can read index i-1 without a special case.
        ''' </summary>
        Public ReadOnly Property ListaValori() As Decimal()
            Get
                Return New Decimal() {0, Valore01, Valore02, Valore03, Valore04, Valore05, Valore06, Valore07, Valore08, Valore09, Valore10, Valore11, Valore12}
            End Get
        End Property
        Public ReadOnly Property ListaValoriProgressivi() As Decimal()
            Get
                ' Array of 13 elements (0..12). Element 0 stays 0 and each later element adds that
                ' month to the one before. Example: Valore01 = 10 and Valore02 = 20 give 0, 10,
                ' 30, and so on.
                Dim ArrValoriProgressivi(12) As Decimal
                For i As Integer = 1 To 12
                    ArrValoriProgressivi(i) = ArrValoriProgressivi(i - 1) + ListaValori(i)
                Next
                Return ArrValoriProgressivi
            End Get
        End Property
        ''' <summary>
        ''' Sum of the twelve months, the same as the last element of ListaValoriProgressivi.
        ''' </summary>
        Public ReadOnly Property ValoreTotale() As Decimal
            Get
                Return Valore01 + Valore02 + Valore03 + Valore04 + Valore05 + Valore06 + Valore07 + Valore08 + Valore09 + Valore10 + Valore11 + Valore12
            End Get
        End Property
        ''' <summary>
        ''' Adds month by month. ChiaveBudget comes from the left operand only, so a + b and b + a
        ''' can differ in key. Origine is always reset to Nessuno, because a sum has no single
        ''' origin.
        ''' </summary>
        Public Shared Operator +(ByVal a As DocApertiRaggrBudget, ByVal b As DocApertiRaggrBudget) As DocApertiRaggrBudget
            Return New DocApertiRaggrBudget With {
                .ChiaveBudget = a.ChiaveBudget,
                .Origine = OrigineDocAperto.Nessuno,
                .Valore01 = a.Valore01 + b.Valore01,
                .Valore02 = a.Valore02 + b.Valore02,
                .Valore03 = a.Valore03 + b.Valore03,
                .Valore04 = a.Valore04 + b.Valore04,
                .Valore05 = a.Valore05 + b.Valore05,
                .Valore06 = a.Valore06 + b.Valore06,
                .Valore07 = a.Valore07 + b.Valore07,
                .Valore08 = a.Valore08 + b.Valore08,
                .Valore09 = a.Valore09 + b.Valore09,
                .Valore10 = a.Valore10 + b.Valore10,
                .Valore11 = a.Valore11 + b.Valore11,
                .Valore12 = a.Valore12 + b.Valore12}
        End Operator
    End Structure
    Public Structure DocApertoBudget
        Public Chiave As Integer
        Public ChiaveBudget As Integer
        Public Origine As OrigineDocAperto
        Public Anno As Integer
        Public Data As Integer
        Public ChiaveDoc As Integer
        Public NumeroDoc As String
        Public DataDoc As Integer
        Public CentroDiCosto As String
        Public VoceDiCosto As String
        Public Elemento As String
        Public Valore As Decimal
    End Structure
    ''' <summary>
    ''' ListaRecord is an untyped ArrayList, so readers must cast its items to the right type.
    ''' </summary>
    Public Structure RecordRaggruppatoCashflow
        Public Codice As String
        Public ListaRecord As ArrayList
    End Structure
    Public Enum DataSaldi
        Ieri = 0
        PeriodoPrecedente = 1
        Oggi = 2
    End Enum
    Public Enum Imputazione
        Mensile = 0
        Trimestrale = 1
        Semestrale = 2
    End Enum
    Public Enum InpOut
        NonAnalizzato = 0
        Entrate = 1
        Uscite = 2
    End Enum
    Public Enum LettConto
        SoloConto = 0
        SoloExtra = 1
        ContoExtra = 2
    End Enum
    Public Enum ModCalcoloProvv
        Nessuno = 0
        Statistiche = 1
        Liquidazioni = 2
    End Enum
    ''' <summary>
    ''' ACQFatt and VenFatt are aliases sharing the values of FatturaFornitore (6) and
    ''' FatturaVendita (2). Converting those values to a name may give either alias. Nessuno (-1) is
    ''' the origin given to summed budgets.
    ''' </summary>
    Public Enum OrigineDocAperto
        Nessuno = -1
        OrdineVendita = 0
        DDTVendita = 1
        FatturaVendita = 2
        OrdineAcquisto = 3
        OrdineContoLavoro = 4
        DDTFornitore = 5
        FatturaFornitore = 6 : ACQFatt = FatturaFornitore : VenFatt = FatturaVendita : ACQPart = 7 : ACQScad = 8 : ACQRB = 9 : VenPart = 10 : VenScad = 11
    End Enum
    Public Enum Segno
        Piu = 0
        Meno = 1
    End Enum
    ''' <summary>
    ''' Nessuno (-1) sits outside the 0..19 range of real calculation types.
    ''' Parametro.FiltriApplicabili uses this value to choose the applicable filters.
    ''' </summary>
    Public Enum TipoCalc
        Nessuno = -1
        ResiduoOrdiniClienti = 0
        ResiduoOrdiniClientiINSOLVENTI = 1
        ResiduoOrdiniClientiScaduti = 2
        ResiduoOrdiniClientiScadutiINSOLVENTI = 3
        BolleClientiDaFatturare = 4
        BolleClientiDaFatturareINSOLVENTI = 5
        FattureNonContabilizzate = 6
        FattureNonContabilizzateINSOLVENTI = 7
        NoteAccreditoNonContabilizzate = 8
        NoteAccreditoNonContabilizzateINSOLVENTI = 9
        ScadenziarioClientiNONSCADUTE = 10
        ScadenziarioClientiSCADUTE = 11
        ResiduoOrdiniFornitori = 12
        BolleFornitoriNonFatturare = 13
        ScadenziarioFornitori = 14
        Provvigioni = 15
        RateFinanziamenti = 16
        InteressiRateFinanziamenti = 17
        FattureFornitoreNonContabilizzate = 18
        DistinteClientiInBanca = 19
    End Enum
    ''' <summary>
    ''' Tells InPeriodo whether to test for a record before, inside or after the given column.
    ''' </summary>
    Public Enum TipoPeriodo
        Prima = 0
        Colonna = 1
        Dopo = 2
    End Enum
    ''' <summary>
    ''' Unit in which PosticipoScad on Parametro and Mastrino is counted.
    ''' </summary>
    Public Enum TipoPosticipoScadenze
        Giorni = 0
        Mesi = 1
    End Enum
    Public Enum TipoRaggr
        Giorno = 0
        Settimana = 1
        Mese = 2
        Trimestre = 3
    End Enum
    ''' <summary>
    ''' Consolidato_Previsionale (-1) lies outside the 0/1 pair of single totals.
    ''' </summary>
    Public Enum TipoTotale
        Consolidato_Previsionale = -1
        Consolidato = 0
        Previsionale = 1
    End Enum
    Public Enum TipoVisTotale
        Immediato = 0
        Progressivo = 1
    End Enum
End Class
