' Turns one stored hour row of an activity report into a data-contract object for the web service.
' The constructor finds the employee in HR data and takes the employee's colour from the linked
' platform user. That user is cached in the caller's dictionary so later rows skip the query. It
' then copies the row's values, looks up the ticket description and computes the actions allowed
' on the row. Times are held as TimeSpan and reach JSON through string and number properties whose
' setters write back through the validated startTime/endTime and the duration fields.
Imports TelnoVanWS.ActivityReport
Imports PWKernel
Imports System.Web.Script.Serialization
Imports System.Runtime.Serialization
Imports System.Linq.Expressions
Imports TelnoVan
Imports TelnoVan.Extensions

Namespace ActivityReport
  <DataContract()> _
  Public Class ActivityTime
#Region "Variables"
    <DataMember()> Public key As Integer
    <DataMember()> Public employee As Dipendente
    Private _startTime As TimeSpan
    Private _endTime As TimeSpan
    <DataMember()> Public note As String
    ''' <summary>
    ''' These two fields are not serialized directly; JSONduration and JSONtripDuration below carry
    ''' their values.
    ''' </summary>
    Public duration As TimeSpan
    Public tripDuration As TimeSpan
    <DataMember()> Public tripLength As Decimal
    <DataMember()> Public offerKey As Integer
    <DataMember()> Public offerRowKey As Integer
    <DataMember()> Public type As FunzioniRapportini.TipoRapportino
    <DataMember()> Public urgent As Boolean
    <DataMember()> Public warranty As Boolean
    <DataMember()> Public project As GenericCodeValue(Of Integer)
    <DataMember()> Public freeExit As Boolean
    <DataMember()> Public activityEnded As Boolean
    <DataMember()> Public permissions As FlagEnumWrapper(Of FunzioniRapportini.AzioniOraRapportino)
#End Region

    Public Sub New(Orario As FunzioniRapportini.OraRapportino,
                   Login As TelnoVan.TelnoVan.StrutturaLogin,
                   Utility As TelnoVan.TelnoVan,
                   DBData As Odbc.OdbcConnection,
                   DBSys As Odbc.OdbcConnection,
                   EmployeeUserHash As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente),
                   FunzioniPegasoWeb As FunzioniPegasoWeb,
                   FunzioniRapportini As FunzioniRapportini,
                   FunzioniHR As FunzioniHR,
                   Rapportino As FunzioniRapportini.TestataRapportino,
                   AzioneRapp As FunzioniRapportini.AzioniRapportino,
                   UtPrivilegi As Boolean)

      Me.key = Orario.Chiave

      'Nuovo modo
      Dim hrEmp = FunzioniHR.PrelevaAnagraficaDatiHR(DBData, Orario.Operatore)

      ' An empty HR code means the operator was not found. The exception message carries an error
      ' key plus the trimmed operator code.
      If hrEmp.Codice.IsEmpty Then
        Throw New Exception($"er_PrelevaAnagraficaDatiHR_{Orario.Operatore.SafeTrim}")
      Else
        Dim e As New Dipendente(hrEmp)
        Dim PWUt As FunzioniPegasoWeb.StrutturaUtente = Nothing
        PWUt = Nothing
        ' The dictionary is a cache the caller shares across rows. The platform user is queried
        ' only when no dictionary was passed or it has no entry for this operator.
        If Not EmployeeUserHash IsNot Nothing OrElse Not EmployeeUserHash.TryGetValue(Orario.Operatore, PWUt) Then
          Dim PWElements = FunzioniPegasoWeb.RecuperaUtenteDaElementoCollegato(DBSys, Orario.Operatore.SafeTrim, FunzioniPegasoWeb.TipoEleCollegato.Dipendente)
          If PWElements Is Nothing Then
            Throw New Exception($"er_RecuperaUtenteDaElementoCollegato_{Orario.Operatore.SafeTrim}")
          End If

          If PWElements.Count > 0 Then
            PWUt = CType(PWElements(0), FunzioniPegasoWeb.StrutturaUtente)
            e.color = CType(PWElements(0), FunzioniPegasoWeb.StrutturaUtente).Colore
          End If
          ' The result is stored even when no user was found, so a repeated operator is not
          ' queried again. Add cannot meet a duplicate key here because the lookup just missed.
          ' With no dictionary nothing is cached.
          EmployeeUserHash?.Add(Orario.Operatore, PWUt)
        End If
        e.color = PWUt.Colore
        Me.employee = e
      End If
      ' fine

      Me.note = Utility.ValidateString(Orario.Nota)
      ' Minute counts become TimeSpans; for example, 90 worked minutes gives 01:30:00.
      Me.duration = TimeSpan.FromMinutes(Orario.MinutiLavorati)
      Me.tripDuration = TimeSpan.FromMinutes(Orario.MinutiViaggio)
      Me.tripLength = Orario.DistanzaViaggio
      Me.offerKey = Orario.ChiaveOfferta
      Me.offerRowKey = Orario.ChiaveRigaOfferta
      ' These assignments go through the property setters, so seconds are trimmed here and
      ' out-of-range times throw here.
      Me.startTime = Orario.OraInizio
      Me.endTime = Orario.OraFine
      Me.type = Orario.Tipo
      Me.urgent = Orario.Urgenza
      Me.warranty = Orario.Garanzia
      ' A ticket key of 0 or below means no linked ticket, so the description stays empty and no
      ' query runs. Otherwise the label is "NUMERO - OGGETTO" read from dt_ticket.
      Me.project = New GenericCodeValue(Of Integer)(Orario.ChiaveTicket, If(Orario.ChiaveTicket <= 0, "", Utility.GetCodeValue(DBData, "dt_ticket", Orario.ChiaveTicket, "CHIAVE", "CONCAT(NUMERO,' - ' , OGGETTO)", True)))
      Me.freeExit = Orario.OmaggioUscita
      Me.activityEnded = Orario.AttivConcl
      ' The permitted actions depend on the report header, this row, the logged-in user and HR
      ' employee, and the report-level actions. The flags are wrapped for serialization.
      Dim AzioniOra = FunzioniRapportini.RecuperaAzioniOraRapportino(DBSys, DBData, FunzioniHR, FunzioniPegasoWeb, Rapportino, Orario, Login.Utente, Login.DipendenteHR, Nothing, AzioneRapp, UtPrivilegi)
      Me.permissions = New FlagEnumWrapper(Of FunzioniRapportini.AzioniOraRapportino)(AzioniOra)
    End Sub

#Region "Properties"

    <DataMember(Name:="startTime")>
    Public Property JSONstartTime As String
      Get
        ' Serialized as hours and minutes only. "hh" prints the Hours component, so a value of
        ' exactly 24h comes out as "00:00".
        Return startTime.ToString("hh\:mm")
      End Get
      Set(value As String)
        ' startTime is passed ByRef, so VB writes the parsed value back through the startTime
        ' setter and its range check. Text not in the exact "hh:mm" form, such as "9:30" or
        ' "09:30:00", throws.
        If Not TimeSpan.TryParseExact(value, "hh\:mm", Globalization.CultureInfo.InvariantCulture, startTime) Then
          Throw New Exception( _
                  String.Format("'{0}' is not a valid time of day string", value))
        End If
      End Set
    End Property

    <DataMember(Name:="endTime")>
    Public Property JSONendTime As String
      Get
        Return endTime.ToString("hh\:mm")
      End Get
      Set(value As String)
        If Not TimeSpan.TryParseExact(value, "hh\:mm", Globalization.CultureInfo.InvariantCulture, endTime) Then
          Throw New Exception(
                  String.Format("'{0}' is not a valid time of day string", value))
        End If
      End Set
    End Property

    ''' <summary>
    ''' The number is the duration's milliseconds times 1000, and the setter divides by 1000 before
    ''' FromMilliseconds, so the pair round-trips. For example, 90 minutes is 5,400,000 ms and
    ''' serializes as 5,400,000,000.
    ''' </summary>
    <DataMember(Name:="duration")>
    Public Property JSONduration As ULong
      Get
        Return duration.TotalMilliseconds * CLng(1000)
      End Get
      Set(value As ULong)
        duration = TimeSpan.FromMilliseconds(value / CLng(1000))
      End Set
    End Property

    <DataMember(Name:="tripDuration")>
    Public Property JSONtripDuration As ULong
      Get
        Return tripDuration.TotalMilliseconds * CLng(1000)
      End Get
      Set(value As ULong)
        tripDuration = TimeSpan.FromMilliseconds(value / CLng(1000))
      End Set
    End Property

    Public Property startTime() As TimeSpan
      Get
        Return Me._startTime
      End Get
      Set(value As TimeSpan)
        value = value.Trim(TelnoVan.TelnoVan.DatePart.Second)
        ' The accepted range is 0 through one full day inclusive, checked after trimming. So 24:00
        ' passes, while negative values or anything beyond a day throw
        ' ArgumentOutOfRangeException.
        If value.Ticks() < 0 OrElse value.Ticks() > TimeSpan.TicksPerDay Then
          Throw New ArgumentOutOfRangeException("value", "Il valore per startTime di ActivityTime deve essere minore di 24h e maggiore di 0")
        Else
          Me._startTime = value
        End If
      End Set
    End Property

    Public Property endTime() As TimeSpan
      Get
        Return Me._endTime
      End Get
      Set(value As TimeSpan)
        ' Same trimming and inclusive 0–24h rule as startTime. Nothing here checks endTime against
        ' startTime.
        value = value.Trim(TelnoVan.TelnoVan.DatePart.Second)
        If value.Ticks() < 0 OrElse value.Ticks() > TimeSpan.TicksPerDay Then
          Throw New ArgumentOutOfRangeException("value", "Il valore per endTime di ActivityTime deve essere minore di 24h e maggiore di 0")
        Else
          Me._endTime = value
        End If
      End Set
    End Property
#End Region

  End Class


End Namespace
