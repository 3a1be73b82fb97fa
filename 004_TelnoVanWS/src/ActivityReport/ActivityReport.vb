' Builds a JSON-serializable activity report from a report header and its time rows. Customer,
' operator and ticket descriptions come from code lookups on DBData, and the operator's user comes
' from the HashUtenti cache or a DBSys query. Dates, times and durations are held in typed fields
' that are not data members. The serializer reaches them only through JSON wrapper properties:
' dates as round-trip "o" strings, times via DartTimeOfDay.StringValue, durations as microsecond
' integers. The constructor fills the typed fields, while deserialization writes them back through
' the wrapper setters.
Imports System.Runtime.Serialization
Imports PWKernel
Imports TelnoVan.Extensions

Namespace ActivityReport
<DataContract>
Public Class ActivityReport
    ''' <summary>
    ''' The report header; the first two time rows fill the first and second interval, all rows the total.
    ''' Materials, privileges and project mode have no member here.
    ''' </summary>
    Public Sub New(Testata As FunzioniRapportini.TestataRapportino, Login As TelnoVan.TelnoVan.StrutturaLogin, Utility As TelnoVan.TelnoVan,
                   DBData As Odbc.OdbcConnection, DBSys As Odbc.OdbcConnection, HashUtenti As Dictionary(Of String, FunzioniPegasoWeb.StrutturaUtente),
                   FunzioniPegasoWeb As FunzioniPegasoWeb, Materiali As List(Of FunzioniRapportini.MaterialeRapportino), UtPrivilegi As Boolean, IsProjectConf As Boolean)
        key = Testata.Chiave
        ' Testata.Data is an integer in yyyyMMdd form. Zero or a negative value leaves [date] at
        ' Date's default value, and a value that is not a valid date makes ParseExact throw.
        If Testata.Data > 0 Then [date] = Date.ParseExact(CStr(Testata.Data), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        ' Appending "" turns a Nothing code into an empty string before the an_enti lookup.
        customer = New GenericCodeValue(Of String)(Testata.Cliente, Utility.GetCodeValue(DBData, "an_enti", Testata.Cliente & "", "CODICE", "RAGIONE"))
        sent = Testata.Inviato : note = Testata.Nota : number = Testata.Numero : offerKey = Testata.ChiaveOfferta
        signed = Testata.Firmato : signedBy = Testata.Firmatario : signedAt = Testata.DataFirma
        ' A Nothing Ore list is treated as empty, so the loop and the count check below never meet
        ' Nothing.
        Dim Ore As List(Of FunzioniRapportini.OraRapportino) = If(Testata.Ore, New List(Of FunzioniRapportini.OraRapportino))
        ' The total sums every row, not just the two that fill the intervals. For example, rows of
        ' 90 and 30 minutes give a totDuration of 2 hours.
        For Each O In Ore
            totDuration += TimeSpan.FromMinutes(O.MinutiLavorati)
        Next
        ' With no rows, operator, employeeUser, the first interval and the flags keep their
        ' defaults. The second interval stays Nothing, and only totDuration (zero) is filled.
        If Ore.Count = 0 Then Return
        Dim O1 = Ore(0)
        [operator] = New GenericCodeValue(Of String)(O1.Operatore, Utility.GetCodeValue(DBData, "an_hr_dipendenti", O1.Operatore & "", "CODICE", "CONCAT(NOME, ' ', COGNOME)"))
        Dim PWUt As FunzioniPegasoWeb.StrutturaUtente = Nothing
        ' The cache is checked first, and only on a miss is the user looked up through DBSys. The
        ' result is then added, even when nothing was found, so later reports for the same
        ' operator skip the query. The Add cannot hit a duplicate key because it runs only after
        ' TryGetValue failed. When HashUtenti is Nothing, every call queries and nothing is
        ' cached.
        If HashUtenti Is Nothing OrElse Not HashUtenti.TryGetValue(O1.Operatore, PWUt) Then
            Dim L = FunzioniPegasoWeb.RecuperaUtenteDaElementoCollegato(DBSys, (O1.Operatore & "").Trim, FunzioniPegasoWeb.TipoEleCollegato.Dipendente)
            If L IsNot Nothing AndAlso L.Count > 0 Then PWUt = CType(L(0), FunzioniPegasoWeb.StrutturaUtente)
            HashUtenti?.Add(O1.Operatore, PWUt)
        End If
        employeeUser = New Utente(PWUt)
        type = O1.Tipo : urgent = O1.Urgenza : warranty = O1.Garanzia : freeExit = O1.OmaggioUscita : activityEnded = O1.AttivConcl
        offerRowKey = O1.ChiaveRigaOfferta
        ' A ticket key of zero or less gets an empty description without a lookup.
        project = New GenericCodeValue(Of Integer)(O1.ChiaveTicket, If(O1.ChiaveTicket <= 0, "", Utility.GetCodeValue(DBData, "dt_ticket", O1.ChiaveTicket, "CHIAVE", "CONCAT(NUMERO,' - ' , OGGETTO)", True)))
        startTime = New DartTimeOfDay(O1.OraInizio) : endTime = New DartTimeOfDay(O1.OraFine) : duration1 = TimeSpan.FromMinutes(O1.MinutiLavorati)
        ' A single row leaves startTime2, endTime2 and duration2 as Nothing, which the JSON
        ' properties send as null.
        If Ore.Count > 1 Then
            startTime2 = New DartTimeOfDay(Ore(1).OraInizio) : endTime2 = New DartTimeOfDay(Ore(1).OraFine) : duration2 = TimeSpan.FromMinutes(Ore(1).MinutiLavorati)
        End If
    End Sub

    <DataMember> Public key As Integer
    Public [date] As Date
    ''' <summary>
    ''' signedAt has no DataMember of its own; this string is its only JSON form, and it is null
    ''' when no signature date is set.
    ''' </summary>
    <DataMember(Name:="signedAt")> Public Property JSONsignedAt As String
        Get
            Return If(signedAt Is Nothing, Nothing, signedAt.Value.ToString("o"))
        End Get
        Set(value As String)
            If value.IsNotEmpty Then
                Dim parsedAt As Date = signedAt.GetValueOrDefault()
                Date.TryParse(value, parsedAt)
                signedAt = parsedAt
            End If
        End Set
    End Property
    <DataMember> Public customer As GenericCodeValue(Of String)
    <DataMember> Public [operator] As GenericCodeValue(Of String)
    <DataMember> Public employeeUser As Utente
    <DataMember> Public type As FunzioniRapportini.TipoRapportino
    <DataMember> Public urgent As Boolean
    <DataMember> Public warranty As Boolean
    ''' <summary>
    ''' [date] travels only as this round-trip string. The setter uses Date.Parse, so an unparsable
    ''' value throws during deserialization.
    ''' </summary>
    <DataMember(Name:="date")> Public Property JSONdate As String
        Get
            Return [date].ToString("o")
        End Get
        Set(value As String)
            [date] = Date.Parse(value)
        End Set
    End Property
    Public startTime, endTime As DartTimeOfDay
    ''' <summary>
    ''' startTime and endTime are structures and are not serialized directly; their JSON form is the
    ''' DartTimeOfDay string, and the setter writes it back into the field.
    ''' </summary>
    <DataMember(Name:="startTime")> Public Property JSONstartTime As String
        Get
            Return startTime.StringValue
        End Get
        Set(value As String)
            startTime.StringValue = value
        End Set
    End Property
    <DataMember(Name:="endTime")> Public Property JSONendTime As String
        Get
            Return endTime.StringValue
        End Get
        Set(value As String)
            endTime.StringValue = value
        End Set
    End Property
    Public duration1 As TimeSpan
    ''' <summary>
    ''' Durations travel in microseconds: TotalMilliseconds times 1000. For example, 90 minutes is
    ''' 5,400,000 ms, which gives 5,400,000,000; the setter divides by 1000 to get milliseconds
    ''' back.
    ''' </summary>
    <DataMember(Name:="duration1")> Public Property JSONduration1 As ULong
        Get
            Return duration1.TotalMilliseconds * 1000.0
        End Get
        Set(value As ULong)
            duration1 = TimeSpan.FromMilliseconds(value / 1000.0)
        End Set
    End Property
    Public startTime2, endTime2 As Nullable(Of DartTimeOfDay)
    ''' <summary>
    ''' An absent second interval is null in both directions, and any non-null string builds a new
    ''' DartTimeOfDay.
    ''' </summary>
    <DataMember(Name:="startTime2")> Public Property JSONstartTime2 As String
        Get
            Return If(startTime2.HasValue, startTime2.Value.StringValue, Nothing)
        End Get
        Set(value As String)
            If value Is Nothing Then
                startTime2 = Nothing
            Else
                startTime2 = New DartTimeOfDay(value)
            End If
        End Set
    End Property
    <DataMember(Name:="endTime2")> Public Property JSONendTime2 As String
        Get
            Return If(endTime2.HasValue, endTime2.Value.StringValue, Nothing)
        End Get
        Set(value As String)
            If value Is Nothing Then
                endTime2 = Nothing
            Else
                endTime2 = New DartTimeOfDay(value)
            End If
        End Set
    End Property
    Public duration2 As TimeSpan?
    <DataMember(Name:="duration2")> Public Property JSONduration2 As ULong?
        Get
            If duration2.HasValue Then
                Dim d2 As TimeSpan = duration2.Value
                ' The milliseconds are converted to a whole number before scaling to microseconds.
                ' For example, 1.6 ms becomes 2, which gives 2000.
                Return Convert.ToUInt64(Convert.ToUInt64(d2.TotalMilliseconds) * 1000D)
            Else
                Return Nothing
            End If
        End Get
        Set(value As ULong?)
            If value.HasValue Then
                ' Microseconds back to milliseconds, as for duration1; a missing value clears
                ' duration2, which tells the client the second interval is absent.
                duration2 = TimeSpan.FromMilliseconds(value.Value / 1000.0)
            Else
                duration2 = Nothing
            End If
        End Set
    End Property
    Public totDuration As TimeSpan
    ''' <summary>
    ''' Same microsecond scale as duration1.
    ''' </summary>
    <DataMember(Name:="totDuration")> Public Property JSONtotDuration As ULong
        Get
            Return totDuration.TotalMilliseconds * 1000.0
        End Get
        Set(value As ULong)
            totDuration = TimeSpan.FromMilliseconds(value / 1000.0)
        End Set
    End Property
    <DataMember> Public sent As Boolean
    <DataMember> Public note As String
    <DataMember> Public offerKey As Integer
    <DataMember> Public offerRowKey As Integer
    <DataMember> Public project As GenericCodeValue(Of Integer)
    <DataMember> Public freeExit As Boolean
    <DataMember> Public activityEnded As Boolean
    <DataMember> Public signed As Boolean
    <DataMember> Public signedBy As String
    Public signedAt As Date?
    <DataMember> Public number As String
End Class
End Namespace
