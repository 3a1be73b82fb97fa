Imports System.Math
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR




#Region "Regole di Arrotondamento Timbrature"

    ''' <summary>
    ''' Calcola e rstituisce un nuovo orario a partire da un orario passato ed un orario di controllo (turno)
    '''  applicando la regola data e calcolando l'eventuale tolleranza
    '''  </summary>
    ''' <param name="ObjReg">Regola di arrotondamento da applicare</param>
    ''' <param name="DataTimbr">Data e ora da controllare se hanno diritto a beneficiare della regola di arrotondamento</param>
    ''' <param name="DataTurno">Data e ora del Turno a cui fare riferimento</param>
    ''' <param name="TipoToll">Tipo di tolleranza del turno</param>
    ''' <param name="LimToll">Limite di tolleranza del turno</param>
    ''' <param name="NewDataTurno">Data e ora del turno modificato con la regola</param>
    ''' <returns>Data e ora modificata</returns>
    Public Function CalcolaNuovoOrarioConRegola(ByVal ObjReg As RegolaArrotondamento, ByVal DataTimbr As Date, ByVal DataTurno As Date, ByVal TipoToll As TipoTolleranza, ByVal LimToll As Integer, ByRef NewDataTurno As Date) As Date
        ' With no rule (Chiave 0 or less) the punch and shift come back unchanged. NewDataTurno is
        ' ByRef and may already hold a moved value when the function later fails.
        Dim NuovaData As Date
        NuovaData = DataTimbr
        NewDataTurno = DataTurno
        Dim NuovaDataTimbr As Date = DataTimbr

        Try

            If ObjReg.Chiave > 0 Then
                ' With UsaMultiplo set and MinMultiplo 0 nothing runs, and the punch comes back
                ' unchanged. Past this test UsaMultiplo implies MinMultiplo <> 0.
                If Not ObjReg.UsaMultiplo OrElse (ObjReg.UsaMultiplo AndAlso ObjReg.MinMultiplo <> 0) Then
                    Dim minutiArrot As Integer = 0 'Arrotondamento trovato
                    Dim AllDay As Boolean = False 'Arrotondamento illimitato
                    Dim OutRangeInter As Boolean = True 'Timbratura oltre l'intervallo limite ma non 'All day'

                    ' The sign is dropped, so DiffTime does not tell an early punch from a late
                    ' one, and the direction comes only from AntRit. Putting the Double minutes
                    ' into an Integer rounds to the nearest minute, with halves going to even, so
                    ' 7.5 becomes 8 and 6.5 becomes 6.
                    Dim DiffTime As Integer = Abs(DataTimbr.Subtract(DataTurno).TotalMinutes)
                    ' MinArrot takes precedence, and Limite is looked at only when MinArrot is 0.
                    ' With both at 0, minutiArrot stays 0 and the check below throws, so the
                    ' function returns Nothing.
                    If ObjReg.MinArrot <> 0 Then ' controllo se al minimo devo arrotondare ad uno specifico timbrato o no
                        ' Below MinArrot the step for the final rounding is MinArrot itself.
                        ' NuovaDataTimbr stays equal to the punch, so with TipoOraBase Timbratura
                        ' the punch comes back unchanged.
                        If DiffTime < ObjReg.MinArrot Then
                            minutiArrot = ObjReg.MinArrot
                        ElseIf DiffTime = ObjReg.MinArrot Then
                            OutRangeInter = False 'L'ora va comunque arrotondata al multiplo, non svolgo neanche il resto della procedura
                        Else
                            ' After the guard above, this test amounts to Not UsaMultiplo.
                            If Not ObjReg.UsaMultiplo OrElse ObjReg.MinMultiplo = 0 Then
                                OutRangeInter = False 'L'ora va comunque arrotondata al MinArrotondamento, non svolgo neanche il resto della procedura
                                ' The shift follows AntRit, not whether the punch was early or
                                ' late. With shift 8:00 and MinArrot 15, a punch at 7:40 gives
                                ' DiffTime 20, and Anticipo adds 5 to return 7:45. A punch at 8:20
                                ' under Ritardo subtracts 5 and returns 8:15. Any other AntRit
                                ' returns the punch unchanged.
                                If ObjReg.AntRit = TipoArrotondamento.Anticipo Then
                                    NuovaData = DataTimbr.AddMinutes(DiffTime - ObjReg.MinArrot)
                                ElseIf ObjReg.AntRit = TipoArrotondamento.Ritardo Then
                                    NuovaData = DataTimbr.AddMinutes(ObjReg.MinArrot - DiffTime)
                                End If
                            Else
                                ' The punch is pre-rounded to MinMultiplo and the shift reference
                                ' is moved by MinArrot, and both feed the tolerance step below. If
                                ' AntRit is neither Anticipo nor Ritardo, the rounding is Near and
                                ' the shift reference stays at DataTurno.
                                minutiArrot = ObjReg.MinMultiplo

                                Dim DirArrot As TelnoVan.TelnoVan.DateRoundDir = TelnoVan.TelnoVan.DateRoundDir.Near
                                If ObjReg.AntRit = TipoArrotondamento.Anticipo Then
                                    DirArrot = TelnoVan.TelnoVan.DateRoundDir.Bef
                                ElseIf ObjReg.AntRit = TipoArrotondamento.Ritardo Then
                                    DirArrot = TelnoVan.TelnoVan.DateRoundDir.Aft
                                End If
                                NuovaDataTimbr = Utility.RoundDateTime(NuovaDataTimbr, minutiArrot, DirArrot, Nothing)

                                If ObjReg.AntRit = TipoArrotondamento.Anticipo Then
                                    NewDataTurno = DataTurno.AddMinutes(-1 * ObjReg.MinArrot)
                                ElseIf ObjReg.AntRit = TipoArrotondamento.Ritardo Then
                                    NewDataTurno = DataTurno.AddMinutes(ObjReg.MinArrot)
                                End If
                            End If
                        End If
                    ElseIf ObjReg.Limite > 0 Then 'controllo se rientro nel limite della regola
                        ' Beyond Limite the punch is rounded to the nearest MinMultiplo and the
                        ' shift reference is moved by Limite in the AntRit direction.
                        If DiffTime > ObjReg.Limite Then 'OutRange
                            minutiArrot = ObjReg.MinMultiplo

                            NuovaDataTimbr = Utility.RoundDateTime(NuovaDataTimbr, minutiArrot, TelnoVan.TelnoVan.DateRoundDir.Near, Nothing)

                            If ObjReg.AntRit = TipoArrotondamento.Anticipo Then
                                NewDataTurno = DataTurno.AddMinutes(-1 * ObjReg.Limite)
                            ElseIf ObjReg.AntRit = TipoArrotondamento.Ritardo Then
                                NewDataTurno = DataTurno.AddMinutes(ObjReg.Limite)
                            End If
                        Else
                            ' Within Limite the result is the shift time itself: with Limite 10,
                            ' shift 8:00 and punch 8:07, it returns 8:00. TipoToll and LimToll are
                            ' not consulted on this path.
                            AllDay = True
                        End If
                    End If

                    ' The exception is caught below, so a rule that yields no rounding step makes
                    ' the function return Nothing (Date.MinValue), not the punch.
                    If minutiArrot = 0 AndAlso AllDay = False AndAlso OutRangeInter Then
                        Throw New Exception("er_MinArrotondamento") 'non devo arrotondare, non controllo niente e ritorno
                    ElseIf AllDay Then
                        NuovaData = DataTurno 'data uguale all'origine se istestazione 'All Day'  e regola soddisfatta
                    ElseIf OutRangeInter Then

                        Dim tipoApprox As DateRoundDir = DateRoundDir.None
                        ' Only the eight Bef/Aft values pick a direction. Any other tolerance type
                        ' leaves None for the rounding call.
                        Select Case TipoToll 'Non guardo a quale tolleranza sono sottoposto, ma la forzo per trovare la data
                            Case TipoTolleranza.InBef, TipoTolleranza.InBefPause, TipoTolleranza.OutBef, TipoTolleranza.OutBefPause
                                tipoApprox = DateRoundDir.Bef
                            Case TipoTolleranza.InAft, TipoTolleranza.InAftPause, TipoTolleranza.OutAft, TipoTolleranza.OutAftPause
                                tipoApprox = DateRoundDir.Aft
                        End Select

                        Select Case ObjReg.TipoOraBase
                            Case TipoOrarioRegola.Turno
                                NuovaData = Utility.RoundDateTime(DataTimbr, minutiArrot, tipoApprox, NewDataTurno)
                                ' A Nothing result from the rounding counts as failure, and the
                                ' function ends up returning Nothing.
                                If NuovaData = Nothing Then
                                    Throw New Exception("er_RoundDateTime_" & DataTimbr & "_" & minutiArrot & "_" & tipoApprox)
                                Else
                                    ' The shift reference is re-rounded when it was never moved,
                                    ' or when the rounded punch lies more than one step away from
                                    ' it. The direction is opposite to AntRit (Anticipo rounds
                                    ' after, Ritardo before), with DataTurno passed as reference.
                                    If NewDataTurno = DataTurno OrElse Abs(NuovaData.Subtract(NewDataTurno).TotalMinutes) > minutiArrot Then 'nuova data trovata distante dal turno originale
                                        Select Case ObjReg.AntRit
                                            Case TipoArrotondamento.Anticipo
                                                tipoApprox = DateRoundDir.Aft
                                            Case TipoArrotondamento.Ritardo
                                                tipoApprox = DateRoundDir.Bef
                                        End Select
                                        NewDataTurno = Utility.RoundDateTime(NewDataTurno, minutiArrot, tipoApprox, DataTurno)
                                        If NewDataTurno = Nothing Then
                                            Throw New Exception("er_RoundDateTime_" & DataTurno & "_" & minutiArrot & "_" & tipoApprox)
                                        End If
                                    End If
                                    ' Tolerance applies only with a type other than
                                    ' NessunaTolleranza and a nonzero LimToll. The result snaps to
                                    ' the shift reference when the original punch is within
                                    ' LimToll minutes of it. With LimToll 5 and reference 8:00, a
                                    ' punch at 8:04 returns 8:00, while 8:06 keeps the rounded
                                    ' value.
                                    If TipoToll <> TipoTolleranza.NessunaTolleranza AndAlso LimToll <> 0 Then
                                        If Abs(NewDataTurno.Subtract(DataTimbr).TotalMinutes) <= LimToll Then NuovaData = NewDataTurno
                                    End If
                                End If

                            Case TipoOrarioRegola.Timbratura
                                NuovaData = NuovaDataTimbr
                                ' In Timbratura mode the shift moves made above are discarded, so
                                ' NewDataTurno reports the original shift on this path.
                                NewDataTurno = DataTurno
                        End Select

                    End If
                End If
            End If
            Return NuovaData

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            ' Every failure is logged and turned into Nothing, so callers must test the result
            ' before using it.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una regola di arrotondamento in timbrature
    ''' </summary>
    ''' <param name="Descrizione">Descrizione della regola di arrotondamento</param>
    ''' <param name="EntrUsc">Tipo di timbratura a cui viene applicata la regola (Ingresso, Uscita, Ingresso e Uscita)</param>
    ''' <param name="AntRit">Tipo di spostamento dell'arrotondamento (Anticipo, Ritardo, Anticipo e Ritardo)</param>
    ''' <param name="Utilizzo">Tipologia di utenti a cui viene applicata la regola (All Day Shifts,
    ''' Not All Day Shifts)</param>
    ''' <param name="Limite">Numero di minuti di scostamento massimo (range temporale) oltre il quale la regola non viene applicata)</param>
    ''' <param name="MinArrot">Numero minimo di minuti di scostamento tra l'ora della timbratura e (rispettivamente all'attributo AntRit)
    ''' 'inizio turno' 'Ritardo' o 'Fine turno' in caso di 'Anticipo'), per realizzare l'arrotondamento delle ore</param>
    ''' <param name="UsaMultiplo">Indica se utilizzare un multiplo del minimo arrotondamento</param>
    ''' <param name="MinMultiplo">Se impostato viene utilizzato come valore di minuti con cui viene arrotondata l'ora della Timbratura al valore più vicino 
    ''' in termini di minuti effettivi rispetto al multiplo di minuti indicato
    ''' es. se arrotondo le 8, arrotondamento di 15 minuti a 7:55 verrà arrotondata a 8:00 - 
    ''' es. se arrotondo le 8, arrotondamento di 15 minuti a 8:05 verrà arrotondata a 8:15</param>
    ''' <param name="CodGiustif">Codice del giustificativo in cui vengono riportati gli eventuali scarti orari rispetto all'orario
    ''' originario della Timbratura (in base a Entrata, Uscita, Entrata e Uscita)</param>
    ''' <param name="ListaDip">Lista degli utenti a cui viene applicata la regola (altrimenti tutti)</param>
    ''' <param name="ListaSquad">Lista degli utenti appartenenti a gruppi di utenti (squadre) a cui viene applicata la regola (altrimenti tutti)</param>
    ''' <param name="Abbuono">Indica se la regola di arrotondamento preveda un abbuono per il 
    ''' dipendente (solo se si tratta di ritardo)</param>
    ''' <returns>True o False</returns>
    Public Function InserisciRegola(ByVal Descrizione As String, ByVal EntrUsc As TipoTimbratura, _
                                ByVal AntRit As TipoArrotondamento, ByVal Utilizzo As TipoUsoRegola, _
                                ByVal Limite As Integer, ByVal MinArrot As Integer, ByVal UsaMultiplo As Boolean, ByVal MinMultiplo As Integer, _
                                ByVal CodGiustif As String, ByVal ListaDip As String, ByVal ListaSquad As String, ByVal GiorniAppl As String, ByVal Abbuono As Boolean, ByVal CodGiustifFe As String, ByVal OrarioBase As TipoOrarioRegola, _
                                ByVal AlertTimbratura As Integer, ByVal Approvazione As RichiediApprovazione) As Boolean

        ' This overload owns its connection and transaction. It commits only when the inner insert
        ' succeeds, rolls back on any failure and closes the connection in Finally. It returns
        ' False instead of throwing.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not InserisciRegola(DBData, DBDataTran, Descrizione, EntrUsc, AntRit, Utilizzo, _
                                   Limite, MinArrot, UsaMultiplo, MinMultiplo, CodGiustif, ListaDip, ListaSquad, GiorniAppl, Abbuono, CodGiustifFe, OrarioBase, _
                                   AlertTimbratura, Approvazione) Then
                Throw New Exception("er_InserisciRegola")
            Else
                DBDataTran.Commit()
                DBData.Close()
                Return True
            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Works inside the caller's transaction and never commits or rolls back, so on False the
    ''' caller must roll back.
    ''' </summary>
    Public Function InserisciRegola(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Descrizione As String, ByVal EntrUsc As TipoTimbratura, ByVal AntRit As TipoArrotondamento, ByVal Utilizzo As TipoUsoRegola, ByVal Limite As Integer, ByVal MinArrot As Integer, ByVal UsaMultiplo As Boolean, ByVal MinMultiplo As Integer, ByVal CodGiustif As String, ByVal ListaDip As String, ByVal ListaSquad As String, ByVal GiorniAppl As String, ByVal Abbuono As Boolean, ByVal CodGiustifFe As String, ByVal OrarioBase As TipoOrarioRegola, ByVal AlertTimbratura As Integer, ByVal Approvazione As RichiediApprovazione) As Boolean

        Try
            Dim SQL As String

            SQL = "INSERT INTO dt_timbr_regarr(" & _
                  "INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DESCRIZIONE," & _
                  " ENTRUSC, ANTRIT, UTILIZZO, LIMITE, MINARROT, USAMULTIPLO, MINMULTIPLO," & _
                  " CODGIUSTIF, LISTADIPENDENTI, LISTASQUADRE, GIORNIAPPL, ABBUONO, CODGIUSTIFFE, TIPOORABASE, MINAVVISOTOLL, APPROVAZIONE)" & _
                  " VALUES"

            ' INUSE is 0, the lock fields are empty and STATO '' marks an active rule. CHIAVE is
            ' one above the highest key in the table, counting cancelled rows since STATO is not
            ' filtered, and 1 on an empty table.
            SQL &= "(0, '', '', CURRENT_TIMESTAMP, ?, ?," & _
                        " ?, ''," & _
                        "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_timbr_regarr AS NEWK),"


            ' Appending "" turns a Nothing argument into an empty string before Trim, so null text
            ' fields are stored as ''.
            SQL &= "'" & Utility.ValidateString((Descrizione & "").Trim(), MatchType.Sql) & "',"

            ' Enums are stored as their integer values, so renumbering TipoTimbratura,
            ' TipoArrotondamento, TipoUsoRegola, TipoOrarioRegola or RichiediApprovazione changes
            ' the meaning of existing rows.
            SQL &= CType(EntrUsc, Integer) & ","
            SQL &= CType(AntRit, Integer) & ","
            SQL &= CType(Utilizzo, Integer) & ","
            SQL &= Limite & ","
            SQL &= MinArrot & ","
            SQL &= Utility.Convert_BooleanToInt(UsaMultiplo) & ","
            SQL &= MinMultiplo & ","

            SQL &= "'" & Utility.ValidateString((CodGiustif & "").Trim(), MatchType.Sql) & "',"
            SQL &= "'" & Utility.ValidateString((ListaDip & "").Trim(), MatchType.Sql) & "',"
            SQL &= "'" & Utility.ValidateString((ListaSquad & "").Trim(), MatchType.Sql) & "',"
            SQL &= "'" & Utility.ValidateString((GiorniAppl & "").Trim(), MatchType.Sql) & "',"
            SQL &= Utility.Convert_BooleanToInt(Abbuono) & ","
            SQL &= "'" & Utility.ValidateString((CodGiustifFe & "").Trim(), MatchType.Sql) & "',"
            SQL &= CType(OrarioBase, Integer) & ","
            ' AlertTimbratura is stored in MINAVVISOTOLL.
            SQL &= AlertTimbratura & ","
            SQL &= CType(Approvazione, Integer)

            SQL &= ")"

            ' ODBC binds ? placeholders by position, not by name, so these calls must stay in the
            ' order PWUTENTE, PWPROGRAMMA, DITTA used in the SQL text.
            Dim Cmd As New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' An insert that reports no rows counts as failure.
            If Cmd.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_InserisciRegola")
            Else
                Return True
            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Modifica una regola di arrotondamento in timbrature
    ''' </summary>
    ''' <param name="Chiave">Chiave della regola che si vuol modificare</param> 
    ''' <param name="Descrizione">Descrizione della regola di arrotondamento</param>
    ''' <param name="EntrUsc">Tipo di timbratura a cui viene applicata la regola (Ingresso, Uscita, Ingresso e Uscita)</param>
    ''' <param name="AntRit">Tipo di spostamento dell'arrotondamento (Anticipo, Ritardo, Anticipo e Ritardo)</param>
    ''' <param name="Utilizzo">Tipologia di utenti a cui viene applicata la regola (All Day Shifts,
    ''' Not All Day Shifts)</param>
    ''' <param name="Limite">Numero di minuti di scostamento massimo (range temporale) oltre il quale la regola non viene applicata)</param>
    ''' <param name="MinArrot">Numero minimo di minuti di scostamento tra l'ora della timbratura e (rispettivamente all'attributo AntRit)
    ''' 'inizio turno' 'Ritardo' o 'Fine turno' in caso di 'Anticipo'), per realizzare l'arrotondamento delle ore</param>
    ''' <param name="UsaMultiplo">Indica se utilizzare un multiplo del minimo arrotondamento</param>
    ''' <param name="MinMultiplo">Se impostato viene utilizzato come valore di minuti con cui viene arrotondata l'ora della Timbratura al valore più vicino 
    ''' in termini di minuti effettivi rispetto al multiplo di minuti indicato
    ''' es. se arrotondo le 8, arrotondamento di 15 minuti a 7:55 verrà arrotondata a 8:00 - 
    ''' es. se arrotondo le 8, arrotondamento di 15 minuti a 8:05 verrà arrotondata a 8:15</param>
    ''' <param name="CodGiustif">Codice del giustificativo in cui vengono riportati gli eventuali scarti orari rispetto all'orario
    ''' originario della Timbratura (in base a Entrata, Uscita, Entrata e Uscita)</param>
    ''' <param name="ListaDip">Lista degli utenti a cui viene applicata la regola (altrimenti tutti)</param>
    ''' <param name="ListaSquad">Lista degli utenti appartenenti a gruppi di utenti (squadre) a cui viene applicata la regola (altrimenti tutti)</param>
    ''' <param name="Abbuono">Indica se la regola di arrotondamento preveda un abbuono per il 
    ''' dipendente (solo se si tratta di ritardo)</param>
    ''' <returns>True o False</returns>
    Public Function ModificaRegola(ByVal Chiave As Integer, ByVal Descrizione As String, ByVal EntrUsc As TipoTimbratura, _
                                ByVal AntRit As TipoArrotondamento, ByVal Utilizzo As TipoUsoRegola, _
                                ByVal Limite As Integer, ByVal MinArrot As Integer, ByVal UsaMultiplo As Boolean, ByVal MinMultiplo As Integer, _
                                ByVal CodGiustif As String, ByVal ListaDip As String, ByVal ListaSquad As String, ByVal GiorniAppl As String, ByVal Abbuono As Boolean, ByVal CodGiustifFe As String, ByVal OrarioBase As TipoOrarioRegola, _
                                   ByVal AlertTimbratura As Integer, ByVal Approvazione As RichiediApprovazione) As Boolean

        ' Same connection and transaction handling as the InserisciRegola wrapper.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not ModificaRegola(DBData, DBDataTran, Chiave, Descrizione, EntrUsc, AntRit, Utilizzo, _
                                  Limite, MinArrot, UsaMultiplo, MinMultiplo, CodGiustif, ListaDip, ListaSquad, GiorniAppl, Abbuono, CodGiustifFe, OrarioBase,
                                   AlertTimbratura, Approvazione) Then
                Throw New Exception("er_ModificaRegola_" & Chiave)
            Else
                DBDataTran.Commit()
                DBData.Close()
                Return True
            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

        Return False

    End Function

    Public Function ModificaRegola(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Descrizione As String, ByVal EntrUsc As TipoTimbratura, ByVal AntRit As TipoArrotondamento, ByVal Utilizzo As TipoUsoRegola, ByVal Limite As Integer, ByVal MinArrot As Integer, ByVal UsaMultiplo As Boolean, ByVal MinMultiplo As Integer, ByVal CodGiustif As String, ByVal ListaDip As String, ByVal ListaSquad As String, ByVal GiorniAppl As String, ByVal Abbuono As Boolean, ByVal CodGiustifFe As String, ByVal OrarioBase As TipoOrarioRegola, ByVal AlertTimbratura As Integer, ByVal Approvazione As RichiediApprovazione) As Boolean

        Try
            Dim SQL As String

            ' Only two placeholders, bound by position: user, then program. DITTA, CHIAVE and
            ' STATO are not touched, so editing a cancelled rule leaves it cancelled.
            SQL = "UPDATE dt_timbr_regarr SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, " & _
                  "PWPROGRAMMA = ?,"

            SQL &= " DESCRIZIONE = '" & Utility.ValidateString((Descrizione & "").Trim(), MatchType.Sql) & "',"
            SQL &= " ENTRUSC = " & CType(EntrUsc, Integer) & ","
            SQL &= " ANTRIT = " & CType(AntRit, Integer) & ","
            SQL &= " UTILIZZO = " & CType(Utilizzo, Integer) & ","
            SQL &= " LIMITE = " & Limite & ","
            SQL &= " MINARROT = " & MinArrot & ","
            SQL &= " USAMULTIPLO = " & Utility.Convert_BooleanToInt(UsaMultiplo) & ","
            SQL &= " MINMULTIPLO = " & MinMultiplo & ","
            SQL &= " CODGIUSTIF = '" & Utility.ValidateString((CodGiustif & "").Trim(), MatchType.Sql) & "',"
            SQL &= " LISTADIPENDENTI = '" & Utility.ValidateString((ListaDip & "").Trim(), MatchType.Sql) & "',"
            SQL &= " LISTASQUADRE = '" & Utility.ValidateString((ListaSquad & "").Trim(), MatchType.Sql) & "',"
            SQL &= " GIORNIAPPL = '" & Utility.ValidateString((GiorniAppl & "").Trim(), MatchType.Sql) & "',"
            SQL &= " ABBUONO = " & Utility.Convert_BooleanToInt(Abbuono) & ","
            SQL &= " CODGIUSTIFFE = '" & Utility.ValidateString((CodGiustifFe & "").Trim(), MatchType.Sql) & "',"
            SQL &= " TIPOORABASE = " & CType(OrarioBase, Integer) & ","
            SQL &= " MINAVVISOTOLL = " & AlertTimbratura & ","
            SQL &= " APPROVAZIONE = " & CType(Approvazione, Integer)

            SQL &= " WHERE CHIAVE = " & Chiave

            Dim Cmd As New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            Cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one row must change. An unknown Chiave returns False and the outer overload
            ' rolls back.
            If Cmd.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_ModificaRegola_" & Chiave)
            Else
                Return True
            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Annulla una regola di arrotondamento in timbrature inserendo nel campo 'stato' il valore 'A'
    ''' </summary>
    ''' <param name="Chiave">Chiave della regola da annullare</param>
    ''' <returns>True o False</returns>
    Public Function AnnullaRegola(ByVal Chiave As Integer) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not AnnullaRegola(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_AnnullaRegola_" & Chiave)
            Else
                DBDataTran.Commit()
                DBData.Close()
                Return True
            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Logical cancel: the row stays and STATO becomes 'A', which RipristinaRegola clears. Exactly
    ''' one row must be flagged.
    ''' </summary>
    Public Function AnnullaRegola(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            'Annullamento logico
            Dim MyWhere As New Specialized.StringCollection
            MyWhere.Add("CHIAVE = " & Chiave)
            If Utility.SetFlag(DBData, DBDataTran, "dt_timbr_regarr", "A", "STATO", MyWhere) <> 1 Then
                Throw New Exception("er_SetFlag_" & Chiave)
            Else
                Return True
            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Ripristina una regola di arrotondamento in timbrature rimuovendo il flag di annullamento dal campo 'stato'
    ''' </summary>
    ''' <param name="Chiave">Chiave della regola da ripristinare</param>
    ''' <returns>True o False</returns>
    Public Function RipristinaRegola(ByVal Chiave As Integer) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not RipristinaRegola(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_RipristinaRegola_" & Chiave)
            Else
                DBDataTran.Commit()
                DBData.Close()
                Return True
            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Sets STATO back to '', the value a newly inserted rule starts with.
    ''' </summary>
    Public Function RipristinaRegola(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            'Ripristino logico
            Dim MyWhere As New Specialized.StringCollection
            MyWhere.Add("CHIAVE = " & Chiave)
            If Utility.SetFlag(DBData, DBDataTran, "dt_timbr_regarr", "", "STATO", MyWhere) <> 1 Then
                Throw New Exception("er_SetFlag_" & Chiave)
            Else
                Return True
            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Elimina una regola di arrotondamento in timbrature
    ''' </summary>
    ''' <param name="Chiave">Chiave della regola da eliminare</param>
    ''' <returns>True o False</returns>
    Public Function EliminaRegola(ByVal Chiave As Integer) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not EliminaRegola(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_EliminaRegola_" & Chiave)
            Else
                DBDataTran.Commit()
                DBData.Close()
                Return True
            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Physical delete of both tables inside the caller's transaction. The rule row must delete
    ''' exactly once before its bands are touched. Zero bands is accepted and only a negative count
    ''' fails. If the band delete fails, the rollback restores the rule as well.
    ''' </summary>
    Public Function EliminaRegola(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            'Cancella dalla Tabella delle Regole di arrotondamento
            Dim MyWhere As New Specialized.StringCollection
            MyWhere.Add("CHIAVE = " & Chiave)
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_timbr_regarr", MyWhere, True) <> 1 Then
                Throw New Exception("er_DeleteRecord_" & Chiave)
            Else
                'Cancella dalla tabella delle fasce
                If Utility.DeleteRecord(DBData, DBDataTran, "dt_timbr_regarr_fasce", New Specialized.StringCollection From {"CHIAVEREGOLA = " & Chiave}, True) < 0 Then
                    Throw New Exception("er_EliminaFasceOrarieRegArr_" & Chiave)
                End If
                Return True
            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try

    End Function

#Region "Regole di Arrotondamento - Utilities"

#Region "Fasce orarie"

    ''' <summary>
    ''' Reads the row at the enumerator's current position, so the caller must have called MoveNext
    ''' first. The time columns may arrive as text or as TimeSpan, and text is parsed by
    ''' TimeSpan.Parse ("08:30" gives 8 h 30 min). Any conversion failure is logged and returns
    ''' Nothing.
    ''' </summary>
    Private Function RiempiStrutturaFasciaOrariaRegArr(ByVal RigheDati As IEnumerator(Of DataRow)) As FasciaOrariaRegArr
        Try
            Dim row As New FasciaOrariaRegArr
            row.Stato = RigheDati.Current.Item("STATO")
            row.Chiave = RigheDati.Current.Item("CHIAVE")
            row.ChiaveRegola = RigheDati.Current.Item("CHIAVEREGOLA")
            row.OraInizio = If(TypeOf RigheDati.Current.Item("ORAINIZIO") Is String, TimeSpan.Parse(RigheDati.Current.Item("ORAINIZIO")), RigheDati.Current.Item("ORAINIZIO"))
            row.OraFine = If(TypeOf RigheDati.Current.Item("ORAFINE") Is String, TimeSpan.Parse(RigheDati.Current.Item("ORAFINE")), RigheDati.Current.Item("ORAFINE"))
            row.CodiceGiustificativo = RigheDati.Current.Item("GIUSTIFICATIVO")
            row.CodiceGiustificativoFe = RigheDati.Current.Item("GIUSTIFICATIVOFE")

            Return row
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read only, so no transaction is opened. A result with Chiave 0 or less counts as not found:
    ''' it is logged and Nothing is returned.
    ''' </summary>
    Public Function RecuperaFasciaOrariaRegArr(ByVal Chiave As Integer) As FasciaOrariaRegArr

        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Queryres = RecuperaFasciaOrariaRegArr(DBData, Nothing, Chiave)
            If Queryres.Chiave <= 0 Then
                Throw New Exception("er_RecuperaFasciaOrariaRegArr_" & Chiave)
            Else
                DBData.Close()
                Return Queryres
            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' For callers already holding an open connection; runs without a transaction.
    ''' </summary>
    Public Function RecuperaFasciaOrariaRegArr(ByRef DBData As Odbc.OdbcConnection, ByVal Chiave As Integer) As FasciaOrariaRegArr

        Try
            Return RecuperaFasciaOrariaRegArr(DBData, Nothing, Chiave)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#End Region

#End Region



End Class
