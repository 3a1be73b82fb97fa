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
            ' Milliseconds are appended only when ShowMillisecodnes is True; with HideZeroValues
            ' a zero value is dropped. "##0" prints zero as "0".
            If (ShowMillisecodnes) AndAlso ((value.Milliseconds > 0) OrElse (Not HideZeroValues)) Then Res &= value.Milliseconds.ToString("##0") & "ms "

            'Completo il blocco se necessario
            If Fmt.IsEmpty Then Return Res.Trim

            'Formatto la stringa interna
            Return (value.ToString(Fmt) & Res).Trim

        End Function



    End Module
End Namespace
