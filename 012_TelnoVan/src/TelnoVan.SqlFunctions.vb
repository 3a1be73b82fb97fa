Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class TelnoVan

    ''' <summary>
    ''' Conversione Dimensioni. La funzione legge il codice unità di misura di cambio riferita all'UM data.<br></br>
    ''' Ritorna la dimensione convertita se ok o -1 in caso di errore
    ''' </summary>
    ''' <param name="DBData">Connessione DB</param>
    ''' <param name="DBDataTran">Transazione DB</param>
    ''' <param name="UMDimensione"></param>
    ''' <param name="Dimesione"></param>
    Public Function ConversioneDimensioni(
                                            ByRef DBData As Odbc.OdbcConnection,
                                            ByRef DBDataTran As Odbc.OdbcTransaction,
                                            UMDimensione As String,
                                            Dimesione As Decimal
                                        ) As Decimal
        ' Returns Dimesione times the CAMBIO of its unit, e.g. 12 with CAMBIO 10 gives 120. Any
        ' failure, from the query or from parsing CAMBIO, is logged and returns -1.
        Try
            'per le dimensioni non dichiarate, assumo che siano espresse in CM
            If UMDimensione = "" Then
                UMDimensione = "CM"
            End If

            ' Factor 1 means an unknown unit code, or a NULL CAMBIO, leaves the dimension
            ' unchanged instead of failing.
            Dim DaConvertire As Decimal = 1

            'provvedo a recuperare il fattore cambio riferito all'UM relativa dalla tabella an_unitmisuralung
            Dim Sql As String = "SELECT CAMBIO FROM an_unitmisuralung WHERE CODICE=?"

            Dim cmdDati As Odbc.OdbcCommand
            If DBData Is Nothing Then
                cmdDati = New Odbc.OdbcCommand(Sql, DBData)
            Else
                cmdDati = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Dim rd As Object = Nothing
            Try
                ' ODBC parameters are positional, so the "@CODICE" name is not matched. The value
                ' binds to the single "?" in order.
                cmdDati.Parameters.AddWithValue("@CODICE", UMDimensione)

                ' ExecuteScalar gives Nothing when no row matches and DBNull when CAMBIO is NULL. Both
                ' keep the factor at 1.
                rd = cmdDati.ExecuteScalar
            Finally
                cmdDati.Dispose()
            End Try

            ' The value is parsed through its string form with the current culture. Text that does
            ' not parse throws, which ends in -1.
            If Not rd Is Nothing AndAlso Not IsDBNull(rd) Then DaConvertire = Decimal.Parse(CStr(rd))

            Return Dimesione * DaConvertire
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Funzione che verifica che il File passato come parametro non sia già in uso come del resto 
    ''' un file associato ad un processo.
    ''' Ritorna true se il file è stato verificato, false altrimenti.
    '''  
    ''' 
    ''' La variabile booleana è solo un controllo di utilizzo del file ma, nel caso questo fosse già 
    ''' in uso, verrebbe generato un Errore di sistema bloccante.
    ''' In questo modo eviteremmo l'errore e potremmo affrontare le opportune contromisure.
    ''' Un possibile utilizzo di questa funzione è lato client. Ogni qualvolta un client avesse 
    ''' necessita di gestire File Elettronici, una delle prime operazioni potrebbe essere proprio 
    ''' questa verifica.
    ''' </summary>
    ''' <param name="filePath">Percorso file (eventuale URL) da verificare </param>
    ''' <returns></returns>
    Public Function isFileFree(ByVal filePath As String) As Boolean
        ' A null, empty or whitespace-only path returns False without touching the disk.
        If filePath Is Nothing OrElse filePath Is DBNull.Value OrElse If(filePath, "").Trim = "" Then Return False
        ' A missing file returns False, the same as a locked one.
        If Not File.Exists(filePath) Then Return False
        Try
            ' Opening with ReadWrite and FileShare.None fails while any other handle is open on
            ' the file. It also fails on read-only files or missing permissions, which are
            ' reported as not free too. The result only holds at the moment of the call.
            Dim fs As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            fs.Close()
            Return True
        Catch e As Exception
            LogRecord(e, "PWNET")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Funzione che, preso IBAN, restituisce in forma vettoriale il Codice ABI, il Codice CAB ed il Numero di conto
    ''' Ritorna true se l'operazione è andata a buon fine, false in caso di errore
    ''' </summary>
    ''' <param name="IBAN"></param>
    ''' <param name="CIN"></param>
    ''' <param name="ABI"></param>
    ''' <param name="CAB"></param>
    ''' <param name="ContoCorrente"></param>
    Public Function CalcoloCoordinateBancaDaIBAN(IBAN As String, ByRef CIN As String, ByRef ABI As String, ByRef CAB As String, ByRef ContoCorrente As String) As Boolean
        ' Italian IBAN layout is IT, 2 check digits, CIN (1), ABI (5), CAB (5) and account (12),
        ' 27 characters in all. No checksum is verified. A string shorter than 27 characters
        ' throws in Substring and returns False, possibly after some ByRef outputs were already
        ' assigned. A null IBAN also returns False.
        Try
            ' Only the prefix check ignores case. The extracted parts keep the input's casing.
            If Not IBAN.ToUpper.StartsWith("IT") Then Throw New Exception("er_IBAN_noIT_" & IBAN)
            '(Right(Left(Iban; 6); 5); 5; 5)  --> abi
            CIN = IBAN.Substring(4, 1)
            ABI = IBAN.Substring(5, 5)
            '(Right(Left(Iban; 11); 5); 5; 5)  --> cab
            CAB = IBAN.Substring(10, 5)
            'Right(Iban; 12)  --> c/c
            ContoCorrente = IBAN.Substring(15, 12)
            ' Characters after position 27 are ignored.
            Return True
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Funzione che verifica la correttezza di una stringa in input contenente il codice esadecimale di un colore.
    ''' Ritorna true se il codice è valido, false altrimenti.
    ''' </summary>
    ''' <param name="HexString">Stringa contenente il codice esadecimale da verificare.</param>
    ''' <returns></returns>
    Public Function IsValidHexColor(HexString As String) As Boolean
        ' Accepts 3 or 6 hex digits with an optional leading '#', ignoring surrounding whitespace.
        ' "#1a2" and "1A2B3C" pass, while "#1234" and 8-digit values fail. Null is treated as
        ' empty and fails.
        Try
            '^# stringa che inizia con il cancelletto. Il cancelletto è facoltativo.
            '(?:[0-9A-F]{3}){1,2}$ stringa culminante con gruppi multipli di 3 caratteri 
            ' alfanumerici tra 0 e 9 e da A a F.
            ' RegexOptions.IgnoreCase permette di saltare la differenziazione
            ' tra caratteri MAIUSCOLI e minuscoli 
            If Regex.IsMatch(If(HexString, "").Trim, "^#?(?:[0-9A-F]{3}){1,2}$", RegexOptions.IgnoreCase) Then Return True Else Return False
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Also produces the third argument of SQL Server ROUND in SQL_RoundTruncate.
    ''' </summary>
    Public Function Convert_BooleanToInt(ByVal b As Boolean) As Integer
        Return If(b, 1, 0)
    End Function
    ''' <summary>
    ''' Converte un valore booleano in un intero secondo la convenzione DB per memorizzare i booleani
    ''' </summary>
    Public Shared Function SQL_BooleanToInt(ByVal b As Boolean) As Integer
        Return If(b, 1, 0)
    End Function

    Public Function Convert_IntToBoolean(ByVal i As Integer) As Boolean
        ' Only 1 maps to True, so 2 or -1 give False. In VB, CInt(True) is -1, so a value stored
        ' that way reads back as False.
        Return i = 1
    End Function
    ''' <summary>
    ''' Doppio della funzione Convert_IntToBoolean, disponibile nella classe shared di query
    ''' Converte un valore intero in un booleano secondo la convenzione DB per memorizzare i 
    ''' booleani
    ''' </summary>
    Public Shared Function SQL_IntToBoolean(ByVal i As Integer) As Boolean
        ' Same mapping as Convert_IntToBoolean: only 1 is True.
        Return i = 1
    End Function

#Region "Funzioni per conversioni e formattazioni di date e orari"
    ''' <summary>
    ''' Stringa SQL che crea una variabile CHAR dalla variabile numerica
    ''' IMPORTANTE IL NOME DELLA COLONNA DEVE ESSERE IN STANDARD SQL
    ''' </summary>
    ''' <param name="ColName">Nome della colonna in formato intero da convertire come CHAR</param>
    Public Function SQL_IntToString(ByVal ColName As String) As String
        ' CHAR(8) is sized for YYYYMMDD integers.
        Return "CAST(" & ColName & " AS CHAR(8))"
    End Function

    ''' <summary>
    ''' Stringa SQL che converte un intero rappresentate una data all'interno del DB in DATE
    ''' IMPORTANTE IL NOME DELLA COLONNA DEVE ESSERE IN STANDARD SQL
    ''' </summary>
    ''' <param name="ColName">Nome della colonna da convertire in formato DATE</param>
    ''' <remarks>
    ''' Il numero in questione viene prima convertito in un char e successivamente formattato opportunamente.
    ''' Le funzioni successivamente potranno agire sul campo come se lo stesso fosse un DATE 
    ''' (allineando le conversioni anche ad eventuali funzioni che accedono esclusivamente ai numeri di anno, etc). 
    '''  
    ''' Nel caso in cui il campo non fosse formattato correttamente nel DB o addirittura fosse nullo, l'errore SQL verrebbe generato nella query finale
    ''' </remarks>
    Public Function SQL_IntToDate(ByVal ColName As String) As String
        ' The unseparated 'YYYYMMDD' text is accepted as a date by both MySQL and SQL Server, e.g.
        ' 20170131 becomes 2017-01-31.
        Return "CAST(" & SQL_IntToString(ColName) & " AS DATE)"
    End Function


    ''' <summary>
    ''' Stringa SQL che converte un intero rappresentate una data all'interno del DB in DATETIME
    ''' IMPORTANTE IL NOME DELLA COLONNA DEVE ESSERE IN STANDARD SQL
    ''' </summary>
    ''' <param name="ColName">Nome della colonna da convertire in formato DATE</param>
    ''' <remarks>
    ''' Il numero in questione viene prima convertito in un char e successivamente formattato opportunamente.
    ''' Le funzioni successivamente potranno agire sul campo come se lo stesso fosse un DATE 
    ''' (allineando le conversioni anche ad eventuali funzioni che accedono esclusivamente ai numeri di anno, etc). 
    '''  
    ''' Nel caso in cui il campo non fosse formattato correttamente nel DB o addirittura fosse nullo, l'errore SQL verrebbe generato nella query finale
    ''' </remarks>
    Public Function SQL_IntToDateTime(ByVal ColName As String) As String
        Return "CAST(" & SQL_IntToString(ColName) & " AS DATETIME)"
    End Function


    ''' <summary>
    ''' Stringa SQL che converte una colonna DATETIME in DATE
    ''' IMPORTANTE IL NOME DELLA COLONNA DEVE ESSERE IN STANDARD SQL
    ''' </summary>
    ''' <param name="ColName">Nome della colonna da convertire in formato DATE</param>
    ''' <remarks></remarks>
    Public Function SQL_DateTimeToDate(ByVal ColName As String) As String
        ' Dropping the time makes the date functions compare calendar days only.
        Return "CAST(" & ColName & " AS DATE)"
    End Function
    ''' <summary>
    ''' Stringa SQL che converte una stringa in TIME (HH:mm:ss.SSSSSSS)
    ''' IMPORTANTE IL NOME DELLA COLONNA DEVE ESSERE IN STANDARD SQL
    ''' </summary>
    ''' <param name="ColName">Nome della colonna rappresentante l'orario</param>
    ''' <remarks>
    ''' </remarks>
    Public Function SQL_StringToTime(ByVal ColName As String) As String
        Return "CAST(" & ColName & " AS TIME)"
    End Function
#End Region
#Region "Funzioni per manipolazione di testo"
    ''' <summary>
    ''' Stringa SQL che pad a sinistra una variabile fino al raggiungimento della lunghezza voluta
    ''' IMPORTANTE IL NOME DELLA COLONNA DEVE ESSERE IN STANDARD SQL
    ''' </summary>
    ''' <param name="ColName">Nome della colonna da convertire in formato stringa</param>
    ''' <returns>stringa SQL</returns>
    ''' <remarks></remarks>
    Public Function SQL_LPAD(ByVal ColName As String, ByVal PadLength As Integer, ByVal PadChar As String) As String
        ' Builds RIGHT(CONCAT(pad, column), n). With column '7', n = 2 and '0', this gives '007'
        ' and then '07'. Longer values are cut from the left, so '123' becomes '23'. PadChar must
        ' be a single character for the result to be exactly n long.
        Try
            Dim InsertValue As String = ""
            'Secondo la documentazione di SQL, la funzione LPAD/RPAD permette di inserire un ARRAY di caratteri
            'Il totale delle "entità" nell'array deve sommare PadLength.
            'Nel nostro caso avremmo di sicuro solo UN elemento.

            InsertValue = "RIGHT(CONCAT("

            ' REPEAT and REPLICATE are the MySQL and SQL Server names for the same repeat
            ' function.
            Select Case Login.DBType
                Case DBType.MySQL
                    InsertValue &= " REPEAT('" & PadChar & "', " & PadLength & ")"
                Case DBType.SQLServer
                    InsertValue &= " REPLICATE('" & PadChar & "', " & PadLength & ")"
            End Select

            ' The same length is used to build the pad and to cut the result.
            InsertValue &= ", " & ColName & " ), " & PadLength & ")"


            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Stringa SQL che pad a destra una variabile fino al raggiungimento della lunghezza voluta
    ''' IMPORTANTE IL NOME DELLA COLONNA DEVE ESSERE IN STANDARD SQL
    ''' </summary>
    ''' <param name="ColName">Nome della colonna da convertire in formato stringa</param>
    Public Function SQL_RPAD(ByVal ColName As String, ByVal PadLength As Integer, ByVal PadChar As String) As String
        ' Builds LEFT(CONCAT(column, pad), n). 'AB' with n = 4 and '-' gives 'AB----' and then
        ' 'AB--'. Longer values are cut from the right.
        Try
            Dim InsertValue As String = ""

            'Secondo la documentazione di SQL, la funzione LPAD/RPAD permette di inserire un ARRAY di caratteri
            'Il totale delle "entità" nell'array deve sommare PadLength.
            'Nel nostro caso avremmo di sicuro solo UN elemento.

            InsertValue = "LEFT(CONCAT(" & ColName & ","

            Select Case Login.DBType
                Case DBType.MySQL
                    InsertValue &= " REPEAT('" & PadChar & "', " & PadLength & ")"
                Case DBType.SQLServer
                    InsertValue &= " REPLICATE('" & PadChar & "', " & PadLength & ")"
            End Select

            InsertValue &= "), " & PadLength & ")"

            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Funzione per ritornare la lunghezza di stringa (secondo allineamento a standard SQL) come Intero
    ''' </summary>
    ''' <param name="ColName">Nome colonna</param>
    ''' <param name="LenValue">Valore di riferimento per la funzione LEN (assoluto caratteri o lunghezza in byte BLOB?)</param>
    ''' <remarks></remarks>
    Public Function SQL_StrLength(ByVal ColName As String, Optional LenValue As LengthVal = LengthVal.Char) As String
        ' Char counts characters and Bytes counts storage bytes, so nvarchar text is about twice
        ' as long under DATALENGTH. SQL Server LEN ignores trailing spaces, while CHAR_LENGTH
        ' counts them.
        Try
            Dim InsertValue As String = ""
            Select Case LenValue
                Case LengthVal.Char
                    Select Case Login.DBType
                        Case DBType.MySQL
                            InsertValue &= " CHAR_LENGTH(" & ColName & ")"
                        Case DBType.SQLServer
                            InsertValue &= " LEN(" & ColName & ")"
                    End Select
                Case LengthVal.Bytes
                    Select Case Login.DBType
                        Case DBType.MySQL
                            InsertValue &= " LENGTH(" & ColName & ")"
                        Case DBType.SQLServer
                            InsertValue &= " DATALENGTH(" & ColName & ")"
                    End Select

            End Select
            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Stringa SQL che converte una colonna DATE in un intero nella forma YYYYMMDD
    ''' </summary>
    ''' <param name="ColName">Nome della colonna da convertire in formato intero della data</param>
    ''' <remarks></remarks>
    Public Function SQL_ConvertDateToInt(ByVal ColName As String) As String
        ' Both dialects yield the text 'YYYYMMDD', not a number. Style 112 is the ISO yyyymmdd
        ' form. On an exception the result is Nothing rather than "".
        Try
            Dim InsertValue As String = ""
            Select Case Login.DBType
                Case DBType.MySQL
                    InsertValue = "DATE_FORMAT(" & ColName & ",'%Y%m%d')"
                Case DBType.SQLServer
                    InsertValue = "CONVERT(varchar, " & ColName & ", 112)"
            End Select

            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Stringa SQL che converte una colonna DATE con il primo giorno di ogni mese in un intero nella forma YYYYMMDD
    ''' </summary>
    ''' <param name="ColName">Nome della colonna da convertire in formato intero della data</param>
    ''' <remarks></remarks>
    Public Function SQL_ConvertDateToFirstOfMonthInt(ByVal ColName As String) As String
        Try
            Dim InsertValue As String = ""
            ' The day is forced to "01", e.g. 2017-03-15 gives '20170301'.
            Select Case Login.DBType
                Case DBType.MySQL
                    InsertValue = "DATE_FORMAT(" & ColName & ",'%Y%m01')"
                Case DBType.SQLServer
                    InsertValue = "FORMAT(" & ColName & ", 'yyyyMM01')"
            End Select

            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Stringa SQL che converte la tipologia TEXT in VARCHAR(max) generando una compatibilità cross-DBMS
    ''' IMPORTANTE IL NOME DELLA COLONNA DEVE ESSERE IN STANDARD SQL
    ''' </summary>
    ''' <param name="ColName">Nome della colonna da convertire in formato testuale</param>
    Public Function SQL_ConvertTextToVarchar(ByVal ColName As String) As String
        Try
            Dim InsertValue As String = ""
            ' MySQL TEXT already compares and groups like VARCHAR. SQL Server TEXT cannot be used
            ' in "=" comparisons or GROUP BY, hence the cast to varchar(MAX).
            Select Case Login.DBType
                Case DBType.MySQL
                    InsertValue = ColName
                Case DBType.SQLServer
                    InsertValue = "CAST(" & ColName & " AS varchar(MAX))"
            End Select

            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Stringa di inserimento da inserire in una query SQL perché questa possa accettare la data come da standard
    ''' ISO 8601 (YYYY-MM-DD HH:MM:SS.MMM). La stringa prodotta dovrebbe funzionare su quasi tutti i DBMS correttamente.
    ''' Bisognerà controllare che il formato resti accettato, in alcune casistiche qualora non fosse
    ''' valida, potrebbe causare errore sql che andrà gestito caso per caso.
    ''' </summary>
    Public Function SQL_InsDateTime(ByVal dt As DateTime) As String
        Try
            Select Case Login.DBType
                Case DBType.MySQL
                    Return "'" & dt.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
                Case DBType.SQLServer
                    ' The unseparated yyyyMMdd form is read by SQL Server the same way under any
                    ' language or DATEFORMAT setting. In a .NET custom format ":" is the culture's
                    ' time separator, and the Replace turns a "." separator back into a colon.
                    ' Milliseconds are dropped in every branch.
                    Return "'" & dt.ToString("yyyyMMdd HH:mm:ss").Replace(".", ":") & "'"
                Case DBType.Oracle
                    Return "TO_DATE('" & dt.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','YYYY-MM-DD HH24:MI:SS')"
                ' A DBType without a branch gets an empty string.
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Stringa SQL che ritorna il numero della settimana attorno alla colonna specificata. Necessito di definire la tipologia di colonna
    ''' Quindi se sia un intero, un testo o una DATE
    ''' IMPORTANTE IL NOME DELLA COLONNA DEVE ESSERE IN STANDARD SQL
    ''' </summary>
    ''' <param name="ColName">Nome della colonna</param>
    ''' <param name="ColType">Tipologia della colonna</param>
    Public Function SQL_GetWeek(ByVal ColName As String, ColType As DateColType) As String
        ' The two dialects number weeks differently. MySQL WEEK mode 1 starts weeks on Monday with
        ' range 0-53, while ISOWK follows ISO 8601 with range 1-53. Early January days that belong
        ' to the previous ISO year differ: 2021-01-01 gives 0 on MySQL and 53 on SQL Server.
        Try
            Dim InsertValue As String = ""
            Dim DateColumn As String = ""
            Select Case ColType
                Case DateColType.Integer
                    DateColumn = SQL_IntToDate(ColName)
                Case DateColType.DateTime
                    DateColumn = SQL_DateTimeToDate(ColName)
                Case DateColType.NotSet
                    DateColumn = ColName
            End Select
            Select Case Login.DBType
                Case DBType.MySQL
                    InsertValue = "WEEK(" & DateColumn & ", 1)"
                Case DBType.SQLServer
                    InsertValue = "DATEPART(ISOWK, " & DateColumn & ")"
            End Select

            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Stringa SQL di raggruppamento testo. Permette di ritornare, filtrati da un eventuale GROUP BY, tutti i valori di una colonna all'interno della stessa variabile,
    ''' separati da un separatore specificato
    ''' IMPORTANTE IL NOME DELLA COLONNA DEVE ESSERE IN STANDARD SQL
    ''' </summary>
    ''' <param name="ColName">Nome della colonna</param>
    Public Function SQL_GroupConcat(ByVal ColName As String, Optional ByVal Separator As String = ",") As String
        Try
            Dim InsertValue As String = ""
            Select Case Login.DBType
                Case DBType.MySQL
                    ' Neither dialect guarantees the order of the joined values. MySQL also cuts
                    ' the result at group_concat_max_len.
                    InsertValue = "GROUP_CONCAT(" & ColName & " SEPARATOR '" & Separator & "')"
                Case DBType.SQLServer
                    InsertValue = "STRING_AGG(" & ColName & ", '" & Separator & "')"
            End Select
            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Stringa SQL di arrotondamento o troncamento con la precisione indicata
    ''' IMPORTANTE IL NOME DELLA COLONNA DEVE ESSERE IN STANDARD SQL
    ''' </summary>
    ''' <param name="ColName">Nome della colonna</param>
    ''' <param name="Precision">Precisione</param>
    ''' <param name="Truncate">Stabilisce se vuole effettuare un ROUND o un TRUNCATE, che differiscono per il fatto che il TRUNCATE non arrotonda ma tronca</param>
    ''' <remarks></remarks>
    Public Function SQL_RoundTruncate(ByVal ColName As String, ByVal Precision As Integer, ByVal Truncate As Boolean) As String
        ' SQL Server ROUND truncates when its third argument is nonzero. 2.567 with precision 2
        ' gives 2.57 rounded and 2.56 truncated. A negative precision works left of the decimal
        ' point: 1234 with -2 gives 1200.
        Try
            Dim InsertValue As String = ""
            Select Case Login.DBType
                Case DBType.MySQL
                    InsertValue = If(Truncate, "TRUNCATE", "ROUND") & "(" & ColName & ", " & Precision & ")"
                Case DBType.SQLServer
                    InsertValue = "ROUND(" & ColName & ", " & Precision & ", " & Convert_BooleanToInt(Truncate) & ")"
            End Select

            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Ritorna la funzione SQL per ritornare un valore specifico data passando il nome della colonna e la tipologia della stessa
    ''' IMPORTANTE IL NOME DELLA COLONNA DEVE ESSERE IN STANDARD SQL
    ''' </summary>
    ''' <param name="ColName">Nome della colonna</param>
    ''' <param name="ColType">Tipologia della colonna</param>
    ''' <param name="SelPart">Parte della data da estrarre</param>
    Public Function SQL_GetDatePart(ByVal ColName As String, ColType As DateColType, SelPart As DatePart) As String
        Try
            Dim InsertValue As String = ""
            Dim DateColumn As String = ""
            Select Case ColType
                Case DateColType.Integer
                    DateColumn = SQL_IntToDate(ColName)
                ' DateTime columns are passed unchanged here, unlike SQL_GetWeek, so hour, minute
                ' and second parts are still available.
                Case DateColType.DateTime, DateColType.NotSet
                    DateColumn = ColName
            End Select
            'Come prima cosa, controllo se la parte da selezionare sia Settimana. In questo caso sostituisco la DateColumn
            'con la stringa SQL originata da SQL_GetWeek
            If SelPart = DatePart.Settimana Then
                ' The column is already converted above, so NotSet prevents a second cast.
                InsertValue = SQL_GetWeek(DateColumn, DateColType.NotSet)
            Else
                Dim SqlStrPart As String = ""
                Select Case SelPart
                    Case DatePart.Secondo
                        SqlStrPart = "SECOND"
                    Case DatePart.Minuto
                        SqlStrPart = "MINUTE"
                    Case DatePart.Ora
                        SqlStrPart = "HOUR"
                    Case DatePart.Giorno
                        SqlStrPart = "DAY"
                    Case DatePart.Mese, DatePart.Semestre, DatePart.Quadrimestre, DatePart.Bimestre
                        SqlStrPart = "MONTH"
                    Case DatePart.Trimestre
                        ' Quarters have a native part and need no bucketing below.
                        SqlStrPart = "QUARTER"
                    Case DatePart.Anno
                        SqlStrPart = "YEAR"
                End Select
                Select Case Login.DBType
                    Case DBType.MySQL
                        InsertValue = "EXTRACT(" & SqlStrPart & " FROM " & DateColumn & ")"
                    Case DBType.SQLServer
                        InsertValue = "DATEPART(" & SqlStrPart & " , " & DateColumn & ")"
                End Select
                If {DatePart.Bimestre, DatePart.Quadrimestre, DatePart.Semestre}.Contains(SelPart) Then
                    'qui è deliberatamente esclusa la settimana per la quale è previsto l'utilizzo di SQL_GetWeek che ha una tecnica differente di calcolo
                    Dim Delimiter As Integer = 0
                    Select Case SelPart
                        Case DatePart.Bimestre
                            Delimiter = 2
                        Case DatePart.Quadrimestre
                            Delimiter = 4
                        Case DatePart.Semestre
                            Delimiter = 6
                    End Select
                    ' Each month is bucketed with FLOOR((month - 1) / size) + 1. For example, May
                    ' (5) is bimester 3 (FLOOR(4/2)+1), four-month period 2 (FLOOR(4/4)+1) and
                    ' semester 1 (FLOOR(4/6)+1). FLOOR is needed on MySQL, where "/" returns a
                    ' decimal.
                    InsertValue = "(FLOOR((" & InsertValue & " - 1) / " & Delimiter & ") + 1)"
                End If
            End If
            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Ritorna la funzione SQL di formattazione di Data.
    ''' </summary>
    ''' <remarks>Il colType è di fatto inutile poiché la funziona lo relaziona già per ricavare i vari datepart</remarks>
    Public Function SQL_DateFormat(ByVal ColName As String, Optional ColType As DateColType = Nothing, Optional ByVal format As String = "%d/%m/%Y")
        ' Rewrites a MySQL DATE_FORMAT-style format as a CONCAT of date parts, so the same format
        ' string can be used on both DBMSs. Only %d, %e, %H, %i, %k, %m, %S, %s, %Y and %y produce
        ' output. The other specifiers are left in the text as they are.
        Try
            'la funzione DATE_FORMAT di MySQL supporta una specifica sequenza di specifiche non inserite in apici
            'nel nostro caso tutti gli altri caratteri andranno verificati e passati opportunamente lato sql
            Dim checkFormat As String = Regex.Replace(format, "%[abcDdefHhIijklMmprSsTUuVvWwXxYy]", "")
            ' True when the format holds no literal characters, only specifiers.
            Dim NoFormatSpec As Boolean = If(checkFormat, "").Trim = ""

            If Not NoFormatSpec Then
                Dim usedstring As String = ""
                ' Each distinct literal is wrapped as ,'c', so it becomes its own CONCAT argument.
                ' "%d/%m/%Y" becomes "%d,'/',%m,'/',%Y". usedstring stops a character from being
                ' wrapped twice, since Replace already hits every occurrence.
                For Each theChar As String In checkFormat
                    If theChar <> "" AndAlso usedstring.IndexOf(theChar) = -1 Then
                        format = format.Replace(theChar, ",'" & theChar & "',")
                        usedstring &= theChar
                    End If
                Next
                ' Specifiers written next to each other are separated by a comma, so each part
                ' stays a separate CONCAT argument.
                format = Regex.Replace(format, "(%[abcDdefHhIijklMmprSsTUuVvWwXxYy])(?=%[abcDdefHhIijklMmprSsTUuVvWwXxYy])", "$1,")
                ' Adjacent literals leave a double comma, e.g. "%d- %m" gives "%d,'-',,' ',%m",
                ' which is collapsed to a single separator.
                format = format.Replace(",,", ",")
                ' A literal at the start or end of the format leaves a stray comma that CONCAT
                ' would reject.
                If format.StartsWith(",") Then format = format.TrimStart(","c)
                If format.EndsWith(",") Then format = format.TrimEnd(","c)
            End If

            If If(format, "").Trim.IndexOf("%a") <> -1 Then
                'Short weekday name in current locale
            End If
            If If(format, "").Trim.IndexOf("%b") <> -1 Then
                '  Short month name in current locale
            End If
            If If(format, "").Trim.IndexOf("%c") <> -1 Then
                'Numeric month (0..12) name in current locale
            End If
            If If(format, "").Trim.IndexOf("%D") <> -1 Then
                'Day with English Suffix  1st, 2nd, 3rd
            End If
            If If(format, "").Trim.IndexOf("%d") <> -1 Then  'Day of the month numeric, format => 2 positions (DD)
                ' With no literals there are no wrapping commas, so a comma is appended after each
                ' part to keep the parts as separate CONCAT arguments. The trailing one is trimmed
                ' before returning.
                format = format.Replace("%d", SQL_LPAD(SQL_GetDatePart(ColName, ColType, DatePart.Giorno), 2, "0") & If(NoFormatSpec, ",", ""))
            End If
            If If(format, "").Trim.IndexOf("%e") <> -1 Then      'Day of the month numeric, format => 1 positions (D)
                format = format.Replace("%e", SQL_GetDatePart(ColName, ColType, DatePart.Giorno) & If(NoFormatSpec, ",", ""))
            End If

            'not used and not to develop
            If If(format, "").Trim.IndexOf("%f") <> -1 Then 'Microseconds
            End If
            If If(format, "").Trim.IndexOf("%H") <> -1 Then       'Hour (00...23) 

                format = format.Replace("%H", SQL_LPAD(SQL_GetDatePart(ColName, ColType, DatePart.Ora), 2, "0") & If(NoFormatSpec, ",", ""))
            End If
            If If(format, "").Trim.IndexOf("%h") <> -1 Or If(format, "").Trim.IndexOf("%I") <> -1 Then  'Hour 12 hour time
            End If
            If If(format, "").Trim.IndexOf("%i") <> -1 Then   'Minutes Numeric with Leading 0 - 2 positions 
                format = format.Replace("%i", SQL_LPAD(SQL_GetDatePart(ColName, ColType, DatePart.Minuto), 2, "0") & If(NoFormatSpec, ",", ""))
            End If
            If If(format, "").Trim.IndexOf("%j") <> -1 Then    'Day of year (001..366)
                'nessun datepart corrispondente al momento
            End If
            If If(format, "").Trim.IndexOf("%k") <> -1 Then    'Hour (0..23)
                format = format.Replace("%k", SQL_GetDatePart(ColName, ColType, DatePart.Ora) & If(NoFormatSpec, ",", ""))
            End If
            If If(format, "").Trim.IndexOf("%l") <> -1 Then    'Hour 12 hour time
            End If
            If If(format, "").Trim.IndexOf("%M") <> -1 Then            'Month name in current locale

            End If
            If If(format, "").Trim.IndexOf("%m") <> -1 Then            'Month numerico con lo 0
                format = format.Replace("%m", SQL_LPAD(SQL_GetDatePart(ColName, ColType, DatePart.Mese), 2, "0") & If(NoFormatSpec, ",", ""))
            End If
            If If(format, "").Trim.IndexOf("%p") <> -1 Then            'Ante (A.M) or Post (P.M) marker
            End If
            If If(format, "").Trim.IndexOf("%r") <> -1 Then            '12-hour time (hh:mm:ss AM or PM)
            End If
            If If(format, "").Trim.IndexOf("%S") <> -1 Then            'Seconds (00..59)
                format = format.Replace("%S", SQL_LPAD(SQL_GetDatePart(ColName, ColType, DatePart.Secondo), 2, "0") & If(NoFormatSpec, ",", ""))
            End If
            ' Treated exactly like %S.
            If If(format, "").Trim.IndexOf("%s") <> -1 Then            'Seconds (00..59)
                format = format.Replace("%s", SQL_LPAD(SQL_GetDatePart(ColName, ColType, DatePart.Secondo), 2, "0") & If(NoFormatSpec, ",", ""))
            End If
            If If(format, "").Trim.IndexOf("%T") <> -1 Then            'Time (hh:mm:ss)
            End If
            If If(format, "").Trim.IndexOf("%U") <> -1 Then            'week (00..53), where Sunday is the first day of the week
            End If
            If If(format, "").Trim.IndexOf("%u") <> -1 Then            'week (00..53), where Monday is the first day of the week
            End If
            If If(format, "").Trim.IndexOf("%V") <> -1 Then            'week (01..53), where Sunday is the first day of the week; used with %X
            End If
            If If(format, "").Trim.IndexOf("%v") <> -1 Then            'week (01..53), where Monday is the first day of the week; used with %X
            End If
            If If(format, "").Trim.IndexOf("%W") <> -1 Then            'Weekday name in current locale
            End If
            If If(format, "").Trim.IndexOf("%w") <> -1 Then
                'Day of the week (0=Sunday..6=Saturday; Statements using %w, %U, %u, %V, or %v are evaluated using the value for the system variable default_week_format
                'Mode Meaning
                '0 Sunday is the first day of the week, range 0-53
                '1 Monday is the first day of the week, range 0-53
                '2 Sunday is the first day of the week, range 1-53
                '3 Monday is the first day of the week, range 1-53
                '4 Sunday is the first day of the week, range 0-53
                '5 Monday is the first day of the week, range 0-53
                '6 Sunday is the first day of the week, range 1-53
                '7 Monday is the first day of the week, range 1-53
            End If
            'Year for the week, where Sunday is the first day of the week, numeric, four digits; used with %V
            If If(format, "").Trim.IndexOf("%X") <> -1 Then
            End If
            'Year for the week, where Monday is the first day of the week, numeric, four digits; used with %v
            If If(format, "").Trim.IndexOf("%x") <> -1 Then
            End If
            If If(format, "").Trim.IndexOf("%Y") <> -1 Then  'Year numeric, four digits
                format = format.Replace("%Y", SQL_LPAD(SQL_GetDatePart(ColName, ColType, DatePart.Anno), 4, "0") & If(NoFormatSpec, ",", ""))
            End If
            If If(format, "").Trim.IndexOf("%y") <> -1 Then  'Year numeric, two digits
                ' The padding helper keeps only the rightmost characters, so a width of 2 turns
                ' the year 2017 into '17'.
                format = format.Replace("%y", SQL_LPAD(SQL_GetDatePart(ColName, ColType, DatePart.Anno), 2, "0") & If(NoFormatSpec, ",", ""))
            End If
            ' Removes the comma left after the last part when commas were appended per specifier.
            If NoFormatSpec Then

                If format.StartsWith(",") Then format = format.TrimStart(","c)
                If format.EndsWith(",") Then format = format.TrimEnd(","c)
            End If

            Return "CONCAT(" & format & ")"

        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function
    ''' <summary>
    '''Ritorna la funzione SQL di arrotondamento per differenza tra due date
    ''' </summary>
    ''' <param name="ColNameFrom">Nome della colonna di partenza (limite a sinistra del delta)</param>
    ''' <param name="ColFromType">Tipologia della colonna di partenza (intero, data o sconosciuta/unknown)</param>
    ''' <param name="ColNameTo">Nome della colonna destinazione (limite a destra del delta)</param>
    ''' <param name="ColToType">Tipologia della colonna destinazione (intero, data o sconosciuta/unknown)</param>
    ''' <param name="DiffValue">Costante equivalente all'arrotondamento (secondo, minuto, etc.. arriva a livello di anno)</param>
    ''' <remarks>
    ''' Attenzione, il calcolo non è identico a quello DeltaOra del modulo VB perché qua eseguiamo un diffDay (ovvero facciamo
    ''' la differenza a livello di giorni solamente).
    '''  
    ''' Il calcolo serve (ad esempio) per differenze che portino a filtrare se i giorni di differenza 
    ''' sono maggiori di un certo valore, senza doversi preoccupare se l'ora va ad incidere o meno nel conteggio.
    '''  
    ''' Inoltre, facendo un diffDay e quindi confrontando solamente la DATA e non l'ora risulta vera l'istruzione
    ''' 01/01/2017 2:00 - 01/01/2017 4:00 
    ''' ovvero potrebbe tornare 0
    ''' </remarks>
    Public Function SQL_DateDiff(ByVal ColNameFrom As String, ColFromType As DateColType, ByVal ColNameTo As String, ColToType As DateColType, Optional ByVal DiffValue As DatePart = DatePart.Giorno) As String
        ' DateTime and Integer columns are cast to DATE first, so the time of day is discarded.
        ' 2017-01-01 23:00 to 2017-01-02 01:00 gives 1 DAY, and HOUR or MINUTE differences on
        ' DateTime columns come out as whole multiples of 24 or 1440. Only NotSet columns keep
        ' their time.
        Try
            Dim InsertValue As String = ""
            Dim DateColumnFrom As String = ""
            Dim DateColumnTo As String = ""
            Select Case ColFromType
                Case DateColType.Integer
                    DateColumnFrom = SQL_IntToDate(ColNameFrom)
                Case DateColType.DateTime
                    DateColumnFrom = SQL_DateTimeToDate(ColNameFrom)
                Case DateColType.NotSet
                    DateColumnFrom = ColNameFrom
            End Select

            Select Case ColToType
                Case DateColType.Integer
                    DateColumnTo = SQL_IntToDate(ColNameTo)
                Case DateColType.DateTime
                    DateColumnTo = SQL_DateTimeToDate(ColNameTo)
                Case DateColType.NotSet
                    DateColumnTo = ColNameTo
            End Select


            Dim SqlStrPart As String = ""
            Select Case DiffValue
                Case DatePart.Secondo
                    SqlStrPart = "SECOND"
                Case DatePart.Minuto
                    SqlStrPart = "MINUTE"
                Case DatePart.Ora
                    SqlStrPart = "HOUR"
                Case DatePart.Giorno
                    SqlStrPart = "DAY"
                Case DatePart.Settimana
                    SqlStrPart = "WEEK"
                Case DatePart.Mese
                    SqlStrPart = "MONTH"
                Case DatePart.Trimestre
                    SqlStrPart = "QUARTER"
                Case DatePart.Anno
                    SqlStrPart = "YEAR"
            End Select


            Select Case Login.DBType
                Case DBType.MySQL
                    ' The result is positive when the To column is later than the From column.
                    ' MySQL counts complete units while SQL Server counts boundaries crossed, so
                    ' MONTH from 2017-01-31 to 2017-02-01 gives 0 on MySQL and 1 on SQL Server.
                    InsertValue = "TIMESTAMPDIFF(" & SqlStrPart & ", " & DateColumnFrom & ", " & DateColumnTo & ")"
                Case DBType.SQLServer
                    InsertValue = "DATEDIFF(" & SqlStrPart & ", " & DateColumnFrom & ", " & DateColumnTo & ")"
            End Select

            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Ritorna la funzione SQL di somma dell' intervallo di tempo. Tanto nel caso del DBMS MySQL che in quello SQL Server, è meglio usare INT (potrebbe
    ''' accadere di incorrere negli errori di overflow qualora vi siano valori troppo distanti (ad esempio a livello Long).
    ''' IMPORTANTE IL NOME DELLA COLONNA DEVE ESSERE IN STANDARD SQL
    ''' </summary>
    ''' <param name="ColName">Nome della colonna</param>
    ''' <param name="ColType">Tipologia della colonna</param>
    ''' <param name="AddPart">Intervallo da aggiungere</param>
    ''' <param name="Value">Quanto sommare all'intervallo
    ''' </param>
    Public Function SQL_DateAdd(ByVal ColName As String, ColType As DateColType, AddPart As DatePart, Value As String) As String
        ' DateTime columns are cast to DATE before adding, so the sum starts from midnight.
        ' '2017-03-10 15:30' plus 2 HOUR gives 2017-03-10 02:00. Value is inserted as raw SQL
        ' text, unquoted, so it may be a number or an expression.
        Try
            Dim InsertValue As String = ""
            Dim DateColumn As String = ""
            Dim ValueToAdd As String = ""
            Select Case ColType
                Case DateColType.Integer
                    DateColumn = SQL_IntToDate(ColName)
                Case DateColType.DateTime
                    DateColumn = SQL_DateTimeToDate(ColName)
                    If Login.DBType = DBType.SQLServer AndAlso {DatePart.Secondo, DatePart.Minuto, DatePart.Ora}.Contains(AddPart) Then DateColumn = "CAST(" & DateColumn & " AS DATETIME)"
                Case DateColType.NotSet
                    DateColumn = ColName
            End Select

            Dim SqlStrPart As String = ""
            Select Case AddPart
                Case DatePart.Secondo
                    SqlStrPart = "SECOND"
                Case DatePart.Minuto
                    SqlStrPart = "MINUTE"
                Case DatePart.Ora
                    SqlStrPart = "HOUR"
                Case DatePart.Giorno
                    SqlStrPart = "DAY"
                Case DatePart.Settimana
                    SqlStrPart = "WEEK"
                Case DatePart.Mese
                    SqlStrPart = "MONTH"
                Case DatePart.Trimestre
                    SqlStrPart = "QUARTER"
                Case DatePart.Anno
                    SqlStrPart = "YEAR"
            End Select

            Select Case Login.DBType
                Case DBType.MySQL
                    InsertValue = "DATE_ADD(" & DateColumn & ", INTERVAL " & Value & " " & SqlStrPart & ")"
                Case DBType.SQLServer
                    InsertValue = "DATEADD(" & SqlStrPart & ", " & Value & ", " & DateColumn & ")"
            End Select

            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Informazione sull'anno ISO secondo formula ISO 8601. L'anno ISO8601 differisce dall'anno gregoriano per il fatto che la settimana 1 di ogni anno è quella
    ''' che contiene il 4 GENNAIO o, equivalentemente, il PRIMO GIOVEDI'. I giorni che non fanno parte di questa settimana, ad inizio e fine anno, vengono 
    ''' assegnati all'anno precedente o all'anno successivo
    ''' IMPORTANTE IL NOME DELLA COLONNA DEVE ESSERE IN STANDARD SQL
    ''' </summary>
    ''' <param name="ColName">Nome della colonna</param>
    ''' <param name="ColType">Tipologia della colonna</param>
    ''' <remarks>Il formato pensato sarebbe tornare INTERO (vedi ad esempio ricercacatalogo --> attualmente gestito come STRINGA)</remarks>
    Public Function SQL_ISOYEAR(ByVal ColName As String, ColType As DateColType)
        ' Both branches give the year of the ISO week the date belongs to. 2021-01-01 falls in ISO
        ' week 53 of 2020, so the result is 2020, not 2021.
        Try
            Dim InsertValue As String = ""
            Dim DateColumn As String = ""
            Select Case ColType
                Case DateColType.Integer
                    DateColumn = SQL_IntToDate(ColName)
                Case DateColType.DateTime
                    DateColumn = SQL_DateTimeToDate(ColName)
                Case DateColType.NotSet
                    DateColumn = ColName
            End Select
            Select Case Login.DBType
                Case DBType.MySQL
                    ' YEARWEEK mode 3 returns the ISO year and week as one number, e.g. 202053, so
                    ' the first four characters are the ISO year.
                    InsertValue = "CAST(LEFT(YEARWEEK(" & DateColumn & ",3),4) AS UNSIGNED)"
                Case DBType.SQLServer
                    'https://stackoverflow.com/questions/17629517/isoyear-is-not-a-recognized-built-in-function-name
                    InsertValue = "YEAR(DATEADD(day, 3 - (DATEPART(WEEKDAY, " & DateColumn & ") + @@DATEFIRST +5) % 7, " & DateColumn & "))"
            End Select
            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Ritorna la funzione SQL relativa all ultimo giorno mese
    ''' </summary>
    ''' <param name="ColName">Nome della colonna da convertire in formato data</param>
    Public Function SQL_LastDateOfMonth(ByVal ColName As String) As String
        ' The DBMS returns the last day of the month, including leap years, e.g. 2016-02-10 gives
        ' 2016-02-29.
        Try
            Dim InsertValue As String = ""
            Select Case Login.DBType
                Case DBType.MySQL
                    InsertValue = "LAST_DAY(" & ColName & ")"
                Case DBType.SQLServer
                    InsertValue = "EOMONTH(" & ColName & ")"
            End Select
            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Funzione SQL che ritorna il valore precedente al carattere ricercato. Sostanzialmente prende una stringa ed estrapola 
    ''' tutto ciò che c'è prima del carattere. La ricerca viene svolta in OGNI CASO dal primo carattere disponibile 
    ''' da sinistra a destra
    ''' </summary>
    ''' <param name="ColName">Nome della colonna da convertire in formato testuale</param>
    ''' <param name="CharToSearch">Nome del carattere specifico da ricercare</param>
    Public Function SQL_GetBeforeChar(ByVal ColName As String, CharToSearch As String) As String
        ' 'AB-CD' with '-' gives 'AB'. If the character is first in the string, the result is
        ' empty.
        Try
            Dim InsertValue As String = ""
            Select Case Login.DBType
                Case DBType.MySQL
                    'Return substring of ColName before CharToSearch. If CharToSearch is not found, return the entire string
                    InsertValue = "SUBSTRING_INDEX(" & ColName & ", '" & CharToSearch & "', 1)"
                Case DBType.SQLServer
                    'LeftStr = CharIndex(Char, Str) - 1
                    ' At this point we'll need the position of the first character, starting from left
                    ' LeftStr will contain the string to the left of the character

                    InsertValue = "LEFT(" & ColName & ", CHARINDEX('" & CharToSearch & "', " & ColName & " + '" & CharToSearch & "') - 1)"
            End Select
            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Funzione che ritorna la stringa originaria tagliando eventuali caratteri da entrambi i lati
    ''' </summary>
    ''' <param name="ColName">Nome della colonna da tagliare</param>
    ''' <param name="CharToTrim">Carattere da tagliare</param>
    ''' <remarks></remarks>
    Public Function SQL_Trim(ByVal ColName As String, CharToTrim As String) As String
        ' MySQL removes CharToTrim as a whole substring, while SQL Server treats it as a set of
        ' characters. Trimming "ab" from 'abXba' gives 'Xba' on MySQL and 'X' on SQL Server.
        ' Single characters behave the same on both.
        Try
            Dim InsertValue As String = "TRIM("
            If Login.DBType = DBType.MySQL Then
                InsertValue &= "BOTH "
            End If
            InsertValue &= "'" & CharToTrim & "' FROM " & ColName & ")"

            Return InsertValue
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return ""
        End Try
    End Function
#End Region
End Class
