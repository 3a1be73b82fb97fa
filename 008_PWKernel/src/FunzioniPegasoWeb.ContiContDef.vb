' Stores and looks up default accounting assignments (standard account, cost centre, cost item) in
' table pw_contstd_doc, selected by cycle, row type, local/foreign flag, gift flag,
' payment-discount flag and causal. Each operation has a public wrapper that opens its own
' connection from Login.DBAziendaString and delegates to an overload taking a connection and an
' optional transaction, so callers can chain several steps in one transaction. The create, modify,
' lock, unlock and annul wrappers begin a transaction, commit only when the inner call succeeds
' and roll back otherwise; lookups and the uniqueness check run without one. Exceptions are logged
' with Utility.LogRecord and turned into -1, Nothing or False instead of propagating. Locking
' writes the session ID and the program name 'AnagraficheCoge', which the unlock filter matches on
' PRGINUSE.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniPegasoWeb


    'Function CreaContoContDef
    '
    '  Crea CONTO Standard
    '
#Region "CreaContoContDef"
    ''' <summary>
    ''' Creates a row in its own transaction and returns the new CHIAVE, or -1 on any failure; the
    ''' inner overload does the insert and key readback.
    ''' </summary>
    Public Function CreaContoContDef(ByVal ciclo As FunzioniAnagrafiche.TipoCausale, TipoRiga As TipoRigaCicloAttivo, LocaleEstero As FunzioniAnagrafiche.LocaEst, Omaggio As Boolean, ScontoPagamento As Boolean,
                                              ByVal Causale As String, ByVal ContoStd As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String) As Integer

        Dim DBData As New OdbcConnection
        Dim DbDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DbDataTran = DBData.BeginTransaction()

            Dim ritorno As Integer = CreaContoContDef(DBData, DbDataTran, ciclo, TipoRiga, LocaleEstero, Omaggio, ScontoPagamento, Causale, ContoStd, CentroDiCosto, VoceDiCosto)
            ' A result of 0 or less covers both the inner -1 on error and 0 when no key could be
            ' read back, and either one forces a rollback of the insert.
            If ritorno <= 0 Then
                Throw New Exception("er_CreaContoContDef")
            End If

            DbDataTran.Commit()
            DBData.Close()
            Return ritorno

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is still Nothing if Open or BeginTransaction failed, so a rollback
            ' is attempted only once a transaction exists.
            If Not DbDataTran Is Nothing Then DbDataTran.Rollback()
            Return -1

        Finally
            ' After the success path the connection is already closed; this only closes it when an
            ' exception left it open.
            If Not (DBData.State = ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Runs inside the caller's transaction and never commits. The row is inserted with INUSE 0,
    ''' the session ID in USERINUSE, empty PRGINUSE, PWUTENTE and PWPROGRAMMA, and an empty STATO,
    ''' so the lookups that require an empty or null STATO can see it. Returns the new key, 0 when
    ''' the readback yields nothing, or -1 on error.
    ''' </summary>
    Public Function CreaContoContDef(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Ciclo As FunzioniAnagrafiche.TipoCausale, TipoRiga As TipoRigaCicloAttivo, LocaleEstero As FunzioniAnagrafiche.LocaEst,
                                              Omaggio As Boolean, ScontoPagamento As Boolean, ByVal Causale As String, ByVal ContoStd As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String) As Integer
        Try
            Dim sSQL As String = "INSERT INTO pw_contstd_doc" &
                                 " (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO," &
                                 "CICLO, CONTOSTANDARD, CENTRODICOSTO, VOCEDICOSTO, TIPORIGA, LOCALEESTERO, OMAGGIO, SCONTOPAG, CAUSALE, CHIAVE)" &
                                 " VALUES(0,?,'',CURRENT_TIMESTAMP,'','',"

            ' DITTA comes from Login.Azienda, which the lookups later compare against their DITTA
            ' parameter.
            sSQL += "'" + Utility.ValidateString(Login.Azienda, MatchType.AtLeastOneNoSpace) & "',"           'DITTA
            ' The enum arguments are concatenated as their numeric values and the booleans as the
            ' integers from Convert_BooleanToInt.
            sSQL += "''," &                                                                                         'STATO
                    Ciclo & "," &                                                                                   'CICLO
                    "'" + Utility.ValidateString(ContoStd, MatchType.AtLeastOneNoSpace) & "'," &                    'CONTOSTANDARD
                    "'" + Utility.ValidateString(CentroDiCosto, MatchType.AtLeastOneNoSpace) & "'," &               'CENTRODICOSTO
                    "'" + Utility.ValidateString(VoceDiCosto, MatchType.AtLeastOneNoSpace) & "'," &                 'VOCEDICOSTO
                    TipoRiga & "," &                                                                                 'TIPORIGA
                    LocaleEstero & "," &                                                                             'LOCALEESTERO
                    Utility.Convert_BooleanToInt(Omaggio) & "," &                                                   'OMAGGIO
                    Utility.Convert_BooleanToInt(ScontoPagamento) & "," &                                            'SCONTOPAG
                    "'" + Utility.ValidateString(Causale, MatchType.AtLeastOneNoSpace) & "',"                      'CAUSALE

            ' The key is computed inside the same statement as the highest existing CHIAVE plus
            ' one, or 1 on an empty table; with keys 3 and 7 present the new row gets 8.
            sSQL += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM pw_contstd_doc AS NEWK))"

            Dim myCMD As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' USERINUSE is the only placeholder in the INSERT; a null session ID is stored as an
            ' empty string.
            myCMD.Parameters.AddWithValue("USERINUSE", If(Login.SessionID, ""))
            ' Exactly one inserted row is expected; any other count throws, is logged below and
            ' yields -1.
            If Not myCMD.ExecuteNonQuery = 1 Then
                Throw New Exception("er_CreaContoContDef")
            End If

            Dim newkey As Integer = 0
            ' The key is read back as the highest CHIAVE among rows carrying this session ID, and
            ' because the query shares the transaction it sees the row just inserted.
            sSQL = "SELECT MAX(CHIAVE) FROM pw_contstd_doc WHERE USERINUSE = ?"
            myCMD = New OdbcCommand(sSQL, DBdata, DBdataTran)
            myCMD.Parameters.AddWithValue("USERINUSE", If(Login.SessionID, ""))
            ' Concatenating an empty string turns the scalar into text; an empty result leaves
            ' newkey at 0, which the wrapper treats as failure.
            Dim tmpkey As String = myCMD.ExecuteScalar & ""
            If Not tmpkey = "" Then newkey = Integer.Parse(tmpkey)
            Return newkey

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

#End Region

    'Function RecuperaContiContDef
    '
    '  RECUPERA il conto contabile di default per i parametri indicati
    '
    'Function RecuperaContiContDefDaChiave
    '
    '  RECUPERA il conto contabile di default DA CHIAVE
    '
    '   Inputs:
    '           chiave  :   chiave del conto da cercare

#Region "RecuperaContiContDef"
    ''' <summary>
    ''' Opens a connection without a transaction and returns the best matching default, or Nothing
    ''' when nothing matches or an error occurs.
    ''' </summary>
    Public Function RecuperaContiContDef(cicloAttPass As FunzioniAnagrafiche.TipoCausale, TipoRiga As TipoRigaCicloAttivo, LocaleEstero As FunzioniAnagrafiche.LocaEst,
                                              Omaggio As Boolean, ScontoPagamento As Boolean, ByVal Causale As String) As ContiContDefault
        Dim DBData As OdbcConnection = New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ritorno As ContiContDefault
            ritorno = RecuperaContiContDef(DBData, Nothing, cicloAttPass, TipoRiga, LocaleEstero, Omaggio, ScontoPagamento, Causale)

            DBData.Close()

            Return ritorno

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If Not (DBData.State = ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, so the core overload builds its command without one.
    ''' </summary>
    Public Function RecuperaContiContDef(ByRef DBdata As OdbcConnection, cicloAttPass As FunzioniAnagrafiche.TipoCausale, TipoRiga As TipoRigaCicloAttivo, LocaleEstero As FunzioniAnagrafiche.LocaEst,
                                              Omaggio As Boolean, ScontoPagamento As Boolean, ByVal Causale As String) As ContiContDefault
        Try
            Return RecuperaContiContDef(DBdata, Nothing, cicloAttPass, TipoRiga, LocaleEstero, Omaggio, ScontoPagamento, Causale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core lookup. DITTA, CICLO, LOCALEESTERO and CAUSALE each accept either a wildcard row (null,
    ''' empty or 0) or the requested value, while TIPORIGA, OMAGGIO and SCONTOPAG must match
    ''' exactly. Rows with a non-empty STATO are excluded. Only the first row of the sorted result
    ''' is returned.
    ''' </summary>
    Public Function RecuperaContiContDef(ByRef DBdata As OdbcConnection, ByRef dbDataTran As OdbcTransaction, cicloAttPass As FunzioniAnagrafiche.TipoCausale, TipoRiga As TipoRigaCicloAttivo, LocaleEstero As FunzioniAnagrafiche.LocaEst,
                                              Omaggio As Boolean, ScontoPagamento As Boolean, ByVal Causale As String) As ContiContDefault
        Try
            Dim myStrutturaContiContDefault As ContiContDefault
            myStrutturaContiContDefault = Nothing

            Dim sSQL As String = "SELECT * FROM pw_contstd_doc WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' CICLO null or 0 acts as a wildcard; for cicloAttPass 3 the clause reads (CICLO IS
            ' NULL OR CICLO=0 OR CICLO=3), and for 0 only wildcard rows match.
            sSQL += " AND (CICLO IS NULL OR CICLO=" & 0
            If Not cicloAttPass = 0 Then
                sSQL += " OR CICLO=" & cicloAttPass
            End If
            sSQL += ")"
            ' LOCALEESTERO null or 0 is a wildcard. A non-zero value adds its own match, and any
            ' value other than LocaEst.Locale also accepts rows storing 2.
            sSQL += " AND (LOCALEESTERO IS NULL OR LOCALEESTERO=" & 0
            If Not LocaleEstero = 0 Then
                sSQL += " OR LOCALEESTERO=" & LocaleEstero
                If Not LocaleEstero = FunzioniAnagrafiche.LocaEst.Locale Then
                    sSQL += " OR LOCALEESTERO=" & 2
                End If
            End If
            sSQL += ")"
            sSQL += " AND (CAUSALE IS NULL OR CAUSALE=''"
            ' A null or blank causal leaves only the wildcard rows; the placeholder is added only
            ' when a causal is given, matching the parameter added below.
            If Not (Causale Is Nothing OrElse Causale.Trim = "") Then
                sSQL += " OR CAUSALE=?"
            End If
            sSQL += ")"

            sSQL += " AND TIPORIGA=" & TipoRiga
            sSQL += " AND OMAGGIO=" & Utility.Convert_BooleanToInt(Omaggio)
            sSQL += " AND SCONTOPAG=" & Utility.Convert_BooleanToInt(ScontoPagamento)

            ' Descending order in column priority DITTA, CICLO, LOCALEESTERO, CAUSALE puts rows
            ' with higher, non-empty values ahead of the empty and zero wildcard rows, so the
            ' first row read is the most specific match.
            sSQL += " ORDER BY DITTA DESC, CICLO DESC,LOCALEESTERO DESC, CAUSALE DESC"

            Dim myCMD As OdbcCommand = Nothing
            ' The command joins the caller's transaction only when one is passed in.
            If Not dbDataTran Is Nothing Then

                myCMD = New OdbcCommand(sSQL, DBdata, dbDataTran)
            Else
                myCMD = New OdbcCommand(sSQL, DBdata)
            End If
            ' ODBC placeholders are bound by position, so DITTA must be added before CAUSALE to
            ' follow the order of the ? marks in the SQL.
            myCMD.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            If Not (Causale Is Nothing OrElse Causale.Trim = "") Then
                myCMD.Parameters.AddWithValue("CAUSALE", Causale)
            End If
            Dim Reader As OdbcDataReader = myCMD.ExecuteReader
            Dim tmp As String = ""
            ' The loop exits after the first row, so only the top-ranked match is mapped; with no
            ' rows the result stays Nothing.
            While Reader.Read

                myStrutturaContiContDefault = RiempiStrutturaContiContDefault(Reader)
                Exit While
            End While
            Reader.Close()
            Return myStrutturaContiContDefault

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Fetches one row by key on its own connection without a transaction, returning Nothing when
    ''' it is not found or on error.
    ''' </summary>
    Public Function RecuperaContiContDefDaChiave(ByVal Chiave As Integer) As ContiContDefault
        Dim DBData As OdbcConnection = New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ritorno As ContiContDefault
            ritorno = RecuperaContiContDefDaChiave(DBData, Nothing, Chiave)

            DBData.Close()

            Return ritorno

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If Not (DBData.State = ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction, so the core overload builds its command without one.
    ''' </summary>
    Public Function RecuperaContiContDefDaChiave(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ContiContDefault
        Try
            Return RecuperaContiContDefDaChiave(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the row with the given CHIAVE only if its DITTA is the current company or blank and
    ''' its STATO is null or empty; an annulled key therefore yields Nothing.
    ''' </summary>
    Public Function RecuperaContiContDefDaChiave(ByRef DBdata As OdbcConnection, ByRef dbDataTran As OdbcTransaction, ByVal Chiave As Integer) As ContiContDefault
        Try
            Dim myStrutturaContiContDefault As ContiContDefault
            myStrutturaContiContDefault = Nothing

            Dim sSQL As String = "SELECT * FROM pw_contstd_doc WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            sSQL += " AND CHIAVE=" & Chiave

            Dim myCMD As OdbcCommand = Nothing
            If Not dbDataTran Is Nothing Then

                myCMD = New OdbcCommand(sSQL, DBdata, dbDataTran)
            Else
                myCMD = New OdbcCommand(sSQL, DBdata)
            End If
            myCMD.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))


            Dim Reader As OdbcDataReader = myCMD.ExecuteReader
            Dim tmp As String = ""
            While Reader.Read

                myStrutturaContiContDefault = RiempiStrutturaContiContDefault(Reader)
                Exit While
            End While
            Reader.Close()
            Return myStrutturaContiContDefault

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function
#End Region

    'Function ControllaUnivocoContoContDef
    '
    '  Controlla che non esistano altri conti contabili di default con gli stessi parametri
    '
    '   Inputs:
    '               Chiave :  chiave del record da escludere dal controllo
    '

#Region "ControllaUnivocoContoContDef"

    ''' <summary>
    ''' Returns True when no other row has the same parameters. False means both "duplicate found"
    ''' and "error", so the caller cannot tell the two apart.
    ''' </summary>
    Public Function ControllaUnivocoContoContDef(ByVal cicloAttPass As FunzioniAnagrafiche.TipoCausale, TipoRiga As TipoRigaCicloAttivo, LocaleEstero As FunzioniAnagrafiche.LocaEst, Omaggio As Boolean, ScontoPagamento As Boolean,
                                                 ByVal Causale As String, Optional ByVal Chiave As Integer = 0) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ritorno As Boolean
            ritorno = ControllaUnivocoContoContDef(DBData, Nothing, cicloAttPass, TipoRiga, LocaleEstero, Omaggio, ScontoPagamento, Causale, Chiave)
            DBData.Close()
            Return ritorno

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If Not (DBData.State = ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Passes Nothing as the transaction to the core overload.
    ''' </summary>
    Public Function ControllaUnivocoContoContDef(ByRef DBdata As OdbcConnection, cicloAttPass As FunzioniAnagrafiche.TipoCausale, TipoRiga As TipoRigaCicloAttivo, LocaleEstero As FunzioniAnagrafiche.LocaEst, Omaggio As Boolean, ScontoPagamento As Boolean,
                                                 ByVal Causale As String, Optional ByVal Chiave As Integer = 0) As Boolean
        Try
            Return ControllaUnivocoContoContDef(DBdata, Nothing, cicloAttPass, TipoRiga, LocaleEstero, Omaggio, ScontoPagamento, Causale, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the lookup, every field is compared exactly with no wildcard widening, and STATO is
    ''' not filtered, so annulled rows still count as duplicates. Chiave greater than 0 excludes
    ''' that row: editing key 5 checks all other rows, and the default 0 used on creation checks
    ''' them all.
    ''' </summary>
    Public Function ControllaUnivocoContoContDef(ByRef DBdata As OdbcConnection, ByRef dbDataTran As OdbcTransaction, cicloAttPass As FunzioniAnagrafiche.TipoCausale, TipoRiga As TipoRigaCicloAttivo, LocaleEstero As FunzioniAnagrafiche.LocaEst,
                                                 Omaggio As Boolean, ScontoPagamento As Boolean, ByVal Causale As String, Optional ByVal Chiave As Integer = 0) As Boolean
        Try
            Dim strSQL As String = "SELECT COUNT(*) FROM pw_contstd_doc WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            strSQL += " AND CICLO=" & cicloAttPass
            strSQL += " AND TIPORIGA=" & TipoRiga
            strSQL += " AND LOCALEESTERO=" & LocaleEstero
            strSQL += " AND OMAGGIO=" & Utility.Convert_BooleanToInt(Omaggio)
            strSQL += " AND SCONTOPAG=" & Utility.Convert_BooleanToInt(ScontoPagamento)
            ' A given causal is trimmed before comparison; a null or blank causal matches only
            ' rows whose CAUSALE is null or empty.
            If Not (Causale Is Nothing OrElse Causale.Trim = "") Then
                strSQL += " AND CAUSALE='" & Utility.ValidateString(Causale.Trim, MatchType.AtLeastOneNoSpace) & "'"
            Else
                strSQL += " AND (CAUSALE IS NULL OR CAUSALE='')"
            End If


            If Chiave > 0 Then
                ' The key is compared as a quoted text literal rather than a number.
                strSQL += " AND CHIAVE <> '" & Utility.ValidateString(Chiave.ToString.Trim, MatchType.AtLeastOneNoSpace) & "'"
            End If
            Dim myCHK As OdbcCommand = Nothing
            If Not dbDataTran Is Nothing Then

                myCHK = New OdbcCommand(strSQL, DBdata, dbDataTran)
            Else
                myCHK = New OdbcCommand(strSQL, DBdata)
            End If
            myCHK.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

            ' The COUNT(*) result is compared to 0, so True means no conflicting row exists.
            Return myCHK.ExecuteScalar = 0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

    'Function ModificaContoContDef
    '
    '  Modifica dati di un conto contabile di default
    '
    '   Inputs:
    '         Chiave - chiave del record da modificare

#Region "ModificaContoContDef"
    ''' <summary>
    ''' Updates a row in its own transaction, committing only when the inner update reports success;
    ''' the thrown message carries the key.
    ''' </summary>
    Public Function ModificaContoContDef(ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, TipoRiga As TipoRigaCicloAttivo, LocaleEstero As FunzioniAnagrafiche.LocaEst, Omaggio As Boolean, ScontoPagamento As Boolean,
                                         ByVal Causale As String, ByVal ContoStd As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal Chiave As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaContoContDef(DBData, DBDataTran, Ciclo, TipoRiga, LocaleEstero, Omaggio, ScontoPagamento, Causale, ContoStd, CentroDiCosto, VoceDiCosto, Chiave) Then
                Throw New Exception("er_ModificaContoStd_" & Chiave)
            End If
            DBDataTran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False

        Finally
            If Not (DBData.State = ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every selection field and the account data of the row with CHIAVE and stamps
    ''' PWDATA, PWUTENTE and PWPROGRAMMA; DITTA, STATO and the lock columns are left untouched.
    ''' Exactly one row must change, so a missing key returns False. It does not commit the caller's
    ''' transaction.
    ''' </summary>
    Public Function ModificaContoContDef(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, TipoRiga As TipoRigaCicloAttivo,
                                         LocaleEstero As FunzioniAnagrafiche.LocaEst, Omaggio As Boolean, ScontoPagamento As Boolean, ByVal Causale As String, ByVal ContoStd As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal Chiave As Integer) As Boolean

        Try
            Dim sSQL As String = "UPDATE pw_contstd_doc"

            sSQL += " SET PWDATA= CURRENT_TIMESTAMP,"
            ' The two placeholders are bound by position from the parameters added below, PWUTENTE
            ' first and then PWPROGRAMMA.
            sSQL += " PWUTENTE= ?,"
            sSQL += " PWPROGRAMMA= ?,"
            sSQL += " CICLO=" & Ciclo & ","
            sSQL += " CONTOSTANDARD='" & Utility.ValidateString(ContoStd, MatchType.AtLeastOneNoSpace) & "',"
            sSQL += " CENTRODICOSTO='" & Utility.ValidateString(CentroDiCosto, MatchType.AtLeastOneNoSpace) & "',"
            sSQL += " VOCEDICOSTO='" & Utility.ValidateString(VoceDiCosto, MatchType.AtLeastOneNoSpace) & "',"
            sSQL += " TIPORIGA=" & TipoRiga & ","
            sSQL += " LOCALEESTERO=" & LocaleEstero & ","
            sSQL += " OMAGGIO=" & Utility.Convert_BooleanToInt(Omaggio) & ","
            sSQL += " SCONTOPAG=" & Utility.Convert_BooleanToInt(ScontoPagamento) & ","
            sSQL += " CAUSALE='" & Utility.ValidateString(Causale, MatchType.AtLeastOneNoSpace) & "'"

            ' The row is selected by CHIAVE alone, without a DITTA condition.
            sSQL += " WHERE CHIAVE = " & Chiave

            Dim myCMD As New OdbcCommand(sSQL, DBData, DBDataTran)
            myCMD.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            myCMD.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

            If Not myCMD.ExecuteNonQuery = 1 Then
                Throw New Exception("er_UPDATE pw_contstd_doc")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

    'Function BloccaRecordContoContDef
    '
    '  esegue update su campi inuse di pw_contstd_doc per bloccare record in modifica
    '
    '   Inputs:
    '       ByVal ChiaveConto   :   chiave del record da bloccare

#Region "BloccaRecordContoStd"
    ''' <summary>
    ''' Locks one row for editing in its own transaction and returns False if the lock could not be
    ''' taken.
    ''' </summary>
    Public Function BloccaRecordContoContDef(ByVal ChiaveConto As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not BloccaRecordContoContDef(DBData, DBDataTran, ChiaveConto) Then
                Throw New Exception("er_BloccaRecordContoContDef_" & ChiaveConto)
            End If

            DBDataTran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If

            Return False

        Finally
            If Not (DBData.State = ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Builds the condition CHIAVE=n and asks Utility.IsDBRecordLock whether the row is already
    ''' locked. Only when it is not does it call DBRecordLock with the session ID and the program
    ''' name 'AnagraficheCoge'. When a lock is already reported, the method returns True without
    ''' calling DBRecordLock.
    ''' </summary>
    Public Function BloccaRecordContoContDef(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveConto As Integer) As Boolean
        Try
            Dim sStrings As New System.Collections.Specialized.StringCollection
            sStrings.Add("CHIAVE=" & ChiaveConto)
            If Not Utility.IsDBRecordLock(DBdata, DBdataTran, sStrings, "pw_contstd_doc", True).isLock Then
                ' The program name passed here is the value the unlock method filters on in
                ' PRGINUSE.
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "pw_contstd_doc", sStrings, True, Login.SessionID, "AnagraficheCoge", True) Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region


    'Function SbloccaRecordContoContDef
    '
    '  esegue update su campi inuse di pw_contstd_doc per sbloccare record in modifica
    '
    '   Inputs:
    '       SbloccaInteroLogin  :   sblocca tutti i record del login
    '       SessionID           :   sessione di cui sbloccare i record

#Region "SbloccaRecordtContoContDef"
    ''' <summary>
    ''' The default SessionID is the literal "SessionID", which the inner overload treats as the
    ''' current session.
    ''' </summary>
    Public Function SbloccaRecordContoContDef(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBdataTran = DBData.BeginTransaction

            If Not SbloccaRecordContoContDef(DBData, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordContoContDef")
            End If

            DBdataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Return False

        Finally
            If Not (DBData.State = ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds the unlock conditions. With SbloccaInteroLogin set it matches every USERINUSE that
    ''' begins with Login.IDLogin, so all sessions of the login. Otherwise it matches one exact
    ''' session ID, which is the current Login.SessionID when the literal default is passed.
    ''' PRGINUSE='AnagraficheCoge' restricts the change to rows locked by this code.
    ''' </summary>
    Public Function SbloccaRecordContoContDef(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim sStrings As New System.Collections.Specialized.StringCollection

            If SbloccaInteroLogin Then
                sStrings.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    sStrings.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    sStrings.Add("USERINUSE='" & SessionID & "'")

                End If

            End If
            sStrings.Add("PRGINUSE='AnagraficheCoge'")

            ' DBRecordLock is called with False here, where the lock method passes True.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "pw_contstd_doc", sStrings, False, "SessionID", "AnagraficheCoGe", True) Then
                Throw New Exception("er_BloccaRecord")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

    'Function AnnullaContoStd
    '
    '    Annulla un conto contabile di default
    '
    '   Inputs:
    '       ChiaveConto, chiave del conto da annullare
#Region "AnnullaContoStd"
    ''' <summary>
    ''' Annuls a row in its own transaction, committing only when exactly one row was flagged.
    ''' </summary>
    Public Function AnnullaContoStd(ByVal ChiaveConto As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not AnnullaContoStd(DBData, DBDataTran, ChiaveConto) Then
                Throw New Exception("er_AnnullaContoStd")
            End If

            DBDataTran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If

            Return False

        Finally
            If Not (DBData.State = ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Soft delete: asks Utility.SetFlag to put 'A' in STATO for the given CHIAVE and requires a
    ''' result of 1. Once STATO is non-empty, both lookups skip the row, but the uniqueness check
    ''' still counts it.
    ''' </summary>
    Public Function AnnullaContoStd(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveConto As Integer) As Boolean
        Try
            Dim sStrings As New System.Collections.Specialized.StringCollection
            sStrings.Add("CHIAVE =" & ChiaveConto)
            If Not Utility.SetFlag(DBData, DBDataTran, "pw_contstd_doc", "A", "STATO", sStrings) = 1 Then
                Throw New Exception("er_AnnullaContoStd_" & ChiaveConto)
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function
#End Region


End Class
