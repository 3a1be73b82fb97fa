' Reads, inserts and deletes rows of the dt_timbr_recap table for the company in Login.Azienda,
' and wraps the recap calculation. Most operations come in layers: an overload without a
' connection opens its own ODBC connection from Login.DBAziendaString (and, for writes, a
' transaction), calls the overload that takes connection and transaction, then commits or rolls
' back and closes. The innermost overload builds the SQL and does the work, and it never commits,
' so the caller owns the transaction. Dates are compared as yyyyMMdd numbers against DATA. Errors
' are logged with Utility.LogRecord under Login.Utente and turned into Nothing or False instead of
' being thrown.
Imports System.Data.Odbc
Imports TelnoVan
Imports System.DateTime
Imports Ionic.Zip

Partial Public Class FunzioniHR 'CLASSE PER IMPLEMENTARE LA LOGICA BUSINESS E APPLICATIVOLEGATA ALL'HR 

    '****************************************************************************************************
    '****************************************************************************************************
    '**********VARIABILI E PROPERTIES
    '****************************************************************************************************
    '****************************************************************************************************
    '****************************************************************************************************
    '*********  GESTIONE UTENTE
    '****************************************************************************************************

    Public Function RecuperaListaTimbrRecapMese(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                         ByVal Anno As Integer, ByVal Mese As Integer, ByVal Dipendente As String) As ArrayList

        'INPUT:
        '  DBData -> VARIABILE DI CONNESSIONE AL DB DATI
        '  DBDataTran -> VARIABILE DI TRANSAZIONE DEL DB DATI (SE PRESENTE)
        '  Anno, Mese -> ANNO E MESE X CUI EFFETTUARE IL RECUPERO DEI RECAP
        '  Dipendente -> DIPENDENTE X CUI EFFETTUARE IL RECUPERO (SE VUOTO TUTTI)

        'ELABORAZIONE:
        '    SI LEGGE LA TABELLA DT_TIMBR_RECAP PER IL DIPENDENTE E L'ANNO-MESE PASSATI

        'OUTPUT:
        '    RITORNO LA LISTA DEI TIMBR_RECAP DEL DIPENDENTE IN QUESTIONE RIEMPENDO UN ARRAYLIST

        Try

            'RECUPERO IL PRIMO E L'ULTIMO GIORNO DEL MESE DA LEGGERE
            Dim DataInizio As New DateTime(Anno, Mese, 1)
            ' DaysInMonth gives the last day, so February of a leap year ends on day 29 and the
            ' range becomes first-of-month through day 29; an invalid Mese such as 0 or 13 makes
            ' the DateTime constructor throw, which the Catch turns into Nothing.
            Dim DataFine As New DateTime(Anno, Mese, DateTime.DaysInMonth(Anno, Mese))


            ' Rows with a null or empty DITTA match every company, and only rows whose STATO is
            ' null or empty are returned.
            Dim StrSQL As String = "SELECT * FROM dt_timbr_recap" _
                                   & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" _
                                   & " AND (STATO IS NULL OR STATO = '')"
            ' A null or blank Dipendente skips this filter, so the month's rows for every employee
            ' come back; otherwise the trimmed code passes through ValidateString with
            ' MatchPassword before being quoted.
            If If(Dipendente, "").Trim <> "" Then
                StrSQL &= " AND DIPENDENTE = '" & Utility.ValidateString(If(Dipendente, "").Trim, TelnoVan.TelnoVan.MatchType.MatchPassword) & "'"
            End If
            ' DATA is compared as an unquoted number, matching the Integer yyyyMMdd value that
            ' InserisciTimbraturaRecap writes.
            StrSQL &= " AND DATA >= " & DataInizio.ToString("yyyyMMdd")
            StrSQL &= " AND DATA <= " & DataFine.ToString("yyyyMMdd")

            ' A Nothing enumerator is treated as a failure and routed to the Catch, so callers
            ' must tell a Nothing result (error) apart from an empty list (no rows).
            Dim ElencoTimbr_Recap As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, StrSQL, Nothing)
            If (ElencoTimbr_Recap Is Nothing) Then Throw New Exception("er_GetIEnumerator_" & StrSQL)

            ' There is no ORDER BY, so the list keeps whatever row order the database returns.
            Dim ElencoTR As New System.Collections.ArrayList
            While ElencoTimbr_Recap.MoveNext
                ' RiempiStrutturaTimbrRecap receives the enumerator itself, positioned on the
                ' current row, and returns the object stored in the list.
                ElencoTR.Add(RiempiStrutturaTimbrRecap(ElencoTimbr_Recap))
            End While

            Return ElencoTR

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Opens its own connection without a transaction and closes it in Finally; since the inner
    ''' overload logs and swallows its own errors, this Catch only sees connection failures.
    ''' </summary>
    Public Function RecuperaListaDipendentiAnnoMese(ByVal Anno As Integer, ByVal Mese As Integer, ByVal FiltraPerStudioPaghe As Boolean, Optional ByVal AnnoFine As Integer = 0, Optional ByVal MeseFine As Integer = 0) As ArrayList

        'INPUT:
        '  ANNO -> ANNO X CUI EFFETTUARE IL RECUPERO DELLA LISTA RECAP_DIPENDENTE

        'ELABORAZIONE:
        '    SI LEGGE LA TABELLA DT_TIMBR_RECAP PER L'ANNO PASSATO PRENDENDO LA LISTA DEI DIPENDENTI AGLI ATTI

        'OUTPUT:
        '    RITORNO L'ARRAYLIST CONTENENTE LA LISTA DEI DIPENDENTI AGLI ATTI DEL DATABASE RECAP PER L'ANNO PASSATO

        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Elenco As ArrayList = RecuperaListaDipendentiAnnoMese(DBData, Nothing, Anno, Mese, FiltraPerStudioPaghe, AnnoFine, MeseFine)

            DBData.Close()

            Return Elenco

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Finally runs even after Return, so the connection is closed on every path, including
            ' the error path that returns Nothing.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function


    ''' <summary>
    ''' For a caller that already holds an open connection but no transaction; Nothing is passed as
    ''' the transaction, and the caller keeps ownership of the connection.
    ''' </summary>
    Public Function RecuperaListaDipendentiAnnoMese(ByRef DBData As OdbcConnection, ByVal Anno As Integer, ByVal Mese As Integer, ByVal FiltraPerStudioPaghe As Boolean, Optional ByVal AnnoFine As Integer = 0, Optional ByVal MeseFine As Integer = 0) As ArrayList
        Try

            Return RecuperaListaDipendentiAnnoMese(DBData, Nothing, Anno, Mese, FiltraPerStudioPaghe, AnnoFine, MeseFine)

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the distinct DIPENDENTE codes with recap rows in the month Anno/Mese or, when
    ''' AnnoFine and MeseFine are given, from the start of Anno/Mese through the end of
    ''' AnnoFine/MeseFine; FiltraPerStudioPaghe keeps only employees whose an_hr_dipendenti record
    ''' has a non-empty MATRICOLA.
    ''' </summary>
    Public Function RecuperaListaDipendentiAnnoMese(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer, ByVal Mese As Integer, ByVal FiltraPerStudioPaghe As Boolean, Optional ByVal AnnoFine As Integer = 0, Optional ByVal MeseFine As Integer = 0) As ArrayList

        'INPUT:
        '  DBData -> VARIABILE DI ACCESSO AL DB
        '  DBDataTran -> VARIABILE DI TRANSAZIONE DEL DB DATI (SE PRESENTE)
        '  ANNO -> ANNO X CUI EFFETTUARE IL RECUPERO DELLA LISTA RECAP_DIPENDENTE

        'ELABORAZIONE:
        '    SI LEGGE LA TABELLA DT_TIMBR_RECAP PER L'ANNO PASSATO PRENDENDO LA LISTA DEI DIPENDENTI AGLI ATTI

        'OUTPUT:
        '    RITORNO L'ARRAYLIST CONTENENTE LA LISTA DEI DIPENDENTI AGLI ATTI DEL DATABASE RECAP PER L'ANNO PASSATO

        Try

            Dim nomeTabella As String = "dt_timbr_recap"
            Dim Ditta As String = Login.Azienda

            Dim ListaDipendenti As String = ""
            If (FiltraPerStudioPaghe) Then
                ' Gathers the employee codes into one comma-separated string with a trailing
                ' comma, for example "A1,B2,".
                Dim StrSQL_His As String = "SELECT CODICE FROM an_hr_dipendenti " _
                                           & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Ditta & "')" _
                                           & " AND MATRICOLA <> ''"

                Dim cmdDataHis As OdbcCommand
                ' When the connection has a pending transaction, ADO.NET requires the command to
                ' be enlisted in it, so the transaction is attached only when one was passed.
                If DBDataTran Is Nothing Then
                    cmdDataHis = New OdbcCommand(StrSQL_His, DBData)
                Else
                    cmdDataHis = New OdbcCommand(StrSQL_His, DBData, DBDataTran)
                End If
                Dim Sqlreader_His As OdbcDataReader = cmdDataHis.ExecuteReader

                While Sqlreader_His.Read = True
                    ListaDipendenti &= Sqlreader_His.Item("CODICE") & ","
                End While
                ' The reader is closed before the connection is reused for the second query below.
                Sqlreader_His.Close()

            End If

            Dim StrSQL As String = "SELECT DISTINCT(DIPENDENTE) FROM " & nomeTabella _
                                   & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Ditta & "')" _
                                   & " AND (STATO IS NULL OR STATO = '')"

            If FiltraPerStudioPaghe Then
                ' Replace turns "A1,B2," into "A1','B2','", giving IN ('A1','B2',''); if no
                ' employee qualified, the list is empty and the condition becomes IN (''), which
                ' matches only empty codes.
                StrSQL &= " AND DIPENDENTE IN ('" & ListaDipendenti.Replace(",", "','") & "')"
            End If

            ' The range always starts on the first day of Anno/Mese.
            StrSQL &= " AND DATA >= " & New Date(Anno, Mese, 1).ToString("yyyyMMdd")

            ' Both end values must be positive to widen the range; with Mese 11 and MeseFine 2 of
            ' the following year it covers four months through the last day of February, and an
            ' end before the start simply yields an empty list.
            If (AnnoFine > 0) AndAlso (MeseFine > 0) Then
                StrSQL &= " AND DATA <= " & New Date(AnnoFine, MeseFine, DateTime.DaysInMonth(AnnoFine, MeseFine)).ToString("yyyyMMdd")
            Else
                StrSQL &= " AND DATA <= " & New Date(Anno, Mese, DateTime.DaysInMonth(Anno, Mese)).ToString("yyyyMMdd")
            End If

            Dim ElencoDipendenti As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, StrSQL, Nothing)
            If (ElencoDipendenti Is Nothing) Then Throw New Exception("er_GetIEnumerator_" & StrSQL)

            Dim ElencoD As New System.Collections.ArrayList
            While ElencoDipendenti.MoveNext
                ' DISTINCT makes each code appear once; values are added as raw row objects
                ' without conversion, so a NULL DIPENDENTE would come back as DBNull.
                ElencoD.Add(ElencoDipendenti.Current.Item("DIPENDENTE"))
            End While

            Return ElencoD

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection with no transaction, delegates, and always closes the connection in
    ''' Finally.
    ''' </summary>
    Public Function RiempiHashNoteRicalcolo(ByVal DataInizio As DateTime, ByVal DataFine As DateTime, ByVal Dipendente As String) As Hashtable

        Dim DBData As New OdbcConnection()

        Try

            'APRO LA CONNESSIONE CON IL DB DATI
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim AppoN = RiempiHashNoteRicalcolo(DBData, Nothing, DataInizio, DataFine, Dipendente)

            DBData.Close()

            Return AppoN

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' For callers that hold an open connection but no transaction; Nothing is passed as the
    ''' transaction.
    ''' </summary>
    Public Function RiempiHashNoteRicalcolo(ByRef DBData As OdbcConnection, ByVal DataInizio As DateTime, ByVal DataFine As DateTime, ByVal Dipendente As String) As Hashtable

        Try

            Return RiempiHashNoteRicalcolo(DBData, Nothing, DataInizio, DataFine, Dipendente)

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Builds a map from DATA (yyyyMMdd Integer) to the trimmed NOTARICALCOLO for one employee over
    ''' a date range; unlike the monthly list, the employee filter is always applied, so a null or
    ''' blank Dipendente matches only rows with an empty DIPENDENTE.
    ''' </summary>
    Public Function RiempiHashNoteRicalcolo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DataInizio As DateTime, ByVal DataFine As DateTime, ByVal Dipendente As String) As Hashtable

        Try

            'ESEGUO LA QUERY SUL DB DATI PER RECUPERARE LA LISTA DEI TIMBR_RECAP DEL DIPENDENTE PASSATO NEL RANGE PASSATO
            Dim StrSql As String = "SELECT * FROM dt_timbr_recap WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "

            'DIPENDENTE
            StrSql &= " AND DIPENDENTE = '" & Utility.ValidateString(If(Dipendente, "").Trim, TelnoVan.TelnoVan.MatchType.MatchPassword) & "'"

            'DATE
            StrSql &= " AND DATA >= " & DataInizio.ToString("yyyyMMdd") & " AND DATA <= " & DataFine.ToString("yyyyMMdd")

            'ALLIMENTO LA LISTA
            Dim ElencoTimbr_Recap As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, StrSql, Nothing)
            ' A Nothing enumerator is turned into an exception so that the Catch logs it and the
            ' method returns Nothing instead of an empty table.
            If (ElencoTimbr_Recap Is Nothing) Then Throw New Exception("er_GetIEnumerator_" & StrSql)

            Dim appoN As New Hashtable()

            ' Keys are stored as boxed Integer values, so a lookup with a Long or String holding
            ' the same digits will not find them.
            Dim dataCorrente As Integer = 0

            While ElencoTimbr_Recap.MoveNext

                'IMPOSTO L'INDICE PER IL TIMBR_RECAP CORRENTE
                dataCorrente = ElencoTimbr_Recap.Current.Item("DATA")
                ' The first row for each date wins and later rows with the same DATA are ignored;
                ' with no ORDER BY, which row is first depends on the database.
                If Not appoN.ContainsKey(dataCorrente) Then
                    ' Concatenating with an empty string turns a DBNull note into "" before Trim,
                    ' so every value in the table is a String.
                    appoN.Add(dataCorrente, (ElencoTimbr_Recap.Current.Item("NOTARICALCOLO") & "").Trim)
                End If

            End While

            Return appoN

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a connection and a transaction, inserts one recap row through the transactional
    ''' overload, and commits; any failure rolls back and returns False.
    ''' </summary>
    Public Function InserisciTimbraturaRecap(ByVal Dipendente As String, ByVal Data As Integer, ByVal OreTeoriche As Double,
                                             ByVal OreEffettive As Double, ByVal OreSaldo As Double, ByVal ListaGiustif As String,
                                             ByVal Alert As Boolean, ByVal Osservazioni As String, ByVal OreStraord As Double,
                                             ByVal OreAssenza As Double, ByVal OreGiustStraord As Double, ByVal OreGiustAssenza As Double,
                                             OreXAnomalia As Double, ByVal Anno As Integer, ByVal Mese As Integer, ByVal Sett As Integer, ByVal NotaRicalcolo As String) As Boolean

        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try

            'APRO LA CONNESSIONE
            DBArchivio.ConnectionString = Login.DBAziendaString
            DBArchivio.Open()

            'INIZIO LA TRANSAZIONE
            DBArchivioTran = DBArchivio.BeginTransaction

            'PROVO AD INSERIRE LA TIMBR_RECAP
            If Not (InserisciTimbraturaRecap(DBArchivio, DBArchivioTran, Dipendente, Data, OreTeoriche, OreEffettive,
                                             OreSaldo, ListaGiustif, Alert, Osservazioni, OreStraord, OreAssenza,
                                             OreGiustStraord, OreGiustAssenza, OreXAnomalia, Anno, Mese, Sett, NotaRicalcolo)) Then
                ' The inner overload logs and returns False rather than throwing, so this throw is
                ' what routes its failure into the Rollback below.
                Throw New Exception("er_InserisciTimbraturaRecap")
            End If

            'COMMITTO LE MODIFICHE ED USCITO
            DBArchivioTran.Commit()
            DBArchivio.Close()

            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            If Not (DBArchivioTran Is Nothing) Then DBArchivioTran.Rollback()
            Return False
        Finally
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try

    End Function
    ''' <summary>
    ''' Appends exactly one row and does not commit. Lock fields INUSE/USERINUSE/PRGINUSE start at 0
    ''' and empty, PWDATA takes the server's CURRENT_TIMESTAMP, the audit fields come from Login,
    ''' and STATO is empty so the read queries above will see the row.
    ''' </summary>
    Public Function InserisciTimbraturaRecap(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Dipendente As String, ByVal Data As Integer, ByVal OreTeoriche As Double,
                                             ByVal OreEffettive As Double, ByVal OreSaldo As Double, ByVal ListaGiustif As String,
                                             ByVal Alert As Boolean, ByVal Osservazioni As String, ByVal OreStraord As Double,
                                             ByVal OreAssenza As Double, ByVal OreGiustStraord As Double, ByVal OreGiustAssenza As Double,
                                             OreXAnomalia As Double, ByVal Anno As Integer, ByVal Mese As Integer, ByVal Sett As Integer, ByVal NotaRicalcolo As String) As Boolean

        Try

            'PREPARO L'INSERT
            Dim Strsql As String = "INSERT INTO dt_timbr_recap (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, DIPENDENTE, DATA, ORETEORICHE, OREEFFETTIVE, ORESALDO, LISTAGIUSTIF, ALERT, OSSERVAZIONI, ORESTRAORD, OREASSENZA, OREGIUSTSTRAORD, OREGIUSTASSENZA, OREXANOMALIA, ANNO, MESE, SETT, NOTARICALCOLO) VALUES"
            Strsql &= "(0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            Strsql &= "'" & Utility.ValidateString(If(Dipendente, "").Trim, TelnoVan.TelnoVan.MatchType.MatchPassword) & "',"
            Strsql &= Data & ","
            ' Hours are rounded to 6 decimals away from zero, and any comma is replaced by a dot
            ' so cultures with a decimal comma still give a SQL numeric literal: 7.5 formatted as
            ' "7,5" becomes "7.5", and 1.0000005 becomes 1.000001.
            Strsql &= Math.Round(OreTeoriche, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Strsql &= Math.Round(OreEffettive, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Strsql &= Math.Round(OreSaldo, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Strsql &= "'" & Utility.ValidateString(If(ListaGiustif, "").Trim, TelnoVan.TelnoVan.MatchType.MatchPassword) & "',"
            ' Alert is stored as the integer that Utility.Convert_BooleanToInt returns for it.
            Strsql &= Utility.Convert_BooleanToInt(Alert) & ","
            ' Free-text fields go through ValidateString with MatchExtended, while the code fields
            ' above use MatchPassword.
            Strsql &= "'" & Utility.ValidateString(If(Osservazioni, "").Trim, TelnoVan.TelnoVan.MatchType.MatchExtended) & "',"
            Strsql &= Math.Round(OreStraord, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Strsql &= Math.Round(OreAssenza, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Strsql &= Math.Round(OreGiustStraord, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Strsql &= Math.Round(OreGiustAssenza, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Strsql &= Math.Round(OreXAnomalia, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            ' Anno, Mese and Sett are written as passed and are not derived from Data, so the
            ' caller must keep them consistent with it.
            Strsql &= Anno & "," & Mese & "," & Sett & ","
            Strsql &= "'" & Utility.ValidateString(If(NotaRicalcolo, "").Trim, TelnoVan.TelnoVan.MatchType.MatchExtended) & "'"
            Strsql &= ");"

            'ESEGUO L'INSERT SUL DB DATI
            Dim cmdData As New OdbcCommand(Strsql, DBData, DBDataTran)
            ' Anything other than exactly one affected row counts as failure and makes the method
            ' return False.
            If cmdData.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciTimbraturaRecap")

            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens a connection and a transaction, deletes one row through the transactional overload,
    ''' and commits; on failure it rolls back and returns False.
    ''' </summary>
    Public Function EliminaTimbraturaRecap(ByVal Dipendente As String, ByVal Data As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBTran = DBData.BeginTransaction

            If Not EliminaTimbraturaRecap(DBData, DBTran, Dipendente, Data) Then Throw New Exception("er_EliminaTimbraturaRecap_" & Dipendente & "_" & Data)

            DBTran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Deletes the row for one employee and one date of the current company; unlike the range
    ''' delete, it does not filter on STATO.
    ''' </summary>
    Public Function EliminaTimbraturaRecap(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Dipendente As String, ByVal Data As Integer) As Boolean

        Try

            Dim listaCampi As New System.Collections.Specialized.StringCollection From {
                "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')",
                "DIPENDENTE = '" & Utility.ValidateString(If(Dipendente, "").Trim, TelnoVan.TelnoVan.MatchType.MatchPassword) & "'",
                "DATA = " & Data}

            ' Utility.DeleteRecord must report exactly one deleted row, so no match or several
            ' matches count as failure and, in the wrapper, cause a rollback.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_timbr_recap", listaCampi, True) <> 1 Then Throw New Exception("er_EliminaTimbraturaRecap_" & Dipendente & "_" & Data)

            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Opens a connection and a transaction, deletes the range through the transactional overload,
    ''' and commits; on failure it rolls back and returns False.
    ''' </summary>
    Public Function EliminaListaTimbratureRecap(ByVal DataInizio As DateTime, ByVal DataFine As DateTime, Optional Dipendente As String = "") As Boolean

        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBTran = DBData.BeginTransaction

            If Not EliminaListaTimbratureRecap(DBData, DBTran, DataInizio, DataFine, Dipendente) Then Throw New Exception("er_EliminaListaTimbratureRecap_" & DataInizio & "_" & DataFine & "_" & Dipendente)

            DBTran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function
    ''' <summary>
    ''' Deletes every recap row of the current company with an empty STATO between the two dates
    ''' inclusive; a blank Dipendente removes the rows of all employees in the range.
    ''' </summary>
    Public Function EliminaListaTimbratureRecap(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                ByVal DataInizio As DateTime, ByVal DataFine As DateTime, Optional Dipendente As String = "") As Boolean

        Try

            ' The first entry holds both the company condition and the STATO condition in a single
            ' string.
            Dim listaCampi As New System.Collections.Specialized.StringCollection From {
                "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"}
            If If(Dipendente, "").Trim <> "" Then
                listaCampi.Add("DIPENDENTE = '" & Utility.ValidateString(If(Dipendente, "").Trim, TelnoVan.TelnoVan.MatchType.MatchPassword) & "'")
            End If
            listaCampi.Add("DATA >= " & DataInizio.ToString("yyyyMMdd"))
            listaCampi.Add("DATA <= " & DataFine.ToString("yyyyMMdd"))

            ' Any non-negative count, including zero, counts as success, so an empty range is not
            ' an error; only a negative result fails.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_timbr_recap", listaCampi, True) < 0 Then Throw New Exception("er_EliminaListaTimbratureRecap_" & DataInizio & "_" & DataFine & "_" & Dipendente)

            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens two connections to the same company database and begins the transaction only on the
    ''' reading connection, so the Commit and Rollback here cover only work done through that
    ''' connection. PARAMETRO_MIN and HashNoteRicalcolo are passed through unchanged.
    ''' </summary>
    Public Function CalcolaRecap(ByVal DataInizio As DateTime, ByVal DataFine As DateTime, ByVal PARAMETRO_MIN As Integer, ByVal Dipendente As String, ByVal HashNoteRicalcolo As Hashtable) As Boolean

        Dim dbAziendaLettura As New OdbcConnection
        Dim dbAziendaScrittura As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try

            dbAziendaLettura.ConnectionString = Login.DBAziendaString
            dbAziendaLettura.Open()

            dbAziendaScrittura.ConnectionString = Login.DBAziendaString
            dbAziendaScrittura.Open()

            DBTran = dbAziendaLettura.BeginTransaction

            ' A False result is turned into an exception, with both dates in yyyyMMdd form, so
            ' that it reaches the Rollback.
            If Not CalcolaRecap(dbAziendaLettura, DBTran, dbAziendaScrittura, DataInizio, DataFine, PARAMETRO_MIN, Dipendente, HashNoteRicalcolo) Then Throw New Exception("er_CalcolaRecap_" & DataInizio.ToString("yyyyMMdd") & "_" & DataFine.ToString("yyyyMMdd") & "_" & Dipendente)

            DBTran.Commit()

            dbAziendaLettura.Close()
            dbAziendaScrittura.Close()

            Return True

        Catch ex As Exception
            Call Utility.LogRecord(ex, Login.Utente)
            If Not (DBTran Is Nothing) Then DBTran.Rollback()
            Return False
        Finally
            ' Both connections are closed on every path, whatever their state when the transaction
            ' ended.
            If dbAziendaLettura.State <> ConnectionState.Closed Then dbAziendaLettura.Close()
            If dbAziendaScrittura.State <> ConnectionState.Closed Then dbAziendaScrittura.Close()
        End Try

    End Function


End Class
