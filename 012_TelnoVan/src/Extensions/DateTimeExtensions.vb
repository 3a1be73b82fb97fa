Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace Extensions
    Public Module DateTimeExtensions

        ''' <summary>Stringa di formato per restituire una data compatibile con lo standard ISO8061</summary>
        Public Const ISO8061DateTimeFormatString As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'FFFFFFFK"

        ''' <summary>Stringa per convertire un oggetto DateTime in una stringa di tipo JSON completa</summary>
        Public Const JSONDateTimeFormatString As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss.FFFZ"

        ''' <summary>Stringa per convertire un oggetto DateTime in una stringa di tipo JSON Date Only</summary>
        Public Const JSONDateFormatString As String = "yyyy'-'MM'-'dd"

        ''' <summary>Definisce un formato standard per data e ora in formato stringa</summary>
        Public Const DateTimeFormat As String = "yyyy-MM-dd HH:mm:ss"

        ''' <summary>Restituisce il valore di raggruppamento indicato in data obj</summary>
        ''' <param name="obj">La data da convertire</param>
        ''' <param name="groupType">Il raggruppamento da utilizzare (WW, BB, CC),
        ''' ricavato dalla classe Periodo</param>
        ''' <returns>Il valore di raggruppamento associato alla data obj per la period indicata</returns>
        <Extension()>
        Public Function GetMonthGroup(obj As Date, groupType As Periodo) As Integer

            'Restituisco il numero del segmento mensile
            Return CInt(Math.Floor((obj.Month - 1) / CInt(groupType)) + 1)

        End Function

        ''' <summary>Controlla che una data sia correttamente formattata</summary>
        ''' <param name="val">Valore da controllare</param>
        ''' <returns>True se super/uguale al primo interno valido</returns>
        ''' <remarks>Compatibile con le funzioni classiche</remarks>
        <Extension()>
        Public Function IsValidDate(val As Date) As Boolean
            ' Only Date.MinValue counts as invalid; it is both the Date default and the failure
            ' value of DateFromString. Equals compares ticks, so Kind is ignored.
            Return (Not (val.Equals(Date.MinValue)))
        End Function

        ''' <summary>Trasforma un DateTime in formato YYYYMMDD</summary>
        ''' <param name="val">Valore da convertire</param>
        ''' <returns>Una rappresentazione in formato YYYYMMDD della data val</returns>
        <Extension()>
        Public Function ToInt(val As DateTime) As Integer
            ' 15 March 2024 gives 20240315, and time and Kind are ignored. The largest date,
            ' 99991231, fits in an Integer.
            Return val.Year * 10000 + val.Month * 100 + val.Day
        End Function

        ''' <summary>Trasforma un DateTime in formato YYYYMMDD memorizzando il valore in una stringa</summary>
        ''' <param name="val">Valore da convertire</param>
        ''' <returns>Una rappresentazione in formato YYYYMMDD in una stringa della data val</returns>
        <Extension()>
        Public Function ToIntStr(val As DateTime) As String
            ' Formats with the current culture's calendar, while ToInt always reads the Gregorian
            ' Year, Month and Day. The two can therefore differ under a non-Gregorian culture.
            Return val.ToString("yyyyMMdd")
        End Function

        ''' <summary>Trasforma un DateTime in formato YYYY-MM-DD</summary>
        ''' <param name="val">Valore da convertire</param>
        ''' <returns>Una rappresentazione in formato YYYY-MM-DD della data val</returns>
        <Extension()>
        Public Function ToSQLDate(val As DateTime) As String
            ' Quoted dashes keep the separator literal whatever the culture. The time part is
            ' dropped.
            Return val.ToString(JSONDateFormatString)
        End Function

        ''' <summary>Restituisce una rappresentazione SQL Like di un <see cref="T:DateTime">oggetto data</see></summary>
        ''' <param name="val">La data da trasformare nel formato indicato</param>
        ''' <returns>Una stringa in formato compatibile con la compilazione dinamica delle query</returns>
        <Extension()>
        Public Function ToSQLDateTime(val As Date) As String
            ' No fractional seconds and no offset are written, and Kind is ignored. Quoted colons
            ' keep the separator literal.
            Return val.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss")
        End Function

        ''' <summary>Restituisce una data in formato interno (YYYYMMDD) da una stringa data.</summary>
        ''' <param name="str">Stringa da interpretare</param>
        ''' <returns>Un valore compatibile con l'archietipo delle date contenente il risultato
        ''' della conversione di str, un valore minimo in caso di errore</returns>
        <Extension()>
        Public Function DateFromString(ByRef str As String) As Date

            ' str is ByRef but never changed. Exactly eight digits in yyyyMMdd order are needed.
            ' Null, empty or "2024-03-15" give Date.MinValue, which IsValidDate reports as
            ' invalid. Parsed dates are at midnight with Kind Unspecified.
            Dim res As Date = Date.MinValue
            Date.TryParseExact(str, "yyyyMMdd", Nothing, DateTimeStyles.None, res)
            Return res

        End Function

        ''' <summary>Converte una stringa rappresentante una data in un oggetto <see cref="T:Date">Date</see>
        ''' restituendo un valore nothing in caso di errore/stringa vuota</summary>
        ''' <param name="str">Stringa contenente la data da convertire</param>
        ''' <returns>Il <see cref="T:System.Nullable">Date?</see> corrispondente al valore contenuto in str o nothing
        ''' se la stringa non può essere convertita</returns>
        <Extension()>
        Public Function DateOrNull(ByRef str As String) As Date?
            Dim res As Date = Date.MinValue
            ' Same parsing rule as DateFromString, but failure gives Nothing instead of
            ' Date.MinValue.
            If Date.TryParseExact(str, "yyyyMMdd", Nothing, DateTimeStyles.None, res) Then
                Return New Date?(res)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>Restituisce true se la data è al primo secondo del giorno
        ''' (fine della giornata precedente)</summary>
        ''' <param name="val">Valore da controllare</param>
        ''' <returns>True se midnight, false altrimenti</returns>
        <Extension()>
        Public Function IsMidNight(val As Date) As Boolean
            ' True only at exactly 00:00:00.0000000; one tick later gives False.
            Return (val.TimeOfDay = TimeSpan.Zero)
        End Function

        ''' <summary>Trasforma un oggetto Date su datetime ad un primo giorno di mese</summary>
        <Extension()> _
        Public Function FirstDateOfMonth(obj As Date) As Date
            ' The time is dropped and Kind becomes Unspecified.
            Dim dt As New DateTime(obj.Year, obj.Month, 1)
            Return dt
        End Function

        ''' <summary>Trasforma un oggetto Date su datetime ad un ultimo giorno di mese</summary>
        <Extension()> _
        Public Function LastDateOfMonth(obj As Date) As Date
            ' DaysInMonth covers leap years, so any date in February 2024 gives 29 February. The
            ' result is at midnight, so "x <= LastDateOfMonth(d)" excludes later times on that
            ' last day; DayEnd covers the whole day.
            Dim dt As New DateTime(obj.Year, obj.Month, Date.DaysInMonth(obj.Year, obj.Month))
            Return dt
        End Function

        ''' <summary>Trasforma un oggetto Date su datetime al primo giorno di anno</summary>
        <Extension()> _
        Public Function FirstDateOfYear(obj As Date) As Date
            ' Midnight of 1 January. Here and in LastDateOfYear the Kind becomes Unspecified.
            Dim dt As New DateTime(obj.Year, 1, 1)
            Return dt
        End Function

        ''' <summary>Trasforma un oggetto Date su datetime a l'ultimo giorno di anno</summary>
        <Extension()> _
        Public Function LastDateOfYear(obj As Date) As Date
            Dim dt As New DateTime(obj.Year, 12, 31)
            Return dt
        End Function

        ''' <summary>Trasforma un oggetto datetime nella mezzanotte dello stesso giorno</summary>
        ''' <param name="val">Valore da convertire</param>
        ''' <returns>Una data con tempo impostato a 00:00:00 uguale nell'anno, mese e giorno a val</returns>
        ''' <remarks>Compatibile con le funzioni classiche</remarks>
        <Extension()>
        Public Function DayStart(val As Date) As Date
            ' Date keeps the Kind of val.
            Return val.Date
        End Function

        ''' <summary>Trasforma un oggetto datetime a un'ultimo secondo del suo giorno (23:59:59)</summary>
        ''' <param name="val">Valore da convertire</param>
        ''' <returns>Una data con tempo impostato a 23:59:59 uguale nell'anno, mese e giorno a val</returns>
        ''' <remarks>Compatibile con le funzioni classiche</remarks>
        <Extension()>
        Public Function DayEnd(val As Date) As Date
            ' A day is added and one second taken off, so 15 March 2024 at any time gives 15 March
            ' 2024 23:59:59. The result has no fraction, so 23:59:59.5 is later than DayEnd. On 31
            ' December 9999 AddDays throws.
            Dim res As Date = val.Date
            res = res.AddDays(1)
            Return res.AddSeconds(-1)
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
        Public Function Trim(val As Date, Optional Arrotondamento As DatePart = DatePart.Giorno) As Date

            'Determino l'intervallo di arrotondamento
            Dim window As Long
            ' Truncates down to the unit and keeps Kind, with no time-zone conversion: 14:37:52.8
            ' with Ora gives 14:00:00, and Giorno matches val.Date. Other DatePart values throw.
            Select Case Arrotondamento
                Case DatePart.Secondo : window = TimeSpan.TicksPerSecond
                Case DatePart.Minuto : window = TimeSpan.TicksPerMinute
                Case DatePart.Ora : window = TimeSpan.TicksPerHour
                Case DatePart.Giorno : window = TimeSpan.TicksPerDay
                Case Else : Throw New NotImplementedException($"Trim per DateTime non implementato per {Arrotondamento}")
            End Select

            'Elimino le ultime tick
            Return (New Date(val.Ticks - (val.Ticks Mod window), val.Kind))

        End Function

        ''' <summary>Trim of a string, as Strings.Trim: the Trim extensions of this module take its simple name.</summary>
        Public Function Trim(val As String) As String
            Return Strings.Trim(val)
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
