Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports PWKernel.FunzioniOrdiniProduzione
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports Newtonsoft.Json
Imports TelnoVan


Partial Public Class SchedulazioneProduzione
  Inherits UserControl

  ''' <summary>
  ''' Whole state of a scheduling session: calendar days and pauses, plant efficiencies, programs to
  ''' schedule and already scheduled, readings keyed by integer, quantities per phase keyed by
  ''' string, and key lists of eliminated or proposed reprogrammed programs.
  ''' </summary>
  Private Class StatoSched
    Public Giorni As New List(Of Giorno)
    Public Pause As New List(Of Pausa)
    Public Effi As New List(Of EfficienzaImp)
    Public DaProgrammare As New List(Of InfoEff)
    Public Programmati As New List(Of InfoEff)
    Public Rilevazioni As New Dictionary(Of Integer, InfoRilevazioni)
    Public QtaPerFase As New Dictionary(Of String, QtaFase)
    Public ProgrammiEliminati As New List(Of Integer)
    Public ProgrammiRiprogPropostiEliminati As New List(Of Integer)
    Public ProgrammiRiprogProposti As New List(Of Integer)
    Public Impianto As String
    Public StatoAttrImpianto As StatoAttr
    Public DaProgVisibile As Boolean = True
    Public DataInizio As Date
    Public DataFine As Date
    Public VisualizzaSoloLav As Boolean
    Public OffsetSched As Decimal
    Public Modificato As Boolean

    ''' <summary>
    ''' Counts 24 hours for each day entry, so 7 days give 168, and gives 0 when Giorni is Nothing.
    ''' </summary>
    Public ReadOnly Property OreTotali() As Integer
      Get
        If Giorni Is Nothing Then Return 0
        Return Giorni.Count * 24
      End Get
    End Property

    ''' <summary>
    ''' Clears the per-plant program data and Modificato. Unlike Reset, it keeps Giorni, Pause,
    ''' Impianto, StatoAttrImpianto, OffsetSched and the date range.
    ''' </summary>
    Friend Sub ResetImpianto()
      DaProgrammare = New List(Of InfoEff)
      Programmati = New List(Of InfoEff)
      QtaPerFase = New Dictionary(Of String, QtaFase)
      ProgrammiEliminati = New List(Of Integer)
      ProgrammiRiprogPropostiEliminati = New List(Of Integer)
      ProgrammiRiprogProposti = New List(Of Integer)
      Effi = New List(Of EfficienzaImp)
      Rilevazioni = New Dictionary(Of Integer, InfoRilevazioni)

      Modificato = False
    End Sub

    ''' <summary>
    ''' Also clears the calendar, plant code and offset, and sets plant availability back to
    ''' Disponibile. DataInizio, DataFine, DaProgVisibile and VisualizzaSoloLav keep their values.
    ''' </summary>
    Friend Sub Reset()
      DaProgrammare = New List(Of InfoEff)
      Programmati = New List(Of InfoEff)
      QtaPerFase = New Dictionary(Of String, QtaFase)
      ProgrammiEliminati = New List(Of Integer)
      ProgrammiRiprogPropostiEliminati = New List(Of Integer)
      ProgrammiRiprogProposti = New List(Of Integer)
      Impianto = ""
      Giorni = New List(Of Giorno)
      Pause = New List(Of Pausa)
      Effi = New List(Of EfficienzaImp)
      Rilevazioni = New Dictionary(Of Integer, InfoRilevazioni)
      OffsetSched = 0
      Modificato = False
      StatoAttrImpianto = StatoAttr.Disponibile
    End Sub
  End Class

  ''' <summary>
  ''' Availability state used both for the plant and for a program's equipment.
  ''' </summary>
  Private Enum StatoAttr
    Disponibile = 0
    NecessitaVerifica = 1
    NonDisponibile = 2
  End Enum


  Private Class EfficienzaImp
    Public Chiave As Integer
    Public DataDa As Integer
    Public Eff As Decimal

    ''' <summary>
    ''' DataDa stays an integer date, as received from EffImpianto.
    ''' </summary>
    Public Sub New(Val As EffImpianto)
      Chiave = Val.Chiave
      DataDa = Val.DataDa
      Eff = Val.Efficienza
    End Sub
  End Class

  Private Class QtaFase
    Public QtaTotale As Decimal
    Public QtaGiaProg As Decimal
    Public QtaProgSched As Decimal
  End Class

  ''' <summary>
  ''' Keeps an integer date and its parsed Date in step. Set it through Data, because ObjData is
  ''' read-only and is filled only by that setter.
  ''' </summary>
  Private Class Giorno
    Private _data As Date
    Private _dataInt As Integer
    Public ReadOnly Property ObjData() As Date
      Get
        Return _data
      End Get
    End Property
    Public Property Data() As Integer
      Get
        Return _dataInt
      End Get
      Set(value As Integer)
        _dataInt = value
        ' Pads to eight digits with leading zeros before parsing, so the integer has to hold a
        ' full eight-digit date.
        _data = value.ToString("00000000").DateFromString()
      End Set
    End Property
    Public OreLavorative As Decimal
    Public Inizio As Integer
    Public Fine As Integer
    Public Feria As Boolean
    Public Festivo As Boolean
  End Class

  ''' <summary>
  ''' DataDa and DataA are yyyyMMdd integers bounding the days the pause applies to. Inizio and Fine
  ''' are minutes from midnight.
  ''' </summary>
  Private Class Pausa
    Public DataDa As Integer
    Public DataA As Integer
    Public Descrizione As String
    Public Inizio As Integer
    Public Fine As Integer
    Public ReadOnly Property InizioObj As Date
      Get
        ' A zero DataDa means no lower bound and yields Date.MinValue. FineObj likewise yields
        ' Date.MaxValue for a zero DataA.
        Return If(DataDa > 0, Date.ParseExact(DataDa.ToString(), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture), Date.MinValue)
      End Get
    End Property
    Public ReadOnly Property FineObj As Date
      Get
        Return If(DataA > 0, Date.ParseExact(DataA.ToString(), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture), Date.MaxValue)
      End Get
    End Property
    Public Sub New(PausaCal As PWKernel.FunzioniCalendario.Pausa)
      DataDa = PausaCal.ValiditaDa
      DataA = PausaCal.ValiditaA
      Descrizione = PausaCal.Descrizione
      ' Converts the TimeSpan to whole minutes, so 12:30 becomes 750.
      Inizio = CInt(PausaCal.OraInizio.TotalMinutes)
      Fine = CInt(PausaCal.OraFine.TotalMinutes)
    End Sub
  End Class

  Private Class Rilevazione
    Public Inizio As Integer
    Public Durata As Integer
    Public Quantita As Decimal
  End Class

  ''' <summary>
  ''' One program of a phase. Inizio is a minute offset from the first day in StatoSched.Giorni, and
  ''' Durata is in effective minutes, as computed by AggiornaInizio.
  ''' </summary>
  Private Class InfoEff
    Public ChiaveFase As Integer
    Public ChiaveProgramma As Integer
    Public Quantita As Decimal
    Public QuantitaProgOrigine As Decimal
    Public QuantitaTot As Decimal
    Public QuantitaProdotta As Decimal
    Public MinutiProd As Integer
    Public NumeroOperai As Decimal
    Public NumeroOperaiImpianto As Decimal
    Public TempoUnitario As Decimal
    Public ChiaveOrdine As Integer
    Public NumeroOrdine As String
    Public CodProdotto As String
    Public Prodotto As String
    Public Modificabile As Boolean
    Public InCorso As Boolean
    Public Avanzamento As Integer
    Public Inizio As Integer
    Public Durata As Decimal
    Public AltreDate As New List(Of Rilevazione)
    Public ChiaveRigaOrdVen As Integer
    Public DataOrdVen As Date?
    Public NumeroOrdVen As String
    Public ClienteOrdVen As String
    Public MancanteSettimana As Boolean
    Public MancanteOrdine As Boolean
    Public MancanteOrdineRisolto As Boolean
    Public ChiaveProgrammaOrigine As Integer
    Public KUnicaQta As String
    Public DataConsRich As Date
    Public DataUltimoAppr As Date?
    Public ListaCollegata As Boolean
    Public TempoAttrezzaggio As Decimal
    Public TempoProduzione As Decimal
    Public CalcolaAttrezzaggio As Boolean = True
    Public Efficienza As Decimal = 1
    Public StatoAttrezzatura As StatoAttr
    Public Attrezzo As String
    Public DescAttrezzo As String
    ''' <summary>
    ''' Joins the phase key and the program key with an underscore, so phase 12 and program 34 give
    ''' "12_34".
    ''' </summary>
    Public ReadOnly Property II As String
      Get
        Return ChiaveFase & "_" & ChiaveProgramma
      End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copy constructor. AltreDate gets a new list, but that list holds the same Rilevazione
    ''' objects, so changing an item through one copy also changes it in the other.
    ''' </summary>
    Public Sub New(From As SchedulazioneProduzione.InfoEff)
      ChiaveFase = From.ChiaveFase
      ChiaveProgramma = From.ChiaveProgramma
      Quantita = From.Quantita
      QuantitaProgOrigine = From.QuantitaProgOrigine
      QuantitaProdotta = From.QuantitaProdotta
      MinutiProd = From.MinutiProd
      QuantitaTot = From.QuantitaTot
      NumeroOperai = From.NumeroOperai
      NumeroOperaiImpianto = From.NumeroOperaiImpianto
      TempoUnitario = From.TempoUnitario
      ChiaveOrdine = From.ChiaveOrdine
      NumeroOrdine = From.NumeroOrdine
      CodProdotto = From.CodProdotto
      Prodotto = From.Prodotto
      Modificabile = From.Modificabile
      InCorso = From.InCorso
      Avanzamento = From.Avanzamento
      Inizio = From.Inizio
      Durata = From.Durata
      AltreDate = New List(Of Rilevazione)(From.AltreDate)
      ChiaveRigaOrdVen = From.ChiaveRigaOrdVen
      DataOrdVen = From.DataOrdVen
      NumeroOrdVen = From.NumeroOrdVen
      ClienteOrdVen = From.ClienteOrdVen
      MancanteSettimana = From.MancanteSettimana
      MancanteOrdine = From.MancanteOrdine
      MancanteOrdineRisolto = From.MancanteOrdineRisolto
      ChiaveProgrammaOrigine = From.ChiaveProgrammaOrigine
      KUnicaQta = From.KUnicaQta
      DataConsRich = From.DataConsRich
      DataUltimoAppr = From.DataUltimoAppr
      ListaCollegata = From.ListaCollegata
      TempoAttrezzaggio = From.TempoAttrezzaggio
      TempoProduzione = From.TempoProduzione
      Efficienza = From.Efficienza
      CalcolaAttrezzaggio = From.CalcolaAttrezzaggio
      StatoAttrezzatura = From.StatoAttrezzatura
      Attrezzo = From.Attrezzo
      DescAttrezzo = From.DescAttrezzo
    End Sub

    ''' <summary>
    ''' Sets Inizio and Durata from the program's start and end timestamps. If the start day is not
    ''' in Dati.Giorni, Inizio keeps its previous value.
    ''' </summary>
    Public Sub AggiornaInizio(Dati As StatoSched, EfficienzeEffettive As List(Of EffImpianto), Programma As ProgrammaProduzione)
      Dim FineMinuti As Integer = 0
      For I As Integer = 0 To Dati.Giorni.Count - 1
        Dim G As Giorno = Dati.Giorni(I)
        ' Days before the program's start day cannot hold its start or its end.
        If G.ObjData < Programma.DataInizio.Date Then Continue For
        If G.ObjData = Programma.DataInizio.Date Then
          ' A start on day index 2 at 08:30 gives 2*1440 + 510 = 3390.
          Me.Inizio = I * 24 * 60 + Programma.DataInizio.Hour * 60 + Programma.DataInizio.Minute
        End If
        If G.ObjData = Programma.DataFine.Date Then
          FineMinuti = I * 24 * 60 + Programma.DataFine.Hour * 60 + Programma.DataFine.Minute
        End If
      Next
      Me.Durata = 0
      ' Durata stays 0 when the end day is missing from Giorni (FineMinuti stays 0) or when the
      ' end is not after the start.
      If FineMinuti <= Me.Inizio Then Return
      ' Walks every day index from the start day to the end day, both inclusive.
      For J As Integer = Me.Inizio \ MinutiPerGG To FineMinuti \ MinutiPerGG
        Dim G As Giorno = Dati.Giorni(J)
        ' Clips the day to the part that lies inside the program, in absolute minutes.
        Dim MinutiInizio As Integer = Math.Max(J * MinutiPerGG, Me.Inizio)
        Dim MinutiFine As Integer = Math.Min((J + 1) * MinutiPerGG, FineMinuti)
        Dim MinutiPause As Integer = 0
        For Each Pausa As Pausa In Dati.Pause
          If G.Data < Pausa.DataDa OrElse G.Data > Pausa.DataA Then Continue For
          ' Overlap in minutes of day between the clipped window and the pause. A window of
          ' 480–1440 and a pause of 720–780 add 60.
          MinutiPause += Math.Max(0, Math.Min(MinutiFine - J * MinutiPerGG, Pausa.Fine) _
                          - Math.Max(MinutiInizio - J * MinutiPerGG, Pausa.Inizio))
        Next
        Dim Coeff As Decimal = 1
        For Each Eff As EffImpianto In EfficienzeEffettive
          ' Efficiency is a percentage, so 80 becomes 0.8. The last entry with DataDa on or before
          ' the day wins, so list order decides which value applies.
          If Eff.DataDa <= G.Data Then Coeff = Eff.Efficienza / 100
        Next
        Dim MinutiAttivita As Integer = MinutiFine - MinutiInizio
        ' A 960-minute window with 60 minutes of pause at 0.8 adds 720.
        Me.Durata += (MinutiAttivita - MinutiPause) * Coeff
      Next
    End Sub
  End Class

  Private Class InfoRilevazioni
    Public ChiaveFase As Integer
    Public ChiaveOrdine As Integer
    Public NumeroOrdine As String
    Public CodProdotto As String
    Public Prodotto As String
    Public Dati As New List(Of Rilevazione)
    Public MancanteSettimana As Boolean
    Public MancanteOrdine As Boolean
    Public MancanteOrdineRisolto As Boolean
    Public DataConsRich As Date
  End Class

  ''' <summary>
  ''' Length of one day slot on the timeline; 1440 minutes.
  ''' </summary>
  Private Const MinutiPerGG As Integer = 24 * 60

  ''' <summary>
  ''' Turns a date into a minute offset from the first day, counting days by their position in the
  ''' list. A date before the first day gives 0, and a date after the last day gives the full
  ''' length. A date that falls in a gap between listed days gives the start of the next listed day.
  ''' A time of 10:15 on the second day gives 1440 + 615 = 2055.
  ''' </summary>
  Private Function CalcolaMinuti(Giorni As List(Of Giorno), Data As Date) As Integer
    If Giorni Is Nothing Then Throw New ArgumentNullException("Giorni")
    If Giorni.Count = 0 Then Return 0
    If Data < Giorni(0).ObjData Then Return 0
    If Data.Date > Giorni(Giorni.Count - 1).ObjData.Date Then Return Giorni.Count * MinutiPerGG
    Dim Minuti As Integer = 0
    For Each Giorno As Giorno In Giorni
      If Data.Date = Giorno.ObjData.Date Then Return Minuti + Data.Hour * 60 + Data.Minute
      If Data.Date < Giorno.ObjData.Date Then Return Minuti
      Minuti += MinutiPerGG
    Next
    Return Minuti
  End Function

  ''' <summary>
  ''' Inverse of CalcolaMinuti: 2055 maps to index 1 plus 615 minutes, which is 10:15 on the second
  ''' day. Out-of-range values are clamped to midnight of the first or the last day. An empty list
  ''' returns Nothing, which is the default Date.
  ''' </summary>
  Private Function CalcolaData(Giorni As List(Of Giorno), Minuti As Integer) As Date
    If Giorni Is Nothing Then Throw New ArgumentNullException("Giorni")
    If Giorni.Count = 0 Then Return Nothing
    If Minuti < 0 Then Return Giorni(0).ObjData
    If Minuti >= Giorni.Count * MinutiPerGG Then Return Giorni(Giorni.Count - 1).ObjData
    Dim Data As Date = Giorni(Minuti \ MinutiPerGG).ObjData
    Data = Data.Add(TimeSpan.FromMinutes(Minuti Mod MinutiPerGG))
    Return Data
  End Function

  ''' <summary>
  ''' Adds a confirmation window whose Yes button posts azione=annullasched with confermato=true to
  ''' the container named by the container1 request field. Title and message fall back to their
  ''' resource keys when Language has no text for them.
  ''' </summary>
  Private Sub GeneraWindowAnnullaSched()
    Try
      Dim WindowAnnullaSched As New WebWindow.QuestionWindow(Login, "WindowAnnulaSched")
      WindowAnnullaSched.Width = 300
      WindowAnnullaSched.Height = 100
      WindowAnnullaSched.Icon = WebWindow.QuestionWindow.IconType.Question
      WindowAnnullaSched.Title = If(Language.ContainsKey("annullasched"), Language("annullasched"), "annullasched")
      WindowAnnullaSched.Message = If(Language.ContainsKey("domandaannulasched"), Language("domandaannulasched"), "domandaannulasched")
      Dim parametri As String = "app=" & Request("app")
      parametri &= "&azione=annullasched"
      parametri &= "&page=" & Request("page")
      parametri &= "&confermato=true"
      GeneraUrl(parametri, True, True)
      ' The query goes as it is into its single-quoted script string, where its GeneraUrl
      ' fragments run; the container is JavaScript-encoded.
      WindowAnnullaSched.ActionOnYes = "AjaxExecute('" & parametri & "', '" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "', 'POST');"
      Me.Controls.Add(WindowAnnullaSched)
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Emits a script that immediately asks the server for record-lock information. The locking
  ''' user's code is encrypted with the session ID and then URL-encoded.
  ''' </summary>
  Private Sub LanciaWindowRecordBloccato(RecordLock As RecordLock)
    Try
      Dim Script As New HtmlGenericControl("SCRIPT")
      Dim parametri As String = "app=" & Request("app")
      parametri &= "&page=2"
      parametri &= "&azione=informazionirecordlock"
      parametri &= "&usercode=" & HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, RecordLock.UserCode & ""))
      GeneraUrl(parametri, False, False)
      ' Here the whole query is JavaScript-encoded, as well as the container name.
      Script.InnerHtml = "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(parametri) & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
      Me.Controls.Add(Script)
    Catch ex As Exception
      ' Errors are logged under the fixed name "PWNET" rather than the current user.
      Utility.LogRecord(ex, "PWNET")
    End Try
  End Sub


  Private Enum CoeffUtente
    NumOperai
    Efficienza
  End Enum

  ''' <summary>
  ''' Only Efficienza maps to "effi". Every other value, NumOperai included, gives "operai".
  ''' </summary>
  Private Function CodiceCoeffUtente(Valore As CoeffUtente) As String
    Select Case Valore
      Case CoeffUtente.Efficienza
        Return "effi"
    End Select
    Return "operai"
  End Function
End Class
