' Manages work teams (squadre) in the HR data. It lists the active teams for the current company
' and the employees assigned to a team, and it inserts, updates, cancels, restores and deletes
' team records together with their linked surcharge lists. It also reads surcharge rows. Most
' operations come as overload sets: one version opens its own connection from
' Login.DBAziendaString (and its own transaction for writes), an optional one takes only a
' connection, and a worker takes a connection plus transaction and builds and runs the SQL.
' Workers never commit; they report failure by return value, and the owning wrappers turn that
' into an exception so the rollback and close paths run. Failures are logged through
' Utility.LogRecord and come back as Nothing, False, stResult.Errore or an empty
' MaggiorazioneSquadra, depending on the return type.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter
Imports System.Linq
Imports OfficeOpenXml

Partial Public Class FunzioniHR


    ''' <summary>
    ''' Returns the active teams visible to the current company. These are rows whose DITTA is
    ''' empty, null or equal to Login.Azienda, and whose STATO is empty or null, so teams cancelled
    ''' by AnnullaSquadra (STATO 'A') are left out. The caller supplies the connection and
    ''' transaction, and DBDataTran may be Nothing. Each row is converted by RiempiStrutturaSquadra.
    ''' </summary>
    Public Function RecuperaListaSquadre(ByRef DBData As OdbcConnection, _
                                         ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try
            Dim LInestr As String
            Dim ListaRighe As Generic.IEnumerator(Of DataRow)
            Dim ListaDipendenti As ArrayList

            LInestr = "SELECT * FROM an_hr_squadre" & _
                      " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" & _
                      " AND (STATO IS NULL OR STATO = '')"
            ListaRighe = Utility.GetIEnumerator(DBData, DBDataTran, LInestr)
            ' A Nothing enumerator is treated as a query failure, and the SQL text goes into the
            ' exception message for the log. The caller then gets Nothing, never a partial list,
            ' while an empty table gives an empty ArrayList.
            If ListaRighe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & LInestr)

            ListaDipendenti = New ArrayList
            Do While ListaRighe.MoveNext
                ListaDipendenti.Add(RiempiStrutturaSquadra(ListaRighe))
            Loop

            Return ListaDipendenti

        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained overload: opens its own connection and delegates with no transaction. The
    ''' Finally block closes the connection on every path, including after the Return Nothing in
    ''' Catch.
    ''' </summary>
    Public Function RecuperaListaCodDipendentiDaSquadra(ByVal Squadra As String) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Assigning to the function name sets the return value without leaving the method, so
            ' the Close below still runs on success.
            RecuperaListaCodDipendentiDaSquadra = RecuperaListaCodDipendentiDaSquadra(DBData, Nothing, Squadra)
            DBData.Close()
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection without a transaction and leaves it open; the connection stays
    ''' owned by the caller.
    ''' </summary>
    Public Function RecuperaListaCodDipendentiDaSquadra(ByRef DBdata As OdbcConnection, ByVal Squadra As String) As ArrayList
        Try
            Return RecuperaListaCodDipendentiDaSquadra(DBdata, Nothing, Squadra)
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the raw CODDIPENDENTE values of active assignments in an_hr_dip_coac for the team,
    ''' as row objects and in no defined order. A Nothing team is treated as an empty string, so it
    ''' matches rows whose SQUADRA is ''. Surrounding spaces are trimmed, so " T01 " looks up 'T01'.
    ''' </summary>
    Public Function RecuperaListaCodDipendentiDaSquadra(ByRef DBdata As OdbcConnection, _
                                            ByRef DBdataTran As OdbcTransaction, _
                                            ByVal Squadra As String) As ArrayList
        Try
            Dim LInestr As String
            Dim ListaRighe As Generic.IEnumerator(Of DataRow)
            Dim CodDipendenti As ArrayList


            '/* Prelevo Dipendenti coacervati appartenenti a tale squadra */
            LInestr = "SELECT CODDIPENDENTE FROM an_hr_dip_coac" & _
                      " WHERE (DITTA = '' OR DITTA IS NULL OR DITTA = '" & Login.Azienda & "')" & _
                      " AND (STATO IS NULL OR STATO = '')" & _
                      " AND SQUADRA = '" & Utility.ValidateString(If(Squadra, "").Trim) & "'"
            ListaRighe = Utility.GetIEnumerator(DBdata, DBdataTran, LInestr)
            If ListaRighe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & LInestr)

            CodDipendenti = New ArrayList
            Do While ListaRighe.MoveNext
                CodDipendenti.Add(ListaRighe.Current("CODDIPENDENTE"))
            Loop

            Return CodDipendenti

        Catch err As Exception
            Call Utility.LogRecord(err, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Connection-owning wrapper that returns full employee records; a failure at either level
    ''' comes back as Nothing, and Finally always closes the connection.
    ''' </summary>
    Public Function RecuperaListaDipendentiDaSquadra(ByVal Squadra As String) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaListaDipendentiDaSquadra = RecuperaListaDipendentiDaSquadra(DBData, Nothing, Squadra)
            DBData.Close()
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaListaDipendentiDaSquadra(ByRef DBdata As OdbcConnection, ByVal Squadra As String) As ArrayList
        Try
            Return RecuperaListaDipendentiDaSquadra(DBdata, Nothing, Squadra)
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses the same filter as the code-only variant but returns full records. Each code is
    ''' expanded into a DatiHrDipendente through PrelevaAnagraficaDatiHR, on the same connection and
    ''' transaction so the reads see the caller's uncommitted changes.
    ''' </summary>
    Public Function RecuperaListaDipendentiDaSquadra(ByRef DBdata As OdbcConnection, _
                                            ByRef DBdataTran As OdbcTransaction, _
                                            ByVal Squadra As String) As ArrayList
        Try
            Dim LInestr As String
            Dim ListaRighe As Generic.IEnumerator(Of DataRow)
            Dim Dipendenti As ArrayList
            Dim Elem As DatiHrDipendente


            '/* Prelevo Dipendenti coacervati appartenenti a tale squadra */
            LInestr = "SELECT CODDIPENDENTE FROM an_hr_dip_coac" & _
                      " WHERE (DITTA = '' OR DITTA IS NULL OR DITTA = '" & Login.Azienda & "')" & _
                      " AND (STATO IS NULL OR STATO = '')"
            LInestr &= " AND SQUADRA = '" & Utility.ValidateString(If(Squadra, "").Trim) & "'"
            ' Sorting by employee code keeps the order of the returned list stable from one call
            ' to the next.
            LInestr &= " ORDER BY CODDIPENDENTE"
            ListaRighe = Utility.GetIEnumerator(DBdata, DBdataTran, LInestr)
            If ListaRighe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & LInestr)

            Dipendenti = New ArrayList
            Elem = Nothing
            Do While ListaRighe.MoveNext
                Elem = PrelevaAnagraficaDatiHR(DBdata, DBdataTran, ListaRighe.Current("CODDIPENDENTE"))
                ' An empty Codice in the returned record marks a failed lookup. A single such
                ' employee aborts the whole call, so the caller gets Nothing instead of a list
                ' missing that employee.
                If If(Elem.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & ListaRighe.Current("CODDIPENDENTE"))

                Dipendenti.Add(Elem)
            Loop

            Return Dipendenti

        Catch err As Exception
            Call Utility.LogRecord(err, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Owns the unit of work: opens a connection, starts a transaction, runs the worker and commits
    ''' only when it returns True. The worker signals failure by returning False, which is rethrown
    ''' here to reach the rollback. DBTrans starts as Nothing, so a failure in Open or
    ''' BeginTransaction skips the rollback.
    ''' </summary>
    Public Function InserisciSquadra(ByVal Codice As String, ByVal Descrizione As String, ByVal CompilaTurno As Boolean, _
                                        ByVal CompilaDirig As Boolean, ByVal TipoCalc As TipoCalcOre, ByVal OreMaxGG As Integer, _
                                        ByVal LimOreSTR As Integer, ByVal GiustifSTR As String, ByVal AllineaConAssStr As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction()
            If InserisciSquadra(DBData, DBTrans, Codice, Descrizione, CompilaTurno, CompilaDirig, TipoCalc, OreMaxGG, _
                                LimOreSTR, GiustifSTR, AllineaConAssStr) = False Then Throw New Exception("er_InserisciSquadra_" & Codice)
            DBTrans.Commit()
            DBData.Close()
            Return True
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one team for the current company with the lock fields cleared (INUSE 0, empty user
    ''' and program) and audit fields from CURRENT_TIMESTAMP and Login. STATO is '' so the new row
    ''' is active and appears in RecuperaListaSquadre. Booleans go through
    ''' Utility.Convert_BooleanToInt and TipoCalc is written as its enum integer. Duplicate codes
    ''' are not checked here; ControllaCodSquadraUnivoco does that and is not called.
    ''' </summary>
    Public Function InserisciSquadra(ByRef DBData As OdbcConnection, _
                                        ByRef DBDataTran As OdbcTransaction, _
                                        ByVal Codice As String, ByVal Descrizione As String, ByVal CompilaTurno As Boolean, _
                                        ByVal CompilaDirig As Boolean, ByVal TipoCalc As TipoCalcOre, ByVal OreMaxGG As Integer, _
                                        ByVal LimOreSTR As Integer, ByVal GiustifSTR As String, ByVal AllineaConAssStr As Boolean) As Boolean
        Try
            Dim LInSertr As String
            Dim cmd As OdbcCommand

            '/* 
            '   Inserisco Squadra con dati inseriti 
            '*/
            LInSertr = "INSERT INTO an_hr_squadre(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,COMPILACONTURNO,COMPILADIRIGENZA,TIPOCALCOLO,OREMAXGG,LIMITEHHSTR,GIUSTLIMITESTR,ALLINEACONASSSTR)"
            LInSertr += " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "',''," & _
                        "'" & Utility.ValidateString(If(Codice, "").Trim) & "'," & _
                        "'" & Utility.ValidateString(If(Descrizione, "").Trim) & "'," & _
                        Utility.Convert_BooleanToInt(CompilaTurno) & "," & _
                        Utility.Convert_BooleanToInt(CompilaDirig) & "," & _
                        CInt(TipoCalc) & "," & _
                        OreMaxGG & "," & _
                        LimOreSTR & "," & _
                        "'" & Utility.ValidateString(If(GiustifSTR, "").Trim) & "'," & _
                        Utility.Convert_BooleanToInt(AllineaConAssStr) & ")"
            cmd = New OdbcCommand(LInSertr, DBData, DBDataTran)
            ' Zero inserted rows is treated as a failure, which makes the owning wrapper roll
            ' back.
            If cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciSquadra_" & Codice)
            Return True
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The inner overload already logs and returns Errore. The throw here adds a second log entry
    ''' carrying the code, and the Catch still returns Errore, so callers only ever see Esiste,
    ''' NonEsiste or Errore.
    ''' </summary>
    Public Function ControllaCodSquadraUnivoco(ByVal Codice As String) As stResult
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ControllaCodSquadraUnivoco = ControllaCodSquadraUnivoco(DBData, Nothing, Codice)
            If ControllaCodSquadraUnivoco = stResult.Errore Then Throw New Exception("er_ControllaCodSquadraUnivoco_" & Codice)
            DBData.Close()
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return stResult.Errore
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function ControllaCodSquadraUnivoco(ByRef DBData As OdbcConnection, ByVal Codice As String) As stResult
        Try
            Return ControllaCodSquadraUnivoco(DBData, Nothing, Codice)
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return stResult.Errore
        End Try
    End Function
    ''' <summary>
    ''' Counts every row with the trimmed code in an_hr_squadre, with no filter on DITTA or STATO. A
    ''' code used by another company or by a cancelled team is therefore reported as Esiste: if
    ''' 'T01' was annulled, a new 'T01' is still refused by callers that honour this check.
    ''' </summary>
    Public Function ControllaCodSquadraUnivoco(ByRef DBData As OdbcConnection, _
                                                ByRef DBDataTran As OdbcTransaction, _
                                                ByVal Codice As String) As stResult
        Try
            Dim LInestr As String
            Dim cmd As OdbcCommand


            '/* Controllo che il Codice immesso non sia già Utilizzato su altra Squadra */
            LInestr = "SELECT COUNT(*) FROM an_hr_squadre WHERE CODICE = '" & Utility.ValidateString(If(Codice, "").Trim) & "'"
            cmd = Nothing
            ' The transaction is attached only when one is given. The two-argument overloads pass
            ' Nothing, while a caller holding an open transaction on this connection must pass it
            ' so the command is enlisted in it.
            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(LInestr, DBData)
            Else
                cmd = New OdbcCommand(LInestr, DBData, DBDataTran)
            End If
            ' COUNT(*) always yields one row, so ExecuteScalar returns a number. Any value above
            ' zero, including 2 when the code is duplicated, gives Esiste.
            If cmd.ExecuteScalar > 0 Then
                Return stResult.Esiste
            Else
                Return stResult.NonEsiste
            End If

        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return stResult.Errore
        End Try
    End Function
    ''' <summary>
    ''' Transactional wrapper with the same open, commit-on-True and rollback-on-failure pattern as
    ''' InserisciSquadra.
    ''' </summary>
    Public Function ModificaSquadra(ByVal Codice As String, ByVal Descrizione As String, ByVal CompilaTurno As Boolean, _
                                        ByVal CompilaDirig As Boolean, ByVal TipoCalc As TipoCalcOre, ByVal OreMaxGG As Integer, _
                                        ByVal LimOreSTR As Integer, ByVal GiustifSTR As String, ByVal AllineaConAssStr As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction()
            If ModificaSquadra(DBData, DBTrans, Codice, Descrizione, CompilaTurno, CompilaDirig, TipoCalc, OreMaxGG, _
                                LimOreSTR, GiustifSTR, AllineaConAssStr) = False Then Throw New Exception("er_ModificaSquadra_" & Codice)
            DBTrans.Commit()
            DBData.Close()
            Return True
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Rewrites every editable field and the audit columns of the team identified by the trimmed
    ''' code; the code itself, DITTA and STATO are left unchanged. The WHERE clause uses only
    ''' CODICE, so an annulled team is updated too, and if several rows share the code all of them
    ''' change.
    ''' </summary>
    Public Function ModificaSquadra(ByRef DBData As OdbcConnection, _
                                        ByRef DBDataTran As OdbcTransaction, _
                                        ByVal Codice As String, ByVal Descrizione As String, ByVal CompilaTurno As Boolean, _
                                        ByVal CompilaDirig As Boolean, ByVal TipoCalc As TipoCalcOre, ByVal OreMaxGG As Integer, _
                                        ByVal LimOreSTR As Integer, ByVal GiustifSTR As String, ByVal AllineaConAssStr As Boolean) As Boolean
        Try
            Dim LInestr As String
            Dim cmd As OdbcCommand

            '/* 
            '   Modifico Squadra con dati inseriti 
            '*/
            LInestr = "UPDATE an_hr_squadre SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "',PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            LInestr &= " DESCRIZIONE = '" & Utility.ValidateString(If(Descrizione, "").Trim) & "',"
            LInestr &= " COMPILACONTURNO = " & Utility.Convert_BooleanToInt(CompilaTurno) & ","
            LInestr &= " COMPILADIRIGENZA = " & Utility.Convert_BooleanToInt(CompilaDirig) & ","
            LInestr &= " TIPOCALCOLO = " & CInt(TipoCalc) & ","
            LInestr &= " OREMAXGG = " & OreMaxGG & ","
            LInestr &= " LIMITEHHSTR = " & LimOreSTR & ","
            LInestr &= " GIUSTLIMITESTR = '" & Utility.ValidateString(If(GiustifSTR, "").Trim) & "',"
            LInestr &= " ALLINEACONASSSTR = " & Utility.Convert_BooleanToInt(AllineaConAssStr)
            LInestr &= " WHERE CODICE = '" & Utility.ValidateString(If(Codice, "").Trim) & "'"
            cmd = New OdbcCommand(LInestr, DBData, DBDataTran)
            ' Zero affected rows means the code was not found. Returning False lets the wrapper
            ' roll back and report failure instead of a silent no-op.
            If cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_ModificaSquadra_" & Codice)
            Return True
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Owns the connection and transaction, so the team flag and its surcharge list are cancelled
    ''' together or not at all.
    ''' </summary>
    Public Function AnnullaSquadra(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction()
            If AnnullaSquadra(DBData, DBTrans, Codice) = False Then Throw New Exception("er_AnnullaSquadra_" & Codice)
            DBTrans.Commit()
            DBData.Close()
            Return True
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Soft-deletes the team by setting STATO to 'A' through Utility.SetFlag, then cancels its
    ''' linked surcharges. Exactly one affected row is required: zero (unknown code) or two or more
    ''' (code shared by several rows) both fail. Both steps run on the caller's transaction, so if
    ''' the second step fails, the wrapper's rollback also undoes the flag.
    ''' </summary>
    Public Function AnnullaSquadra(ByRef DBData As OdbcConnection, _
                                    ByRef DBDataTran As OdbcTransaction, _
                                    ByVal Codice As String) As Boolean
        Try
            Dim WhereFields As New Specialized.StringCollection


            '/* Annullo Squadra */
            WhereFields.Add("CODICE='" & Utility.ValidateString(If(Codice, "").Trim) & "'")
            If Utility.SetFlag(DBData, DBDataTran, "an_hr_squadre", "A", "STATO", WhereFields) <> 1 Then Throw New Exception("er_AnnullaSquadra_" & Codice)
            '/* Annullo Lista Maggiorazioni Associate */
            If AnnullaListaMaggiorazioniSquadra(DBData, DBDataTran, Codice) = False Then Throw New Exception("er_AnnullaListaMaggiorazioniSquadra_" & Codice)

            Return True
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Transactional wrapper; a failure in either restore step rolls back both.
    ''' </summary>
    Public Function RipristinaSquadra(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction()
            If RipristinaSquadra(DBData, DBTrans, Codice) = False Then Throw New Exception("er_RipristinaSquadra_" & Codice)
            DBTrans.Commit()
            DBData.Close()
            Return True
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inverse of AnnullaSquadra. It clears STATO to '' so list queries that accept an empty STATO
    ''' see the team again, then restores the linked surcharges. The same exactly-one-row rule and
    ''' shared transaction apply.
    ''' </summary>
    Public Function RipristinaSquadra(ByRef DBData As OdbcConnection, _
                                    ByRef DBDataTran As OdbcTransaction, _
                                    ByVal Codice As String) As Boolean
        Try
            Dim WhereFields As Specialized.StringCollection

            '/* Ripristino Squadra */
            WhereFields = New Specialized.StringCollection
            WhereFields.Add("CODICE='" & Utility.ValidateString(If(Codice, "").Trim) & "'")
            If Utility.SetFlag(DBData, DBDataTran, "an_hr_squadre", "", "STATO", WhereFields) <> 1 Then Throw New Exception("er_RipristinaSquadra_" & Codice)
            '/* Ripristino Lista Maggiorazioni Associate */
            If RipristinaListaMaggiorazioniSquadra(DBData, DBDataTran, Codice) = False Then Throw New Exception("er_RipristinaListaMaggiorazioniSquadra_" & Codice)

            Return True
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Transactional wrapper, so the team row and its surcharges are removed together or the
    ''' deletion is rolled back.
    ''' </summary>
    Public Function EliminaSquadra(ByVal Codice As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTrans = DBData.BeginTransaction()
            If EliminaSquadra(DBData, DBTrans, Codice) = False Then Throw New Exception("er_EliminaSquadra_" & Codice)
            DBTrans.Commit()
            DBData.Close()
            Return True
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Physically removes the team row through Utility.DeleteRecord, unlike AnnullaSquadra which
    ''' only flags it, and then removes the linked surcharges. Exactly one team row must be deleted.
    ''' The surcharge removal runs afterwards in the same transaction, so through the owning wrapper
    ''' a failure there also rolls back the team deletion.
    ''' </summary>
    Public Function EliminaSquadra(ByRef DBData As OdbcConnection, _
                                    ByRef DBDataTran As OdbcTransaction, _
                                    ByVal Codice As String) As Boolean
        Try
            Dim WhereFields As Specialized.StringCollection

            '/* Cancello Squadra */
            WhereFields = New Specialized.StringCollection
            WhereFields.Add("CODICE='" & Utility.ValidateString(If(Codice, "").Trim) & "'")
            If Utility.DeleteRecord(DBData, DBDataTran, "an_hr_squadre", WhereFields) <> 1 Then Throw New Exception("er_EliminaSquadra_" & Codice)
            '/* Cancello Lista Maggiorazioni Associate */
            If EliminaListaMaggiorazioniSquadra(DBData, DBDataTran, Codice) = False Then Throw New Exception("er_EliminaListaMaggiorazioniSquadra_" & Codice)

            Return True
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a MaggiorazioneSquadra from the current row of an enumerator the caller has already
    ''' advanced with MoveNext. Fields are read late-bound by column name.
    ''' </summary>
    Private Function RiempiStrutturaMaggiorazioneSquadra(ByVal RigheDati As IEnumerator) As MaggiorazioneSquadra
        Try
            Dim Dati As MaggiorazioneSquadra

            Dati = New MaggiorazioneSquadra
            Dati.Chiave = CInt(RigheDati.Current("CHIAVE"))
            Dati.CodiceSquadra = RigheDati.Current("CODICESQUADRA")
            ' The time columns may arrive either as text or as a time value. Text is parsed with
            ' TimeSpan.Parse, so "08:30" becomes 8 hours 30 minutes, while other values are
            ' assigned as they come.
            Dati.OraInizio = If(TypeOf (RigheDati.Current("ORAINIZIO")) Is String, TimeSpan.Parse(RigheDati.Current("ORAINIZIO")), RigheDati.Current("ORAINIZIO"))
            Dati.OraFine = If(TypeOf (RigheDati.Current("ORAFINE")) Is String, TimeSpan.Parse(RigheDati.Current("ORAFINE")), RigheDati.Current("ORAFINE"))
            Dati.Giustificativo = RigheDati.Current("GIUSTIFICATIVO")

            Return Dati

        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            ' On any read or parse error a blank structure is returned instead of Nothing. Callers
            ' cannot detect the failure with a null check and must inspect its fields.
            Return New MaggiorazioneSquadra
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and delegates to the overload taking a connection and transaction,
    ''' passing Nothing for the transaction. It always closes the connection in Finally, and any
    ''' error yields an empty MaggiorazioneSquadra.
    ''' </summary>
    Public Function RecuperaMaggiorazioneSquadra(ByVal Chiave As Integer) As MaggiorazioneSquadra
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaMaggiorazioneSquadra = RecuperaMaggiorazioneSquadra(DBData, Nothing, Chiave)
            DBData.Close()
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return New MaggiorazioneSquadra
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection without a transaction and leaves it open for the caller.
    ''' </summary>
    Public Function RecuperaMaggiorazioneSquadra(ByRef DBData As OdbcConnection, _
                                             ByVal Chiave As Integer) As MaggiorazioneSquadra
        Try
            Return RecuperaMaggiorazioneSquadra(DBData, Nothing, Chiave)
        Catch Err As Exception
            Call Utility.LogRecord(Err, Login.Utente)
            Return New MaggiorazioneSquadra
        End Try
    End Function

End Class
