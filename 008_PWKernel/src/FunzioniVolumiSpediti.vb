' Builds summary tables of the SPVOL and SPPES columns of table spvpe00f, read over ODBC, for the
' day, week, month and year of one reference date, and saves each table as an XML file. The
' constructor fixes that date and its week bounds. GeneraVettore then opens one connection and,
' for each period, asks a GetSql method for the query text (all rows, only SPITA='I', or only
' SPITA='E') and passes it to the matching Genera builder. The week, month and year builders
' return an ArrayList of five-item rows: a key (date text, month number or "totale"), the flag,
' the summed SPVOL, the summed SPPES, and SPPES divided by SPVOL, or 0 when SPVOL is 0. Each
' builder logs its own exceptions and returns Nothing, so a failure inside one reaches
' GeneraVettore as a value rather than as an exception.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan


Public Class FunzioniVolumiSpediti
    ''' <summary>
    ''' Supplies DBAziendaString for the connection and Utente for every log entry, and is handed to
    ''' TelnoVan when Utility is built.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Provides the week bounds, the output folder path, XML serialization and error logging used
    ''' by every method here.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Reference date. The month and year code parses it with ParseExact "yyyyMMdd", so it must be
    ''' in that form; otherwise those steps throw, log the error and yield Nothing.
    ''' </summary>
    Private Data As String
    ''' <summary>
    ''' First and last day of the week of Data, computed once in the constructor and used as the
    ''' inclusive SPDTA range by GetSqlSettimana. The weekly builders parse FirstDayOfWeek output as
    ''' yyyyMMdd, so Utility must return that form.
    ''' </summary>
    Private DataInizio As String
    Private DataFine As String
    ''' <summary>
    ''' All date state is private and set only here, so an instance always works on one date; build
    ''' a new instance to produce the tables for another date.
    ''' </summary>
    Public Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin, DataValue As String)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
        Data = DataValue
        DataInizio = Utility.FirstDayOfWeek(DataValue)
        DataFine = Utility.LastDayOfWeek(DataValue)
    End Sub
    Public Sub GeneraVettore()
        Dim DBdata As New OdbcConnection
        Try
            ' If the connection string is wrong or the open fails, the catch below logs it and no
            ' file is written.
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim VettoreResult As New ArrayList
            Dim Sql As String = GetSqlGiorno("ita_est")
            VettoreResult = GeneraVettoreGiorno(DBdata, Sql)
            ' The builders close their readers on the normal path before returning, so the next
            ' command can run on the same connection.
            Dim Ok As Boolean = Utility.SerializeObject(VettoreResult, Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "VettoreGiorno.xml")
            VettoreResult = New ArrayList()
            Sql = GetSqlGiorno("ita")
            VettoreResult = GeneraVettoreGiorno(DBdata, Sql)
            Ok = Utility.SerializeObject(VettoreResult, Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "VettoreGiornoIta.xml")
            VettoreResult = New ArrayList()
            Sql = GetSqlGiorno("est")
            VettoreResult = GeneraVettoreGiorno(DBdata, Sql)
            Ok = Utility.SerializeObject(VettoreResult, Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "VettoreGiornoEst.xml")


            VettoreResult = New ArrayList()
            Sql = GetSqlSettimana("ita_est")
            VettoreResult = GeneraVettoreSettimana(DBdata, Sql)
            Ok = Utility.SerializeObject(VettoreResult, Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "VettoreSettimana.xml")
            VettoreResult = New ArrayList()
            Sql = GetSqlSettimana("ita")
            VettoreResult = GeneraVettoreSettimanaDettaglio(DBdata, Sql)
            Ok = Utility.SerializeObject(VettoreResult, Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "VettoreSettimanaIta.xml")
            VettoreResult = New ArrayList()
            Sql = GetSqlSettimana("est")
            VettoreResult = GeneraVettoreSettimanaDettaglio(DBdata, Sql)
            Ok = Utility.SerializeObject(VettoreResult, Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "VettoreSettimanaEst.xml")

            VettoreResult = New ArrayList()
            Sql = GetSqlMese("ita_est")
            VettoreResult = GeneraVettoreMese(DBdata, Sql)
            Ok = Utility.SerializeObject(VettoreResult, Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "VettoreMese.xml")
            VettoreResult = New ArrayList()
            Sql = GetSqlMese("ita")
            VettoreResult = GeneraVettoreMeseDettaglio(DBdata, Sql)
            Ok = Utility.SerializeObject(VettoreResult, Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "VettoreMeseIta.xml")
            VettoreResult = New ArrayList()
            Sql = GetSqlMese("est")
            VettoreResult = GeneraVettoreMeseDettaglio(DBdata, Sql)
            Ok = Utility.SerializeObject(VettoreResult, Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "VettoreMeseEst.xml")


            VettoreResult = New ArrayList()
            Sql = GetSqlAnno("ita_est")
            VettoreResult = GeneraVettoreAnno(DBdata, Sql)
            Ok = Utility.SerializeObject(VettoreResult, Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "VettoreAnno.xml")
            VettoreResult = New ArrayList()
            Sql = GetSqlAnno("ita")
            VettoreResult = GeneraVettoreAnnoDettaglio(DBdata, Sql)
            Ok = Utility.SerializeObject(VettoreResult, Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "VettoreAnnoIta.xml")
            VettoreResult = New ArrayList()
            Sql = GetSqlAnno("est")
            VettoreResult = GeneraVettoreAnnoDettaglio(DBdata, Sql)
            Ok = Utility.SerializeObject(VettoreResult, Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & "VettoreAnnoEst.xml")
            DBdata.Close()
        Catch ex As Exception
            ' An exception raised directly in this method, for example by Open or SerializeObject,
            ' skips every later table. Files saved before it stay on disk.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection when an exception left it open. After the normal Close in the
            ' Try, the state is already Closed and this is skipped.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Sub
    '--------------------------------------------
    '-------------------- FUNZINI PER GIORNO
    '--------------------------------------------

    Private Function GeneraVettoreGiorno(ByRef DBdata As OdbcConnection, StrSql As String) As ArrayList
        ' Builds one row per record of the single-day query, with no grouping and no totals. Each
        ' field is converted to String and appended in column order, and a ratio is inserted right
        ' after the fourth field, giving [SPDTA, SPITA, SPVOL, SPPES, ratio]. Example: SPVOL "4"
        ' and SPPES "10" give a ratio of 2.5.
        Try
            Dim ResultVettore As New ArrayList
            Dim ComandoSql As New OdbcCommand(StrSql, DBdata)
            ' Holds the third field of the current record. Each record of these queries has four
            ' fields, so the third always overwrites Volume before the fourth reads it, and no
            ' value carries over from the previous record.
            Dim Volume As Double
            Dim ReadFile As OdbcDataReader = ComandoSql.ExecuteReader
            Try
            While ReadFile.Read
                Dim valori(ReadFile.FieldCount - 1) As Object
                ReadFile.GetValues(valori)
                Dim Elementi As New ArrayList
                Dim c As Integer = 0
                For Each myObject In valori
                    ' Conversion and the arithmetic below are late-bound. Text that cannot be read
                    ' as a number throws, and the whole day table comes back as Nothing.
                    Dim Valore As String = CType(myObject, String)
                    Elementi.Add(Valore)
                    If c = 2 Then
                        Volume = Valore
                    ElseIf c = 3 Then
                        Dim Media As Decimal = 0
                        ' Keeps the ratio at 0 when the third field is 0 instead of dividing by
                        ' it.
                        If Volume <> 0 Then
                            Media = Valore / Volume
                        End If
                        Elementi.Add(Media)
                    End If
                    c += 1
                Next
                ResultVettore.Add(Elementi)

            End While
            Finally
                ' Closes the reader even when a conversion throws, so the connection is free for
                ' the next query.
                ReadFile.Close()
            End Try
            Return ResultVettore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '--------------------------------------------
    '-------------------- FUNZINI PER ANNO
    '--------------------------------------------
    Private Function GeneraVettoreAnno(ByRef DBdata As OdbcConnection, StrSql As String) As ArrayList
        Try
            Dim ResultVettore2 As New ArrayList
            Dim TotaleAnno As New ArrayList
            TotaleAnno.Add("totale")
            TotaleAnno.Add("")
            TotaleAnno.Add(0)
            TotaleAnno.Add(0)
            TotaleAnno.Add(0)
            Dim TotaleAnnoIta As New ArrayList
            TotaleAnnoIta.Add("totale")
            TotaleAnnoIta.Add("I")
            TotaleAnnoIta.Add(0)
            TotaleAnnoIta.Add(0)
            TotaleAnnoIta.Add(0)
            Dim TotaleAnnoEst As New ArrayList
            TotaleAnnoEst.Add("totale")
            TotaleAnnoEst.Add("E")
            TotaleAnnoEst.Add(0)
            TotaleAnnoEst.Add(0)
            TotaleAnnoEst.Add(0)
            ' A monthly accumulator starts with flag "", which marks it as empty. Only
            ' accumulators that received at least one record get a flag and are kept at a flush.
            Dim TotitalianoMese As New ArrayList
            TotitalianoMese.Add("")
            TotitalianoMese.Add("")
            TotitalianoMese.Add(0)
            TotitalianoMese.Add(0)
            TotitalianoMese.Add(0)
            Dim TotestereMese As New ArrayList
            TotestereMese.Add("")
            TotestereMese.Add("")
            TotestereMese.Add(0)
            TotestereMese.Add(0)
            TotestereMese.Add(0)
            ' Starts at 1 so January records extend the initial accumulators. If the first record
            ' falls in a later month, the still-empty accumulators are flushed and then dropped by
            ' the flag check.
            Dim mese As Integer = 1
            Dim ComandoSql As New OdbcCommand(StrSql, DBdata)
            Dim ReadFile As OdbcDataReader = ComandoSql.ExecuteReader
            While ReadFile.Read
                Dim valori(ReadFile.FieldCount - 1) As Object
                ReadFile.GetValues(valori)
                ' SPDTA must read as yyyyMMdd text. ParseExact throws otherwise, and the year
                ' table is logged and returned as Nothing.
                Dim DataRiga As Date = Date.ParseExact(valori(0), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                If DataRiga.Month <> mese Then
                    If TotitalianoMese(1) <> "" Then
                        ResultVettore2.Add(TotitalianoMese)
                    End If
                    If TotestereMese(1) <> "" Then
                        ResultVettore2.Add(TotestereMese)
                    End If

                    mese = DataRiga.Month

                    TotitalianoMese = New ArrayList
                    TotitalianoMese.Add("")
                    TotitalianoMese.Add("")
                    TotitalianoMese.Add(0)
                    TotitalianoMese.Add(0)
                    TotitalianoMese.Add(0)
                    TotestereMese = New ArrayList
                    TotestereMese.Add("")
                    TotestereMese.Add("")
                    TotestereMese.Add(0)
                    TotestereMese.Add(0)
                    TotestereMese.Add(0)
                End If
                ' The flag is compared case-insensitively. A record with any other flag is skipped
                ' for both monthly and year sums, though its date can still trigger a month
                ' change.
                If valori(1).ToString().ToUpper() = "I" Then
                    ' Stores the month number as the row key, which the layout loop below matches
                    ' against its counter.
                    TotitalianoMese(0) = mese
                    TotitalianoMese(1) = valori(1)
                    TotitalianoMese(2) = TotitalianoMese(2) + valori(2)
                    TotitalianoMese(3) = TotitalianoMese(3) + valori(3)

                    TotaleAnnoIta(2) = TotaleAnnoIta(2) + valori(2)
                    TotaleAnnoIta(3) = TotaleAnnoIta(3) + valori(3)
                ElseIf valori(1).ToString().ToUpper() = "E" Then
                    TotestereMese(0) = mese
                    TotestereMese(1) = valori(1)
                    TotestereMese(2) = TotestereMese(2) + valori(2)
                    TotestereMese(3) = TotestereMese(3) + valori(3)
                    TotaleAnnoEst(2) = TotaleAnnoEst(2) + valori(2)
                    TotaleAnnoEst(3) = TotaleAnnoEst(3) + valori(3)
                End If
            End While
            ReadFile.Close()
            ' Flushes the last month's accumulators, because the loop only flushes when the month
            ' changes.
            If TotitalianoMese(1) <> "" Then
                ResultVettore2.Add(TotitalianoMese)
            End If
            If TotestereMese(1) <> "" Then
                ResultVettore2.Add(TotestereMese)
            End If

            ' Year ratios are taken from the final sums; a zero SPVOL sum gives 0.
            If TotaleAnnoIta(2) <> 0 Then
                TotaleAnnoIta(4) = TotaleAnnoIta(3) / TotaleAnnoIta(2)
            Else
                TotaleAnnoIta(4) = 0
            End If

            If TotaleAnnoEst(2) <> 0 Then
                TotaleAnnoEst(4) = TotaleAnnoEst(3) / TotaleAnnoEst(2)
            Else
                TotaleAnnoEst(4) = 0
            End If

            TotaleAnno(2) = TotaleAnnoIta(2) + TotaleAnnoEst(2)
            TotaleAnno(3) = TotaleAnnoIta(3) + TotaleAnnoEst(3)
            If TotaleAnno(2) <> 0 Then
                TotaleAnno(4) = TotaleAnno(3) / TotaleAnno(2)
            Else
                TotaleAnno(4) = 0
            End If

            Dim ResultVettore As New ArrayList
            For i As Integer = 1 To 12
                Dim consegnato As Boolean = False
                For Each elem As Object In ResultVettore2
                    If elem(0) = i Then
                        If elem(2) <> 0 Then
                            ' Monthly ratios are computed only here, on the flushed sums, not
                            ' while accumulating.
                            elem(4) = elem(3) / elem(2)
                        Else
                            elem(4) = 0
                        End If
                        ResultVettore.Add(elem)
                        consegnato = True
                    End If
                Next
                If consegnato = False Then
                    Dim ElementiBis As New ArrayList
                    ElementiBis.Add(i)
                    ElementiBis.Add("")
                    ElementiBis.Add(0)
                    ElementiBis.Add(0)
                    ElementiBis.Add(0)
                    ResultVettore.Add(ElementiBis)
                End If
            Next
            ResultVettore.Add(TotaleAnnoIta)
            ResultVettore.Add(TotaleAnnoEst)
            ResultVettore.Add(TotaleAnno)
            Return ResultVettore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses twelve fixed month slots, where index equals month minus 1, plus one total row, so the
    ''' result always has 13 rows. The flag column is never set and stays "". Each record is added
    ''' to the slot of its SPDTA month. Example: May records (SPVOL 4, SPPES 6) and (SPVOL 1, SPPES
    ''' 4) give slot 4 = [5,"",5,10,2].
    ''' </summary>
    Private Function GeneraVettoreAnnoDettaglio(ByRef DBdata As OdbcConnection, StrSql As String) As ArrayList
        Try
            Dim ResultVettore As New ArrayList
            Dim Elementi As ArrayList
            For i As Integer = 1 To 12
                Elementi = New ArrayList
                Elementi.Add(i)
                Elementi.Add("")
                Elementi.Add(0)
                Elementi.Add(0)
                Elementi.Add(0)
                ResultVettore.Add(Elementi)
            Next
            Dim TotaleAnno As New ArrayList
            TotaleAnno.Add("totale")
            TotaleAnno.Add("")
            TotaleAnno.Add(0)
            TotaleAnno.Add(0)
            TotaleAnno.Add(0)
            Dim mese As Integer = 1
            Dim ProssimoMese As Boolean = True
            Dim ComandoSql As New OdbcCommand(StrSql, DBdata)
            Dim ReadFile As OdbcDataReader = ComandoSql.ExecuteReader
            While ReadFile.Read
                Dim valori(ReadFile.FieldCount - 1) As Object
                ReadFile.GetValues(valori)
                Dim DataRiga As Date = Date.ParseExact(valori(0), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                ' Month 1 to 12 maps to index 0 to 11, always inside the twelve slots. Totale
                ' refers to the list stored in ResultVettore, so the updates land in the result.
                Dim Totale As Object = ResultVettore.Item(DataRiga.Month - 1)
                Totale(2) = Totale(2) + valori(2)
                Totale(3) = Totale(3) + valori(3)
                TotaleAnno(2) = TotaleAnno(2) + valori(2)
                TotaleAnno(3) = TotaleAnno(3) + valori(3)

                ' Ratios are recomputed after every record. Only the value after the last record
                ' remains, and it equals SPPES sum divided by SPVOL sum.
                If Totale(2) <> 0 Then
                    Totale(4) = Totale(3) / Totale(2)
                Else
                    Totale(4) = 0
                End If

                If TotaleAnno(2) <> 0 Then
                    TotaleAnno(4) = TotaleAnno(3) / TotaleAnno(2)
                Else
                    TotaleAnno(4) = 0
                End If

            End While
            ReadFile.Close()


            ResultVettore.Add(TotaleAnno)

            Return ResultVettore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '--------------------------------------------
    '-------------------- FUNZINI PER SETTIMANA
    '--------------------------------------------
    Private Function GeneraVettoreSettimana(ByRef DBdata As OdbcConnection, StrSql As String) As ArrayList
        Try
            Dim ResultVettore2 As New ArrayList
            Dim TotaleSettimana As New ArrayList
            TotaleSettimana.Add("totale")
            TotaleSettimana.Add("")
            TotaleSettimana.Add(0)
            TotaleSettimana.Add(0)
            TotaleSettimana.Add(0)
            Dim TotaleSettimanaIta As New ArrayList
            TotaleSettimanaIta.Add("totale")
            TotaleSettimanaIta.Add("I")
            TotaleSettimanaIta.Add(0)
            TotaleSettimanaIta.Add(0)
            TotaleSettimanaIta.Add(0)
            Dim TotaleSettimanaEst As New ArrayList
            TotaleSettimanaEst.Add("totale")
            TotaleSettimanaEst.Add("E")
            TotaleSettimanaEst.Add(0)
            TotaleSettimanaEst.Add(0)
            TotaleSettimanaEst.Add(0)

            Dim ComandoSql As New OdbcCommand(StrSql, DBdata)
            Dim ReadFile As OdbcDataReader = ComandoSql.ExecuteReader
            While ReadFile.Read
                Dim valori(ReadFile.FieldCount - 1) As Object
                ReadFile.GetValues(valori)
                ' Copies the four fields as the reader returns them, without the text conversion
                ' the day builder applies, and appends the ratio as the fifth item.
                Dim Elementi As New ArrayList
                Elementi.Add(valori(0))
                Elementi.Add(valori(1))
                Elementi.Add(valori(2))
                Elementi.Add(valori(3))
                If valori(1).ToString().ToUpper() = "I" Then
                    TotaleSettimanaIta(2) = TotaleSettimanaIta(2) + valori(2)
                End If
                If valori(1).ToString().ToUpper() = "I" Then
                    TotaleSettimanaIta(3) = TotaleSettimanaIta(3) + valori(3)
                End If

                If valori(1).ToString().ToUpper() = "E" Then
                    TotaleSettimanaEst(2) = TotaleSettimanaEst(2) + valori(2)
                End If
                If valori(1).ToString().ToUpper() = "E" Then
                    TotaleSettimanaEst(3) = TotaleSettimanaEst(3) + valori(3)
                End If

                If Elementi(2) <> 0 Then
                    Elementi.Add(Elementi(3) / Elementi(2))
                Else
                    Elementi.Add(0)
                End If
                ResultVettore2.Add(Elementi)


            End While
            ReadFile.Close()
            If TotaleSettimanaIta(2) <> 0 Then
                TotaleSettimanaIta(4) = TotaleSettimanaIta(3) / TotaleSettimanaIta(2)
            Else
                TotaleSettimanaIta(4) = 0
            End If
            If TotaleSettimanaEst(2) <> 0 Then
                TotaleSettimanaEst(4) = TotaleSettimanaEst(3) / TotaleSettimanaEst(2)
            Else
                TotaleSettimanaEst(4) = 0
            End If
            TotaleSettimana(2) = TotaleSettimanaIta(2) + TotaleSettimanaEst(2)
            TotaleSettimana(3) = TotaleSettimanaIta(3) + TotaleSettimanaEst(3)
            If TotaleSettimana(2) <> 0 Then
                TotaleSettimana(4) = TotaleSettimana(3) / TotaleSettimana(2)
            Else
                TotaleSettimana(4) = 0
            End If

            Dim ResultVettore As New ArrayList
            ' Recomputes the week start with the same Utility call the constructor used on the
            ' same Data, and parses it as yyyyMMdd.
            Dim DataInizio As String = Utility.FirstDayOfWeek(Data)
            For j As Integer = 0 To 6
                Dim DataCalcolata As Date = Date.ParseExact(DataInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                DataCalcolata = DataCalcolata.AddDays(j)
                Dim consegnato As Boolean = False
                ' Compares the raw SPDTA value with the yyyyMMdd text of each of the seven days. A
                ' record that matches no day is left out of the day rows but stays in the totals.
                For Each elem As Object In ResultVettore2
                    If elem(0) = DataCalcolata.ToString("yyyyMMdd") Then
                        ResultVettore.Add(elem)
                        consegnato = True
                    End If
                Next
                ' A day with no records gets the placeholder [date,"",0,0,0], so the result has at
                ' least seven day rows before the three totals.
                If consegnato = False Then
                    Dim ElemBis As New ArrayList
                    ElemBis.Add(DataCalcolata.ToString("yyyyMMdd"))
                    ElemBis.Add("")
                    ElemBis.Add(0)
                    ElemBis.Add(0)
                    ElemBis.Add(0)
                    ResultVettore.Add(ElemBis)
                End If
            Next

            ResultVettore.Add(TotaleSettimanaIta)
            ResultVettore.Add(TotaleSettimanaEst)
            ResultVettore.Add(TotaleSettimana)
            Return ResultVettore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses seven fixed day slots plus one total row, so the result always has 8 rows. The
    ''' Hashtable vettData maps each day's yyyyMMdd text to its slot index. Records are merged per
    ''' day whatever their flag, and the flag of the last record for a day is written into its slot.
    ''' </summary>
    Private Function GeneraVettoreSettimanaDettaglio(ByRef DBdata As OdbcConnection, StrSql As String) As ArrayList
        Try
            Dim ResultVettore2 As New ArrayList
            Dim Elementi As ArrayList
            Dim vettData As New Hashtable
            Dim DataInizio As String = Utility.FirstDayOfWeek(Data)
            For j As Integer = 0 To 6
                Elementi = New ArrayList
                Dim DataCalcolata As Date = Date.ParseExact(DataInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                DataCalcolata = DataCalcolata.AddDays(j)
                ' Hashtable.Add throws on a duplicate key; seven consecutive days never repeat, so
                ' it never throws here.
                vettData.Add(DataCalcolata.ToString("yyyyMMdd"), j)
                Elementi.Add(DataCalcolata.ToString("yyyyMMdd"))
                Elementi.Add("")
                Elementi.Add(0)
                Elementi.Add(0)
                Elementi.Add(0)
                ResultVettore2.Add(Elementi)
            Next
            Dim TotaleSettimana As New ArrayList
            TotaleSettimana.Add("totale")
            TotaleSettimana.Add("")
            TotaleSettimana.Add(0)
            TotaleSettimana.Add(0)
            TotaleSettimana.Add(0)
            Dim ComandoSql As New OdbcCommand(StrSql, DBdata)
            Dim ReadFile As OdbcDataReader = ComandoSql.ExecuteReader
            While ReadFile.Read
                Dim valori(ReadFile.FieldCount - 1) As Object
                ReadFile.GetValues(valori)
                ' Parsing and reformatting SPDTA makes its text match the slot keys exactly.
                Dim DataRiga As Date = Date.ParseExact(valori(0), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                Dim Totale As Object = ResultVettore2.Item(vettData(DataRiga.ToString("yyyyMMdd")))
                ' The last record for a day sets the flag. With the "ita" and "est" queries every
                ' record carries the same flag.
                Totale(1) = valori(1)
                Totale(2) = Totale(2) + valori(2)
                TotaleSettimana(2) = TotaleSettimana(2) + valori(2)
                Totale(3) = Totale(3) + valori(3)
                TotaleSettimana(3) = TotaleSettimana(3) + valori(3)
                ' Example: two records on one day with (SPVOL 3, SPPES 9) and (SPVOL 1, SPPES 3)
                ' leave that slot at [date,"I",4,12,3] under the "ita" query.
                If Totale(2) <> 0 Then
                    Totale(4) = Totale(3) / Totale(2)
                Else
                    Totale(4) = 0
                End If
                If TotaleSettimana(2) <> 0 Then
                    TotaleSettimana(4) = TotaleSettimana(3) / TotaleSettimana(2)
                Else
                    TotaleSettimana(4) = 0
                End If
            End While
            ReadFile.Close()

            ResultVettore2.Add(TotaleSettimana)
            Return ResultVettore2
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '--------------------------------------------
    '-------------------- FUNZINI PER MESE
    '--------------------------------------------
    Private Function GeneraVettoreMese(ByRef DBdata As OdbcConnection, StrSql As String) As ArrayList
        ' Works like GeneraVettoreSettimana, but over every day of the month of Data: one row per
        ' record with its ratio, placeholders for days without records, then the I, E and combined
        ' totals.
        Try
            Dim ResultVettore2 As New ArrayList
            Dim TotaleMese As New ArrayList
            TotaleMese.Add("totale")
            TotaleMese.Add("")
            TotaleMese.Add(0)
            TotaleMese.Add(0)
            TotaleMese.Add(0)
            Dim TotaleMeseIta As New ArrayList
            TotaleMeseIta.Add("totale")
            TotaleMeseIta.Add("I")
            TotaleMeseIta.Add(0)
            TotaleMeseIta.Add(0)
            TotaleMeseIta.Add(0)
            Dim TotaleMeseEst As New ArrayList
            TotaleMeseEst.Add("totale")
            TotaleMeseEst.Add("E")
            TotaleMeseEst.Add(0)
            TotaleMeseEst.Add(0)
            TotaleMeseEst.Add(0)
            Dim ComandoSql As New OdbcCommand(StrSql, DBdata)
            Dim ReadFile As OdbcDataReader = ComandoSql.ExecuteReader
            While ReadFile.Read
                Dim valori(ReadFile.FieldCount - 1) As Object
                ReadFile.GetValues(valori)
                Dim Elementi As New ArrayList
                Elementi.Add(valori(0))
                Elementi.Add(valori(1))
                Elementi.Add(valori(2))
                Elementi.Add(valori(3))
                If valori(1).ToString().ToUpper() = "I" Then
                    TotaleMeseIta(2) = TotaleMeseIta(2) + valori(2)
                End If
                If valori(1).ToString().ToUpper() = "I" Then
                    TotaleMeseIta(3) = TotaleMeseIta(3) + valori(3)
                End If

                If valori(1).ToString().ToUpper() = "E" Then
                    TotaleMeseEst(2) = TotaleMeseEst(2) + valori(2)
                End If
                If valori(1).ToString().ToUpper() = "E" Then
                    TotaleMeseEst(3) = TotaleMeseEst(3) + valori(3)
                End If

                If Elementi(2) <> 0 Then
                    Elementi.Add(Elementi(3) / Elementi(2))
                Else
                    Elementi.Add(0)
                End If
                ResultVettore2.Add(Elementi)
            End While
            ReadFile.Close()
            If TotaleMeseIta(2) <> 0 Then
                TotaleMeseIta(4) = TotaleMeseIta(3) / TotaleMeseIta(2)
            Else
                TotaleMeseIta(4) = 0
            End If
            If TotaleMeseEst(2) <> 0 Then
                TotaleMeseEst(4) = TotaleMeseEst(3) / TotaleMeseEst(2)
            Else
                TotaleMeseEst(4) = 0
            End If
            TotaleMese(2) = TotaleMeseIta(2) + TotaleMeseEst(2)
            TotaleMese(3) = TotaleMeseIta(3) + TotaleMeseEst(3)
            If TotaleMese(2) <> 0 Then
                TotaleMese(4) = TotaleMese(3) / TotaleMese(2)
            Else
                TotaleMese(4) = 0
            End If

            ' DaysInMonth gives 28 to 31. Example: Data "20240215" gives 29 days, and
            ' DataPrimoGiorno becomes "20240201".
            Dim DataMese As Date = Date.ParseExact(Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
            Dim giorni As Integer = Date.DaysInMonth(DataMese.Year, DataMese.Month)
            ' The month is padded so January yields "01" and the text keeps eight digits for
            ' ParseExact.
            Dim DataPrimoGiorno As String = DataMese.Year.ToString() & DataMese.Month.ToString().PadLeft(2, "0"c) & "01"


            Dim ResultVettore As New ArrayList
            ' At least one row per day. A day with records contributes one row per record, in the
            ' order the query returned them.
            For i As Integer = 0 To giorni - 1
                Dim datacalcolata As Date = Date.ParseExact(DataPrimoGiorno, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                datacalcolata = datacalcolata.AddDays(i)
                Dim consegnato As Boolean = False
                For Each elem As Object In ResultVettore2
                    If elem(0) = datacalcolata.ToString("yyyyMMdd") Then
                        ResultVettore.Add(elem)
                        consegnato = True
                    End If
                Next
                If consegnato = False Then
                    Dim ElemBis As New ArrayList
                    ElemBis.Add(datacalcolata.ToString("yyyyMMdd"))
                    ElemBis.Add("")
                    ElemBis.Add(0)
                    ElemBis.Add(0)
                    ElemBis.Add(0)
                    ResultVettore.Add(ElemBis)
                End If
            Next

            ResultVettore.Add(TotaleMeseIta)
            ResultVettore.Add(TotaleMeseEst)
            ResultVettore.Add(TotaleMese)

            Return ResultVettore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses one slot per day of the month of Data plus one total row, giving days-in-month plus 1
    ''' rows. Records are summed per day. Unlike the weekly Dettaglio builder, the flag column is
    ''' left "".
    ''' </summary>
    Private Function GeneraVettoreMeseDettaglio(ByRef DBdata As OdbcConnection, StrSql As String) As ArrayList
        Try
            Dim ResultVettore2 As New ArrayList
            Dim vettData As New Hashtable
            Dim Elementi As ArrayList
            Dim DataMese As Date = Date.ParseExact(Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
            Dim giorni As Integer = Date.DaysInMonth(DataMese.Year, DataMese.Month)
            Dim DataPrimoGiorno As String = DataMese.Year.ToString() & DataMese.Month.ToString().PadLeft(2, "0"c) & "01"

            For i As Integer = 0 To giorni - 1
                Elementi = New ArrayList
                Dim datacalcolata As Date = Date.ParseExact(DataPrimoGiorno, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                datacalcolata = datacalcolata.AddDays(i)
                ' Keys are distinct because the days are consecutive within one month.
                vettData.Add(datacalcolata.ToString("yyyyMMdd"), i)
                Elementi.Add(datacalcolata.ToString("yyyyMMdd"))
                Elementi.Add("")
                Elementi.Add(0)
                Elementi.Add(0)
                Elementi.Add(0)
                ResultVettore2.Add(Elementi)
            Next
            Dim TotaleMese As New ArrayList
            TotaleMese.Add("totale")
            TotaleMese.Add("")
            TotaleMese.Add(0)
            TotaleMese.Add(0)
            TotaleMese.Add(0)
            Dim ComandoSql As New OdbcCommand(StrSql, DBdata)
            Dim ReadFile As OdbcDataReader = ComandoSql.ExecuteReader
            While ReadFile.Read
                Dim valori(ReadFile.FieldCount - 1) As Object
                ReadFile.GetValues(valori)
                ' The "ita" and "est" month queries only return dates of that month, so each
                ' parsed date has a slot in vettData.
                Dim data2 As Date = Date.ParseExact(valori(0), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                Dim Totale As Object = ResultVettore2.Item(vettData(data2.ToString("yyyyMMdd")))
                Totale(2) = Totale(2) + valori(2)
                TotaleMese(2) = TotaleMese(2) + valori(2)
                Totale(3) = Totale(3) + valori(3)
                TotaleMese(3) = TotaleMese(3) + valori(3)
                ' The ratio is recomputed after each record; the final value equals SPPES sum over
                ' SPVOL sum, or 0 when the SPVOL sum is 0.
                If Totale(2) <> 0 Then
                    Totale(4) = Totale(3) / Totale(2)
                Else
                    Totale(4) = 0
                End If
                If TotaleMese(2) <> 0 Then
                    TotaleMese(4) = TotaleMese(3) / TotaleMese(2)
                Else
                    TotaleMese(4) = 0
                End If

            End While
            ReadFile.Close()

            ResultVettore2.Add(TotaleMese)

            Return ResultVettore2
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    '--------------------------------------------
    '-------------------- SQL GENERICI
    '--------------------------------------------
    Private Function SoloCifre(Valore As String) As String
        ' Keeps only the characters 0 to 9, so only digits of a date reach the SQL text. Example:
        ' "2024-03-15" becomes "20240315". Nothing becomes "".
        If Valore Is Nothing Then Return ""
        Return New String(Valore.Where(Function(ch) ch >= "0"c AndAlso ch <= "9"c).ToArray())
    End Function
    ''' <summary>
    ''' Returns a SELECT on spvpe00f for SPDTA equal to the digits of Data, optionally limited to
    ''' SPITA 'I' or 'E'. Any other Dettaglio value returns "". SPDTA is compared with an unquoted
    ''' number, and ORDER BY SPDTA, SPITA gives the date order the builders expect.
    ''' </summary>
    Public Function GetSqlGiorno(Dettaglio As String) As String
        Try
            Dim SqlStandard As String = ""
            Dim DataSql As String = SoloCifre(Data)
            Select Case Dettaglio
                Case "ita_est"
                    SqlStandard = "SELECT SPDTA,SPITA,SPVOL,SPPES FROM spvpe00f WHERE SPDTA=" & DataSql & " ORDER BY SPDTA,SPITA"
                Case "ita"
                    SqlStandard = "SELECT SPDTA,SPITA,SPVOL,SPPES FROM spvpe00f WHERE SPDTA=" & DataSql & "  AND SPITA='I' ORDER BY SPDTA,SPITA"
                Case "est"
                    SqlStandard = "SELECT SPDTA,SPITA,SPVOL,SPPES FROM spvpe00f WHERE SPDTA=" & DataSql & " AND SPITA='E' ORDER BY SPDTA,SPITA"
            End Select
            Return SqlStandard
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Selects the inclusive SPDTA range between the digits of the week bounds fixed in the
    ''' constructor, with the same optional SPITA filter.
    ''' </summary>
    Public Function GetSqlSettimana(Dettaglio As String) As String
        Try
            Dim SqlStandard As String = ""
            Dim DataInizioSql As String = SoloCifre(DataInizio)
            Dim DataFineSql As String = SoloCifre(DataFine)
            Select Case Dettaglio
                Case "ita_est"
                    SqlStandard = "SELECT SPDTA,SPITA,SPVOL,SPPES FROM spvpe00f WHERE SPDTA>= " & DataInizioSql & " AND SPDTA<= " & DataFineSql & " ORDER BY SPDTA,SPITA"
                Case "ita"
                    SqlStandard = "SELECT SPDTA,SPITA,SPVOL,SPPES FROM spvpe00f WHERE SPDTA>= " & DataInizioSql & " AND SPDTA<= " & DataFineSql & "  AND SPITA='I' ORDER BY SPDTA,SPITA"
                Case "est"
                    SqlStandard = "SELECT SPDTA,SPITA,SPVOL,SPPES FROM spvpe00f WHERE SPDTA>= " & DataInizioSql & " AND SPDTA<= " & DataFineSql & " AND SPITA='E' ORDER BY SPDTA,SPITA"
            End Select
            Return SqlStandard
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Bounds run from day 01 to day 31 of the month of Data. Compared as yyyyMMdd numbers, every
    ''' real day of any month lies in that range, for example 20240201 to 20240231 for Data
    ''' "20240215". Unlike GetSqlGiorno, it parses Data strictly, so Data not in yyyyMMdd form makes
    ''' it log and return Nothing.
    ''' </summary>
    Public Function GetSqlMese(Dettaglio As String) As String
        Try
            Dim SqlStandard As String = ""
            Dim DataMese As Date = Date.ParseExact(Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
            Dim MeseStringa As String = DataMese.Month.ToString().PadLeft(2, "0"c)
            Dim AnnoStringa As String = DataMese.Year.ToString()
            Select Case Dettaglio
                Case "ita_est"
                    SqlStandard = "SELECT SPDTA,SPITA,SPVOL,SPPES FROM spvpe00f WHERE SPDTA>=" & AnnoStringa.ToString() & MeseStringa.ToString() & "01 AND SPDTA<=" & AnnoStringa & MeseStringa & "31 ORDER BY SPDTA,SPITA"
                Case "ita"
                    SqlStandard = "SELECT SPDTA,SPITA,SPVOL,SPPES FROM spvpe00f WHERE SPDTA>=" & AnnoStringa.ToString() & MeseStringa.ToString() & "01 AND SPDTA<=" & AnnoStringa & MeseStringa & "31 AND SPITA='I' ORDER BY SPDTA,SPITA"
                Case "est"
                    SqlStandard = "SELECT SPDTA,SPITA,SPVOL,SPPES FROM spvpe00f WHERE SPDTA>=" & AnnoStringa.ToString() & MeseStringa.ToString() & "01 AND SPDTA<=" & AnnoStringa & MeseStringa & "31 AND SPITA='E' ORDER BY SPDTA,SPITA"
            End Select
            Return SqlStandard
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects January 1 to December 31 of the year of Data, inclusive, for example 20240101 to
    ''' 20241231. The year builders depend on the ORDER BY for their month-by-month walk.
    ''' </summary>
    Public Function GetSqlAnno(Dettaglio As String) As String
        Try
            Dim SqlStandard As String = ""
            Dim AnnoStringa As String = Date.ParseExact(Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).Year.ToString()
            Select Case Dettaglio
                Case "ita_est"
                    SqlStandard = " SELECT SPDTA,SPITA,SPVOL,SPPES FROM spvpe00f WHERE SPDTA>=" & AnnoStringa.ToString() & "0101 AND SPDTA<=" & AnnoStringa & "1231 ORDER BY SPDTA,SPITA"
                Case "ita"
                    SqlStandard = " SELECT SPDTA,SPITA,SPVOL,SPPES FROM spvpe00f WHERE SPDTA>=" & AnnoStringa.ToString() & "0101 AND SPDTA<=" & AnnoStringa & "1231 AND SPITA='I' ORDER BY SPDTA,SPITA"
                Case "est"
                    SqlStandard = " SELECT SPDTA,SPITA,SPVOL,SPPES FROM spvpe00f WHERE SPDTA>=" & AnnoStringa.ToString() & "0101 AND SPDTA<=" & AnnoStringa & "1231 AND SPITA='E' ORDER BY SPDTA,SPITA"
            End Select
            Return SqlStandard
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
