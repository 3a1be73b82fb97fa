' Stores and validates three-level document group records in dt_gruppidoc, and looks up
' per-causale document-type settings in pw_caustpdoc. Most operations come as a pair: a public
' overload opens its own connection from Login.DBAziendaString, starts a transaction where it
' writes, and delegates to an overload that takes the connection and transaction, committing on
' success and rolling back on failure. The inner overloads log any exception through
' Utility.LogRecord and report failure as -1, False or Nothing instead of rethrowing. All SQL uses
' ODBC positional ? markers, so parameters must be added in the same order their markers appear in
' the text.
Imports System.Data.Odbc

Partial Public Class FunzioniDocumentale



#Region "Gruppi documenti"
    ''' <summary>
    ''' Returns 0 when the Gruppo1/Gruppo2/Gruppo3 combination raises no conflict, the positive
    ''' count from the first check that finds one, or -1 on error. Checks run in a fixed order and
    ''' stop at the first hit; for example, if Gruppo1 "A" already appears as GRUPPO2 in 3 rows, it
    ''' returns 3 and no later query runs. Gruppo1 is queried without a blank test, so an empty
    ''' Gruppo1 matches rows whose GRUPPO2 or GRUPPO3 holds an empty string.
    ''' </summary>
    Public Function ControllaCombinazioneGruppi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                                Gruppo1 As String, Gruppo2 As String, Gruppo3 As String) As Integer
        Try
            Dim ControlloOK As Integer = 0
            Dim Conta As Integer = 0
            Dim StrSel As String
            Dim DbCommand As OdbcCommand = Nothing

            'se c'è gruppo 1 come secondo livello
            StrSel = "SELECT COUNT(GRUPPO1) from dt_gruppidoc WHERE GRUPPO2=?"
            ' Once the connection has an open transaction, ADO.NET requires each command on it to
            ' carry that transaction, so every query here picks the constructor that matches
            ' whether one was passed.
            If DBDataTran Is Nothing Then
                DbCommand = New OdbcCommand(StrSel, DBData)
            Else
                DbCommand = New OdbcCommand(StrSel, DBData, DBDataTran)
            End If
            ' The parameter name is ignored by ODBC and only its position binds to the ?;
            ' appending "" turns a Nothing argument into an empty string.
            DbCommand.Parameters.AddWithValue("@Gruppo", Gruppo1 & "")
            Conta = CInt(DbCommand.ExecuteScalar)
            ' Any count of at least one is a conflict and is returned at once as the result.
            If Conta >= 1 Then
                Return Conta
            End If

            'se c'è gruppo 1 come terzo livello
            StrSel = "SELECT COUNT(GRUPPO2) from dt_gruppidoc WHERE GRUPPO3=?"
            If DBDataTran Is Nothing Then
                DbCommand = New OdbcCommand(StrSel, DBData)
            Else
                DbCommand = New OdbcCommand(StrSel, DBData, DBDataTran)
            End If
            DbCommand.Parameters.AddWithValue("@Gruppo", Gruppo1 & "")
            Conta = CInt(DbCommand.ExecuteScalar)
            If Conta >= 1 Then
                Return Conta
            End If


            'se gruppo 2 compilato
            If (Gruppo2 & "").Trim <> "" Then
                'Se il gruppo 2 è presente come terzo livello allora dà errore
                StrSel = "SELECT count(GRUPPO2) FROM dt_gruppidoc WHERE GRUPPO3=?"
                If DBDataTran Is Nothing Then
                    DbCommand = New OdbcCommand(StrSel, DBData)
                Else
                    DbCommand = New OdbcCommand(StrSel, DBData, DBDataTran)
                End If
                DbCommand.Parameters.AddWithValue("@Gruppo", Gruppo2 & "")
                Conta = CInt(DbCommand.ExecuteScalar)
                If Conta >= 1 Then
                    Return Conta
                End If

                'controllo che gruppo2 non sia secondo livello sotto un gruppo 1 diverso
                StrSel = "SELECT GRUPPO1,GRUPPO2 FROM dt_gruppidoc WHERE GRUPPO2=?"
                If DBDataTran Is Nothing Then
                    DbCommand = New OdbcCommand(StrSel, DBData)
                Else
                    DbCommand = New OdbcCommand(StrSel, DBData, DBDataTran)
                End If
                DbCommand.Parameters.AddWithValue("@Gruppo", Gruppo2 & "")
                ' Conta is 0 on entry here, because the previous count was below one or the
                ' function would have returned, so the loop counts from zero.
                Dim Adattatore As New OdbcDataAdapter(DbCommand)
                Dim TabellaAppoggio As New DataTable
                Adattatore.Fill(TabellaAppoggio)
                ' Only trimmed stored values are compared, while the arguments are used as given.
                ' Example: stored rows (X,B) and (A,B) checked with Gruppo1 "A" and Gruppo2 "B"
                ' give Conta 1, because only the row under X has a different first level.
                For Each RigaTab As DataRow In TabellaAppoggio.Rows
                    'senza controllare ditta perchè proprio per problema articoli unble ditta dà errori.
                    If (RigaTab("GRUPPO2") & "").trim = Gruppo2 Then
                        If Not (RigaTab("GRUPPO1") & "").trim = Gruppo1 Then
                            Conta += 1 'trovato il gruppo2
                        End If
                    End If
                Next
                If Conta >= 1 Then
                    Return Conta
                End If
            End If 'End gruppo 2

            'Controlli per gruppo 3
            If (Gruppo3 & "").Trim <> "" Then
                'controllo che gruppo3 non sia già terzo livello
                StrSel = "SELECT COUNT(GRUPPO3) FROM dt_gruppidoc WHERE GRUPPO3=?"
                If DBDataTran Is Nothing Then
                    DbCommand = New OdbcCommand(StrSel, DBData)
                Else
                    DbCommand = New OdbcCommand(StrSel, DBData, DBDataTran)
                End If
                DbCommand.Parameters.AddWithValue("@Gruppo", Gruppo3 & "")
                Conta = CInt(DbCommand.ExecuteScalar)
                If Conta >= 1 Then
                    Return Conta
                End If

                ' COUNT of a column skips NULLs, so this counts only matching rows whose GRUPPO2
                ' is set.
                StrSel = "SELECT COUNT(GRUPPO2) FROM dt_gruppidoc WHERE GRUPPO3=?"
                If DBDataTran Is Nothing Then
                    DbCommand = New OdbcCommand(StrSel, DBData)
                Else
                    DbCommand = New OdbcCommand(StrSel, DBData, DBDataTran)
                End If
                DbCommand.Parameters.AddWithValue("@Gruppo", Gruppo3 & "")
                Conta = CInt(DbCommand.ExecuteScalar)
                If Conta >= 1 Then
                    Return Conta
                End If

                ' Likewise, only matching rows with a non-NULL GRUPPO1 are counted.
                StrSel = "SELECT COUNT(GRUPPO1) FROM dt_gruppidoc WHERE GRUPPO3=?"
                If DBDataTran Is Nothing Then
                    DbCommand = New OdbcCommand(StrSel, DBData)
                Else
                    DbCommand = New OdbcCommand(StrSel, DBData, DBDataTran)
                End If
                DbCommand.Parameters.AddWithValue("@Gruppo", Gruppo3 & "")
                Conta = CInt(DbCommand.ExecuteScalar)
                If Conta >= 1 Then
                    Return Conta
                End If
            End If
            ' Zero means every applicable check found nothing.
            Return 0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 keeps errors apart from the non-negative conflict counts.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserts a group in its own transaction and returns the new CHIAVE, or -1 after logging and
    ''' rolling back if any step fails.
    ''' </summary>
    Public Function InserisciGruppoDoc(Gruppo1 As String, Gruppo2 As String, Gruppo3 As String, ListaTipiDoc As String) As Integer
        Dim dbs As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            dbs.ConnectionString = Login.DBAziendaString
            dbs.Open()
            DBDataTran = dbs.BeginTransaction
            Dim ResultIns As Integer = InserisciGruppoDoc(dbs, DBDataTran, Gruppo1, Gruppo2, Gruppo3, ListaTipiDoc)
            ' Any non-positive result from the inner insert is turned into an exception so the
            ' catch block rolls the whole insert back.
            If ResultIns <= 0 Then Throw New Exception("er_InserisciGruppoDoc")
            DBDataTran.Commit()
            dbs.Close()
            Return ResultIns
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is still Nothing if opening the connection or starting the
            ' transaction failed, so there is nothing to roll back.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            ' Closes the connection on the error path, where the explicit Close in the Try block
            ' was skipped.
            If Not dbs.State = ConnectionState.Closed Then dbs.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one dt_gruppidoc row on the caller's connection and transaction and returns its key,
    ''' or -1 on error; the caller decides whether to commit.
    ''' </summary>
    Public Function InserisciGruppoDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Gruppo1 As String, Gruppo2 As String, Gruppo3 As String, ListaTipiDoc As String) As Integer
        Try
            Dim StrSql As String
            Dim NewGruppoDoc As Integer = 0

            StrSql = "INSERT INTO dt_gruppidoc (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,GRUPPO1,DESCGRUPPO1,GRUPPO2,DESCGRUPPO2,GRUPPO3,DESCGRUPPO3,TIPIDOC)"
            ' INUSE is fixed at 0, USERINUSE takes the session id, and PRGINUSE and STATO are
            ' stored empty.
            StrSql = StrSql & " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',"
            ' The key is computed inside the INSERT as MAX(CHIAVE)+1, and COALESCE yields 1 on an
            ' empty table; for example, a highest key of 41 gives 42.
            StrSql = StrSql & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_gruppidoc AS NEWK),"
            StrSql = StrSql & "?,?,?,?,?,?,?"
            StrSql = StrSql & ")"

            Dim DBCommand As New OdbcCommand(StrSql, DBData, DBDataTran)
            ' These values bind in the column order of the INSERT: session, user, program,
            ' company, then each group code followed by its description, then the document type
            ' list.
            DBCommand.Parameters.AddWithValue("@SessionID", Login.SessionID & "")
            DBCommand.Parameters.AddWithValue("@Utente", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("@Ditta", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("@Gruppo1", Gruppo1 & "")
            ' Each description is read from an_gruppidoc by code through Utility.GetCodeValue,
            ' which receives the connection string rather than the open connection.
            DBCommand.Parameters.AddWithValue("@DescGruppo1", Utility.GetCodeValue(Login.DBAziendaString, "an_gruppidoc", Gruppo1, "CODICE", "DESCRIZIONE", True, Nothing, "") & "" & "")
            DBCommand.Parameters.AddWithValue("@Gruppo2", Gruppo2 & "")
            DBCommand.Parameters.AddWithValue("@DescGruppo2", Utility.GetCodeValue(Login.DBAziendaString, "an_gruppidoc", Gruppo2, "CODICE", "DESCRIZIONE", True, Nothing, "") & "" & "")
            DBCommand.Parameters.AddWithValue("@Gruppo3", Gruppo3 & "")
            DBCommand.Parameters.AddWithValue("@DescGruppo3", Utility.GetCodeValue(Login.DBAziendaString, "an_gruppidoc", Gruppo3, "CODICE", "DESCRIZIONE", True, Nothing, "") & "" & "")
            DBCommand.Parameters.AddWithValue("@TipiDoc", ListaTipiDoc & "")
            ' Exactly one inserted row counts as success; anything else is raised and logged.
            If Not DBCommand.ExecuteNonQuery = 1 Then Throw New Exception("er_InserisciGruppoDoc")

            ' Returned unchanged if the key lookup below yields no value.
            NewGruppoDoc = 1
            ' Reads the key back as the highest CHIAVE among rows tagged with this session's id in
            ' USERINUSE.
            StrSql = "SELECT MAX(CHIAVE) FROM dt_gruppidoc WHERE USERINUSE = ?"
            DBCommand = New OdbcCommand(StrSql, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("@SessionID", Login.SessionID & "")
            Dim tmpNewGruppoDoc As String = DBCommand.ExecuteScalar & ""
            ' A NULL result becomes "" through the concatenation above and keeps the fallback of
            ' 1.
            If Not tmpNewGruppoDoc.Trim = "" Then NewGruppoDoc = Integer.Parse(tmpNewGruppoDoc)
            Return NewGruppoDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates one group in its own transaction; returns False after logging and rollback when the
    ''' inner update fails or throws.
    ''' </summary>
    Public Function ModificaGruppoDoc(Chiave As Integer, Gruppo1 As String, Gruppo2 As String, Gruppo3 As String, ListaTipiDoc As String) As Boolean
        Dim dbs As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            dbs.ConnectionString = Login.DBAziendaString
            dbs.Open()
            DBDataTran = dbs.BeginTransaction
            If Not ModificaGruppoDoc(dbs, DBDataTran, Chiave, Gruppo1, Gruppo2, Gruppo3, ListaTipiDoc) Then Throw New Exception("er_ModificaGruppoDoc_" & Chiave)
            DBDataTran.Commit()
            dbs.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If Not dbs.State = ConnectionState.Closed Then dbs.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites codes, descriptions, document types and audit fields of the row with key Chiave.
    ''' Unlike the insert, codes and descriptions are trimmed before storing, and the parameters
    ''' must follow the SET order: user, program, three codes, three descriptions, document types.
    ''' </summary>
    Public Function ModificaGruppoDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer, Gruppo1 As String, Gruppo2 As String, Gruppo3 As String, ListaTipiDoc As String) As Boolean
        Try

            Dim StrUpd As String

            StrUpd = "UPDATE dt_gruppidoc SET"
            StrUpd = StrUpd & " PWDATA=CURRENT_TIMESTAMP,"
            StrUpd = StrUpd & " PWUTENTE=?,"
            StrUpd = StrUpd & " PWPROGRAMMA=?,"
            StrUpd = StrUpd & " GRUPPO1=?,"
            StrUpd = StrUpd & " GRUPPO2=?,"
            StrUpd = StrUpd & " GRUPPO3=?,"
            StrUpd = StrUpd & " DESCGRUPPO1=?,"
            StrUpd = StrUpd & " DESCGRUPPO2=?,"
            StrUpd = StrUpd & " DESCGRUPPO3=?,"
            StrUpd = StrUpd & " TIPIDOC=?"
            ' Chiave is an Integer, so only its digits are concatenated into the WHERE clause.
            StrUpd = StrUpd & " WHERE CHIAVE=" & Chiave
            Dim DBCommand As New OdbcCommand(StrUpd, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("@Utente", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@Programma", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("@Gruppo1", (Gruppo1 & "").Trim)
            DBCommand.Parameters.AddWithValue("@Gruppo2", (Gruppo2 & "").Trim)
            DBCommand.Parameters.AddWithValue("@Gruppo3", (Gruppo3 & "").Trim)
            DBCommand.Parameters.AddWithValue("@DescGruppo1", (Utility.GetCodeValue(Login.DBAziendaString, "an_gruppidoc", Gruppo1, "CODICE", "DESCRIZIONE", True, Nothing, "") & "" & "").Trim)
            DBCommand.Parameters.AddWithValue("@DescGruppo2", (Utility.GetCodeValue(Login.DBAziendaString, "an_gruppidoc", Gruppo2, "CODICE", "DESCRIZIONE", True, Nothing, "") & "" & "").Trim)
            DBCommand.Parameters.AddWithValue("@DescGruppo3", (Utility.GetCodeValue(Login.DBAziendaString, "an_gruppidoc", Gruppo3, "CODICE", "DESCRIZIONE", True, Nothing, "") & "" & "").Trim)
            DBCommand.Parameters.AddWithValue("@TipiDoc", (ListaTipiDoc & ("")).Trim)
            ' A key that matches no row updates 0 rows and is reported as a failure.
            If Not DBCommand.ExecuteNonQuery = 1 Then Throw New Exception("er_UpdateGruppoDoc_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one group in its own transaction, rolling back and returning False on any failure.
    ''' </summary>
    Public Function EliminaGruppoDoc(KGruppo As Integer) As Boolean
        Dim dbs As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            dbs.ConnectionString = Login.DBAziendaString
            dbs.Open()
            DBDataTran = dbs.BeginTransaction

            If Not EliminaGruppoDoc(dbs, DBDataTran, KGruppo) Then Throw New Exception("er_EliminaGruppoDoc_" & KGruppo)

            DBDataTran.Commit()
            dbs.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If Not dbs.State = ConnectionState.Closed Then dbs.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by key through Utility.DeleteRecord with a single CHIAVE condition; success needs at
    ''' least one row removed, so an unknown key returns False.
    ''' </summary>
    Public Function EliminaGruppoDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, KGruppo As Integer) As Boolean
        Try
            Dim WhereFields As New Specialized.StringCollection


            WhereFields.Add("CHIAVE=" & KGruppo)
            If Not Utility.DeleteRecord(DBData, DBDataTran, "dt_gruppidoc", WhereFields, True) > 0 Then Throw New Exception("er_EliminaGruppoDoc_" & KGruppo)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Tipi documenti"
    ''' <summary>
    ''' Accepts only non-empty names made of letters, digits and underscores, because callers
    ''' concatenate the name into SQL as a column, where a parameter cannot be used. "DDTVEN"
    ''' passes; "DDTVEN;X" or a name with a space fails. Char.IsLetterOrDigit also accepts non-ASCII
    ''' letters.
    ''' </summary>
    Private Shared Function NomeColonnaValido(Nome As String) As Boolean
        If String.IsNullOrEmpty(Nome) Then Return False
        For Each Carattere As Char In Nome
            If Not (Char.IsLetterOrDigit(Carattere) OrElse Carattere = "_"c) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Maps the reader's current row into a CausaliTipoDocDefault, so the caller must have already
    ''' called Read. A missing column or failed conversion is logged and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTipoDocDefault(DBRead As IDataReader) As CausaliTipoDocDefault
        Try
            With DBRead

                Dim TipiDoc As New CausaliTipoDocDefault With { _
                                                                .CodCausale = DBRead("CODCAUSALE"),
                                                                .TipoCausale = DBRead("TIPOCAUSALE"),
                                                                .Ciclo = DBRead("CICLO"),
                                                                .OrdVen = DBRead("ORDVEN"),
                                                                .AllVen = DBRead("ALLVEN"),
                                                                .DDTVen = DBRead("DDTVEN"),
                                                                .PKList = DBRead("PKLIST"),
                                                                .FatVen = DBRead("FATVEN"),
                                                                .FatPro = DBRead("FATPRO"),
                                                                .DichLEsp = DBRead("DICHLESP"),
                                                                .OffVen = DBRead("OFFVEN"),
                                                                .OrdAcq = DBRead("ORDACQ"),
                                                                .OrdTer = DBRead("ORDTER"),
                                                                .DDTTra = DBRead("DDTTRA"),
                                                                .DDTFor = DBRead("DDTFOR"),
                                                                .Fatfor = DBRead("FATFOR"),
                                                                .DDTPod = DBRead("DDTPOD")
                                                            }
                Return TipiDoc
            End With
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction and delegates. Returns Nothing on error and
    ''' "" when no setting matches.
    ''' </summary>
    Public Function RecuperaTipoDoc_DaCausale(Documento As String, CausaleAcqVen As FunzioniAnagrafiche.TipoCausale, Optional TipoCausale As String = "", Optional CodCausale As String = "") As String
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim risultato As String
            risultato = RecuperaTipoDoc_DaCausale(DBData, Nothing, Documento, CausaleAcqVen, TipoCausale, CodCausale)
            DBData.Close()
            Return risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup on a caller's connection, with no transaction.
    ''' </summary>
    Public Function RecuperaTipoDoc_DaCausale(ByRef DBdata As OdbcConnection, Documento As String, CausaleAcqVen As FunzioniAnagrafiche.TipoCausale, Optional TipoCausale As String = "", Optional CodCausale As String = "") As String
        Try
            Return RecuperaTipoDoc_DaCausale(DBdata, Nothing, Documento, CausaleAcqVen, TipoCausale, CodCausale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the value of column Documento from the best-matching pw_caustpdoc row. A row
    ''' qualifies when each of company, cycle, causale code and causale type is generic (NULL or
    ''' empty, or cycle 0) or equals the requested value. Descending order puts non-empty company,
    ''' code and type ahead of empty strings, so the most specific row wins. Example: a generic row
    ''' holding "X" and a row for this company and causale V01 holding "Y" give "Y" when CodCausale
    ''' is "V01".
    ''' </summary>
    Public Function RecuperaTipoDoc_DaCausale(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, Documento As String, CausaleAcqVen As FunzioniAnagrafiche.TipoCausale, Optional TipoCausale As String = "", Optional CodCausale As String = "") As String
        Try
            ' Documento becomes part of the SQL text, so it is validated before any query is
            ' built.
            If Not NomeColonnaValido(Documento) Then Throw New ArgumentException("Documento")
            ' Collects parameter values in the order their ? markers are appended.
            Dim Parametri As New List(Of String)
            Dim StrSql As String = "SELECT " & Documento & " FROM pw_caustpdoc WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Parametri.Add(Login.Azienda & "")
            ' Cycle 0 is always admitted. A zero-valued CausaleAcqVen equals Nothing and adds no
            ' further clause; any other value is concatenated as its number.
            StrSql &= " AND (CICLO IS NULL OR CICLO=" & 0
            If Not CausaleAcqVen = Nothing Then
                StrSql &= " OR CICLO=" & CausaleAcqVen
            End If
            StrSql &= ")"
            StrSql &= " AND (CODCAUSALE IS NULL OR CODCAUSALE=''"
            ' With no causale code requested, only rows with a generic code match.
            If Not CodCausale = "" Then
                StrSql &= " OR CODCAUSALE=?"
                Parametri.Add(CodCausale)
            End If
            StrSql &= ")"
            StrSql &= " AND (TIPOCAUSALE IS NULL OR TIPOCAUSALE=''"
            If Not TipoCausale = "" Then
                Dim TmpFunAnag As New FunzioniAnagrafiche(Login)
                ' The text type is converted to its stored code together with the cycle before it
                ' is bound.
                Dim TmpCodiceTipoCausale As String = FunzioniAnagrafiche.ConvertiTipoCausale_DaEnumeratore_ACodice(CausaleAcqVen, TipoCausale)
                StrSql &= " OR TIPOCAUSALE=?"
                Parametri.Add(TmpCodiceTipoCausale & "")
            End If
            StrSql &= ")"

            ' Rows whose requested column is NULL or empty are excluded, so an empty specific row
            ' cannot hide a filled generic one.
            StrSql &= " AND (NOT " & Documento & " IS NULL AND " & Documento & "<>'')"

            StrSql &= " ORDER BY DITTA DESC, CODCAUSALE DESC, TIPOCAUSALE DESC"

            Dim DbCommand As OdbcCommand = Nothing
            If Not DBTran Is Nothing Then
                DbCommand = New OdbcCommand(StrSql, DBdata, DBTran)
            Else
                DbCommand = New OdbcCommand(StrSql, DBdata)
            End If
            For IndiceParametro As Integer = 0 To Parametri.Count - 1
                ' The @p names are ignored by ODBC; only the order of the list matters.
                DbCommand.Parameters.AddWithValue("@p" & IndiceParametro, Parametri(IndiceParametro))
            Next

            Dim DBRead As OdbcDataReader = DbCommand.ExecuteReader()
            Dim TmpLista As String = ""
            ' Only the first row, the most specific match, is read; the loop exits right after it.
            While DBRead.Read()
                TmpLista = DBRead(Documento)
                Exit While
            End While
            DBRead.Close()

            ' Stays "" when no row qualifies.
            Return TmpLista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, delegates with no transaction, and closes it; returns Nothing
    ''' after logging on error.
    ''' </summary>
    Public Function RecuperaCausaleTipiDoc(TipoCausale As String, CodCausale As String) As CausaliTipoDocDefault
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Risultato As CausaliTipoDocDefault
            Risultato = RecuperaCausaleTipiDoc(DBData, Nothing, TipoCausale, CodCausale)

            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes the caller's connection and the cycle through with no transaction.
    ''' </summary>
    Public Function RecuperaCausaleTipiDoc(ByRef DBdata As OdbcConnection, TipoCausale As String, CodCausale As String, Ciclo As FunzioniAnagrafiche.TipoCausale) As CausaliTipoDocDefault
        Try
            Return RecuperaCausaleTipiDoc(DBdata, Nothing, TipoCausale, CodCausale, Ciclo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region


End Class
