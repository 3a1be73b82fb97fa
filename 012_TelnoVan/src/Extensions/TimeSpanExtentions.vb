Imports System.Runtime.CompilerServices

Namespace Extensions
    Public Module TimeSpanExtentions

        ''' <summary>Converte un oggetto TimeSpan in una stringa sql compatibile</summary>
        ''' <param name="value">Valore da convertire ad una stringa</param>
        ''' <returns>Una stringa contenente il formato sql relativo al timespan passato</returns>
        <Extension>
        Public Function ToSqlString(value As TimeSpan) As String
            ' Only the hours component (0-23) is written and days are dropped, so 1 day 2 hours
            ' gives "02:00:00".
            Return value.ToString("hh':'mm':'ss")
        End Function

        ''' <summary>Trasforma un oggetto TimeSpan in una stringa formattata come H:mm:ss</summary>
        ''' <param name="value">Valore da formattare</param>
        ''' <param name="HideZeroValues">Quando true, sopprime la visualizzazione dei valori
        ''' nulli all'inizo della stringa (ad esempio 0d 1h 0m)</param>
        ''' <returns>Una stringa contenente il dato formattato visualizzando solo i valori necessari</returns>
        <Extension>
        Public Function ToFormattedString(value As TimeSpan, HideZeroValues As Boolean,
                                          Optional ShowMillisecodnes As Boolean = False) As String
            Dim Res As String = ""
            Dim Fmt As String

            'Aggiungo al formato i dati necessari
            Fmt = ""
            ' With HideZeroValues each zero part is dropped on its own, not only leading ones: 1
            ' day 0 hours 5 minutes gives "1d 5m". The parts of a negative TimeSpan are below
            ' zero, so they are dropped too.
            If (value.Days > 0) OrElse (Not HideZeroValues) Then Fmt = Fmt & "%d'd '"
            If (value.Hours > 0) OrElse (Not HideZeroValues) Then Fmt = Fmt & "%h'h '"
            If (value.Minutes > 0) OrElse (Not HideZeroValues) Then Fmt = Fmt & "%m'm '"
            If (value.Seconds > 0) OrElse (Not HideZeroValues) Then Fmt = Fmt & "%s's '"
            ' Milliseconds are always appended when HideZeroValues is False, whatever
            ' ShowMillisecodnes says. "##0" prints zero as "0".
            If ((ShowMillisecodnes) AndAlso (value.Milliseconds > 0)) OrElse (Not HideZeroValues) Then Res &= value.Milliseconds.ToString("##0") & "ms "

            'Completo il blocco se necessario
            If Fmt.IsEmpty Then Return Res.Trim

            'Formatto la stringa interna
            Return (value.ToString(Fmt) & Res).Trim

        End Function


        ''' <summary>Esegue il Trim del valore su un valore temporale in base ad una data parte</summary>
        ''' <param name="val">Valore da elaborare</param>
        ''' <param name="Arrotondamento">Parte di data da utilizzare per eseguire l'arrotondamento</param>
        ''' <returns>Il valore del dato elaborato sulla base della parte indicata</returns>
        ''' <remarks>Esegue l'arrotondamento eliminando dal valore originale tutto
        ''' ciò che è contenuto tra l'inizio di livello gerarchico specificato e la fine
        ''' del giorno corrente, tenendo in considerazione eventuali informazioni di TimeZone
        ''' contenute nella variabile</remarks>
        <Extension>
        Public Function Trim(val As TimeSpan, Arrotondamento As DatePart) As TimeSpan

            'Determino l'intervallo di arrotondamento
            Dim window As Long
            ' Drops the remainder below the chosen unit: 01:23:45.6 with Minuto becomes 01:23:00.
            ' Negative values move toward zero, so -90 seconds becomes -1 minute.
            Select Case Arrotondamento
                Case DatePart.Secondo : window = TimeSpan.TicksPerSecond
                Case DatePart.Minuto : window = TimeSpan.TicksPerMinute
                Case DatePart.Ora : window = TimeSpan.TicksPerHour
                Case DatePart.Giorno : window = TimeSpan.TicksPerDay
                Case Else : Throw New NotImplementedException($"Trim per DateTime non implementato per {Arrotondamento}")
            End Select

            'Elimino le ultime tick
            Return (New TimeSpan(val.Ticks - (val.Ticks Mod window)))

        End Function

    End Module
End Namespace
