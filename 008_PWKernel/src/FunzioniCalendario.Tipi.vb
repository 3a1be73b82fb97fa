' Reads production-calendar data over ODBC: single days from dt_calendar_prz, the date of a
' working day by its progressive number, and the pauses that overlap a date range. It also
' declares record structures for calendar parameters and events. Every query matches rows of the
' current company or rows with an empty DITTA. The day lookup has three overloads: one opens and
' closes its own connection, and the others pass a caller's connection and optional transaction
' down to the full version. Errors are logged and become an empty structure, 0 or the list built
' so far, never an exception, and LeggiOra turns the time columns into TimeSpan values.
Partial Public Class FunzioniCalendario

    ''' <summary>One row of dt_calendar_para: working hours per weekday for a year and plant.</summary>
    Public Structure ParametriCalendario
        Public Chiave As Integer
        Public Anno As Integer
        Public Impianto As String
        Public OreLavorativeLun As Integer
        Public oraInizioLun As TimeSpan
        Public oraFineLun As TimeSpan
        Public OreLavorativeMar As Integer
        Public oraInizioMar As TimeSpan
        Public oraFineMar As TimeSpan
        Public OreLavorativeMer As Integer
        Public oraInizioMer As TimeSpan
        Public oraFineMer As TimeSpan
        Public OreLavorativeGio As Integer
        Public oraInizioGio As TimeSpan
        Public oraFineGio As TimeSpan
        Public OreLavorativeVen As Integer
        Public oraInizioVen As TimeSpan
        Public oraFineVen As TimeSpan
        Public OreLavorativeSab As Integer
        Public oraInizioSab As TimeSpan
        Public oraFineSab As TimeSpan
        Public OreLavorativeDom As Integer
        Public oraInizioDom As TimeSpan
        Public oraFineDom As TimeSpan
    End Structure

    ''' <summary>One row of dt_calendar_even.</summary>
    Public Structure EventoCalendario
        Public Chiave As Integer
        Public DataOraInizio As DateTime
        Public DataOraFine As DateTime
        Public NumeroGiorni As Integer
        Public Ogetto As String
        Public Luogo As String
        Public Note As String
        Public TipoCalend As Integer
        Public userCreate As String
        Public dataCreate As DateTime
        Public userLink As String
        Public entiLink As String
        Public SendMailNotifica As FunzioniPegasoWeb.SendMail
    End Structure

    ''' <summary>One row of dt_calendar_prz (TIPOGIORNO L, F, V). Chiave 0 means no row.</summary>
    Public Structure GiornoCalendarioProduzione
        Public Chiave As Integer
        ''' <summary>
        ''' Holds DATA as an integer, the same form recuperaDataGiornoLavDaProgressivo returns and
        ''' that is passed in as the lookup key.
        ''' </summary>
        Public Data As Integer
        Public Impianto As String
        ''' <summary>
        ''' Set from the TIPOGIORNO letter. Any value other than F or V, blank or NULL included,
        ''' becomes Lavorativo.
        ''' </summary>
        Public TipoGiorno As TipoGiornoCalendario
        Public OreLavorative As Integer
        Public Progressivo As Integer
        Public OraInizio As TimeSpan
        Public OraFine As TimeSpan
    End Structure

    ''' <summary>
    ''' A failure to open the connection is logged and gives an empty structure with Chiave 0. The
    ''' Finally block closes the connection on every path.
    ''' </summary>
    Public Function RecuperaGiornoCalendarioProduzioneDaData(ByVal Data As Integer, ByVal Impianto As String) As GiornoCalendarioProduzione
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Return RecuperaGiornoCalendarioProduzioneDaData(DBdata, Nothing, Data, Impianto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New GiornoCalendarioProduzione
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaGiornoCalendarioProduzioneDaData(ByRef DBdata As Odbc.OdbcConnection, ByVal Data As Integer, ByVal Impianto As String) As GiornoCalendarioProduzione
        Return RecuperaGiornoCalendarioProduzioneDaData(DBdata, Nothing, Data, Impianto)
    End Function

    ''' <summary>Reads the day of the given plant (empty: the general calendar); an empty structure when missing or on error.</summary>
    Public Function RecuperaGiornoCalendarioProduzioneDaData(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Data As Integer, ByVal Impianto As String) As GiornoCalendarioProduzione
        Dim Giorno As New GiornoCalendarioProduzione
        Try
            ' IMPIANTO must match exactly, so an empty plant reads only the general calendar, and
            ' a plant with no row gets no fallback to it. When a company row and a shared row both
            ' exist, ORDER BY CHIAVE with Rows(0) makes the lower key win.
            Dim Cmd As New Odbc.OdbcCommand("SELECT * FROM dt_calendar_prz WHERE (DITTA='' OR DITTA=?) AND DATA=? AND IMPIANTO=? ORDER BY CHIAVE", DBdata, DBdataTran)
            ' ODBC parameters are positional, so the three values must be added in the order of
            ' the ? markers.
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("@DATA", Data)
            Cmd.Parameters.AddWithValue("@IMPIANTO", Impianto & "")
            Dim Tab As New DataTable
            Call New Odbc.OdbcDataAdapter(Cmd).Fill(Tab)
            ' A missing day gives Chiave 0, which EsisteGiornoCalendarioProduzione treats as no
            ' row.
            If Tab.Rows.Count = 0 Then Return Giorno
            Dim R As DataRow = Tab.Rows(0)
            Giorno.Chiave = R("CHIAVE")
            Giorno.Data = R("DATA")
            Giorno.Impianto = R("IMPIANTO") & ""
            Select Case (R("TIPOGIORNO") & "").Trim.ToUpper
                Case "F" : Giorno.TipoGiorno = TipoGiornoCalendario.Ferie
                Case "V" : Giorno.TipoGiorno = TipoGiornoCalendario.Festa
                Case Else : Giorno.TipoGiorno = TipoGiornoCalendario.Lavorativo
            End Select
            ' A NULL hour count or progressive number reads as 0.
            Giorno.OreLavorative = If(IsDBNull(R("ORELAVORATIVE")), 0, R("ORELAVORATIVE"))
            Giorno.Progressivo = If(IsDBNull(R("PROGRESSIVO")), 0, R("PROGRESSIVO"))
            Giorno.OraInizio = LeggiOra(R("ORAINIZIO"))
            Giorno.OraFine = LeggiOra(R("ORAFINE"))
            Return Giorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers cannot tell a query error from a missing day, because both return Chiave 0.
            Return New GiornoCalendarioProduzione
        End Try
    End Function

    ''' <summary>
    ''' A DateTime keeps only its time of day, so a value holding 08:30 gives 08:30:00. Any other
    ''' value is parsed as text, and text that does not parse throws, which the callers' Try blocks
    ''' catch.
    ''' </summary>
    Private Shared Function LeggiOra(ByVal Valore As Object) As TimeSpan
        If Valore Is Nothing OrElse IsDBNull(Valore) Then Return TimeSpan.Zero
        If TypeOf Valore Is TimeSpan Then Return Valore
        If TypeOf Valore Is DateTime Then Return CDate(Valore).TimeOfDay
        Return TimeSpan.Parse(Valore.ToString)
    End Function

    Public Function EsisteGiornoCalendarioProduzione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Data As Integer, ByVal Impianto As String) As Boolean
        ' Both a missing row and an error return False.
        Return RecuperaGiornoCalendarioProduzioneDaData(DBdata, DBdataTran, Data, Impianto).Chiave > 0
    End Function

    ''' <summary>Date (yyyyMMdd) of the working day with the given progressive number in the plant's calendar (empty: general); 0 when missing.</summary>
    Public Function recuperaDataGiornoLavDaProgressivo(ByRef DBdata As Odbc.OdbcConnection, ByVal Progressivo As Integer, ByVal Impianto As String) As Integer
        Try
            ' MIN(DATA) returns the earliest date when several working days share a progressive
            ' number. F and V days are excluded, and under SQL rules a NULL TIPOGIORNO fails NOT
            ' IN and is excluded too.
            Dim Cmd As New Odbc.OdbcCommand("SELECT MIN(DATA) FROM dt_calendar_prz WHERE (DITTA='' OR DITTA=?) AND IMPIANTO=? AND PROGRESSIVO=? AND TIPOGIORNO NOT IN ('F','V')", DBdata)
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("@IMPIANTO", Impianto & "")
            Cmd.Parameters.AddWithValue("@PROGRESSIVO", Progressivo)
            Dim Valore As Object = Cmd.ExecuteScalar()
            ' With no matching rows MIN returns NULL, so the method returns 0.
            Return If(Valore Is Nothing OrElse IsDBNull(Valore), 0, CInt(Valore))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>Pauses (dt_calendar_pause) of the plant, and the general ones, valid on some day between DataDa and DataA (yyyyMMdd; 0 validity end = open).</summary>
    Public Function RecuperaPauseRangeGiorni(ByRef DBdata As Odbc.OdbcConnection, ByVal Impianto As String, ByVal DataDa As Date, ByVal DataA As Date) As List(Of Pausa)
        Dim Lista As New List(Of Pausa)
        Try
            ' A pause matches when its validity overlaps the range: it starts on or before DataA
            ' and ends on or after DataDa. For example, a pause valid from day 10 to day 12
            ' matches a range from day 12 to day 20. Plant pauses and general pauses (empty
            ' IMPIANTO) both match.
            Dim Cmd As New Odbc.OdbcCommand("SELECT * FROM dt_calendar_pause WHERE (DITTA='' OR DITTA=?) AND (IMPIANTO='' OR IMPIANTO=?) AND VALIDITADA<=? AND (VALIDITAA=0 OR VALIDITAA>=?) ORDER BY ORAINIZIO", DBdata)
            ' The values follow the marker order, so DataA is bound before DataDa, the reverse of
            ' the parameter list.
            For Each V As Object In New Object() {Login.Azienda & "", Impianto & "", CInt(DataA.ToString("yyyyMMdd")), CInt(DataDa.ToString("yyyyMMdd"))} : Cmd.Parameters.AddWithValue("@P", V) : Next
            Dim Tab As New DataTable
            Call New Odbc.OdbcDataAdapter(Cmd).Fill(Tab)
            For Each R As DataRow In Tab.Rows
                ' Val on "" gives 0, so a NULL VALIDITAA reads as the open end that the query also
                ' accepts.
                Lista.Add(New Pausa With {.Chiave = R("CHIAVE"), .Impianto = R("IMPIANTO") & "", .ValiditaDa = CInt(Val(R("VALIDITADA") & "")), .ValiditaA = CInt(Val(R("VALIDITAA") & "")),
                                          .Descrizione = R("DESCRIZIONE") & "", .OraInizio = LeggiOra(R("ORAINIZIO")), .OraFine = LeggiOra(R("ORAFINE"))})
            Next
        Catch ex As Exception
            ' After a failure the list holds only the pauses added before it.
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return Lista
    End Function

End Class
