' Declares the shared data shapes for the ledger-account, budget, balance-index and financing code
' as structures and enums nested in the partial class. Most structures are plain groups of public
' fields. Two carry logic. SaldoAnnualeIndice is a twelve-month Decimal vector with elementwise +,
' - and scalar *. The BudgetSpesa part derives running monthly totals, emptiness tests, month
' lookups and settled flags from its per-month members. BudgetSpesa's yearly totals and yearly
' settled flag are assigned rather than derived on read, so its Ricalcola methods must run after
' month values or monthly flags change.
Imports TelnoVan

Partial Public Class FunzioniAnagraficheCoge
#Region "Strutture"
  ''' <summary>
  ''' A new Conto holds the enum members numbered 0, not the Nessuno members: TipoConto reads
  ''' Patrimoniale, SezConto reads Costi and TipoCosto reads BeniAmmortizzabili. OrigineConto alone
  ''' starts at Nessuno, because that member is 0.
  ''' </summary>
  Public Structure Conto
    Dim Stato As String
    Dim Codice As String
    Dim Descrizione As String
    Dim TipoConto As TipoConto
    Dim VoceCosto As String
    Dim CentroCosto As String
    Dim ContoCespite As Boolean
    Dim ContoRiepilogo As String
    Dim ContoRiepilogoA1 As String
    Dim ContoRiepilogoA2 As String
    Dim ContoRiepilogoA3 As String
    Dim ValutaDef As String
    Dim SezConto As SezConto
    Dim UsaAnalitica As Boolean
    Dim OrigineConto As OrigineConto
    Dim Confidenziale As Boolean
    Dim TipoCosto As TipoCosto
  End Structure

  Public Structure ContoRiepilogo
    Dim Codice As String
    Dim Piano As Integer
    Dim Stato As String
    Dim Descrizione As String
    Dim TipoConto As TipoConto
    Dim Livello As Integer
    Dim CodContoRiepPadre As String
  End Structure

  ''' <summary>
  ''' VoceDiCosto and CentroDiCosto start as Nothing. Copying the structure copies only the list
  ''' references, so both copies see and change the same lists.
  ''' </summary>
  Public Structure IndiceDiBilancio
    Dim Stato As String
    Dim Codice As String
    Dim Descrizione As String
    Dim DescLunga As String
    Dim Formula As String
    Dim Formato As FormatoVisibilita
    Dim Modificabile As Boolean
    Dim Spiegazione As String
    Dim CampoPer As String
    Dim Negativo As Boolean
    Dim ValorzConto As FunzioniCashflow.LettConto
    Dim LivelloRiclassificato As Integer
    Dim TipoCalcolo As TipoCalcoloIndice
    Dim SegnoRecord As FunzioniContabilita.SegnoRecord
    Dim SegnoRecordDest As FunzioniContabilita.SegnoRecord
    Dim CausCont As String
    Dim CausContDest As String
    Dim VoceDiCosto As List(Of String)
    Dim CentroDiCosto As List(Of String)
    Dim DataDaUtilizzare As String


  End Structure

  ''' <summary>
  ''' Valori holds one Decimal per month, from index 0 for January to 11 for December, which is the
  ''' layout the named-month constructor and Valorizza use.
  ''' </summary>
  Public Structure SaldoAnnualeIndice
    Dim Indice As String
    Dim Anno As Integer
    Dim Valori() As Decimal
    Dim CentroDiCosto As String
    ''' <summary>
    ''' ReDim Valori(11) creates twelve zeroed elements, with upper bound 11, so this constructor
    ''' always yields a usable zero-filled year.
    ''' </summary>
    Public Sub New(_Indice As String, _Anno As Integer, Optional _CentroDiCosto As String = Nothing)
      Anno = _Anno
      Indice = _Indice
      CentroDiCosto = _CentroDiCosto
      ReDim Valori(11)
    End Sub

    ''' <summary>
    ''' Only the first twelve values are copied and any extra are ignored. An array shorter than
    ''' twelve leaves Valori as Nothing rather than a zero-filled array.
    ''' </summary>
    Public Sub New(_Indice As String, _Anno As Integer, _Valori() As Decimal, Optional _CentroDiCosto As String = Nothing)
      Anno = _Anno
      Indice = _Indice
      CentroDiCosto = _CentroDiCosto
      ' _Valori must not be Nothing, because its Length is read before anything else.
      If _Valori.Length >= 12 Then
        ReDim Valori(11)
        For i = 0 To 11
          Valori(i) = _Valori(i)
        Next
      End If
    End Sub


    ''' <summary>
    ''' The twelve named months fill Valori in calendar order. Unlike the other constructors, Indice
    ''' and Anno are optional here and default to the empty string and 0.
    ''' </summary>
    Public Sub New(Gennaio As Decimal, Febbraio As Decimal, Marzo As Decimal, Aprile As Decimal, Maggio As Decimal,
                   Giugno As Decimal, Luglio As Decimal, Agosto As Decimal, Settembre As Decimal, Ottobre As Decimal,
                   Novembre As Decimal, Dicembre As Decimal,
                   Optional _Indice As String = "",
                   Optional _Anno As Integer = 0,
                   Optional _CentroDiCosto As String = Nothing)

      Anno = _Anno
      Indice = _Indice
      CentroDiCosto = _CentroDiCosto
      Valori = {Gennaio, Febbraio, Marzo, Aprile, Maggio, Giugno, Luglio, Agosto, Settembre, Ottobre, Novembre, Dicembre}
    End Sub

    ''' <summary>
    ''' Replaces Valori with a new twelve-element array and leaves Indice, Anno and CentroDiCosto
    ''' untouched. As with any structure method, only the instance it is called on changes.
    ''' </summary>
    Public Sub Valorizza(Gennaio As Decimal, Febbraio As Decimal, Marzo As Decimal, Aprile As Decimal, Maggio As Decimal,
                         Giugno As Decimal, Luglio As Decimal, Agosto As Decimal, Settembre As Decimal, Ottobre As Decimal,
                         Novembre As Decimal, Dicembre As Decimal)
      Valori = {Gennaio, Febbraio, Marzo, Aprile, Maggio, Giugno, Luglio, Agosto, Settembre, Ottobre, Novembre, Dicembre}
    End Sub


    ''' <summary>
    ''' The result takes Indice, Anno and CentroDiCosto from the left operand only and starts as
    ''' twelve zeros. If either operand's Valori is Nothing, that zero year is returned rather than
    ''' Nothing. Otherwise only the indexes both arrays share are added. For example, a = twelve 5s
    ''' and b = {1, 2} gives {6, 7, 0, 0, …}: months past b's length keep the constructor's zero,
    ''' not a's value.
    ''' </summary>
    Public Shared Operator +(a As SaldoAnnualeIndice, b As SaldoAnnualeIndice)

      Dim r As New SaldoAnnualeIndice(a.Indice, a.Anno, a.CentroDiCosto)
      If a.Valori Is Nothing OrElse b.Valori Is Nothing Then Return r
      For i = 0 To Math.Min(a.Valori.Count - 1, b.Valori.Count - 1)
        r.Valori(i) = a.Valori(i) + b.Valori(i)
      Next
      Return r
    End Operator

    ''' <summary>
    ''' Follows the same rules as addition: labels come from a, the result is a zero year when
    ''' either side is Nothing, and months missing from the shorter array stay zero instead of
    ''' keeping a's value.
    ''' </summary>
    Public Shared Operator -(a As SaldoAnnualeIndice, b As SaldoAnnualeIndice)
      Dim r As New SaldoAnnualeIndice(a.Indice, a.Anno, a.CentroDiCosto)
      If a.Valori Is Nothing OrElse b.Valori Is Nothing Then Return r
      For i = 0 To Math.Min(a.Valori.Count - 1, b.Valori.Count - 1)
        r.Valori(i) = a.Valori(i) - b.Valori(i)
      Next
      Return r
    End Operator

    ''' <summary>
    ''' Multiplies each month of a by val, so 100 * 1.5 gives 150. If a's Valori is Nothing, the
    ''' result is a zero-filled year that still carries a's labels.
    ''' </summary>
    Public Shared Operator *(a As SaldoAnnualeIndice, val As Decimal)
      Dim r As New SaldoAnnualeIndice(a.Indice, a.Anno, a.CentroDiCosto)
      If a.Valori Is Nothing Then Return r
      For i = 0 To a.Valori.Count - 1
        r.Valori(i) = a.Valori(i) * val
      Next
      Return r
    End Operator

  End Structure

  Public Structure ContoIndice
    Dim Codice As String
    Dim Descrizione As String
    Dim Tipo As TipoConto
    Dim Tipologia As TipologiaContoGeRiep
    Dim DaEscludere As Boolean
    Dim IsDestinazione As Boolean
  End Structure

  ''' <summary>
  ''' Every filter is a String, Anno included. SforoMese starts as Nothing until an array is
  ''' assigned.
  ''' </summary>
  Public Structure FiltriReportBudget
    Dim Anno As String
    Dim Revisione As String
    Dim TipoValorizzazione As String
    Dim Conto As String
    Dim CentroDiCosto As String
    Dim VoceDiCosto As String
    Dim Elemento As String
    Dim SforoMese() As String
    Dim SforoAnno As String
    Dim ModRiportoCashFlow As String
  End Structure

  Public Structure CentroDiCosto
    Dim Codice As String
    Dim Desc As String
    Dim CodMacroCC As String
  End Structure

  Public Structure VoceDiCosto
    Dim Codice As String
    Dim Desc As String
    Dim CodCategContCesp As String
  End Structure

  Partial Public Structure BudgetSpesa

    ''' <summary>
    ''' Each ProgressivoMeseNN adds month NN to the running total before it. Nothing is cached, so
    ''' reading ProgressivoMese12 walks the whole chain on every call and always reflects the
    ''' current month values.
    ''' </summary>
    ReadOnly Property ProgressivoMese06 As Decimal
      Get
        Return Decimal.Add(ProgressivoMese05, Mese06)
      End Get
    End Property

    ReadOnly Property ProgressivoMese07 As Decimal
      Get
        Return Decimal.Add(ProgressivoMese06, Mese07)
      End Get
    End Property
    ReadOnly Property ProgressivoMese08 As Decimal
      Get
        Return Decimal.Add(ProgressivoMese07, Mese08)
      End Get
    End Property
    ReadOnly Property ProgressivoMese09 As Decimal
      Get
        Return Decimal.Add(ProgressivoMese08, Mese09)
      End Get
    End Property
    ReadOnly Property ProgressivoMese10 As Decimal
      Get
        Return Decimal.Add(ProgressivoMese09, Mese10)
      End Get
    End Property
    ReadOnly Property ProgressivoMese11 As Decimal
      Get
        Return Decimal.Add(ProgressivoMese10, Mese11)
      End Get
    End Property
    ReadOnly Property ProgressivoMese12 As Decimal
      Get
        Return Decimal.Add(ProgressivoMese11, Mese12)
      End Get
    End Property

    ''' <summary>
    ''' The consolidated chain starts with month one alone. For example, ConsMese01 = 100,
    ''' ConsMese02 = 50 and ConsMese03 = -20 give ProgressivoConsMese03 = 130. ProgressivoConsMese12
    ''' is the sum of all twelve ConsMese members.
    ''' </summary>
    ReadOnly Property ProgressivoConsMese01 As Decimal
      Get
        Return ConsMese01
      End Get
    End Property
    ReadOnly Property ProgressivoConsMese02 As Decimal
      Get
        Return Decimal.Add(ProgressivoConsMese01, ConsMese02)
      End Get
    End Property
    ReadOnly Property ProgressivoConsMese03 As Decimal
      Get
        Return Decimal.Add(ProgressivoConsMese02, ConsMese03)
      End Get
    End Property
    ReadOnly Property ProgressivoConsMese04 As Decimal
      Get
        Return Decimal.Add(ProgressivoConsMese03, ConsMese04)
      End Get
    End Property
    ReadOnly Property ProgressivoConsMese05 As Decimal
      Get
        Return Decimal.Add(ProgressivoConsMese04, ConsMese05)
      End Get
    End Property
    ReadOnly Property ProgressivoConsMese06 As Decimal
      Get
        Return Decimal.Add(ProgressivoConsMese05, ConsMese06)
      End Get
    End Property
    ReadOnly Property ProgressivoConsMese07 As Decimal
      Get
        Return Decimal.Add(ProgressivoConsMese06, ConsMese07)
      End Get
    End Property
    ReadOnly Property ProgressivoConsMese08 As Decimal
      Get
        Return Decimal.Add(ProgressivoConsMese07, ConsMese08)
      End Get
    End Property
    ReadOnly Property ProgressivoConsMese09 As Decimal
      Get
        Return Decimal.Add(ProgressivoConsMese08, ConsMese09)
      End Get
    End Property
    ReadOnly Property ProgressivoConsMese10 As Decimal
      Get
        Return Decimal.Add(ProgressivoConsMese09, ConsMese10)
      End Get
    End Property
    ReadOnly Property ProgressivoConsMese11 As Decimal
      Get
        Return Decimal.Add(ProgressivoConsMese10, ConsMese11)
      End Get
    End Property
    ReadOnly Property ProgressivoConsMese12 As Decimal
      Get
        Return Decimal.Add(ProgressivoConsMese11, ConsMese12)
      End Get
    End Property

    ''' <summary>
    ''' True only when all twelve forecast months are exactly zero. Months that cancel out, such as
    ''' 50 and -50, still make it False.
    ''' </summary>
    ReadOnly Property PrevisionaleVuoto As Boolean
      Get
        Return Mese01 = 0 AndAlso Mese02 = 0 AndAlso Mese03 = 0 AndAlso Mese04 = 0 AndAlso Mese05 = 0 AndAlso
               Mese06 = 0 AndAlso Mese07 = 0 AndAlso Mese08 = 0 AndAlso Mese09 = 0 AndAlso Mese10 = 0 AndAlso
               Mese11 = 0 AndAlso Mese12 = 0
      End Get
    End Property
    ReadOnly Property ConsolidatoVuoto As Boolean
      Get
        Return ConsMese01 = 0 AndAlso ConsMese02 = 0 AndAlso ConsMese03 = 0 AndAlso ConsMese04 = 0 AndAlso
               ConsMese05 = 0 AndAlso ConsMese06 = 0 AndAlso ConsMese07 = 0 AndAlso ConsMese08 = 0 AndAlso
               ConsMese09 = 0 AndAlso ConsMese10 = 0 AndAlso ConsMese11 = 0 AndAlso ConsMese12 = 0
      End Get
    End Property

    ''' <summary>
    ''' Requires both the forecast and the consolidated months to be zero. Settled flags and the
    ''' stored yearly totals are not checked.
    ''' </summary>
    ReadOnly Property IsEmpty As Boolean
      Get
        Return PrevisionaleVuoto AndAlso ConsolidatoVuoto
      End Get
    End Property
    ''' <summary>
    ''' Valid months are 1 to 12. Any other number falls through the Select and returns 0, the
    ''' Decimal default, so an out-of-range month looks the same as an empty one.
    ''' </summary>
    Public Function Valore(mese As Integer) As Decimal
      Dim ret As Decimal
      Select Case mese
        Case 1
          ret = Mese01
        Case 2
          ret = Mese02
        Case 3
          ret = Mese03
        Case 4
          ret = Mese04
        Case 5
          ret = Mese05
        Case 6
          ret = Mese06
        Case 7
          ret = Mese07
        Case 8
          ret = Mese08
        Case 9
          ret = Mese09
        Case 10
          ret = Mese10
        Case 11
          ret = Mese11
        Case 12
          ret = Mese12

      End Select
      Return ret
    End Function

    ''' <summary>
    ''' Uses the same 1–12 mapping on the running forecast totals. ValoreProgressivo(3) is the total
    ''' through March, and 0 or 13 returns 0.
    ''' </summary>
    Public Function ValoreProgressivo(mese As Integer) As Decimal
      Dim ret As Decimal
      Select Case mese
        Case 1
          ret = ProgressivoMese01
        Case 2
          ret = ProgressivoMese02
        Case 3
          ret = ProgressivoMese03
        Case 4
          ret = ProgressivoMese04
        Case 5
          ret = ProgressivoMese05
        Case 6
          ret = ProgressivoMese06
        Case 7
          ret = ProgressivoMese07
        Case 8
          ret = ProgressivoMese08
        Case 9
          ret = ProgressivoMese09
        Case 10
          ret = ProgressivoMese10
        Case 11
          ret = ProgressivoMese11
        Case 12
          ret = ProgressivoMese12

      End Select

      Return ret

    End Function

    ''' <summary>
    ''' Returns the consolidated value of one month. As in Valore, out-of-range months return 0.
    ''' </summary>
    Public Function Consolidato(mese As Integer) As Decimal
      Dim ret As Decimal
      Select Case mese
        Case 1
          ret = ConsMese01
        Case 2
          ret = ConsMese02
        Case 3
          ret = ConsMese03
        Case 4
          ret = ConsMese04
        Case 5
          ret = ConsMese05
        Case 6
          ret = ConsMese06
        Case 7
          ret = ConsMese07
        Case 8
          ret = ConsMese08
        Case 9
          ret = ConsMese09
        Case 10
          ret = ConsMese10
        Case 11
          ret = ConsMese11
        Case 12
          ret = ConsMese12

      End Select
      Return ret
    End Function

    ''' <summary>
    ''' Returns the running consolidated total through the given month, read from the
    ''' ProgressivoConsMese chain. Out-of-range months return 0.
    ''' </summary>
    Public Function ConsolidatoProgressivo(mese As Integer) As Decimal
      Dim ret As Decimal
      Select Case mese
        Case 1
          ret = ProgressivoConsMese01
        Case 2
          ret = ProgressivoConsMese02
        Case 3
          ret = ProgressivoConsMese03
        Case 4
          ret = ProgressivoConsMese04
        Case 5
          ret = ProgressivoConsMese05
        Case 6
          ret = ProgressivoConsMese06
        Case 7
          ret = ProgressivoConsMese07
        Case 8
          ret = ProgressivoConsMese08
        Case 9
          ret = ProgressivoConsMese09
        Case 10
          ret = ProgressivoConsMese10
        Case 11
          ret = ProgressivoConsMese11
        Case 12
          ret = ProgressivoConsMese12

      End Select
      Return ret
    End Function

    ''' <summary>
    ''' TotaleAnnuo is stored, so it goes stale whenever a Mese member changes, until this runs.
    ''' Like every Sub here, it changes the structure in place. Calling it on a copy, such as a
    ''' value read out of a list, leaves the original unchanged.
    ''' </summary>
    Public Sub RicalcolaTotalePrevisto()
      Me.TotaleAnnuo = Me.ProgressivoMese12
    End Sub

    Public Sub RicalcolaTotaleConsolidato()
      Me.ConsTotaleAnnuo = Me.ProgressivoConsMese12
    End Sub

    Public Sub RicalcolaTotali()
      ' Records whose Tipo is Periodo.Anno are skipped entirely and keep the TotaleAnnuo,
      ' ConsTotaleAnnuo and SaldatoAnnuo they were given. For every other period, all three are
      ' rebuilt from the monthly members.
      If Me.Tipo <> TelnoVan.TelnoVan.Periodo.Anno Then
        RicalcolaTotalePrevisto()
        RicalcolaTotaleConsolidato()
        RicalcolaSaldoTotale()
      End If
    End Sub

    ''' <summary>
    ''' Zeroes all forecast and consolidated months, clears every monthly settled flag, then
    ''' recalculates. For a Periodo.Anno record the recalculation is skipped, so this call does not
    ''' reset its yearly totals or SaldatoAnnuo.
    ''' </summary>
    Public Sub PulisciValori()
      Me.Mese01 = 0
      Me.Mese02 = 0
      Me.Mese03 = 0
      Me.Mese04 = 0
      Me.Mese05 = 0
      Me.Mese06 = 0
      Me.Mese07 = 0
      Me.Mese08 = 0
      Me.Mese09 = 0
      Me.Mese10 = 0
      Me.Mese11 = 0
      Me.Mese12 = 0
      Me.ConsMese01 = 0
      Me.ConsMese02 = 0
      Me.ConsMese03 = 0
      Me.ConsMese04 = 0
      Me.ConsMese05 = 0
      Me.ConsMese06 = 0
      Me.ConsMese07 = 0
      Me.ConsMese08 = 0
      Me.ConsMese09 = 0
      Me.ConsMese10 = 0
      Me.ConsMese11 = 0
      Me.ConsMese12 = 0
      Me.Saldato01 = False
      Me.Saldato02 = False
      Me.Saldato03 = False
      Me.Saldato04 = False
      Me.Saldato05 = False
      Me.Saldato06 = False
      Me.Saldato07 = False
      Me.Saldato08 = False
      Me.Saldato09 = False
      Me.Saldato10 = False
      Me.Saldato11 = False
      Me.Saldato12 = False
      RicalcolaTotali()
    End Sub

    ''' <summary>
    ''' Marks a single month settled, and does nothing for numbers outside 1–12. SaldatoAnnuo is not
    ''' updated here, so call RicalcolaSaldoTotale afterwards if it must reflect the change.
    ''' </summary>
    Public Sub SaldaMese(i As Integer)
      Select Case i
        Case 1
          Me.Saldato01 = True
        Case 2
          Me.Saldato02 = True
        Case 3
          Me.Saldato03 = True
        Case 4
          Me.Saldato04 = True
        Case 5
          Me.Saldato05 = True
        Case 6
          Me.Saldato06 = True
        Case 7
          Me.Saldato07 = True
        Case 8
          Me.Saldato08 = True
        Case 9
          Me.Saldato09 = True
        Case 10
          Me.Saldato10 = True
        Case 11
          Me.Saldato11 = True
        Case 12
          Me.Saldato12 = True
      End Select
    End Sub
    ''' <summary>
    ''' Sets every monthly flag and SaldatoAnnuo directly, whatever the Tipo, so a yearly record
    ''' becomes settled as well.
    ''' </summary>
    Public Sub Salda()
      Me.Saldato01 = True
      Me.Saldato02 = True
      Me.Saldato03 = True
      Me.Saldato04 = True
      Me.Saldato05 = True
      Me.Saldato06 = True
      Me.Saldato07 = True
      Me.Saldato08 = True
      Me.Saldato09 = True
      Me.Saldato10 = True
      Me.Saldato11 = True
      Me.Saldato12 = True
      Me.SaldatoAnnuo = True
    End Sub

    ''' <summary>
    ''' SaldatoAnnuo becomes True only when all twelve months are settled. A single unsettled month
    ''' makes it False, even if Salda set it earlier.
    ''' </summary>
    Public Sub RicalcolaSaldoTotale()
      Me.SaldatoAnnuo = (Me.Saldato01 AndAlso Me.Saldato02 AndAlso Me.Saldato03 AndAlso Me.Saldato04 AndAlso Me.Saldato05 AndAlso Me.Saldato06 AndAlso Me.Saldato07 AndAlso Me.Saldato08 AndAlso Me.Saldato09 AndAlso Me.Saldato10 AndAlso Me.Saldato11 AndAlso Me.Saldato12)
    End Sub
  End Structure

  Public Structure AllegatoFinanziamento
    Dim Chiave As Integer
    Dim KFinan As Integer
    Dim CodiceDocumento As Integer
    Dim Descrizione As String
    Dim TipoDocumento As String
  End Structure

  ''' <summary>
  ''' Indici starts as Nothing, and copies of the structure share the same list.
  ''' </summary>
  Public Structure ColonnaVisualizzazioneIndici
    Dim Chiave As Integer
    Dim ChiaveModello As Integer
    Dim Descrizione As String
    Dim Ordine As Integer
    Dim Indici As List(Of String)
  End Structure

#Region "Struct/Enum DAP"
  ''' <summary>
  ''' The numbers are explicit and not in declaration order: PercentualeConSegno is 4 and Numero is
  ''' 2. Converting to or from Integer therefore depends on these numbers, not on where a member is
  ''' declared.
  ''' </summary>
  Public Enum FormatoVisibilita As Integer
    Importo = 0
    Percentuale = 1
    PercentualeConSegno = 4
    Numero = 2
    Giorni = 3
  End Enum

  Public Enum TipoCalcoloIndice As Integer
    Saldo = 0
    SaldoUltimi12Mesi = 1
    FattIvatoUltimi12Mesi = 2
    SommaMovContabiliConSost = 3
    SommaMovContabiliSostIncassi = 4
    SommaMovContabiliSostPaga = 5
    SommaMovContabiliSostAnticipiClie = 6
    SommaMovContabiliSostAnticipiForn = 7
    CashFlow = 8
  End Enum

  Public Enum ModRiportoCashflow As Integer
    Residuo = 0
    SoloPrevisto = 1
    BudgetVendite = 2
    ResiduoMensile = 3
  End Enum

  ''' <summary>
  ''' No base type is given, so the underlying type is Integer, with values 0 to 4 as declared.
  ''' </summary>
  Public Enum ModalitaEstrazioneXlsBudget
    Dettagliato = 0
    Somma_CDC = 1
    Somma_VDC = 2
    Somma_CDC_VDC = 3
    Somma_CDC_VDC_Forn = 4
  End Enum

  Public Enum TipoConto As Integer
    Nessuno = -1
    Patrimoniale = 0
    Economico = 1
  End Enum

  ''' <summary>
  ''' Members take implicit values 0 to 6 in declaration order. Inserting a member shifts the number
  ''' of every member after it.
  ''' </summary>
  Public Enum TipologiaConti As Integer
    All
    Generici
    Economici
    Patrimoniali
    ClientiFornitore
    Clienti
    Fornitori
  End Enum

  ''' <summary>
  ''' Because Nessuno is -1, an unassigned TipoCosto, which holds 0, reads as BeniAmmortizzabili
  ''' rather than Nessuno.
  ''' </summary>
  Public Enum TipoCosto As Integer 'CESPITI
    Nessuno = -1

    BeniAmmortizzabili = 0
    BeniNonAmmortizzabili = 1

    BeniRivenditaProduzione = 2
    AltriBeni = 3
  End Enum

  ''' <summary>
  ''' As with TipoConto and TipoCosto, the unset marker is -1, so a zero-initialised SezConto reads
  ''' as Costi.
  ''' </summary>
  Public Enum SezConto As Integer
    Nessuno = -1
    Costi = 0
    Ricavi = 1
    Totale = 2
    Attivo = 3
    Passivo = 4
  End Enum

  Public Enum OrigineConto As Integer
    Nessuno = 0
    Generico = 1
    Elemento = 2
  End Enum

  ''' <summary>
  ''' CostiERicavi (2) and RicaviECosti (3) are distinct values, so code that switches on them
  ''' treats the two word orders as different cases.
  ''' </summary>
  Public Enum TipoValorizzazioneBudget
    SoloCosti = 0
    SoloRicavi = 1
    CostiERicavi = 2
    RicaviECosti = 3
  End Enum

  ''' <summary>
  ''' Tutto = -1 lies outside the 0–2 range of the concrete categories. A default
  ''' ConfigurazioneMargine therefore has Tipo 0, which is Costo.
  ''' </summary>
  Public Enum TipoConfigurazione As Integer
    Tutto = -1
    Costo = 0
    Ricavo = 1
    Margine = 2
  End Enum

  Public Structure ConfigurazioneMargine
    Dim Chiave As Integer
    Dim Tipo As TipoConfigurazione
    Dim Operatore As String
    Dim ValoreDa As Decimal
    Dim ValoreA As Decimal
    Dim Colore As String
    Dim PDF As Boolean
  End Structure


  Public Structure ConfCausCont
    Dim Chiave As Integer
    Dim CodCausCont As String
    Dim Ciclo As FunzioniAnagrafiche.TipoCausale
    Dim TipoCausale As String
    Dim LocaleEst As FunzioniAnagrafiche.LocaEst
    Dim FattEle As StatoPresenzaFattEle
    Dim Elemento As String
    Dim NoIva As Boolean
  End Structure

  ''' <summary>
  ''' This is a three-state flag with -1 meaning not set. A default ConfCausCont therefore has
  ''' FattEle 0, which is No, not NonImpostato.
  ''' </summary>
  Public Enum StatoPresenzaFattEle As Integer
    NonImpostato = -1
    No = 0
    Si = 1
  End Enum

  Public Enum TipoTasso As Integer
    Fisso = 0
    Variabile = 1
  End Enum

#End Region

  ''' <summary>
  ''' Cadenza uses the same TelnoVan.Periodo enum whose Anno member RicalcolaTotali tests.
  ''' </summary>
  Public Structure TestataFinanziamento
    Dim Chiave As Integer
    Dim Numero As String
    Dim Conto As String
    Dim Descrizione As String
    Dim DataContratto As Integer
    Dim Banca As String
    Dim NumRate As Integer
    Dim TipoTasso As TipoTasso
    Dim Valuta As String
    Dim Cambio As Decimal
    Dim ImportoTot As Decimal
    Dim ImportoTotVa As Decimal
    Dim TotInteressi As Decimal
    Dim PercInteressi As Decimal
    Dim Saldato As Boolean
    Dim DataSaldato As Integer
    Dim GGPag As Integer
    Dim PagFineMese As Boolean
    Dim DataInizioPag As Integer
    Dim Cadenza As TelnoVan.TelnoVan.Periodo
    Dim UserCreazione As String
    Dim DataCreazione As Integer
  End Structure

  ''' <summary>
  ''' Numbering starts at 1, so the default 0, as held by a new ContoIndice's Tipologia, matches
  ''' neither member.
  ''' </summary>
  Public Enum TipologiaContoGeRiep As Integer
    Generico = 1
    Riepilogo = 2
  End Enum

  Public Structure RigaFinanziamento
    Dim Stato As String
    Dim Chiave As Integer
    Dim KFinan As Integer
    Dim NumFinan As String
    Dim DataFinan As Integer
    Dim Conto As String
    Dim DataScad As Integer
    Dim Valuta As String
    Dim Cambio As Decimal
    Dim ImportoTot As Decimal
    Dim ImportoTotVa As Decimal
    Dim TotInteressi As Decimal
    Dim PercInteressi As Decimal
    Dim DataPag As Integer
    Dim Saldato As Boolean
    Dim TotalePag As Decimal
    Dim TotalePagVa As Decimal
  End Structure

  Public Structure ModelloVisualizzazioneIndici
    Dim Chiave As Integer
    Dim Descrizione As String
    Dim DefaultMostraMese As Boolean
    Dim DefaultNascondiPercetualeConfronto As Boolean
    Dim UtentiAbilitati As String
    Dim GruppiAbilitati As String
    Dim MostraSuDesktop As Boolean
    Dim NascondiModVisualizza As Boolean
    Dim SimulaAmmortamenti As Boolean
    Dim SimulaRatRis As Boolean
  End Structure
#End Region

End Class
