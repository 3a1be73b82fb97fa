' Maintains bill-of-materials links between a parent code and its components, both in dt_distin
' and in dt_distin_alt, whose rows are also keyed by a production line. The operations are:
' collecting every alternative ancestor of a component, testing whether a component has
' alternative parents, reading one link definition with a fallback to the standard table, adding a
' child, and regrouping a parent's children under a new intermediate code. Most operations come as
' a set of overloads. One opens its own connection from Login.DBAziendaString, and for writes also
' a transaction that it commits or rolls back; the others run on a connection and transaction the
' caller supplies. Failures are logged through Utility.LogRecord and returned as False or Nothing
' instead of being rethrown.
Imports System.Data.Odbc
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.Data.Common
Imports System.Data.SqlClient
Imports HttpContext = System.Web.HttpContext
Imports System.Web

Partial Public Class FunzioniDistintaBase


    ''' <summary>
    ''' Metodo che permette di recuperare i padri alternativi rispetto ad un certo componente
    ''' </summary>
    ''' <param name="CodiceComponente">Codice componente a cui cercare tutti gli eventuali padri alternativi</param>
    ''' <remarks>in ElencoPadri restituisce la lista dei codici componenti che possono assumere il ruolo di padre
    ''' rispetto a CodiceComponente. Resituisce false in caso di errore, altrimenti true</remarks>
    Public Function RecuperaElencoPadriAlternativi(ByVal CodiceComponente As String, ByVal ElencoPadri As ArrayList, ByVal LineaProduzione As String, ByVal DataValidita As Integer) As Boolean
        ' Owns its connection: it is opened here, runs the lookup with no transaction, and is
        ' closed again whether the lookup succeeds or fails.
        Dim DBSINCRODATI As New OdbcConnection

        Try
            DBSINCRODATI.ConnectionString = Login.DBAziendaString
            DBSINCRODATI.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            ' A False from the worker is turned into an exception so that logging and the False
            ' result happen in one place, the Catch block below.
            If Not RecuperaElencoPadriAlternativi(DBSINCRODATI, DBdataTran, CodiceComponente, ElencoPadri, LineaProduzione, DataValidita) Then
                Throw New Exception("er_RecuperaElencoPadri")
            End If

            DBSINCRODATI.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs after Return as well as after an exception, so the connection is closed even
            ' when an early Close did not run.
            If DBSINCRODATI.State <> ConnectionState.Closed Then DBSINCRODATI.Close()
        End Try

    End Function

    ''' <summary>
    ''' Metodo che permette di recuperare i padri alternativi rispetto ad un certo componente
    ''' </summary>
    ''' <param name="CodiceComponente">Codice componente a cui cercare tutti gli eventuali padri alternativi</param>
    ''' <remarks>in ElencoPadri restituisce la lista dei codici componenti che possono assumere il ruolo di padre
    ''' rispetto a CodiceComponente. Resituisce false in caso di errore, altrimenti true</remarks>
    Public Function RecuperaElencoPadriAlternativi(ByRef DBdata As OdbcConnection, ByVal CodiceComponente As String, ByVal ElencoPadri As ArrayList, ByVal LineaProduzione As String, ByVal DataValidita As Integer) As Boolean
        ' Uses the caller's open connection without opening or closing it, and runs with no
        ' transaction.
        Try
            Dim DBdataTran As OdbcTransaction = Nothing

            If Not RecuperaElencoPadriAlternativi(DBdata, DBdataTran, CodiceComponente, ElencoPadri, LineaProduzione, DataValidita) Then
                Throw New Exception("er_RecuperaElencoPadri")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Metodo che permette di recuperare i padri alternativi rispetto ad un certo componente
    ''' </summary>
    ''' <param name="CodiceComponente">Codice componente a cui cercare tutti gli eventuali padri alternativi</param>
    ''' <remarks>in ElencoPadri restituisce la lista dei codici componenti che possono assumere il ruolo di padre
    ''' rispetto a CodiceComponente. Resituisce false in caso di errore, altrimenti true</remarks>
    Public Function RecuperaElencoPadriAlternativi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceComponente As String, ByVal ElencoPadri As ArrayList, ByVal LineaProduzione As String, ByVal DataValidita As Integer) As Boolean
        ' Walks upward through dt_distin_alt. It reads the parents whose CODICE is the given
        ' component, adds each one to ElencoPadri (the caller's list, which it extends), and then
        ' calls itself on that parent. The result is every ancestor reachable through alternative
        ' links on the given line.
        Dim SQLString As String
        Dim CommandSQL As OdbcCommand
        Dim RowPadre As DataRow
        Dim TabellaPadri As DataTable
        Dim AdapterPadri As OdbcDataAdapter

        ' Only active rows are read (empty STATO) for the current company and the given production
        ' line, and DISTINCT keeps a parent that is linked several times from being returned more
        ' than once.
        Try
            'inizializzo 
            SQLString = "SELECT DISTINCT PADRE FROM dt_distin_alt WHERE " _
                        & "LINEAPRODUZIONE='" & Utility.ValidateString(LineaProduzione, CType(4, TelnoVan.TelnoVan.MatchType)) & "' AND " _
                        & "DITTA='" & Login.Azienda & "' AND " _
                        & "STATO='' AND " _
                        & "CODICE='" & Utility.ValidateString(CodiceComponente, CType(4, TelnoVan.TelnoVan.MatchType)) & "'"

            ' The validity window is applied only when Utility.IsDate accepts DataValidita. In
            ' that case a row matches when DATAINIZIO <= DataValidita <= DATAFINE. Otherwise the
            ' rows are read whatever their date range.
            If Utility.IsDate(DataValidita) Then
                SQLString &= " AND DATAINIZIO<=" & DataValidita & " AND " _
                        & "DATAFINE>=" & DataValidita
            End If

            CommandSQL = New OdbcCommand(SQLString, DBdata, DBdataTran)
            AdapterPadri = New OdbcDataAdapter(CommandSQL)
            TabellaPadri = New DataTable

            'carico l'elenco dei padri necessari a produrre il componente passo in ingresso
            AdapterPadri.Fill(TabellaPadri)
            ' Each parent is first added to the list and then used as the component of the next
            ' recursive search. For example, if C has parent B and B has parent A, the list ends
            ' as B, A.
            For Each RowPadre In TabellaPadri.Rows

                'se nn presente nella lista lo aggiungo
                If Not ElencoPadri.Contains(RowPadre("PADRE")) Then
                    ' The Contains check keeps a parent that is reached through several paths from
                    ' appearing twice in ElencoPadri.
                    ElencoPadri.Add(RowPadre("PADRE"))
                End If

                'scorro i singoli padri per vedere se anche loro sono componenti mi servono
                If Not RecuperaElencoPadriAlternativi(DBdata, DBdataTran, RowPadre("PADRE"), ElencoPadri, LineaProduzione, DataValidita) Then
                    Throw New Exception("er_RecuperaElencoPadri")
                End If

            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Verifica la presenza di padri alternativi associati a un determinato codice
    ''' </summary>
    ''' <param name="Figlio">Codice per cui si vuol effettuare la ricerca</param>
    Public Function PresenzaPadriAlternativi(ByVal Figlio As String,  ByVal LineaProduzione As String, ByVal DataValidita As Integer) As Boolean
        ' Same owned-connection pattern as the first lookup overload. The result comes from the
        ' three-argument worker, or False if opening the connection or the query throws.
        Dim DBSINCRODATI As New OdbcConnection

        Try

            DBSINCRODATI.ConnectionString = Login.DBAziendaString
            DBSINCRODATI.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            'controllo la presenza
            PresenzaPadriAlternativi = PresenzaPadriAlternativi(DBSINCRODATI, DBdataTran, Figlio, LineaProduzione, DataValidita)
            DBSINCRODATI.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBSINCRODATI.State <> ConnectionState.Closed Then DBSINCRODATI.Close()
        End Try
    End Function

    ''' <summary>
    ''' Verifica la presenza di padri alternativi associati a un determinato codice
    ''' </summary>
    ''' <param name="Figlio">Codice per cui si vuol effettuare la ricerca</param>
    Public Function PresenzaPadriAlternativi(ByRef DBdata As OdbcConnection, ByVal Figlio As String,  ByVal LineaProduzione As String, ByVal DataValidita As Integer) As Boolean

        ' Passes Nothing as the transaction, so the worker builds a command bound to the
        ' connection only.
        Try

            'controllo la presenza
            Return PresenzaPadriAlternativi(DBdata, Nothing, Figlio, LineaProduzione, DataValidita)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Verifica la presenza di padri alternativi associati a un determinato codice
    ''' </summary>
    ''' <param name="Figlio">Codice per cui si vuol effettuare la ricerca</param>
    Public Function PresenzaPadriAlternativi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Figlio As String,  ByVal LineaProduzione As String, ByVal DataValidita As Integer) As Boolean
        ' Returns True when at least one active dt_distin_alt row, for the current company and the
        ' given line, has Figlio as its CODICE. That is, the component has some parent on that
        ' line in the alternative table. Unlike the parent lookup, it does not recurse.
        Dim SQLString As String
        Dim Trovato As Object

        Try
            Dim ListaCodiciPadri As New ArrayList

            ''costruisco la Stringa di seleziona della tabella padri                                    
            SQLString = "SELECT COUNT(*) FROM dt_distin_alt WHERE " _
                        & "DITTA='" & Login.Azienda & "' AND " _
                        & "STATO=''"

            ' If(..., "") turns a Nothing code or line into an empty string before it goes into
            ' the filter, so a Nothing argument matches rows with an empty value.
            SQLString &= " AND CODICE='" & Utility.ValidateString(If(Figlio, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "'"
            SQLString &= " AND LINEAPRODUZIONE='" & Utility.ValidateString(If(LineaProduzione, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "'"

            ' The same optional validity window as the parent lookup: it is added only when
            ' DataValidita passes Utility.IsDate.
            If Utility.IsDate(DataValidita) Then
                SQLString &= " AND DATAINIZIO<=" & DataValidita & " AND " _
                        & "DATAFINE>=" & DataValidita
            End If

            Dim ComandoSql As OdbcCommand

            ' The command is enlisted in the transaction only when one is supplied, so this worker
            ' can also run on a connection that has no open transaction.
            If DBdataTran Is Nothing Then
                ComandoSql = New OdbcCommand(SQLString, DBdata)
            Else
                ComandoSql = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            Trovato = ComandoSql.ExecuteScalar

            ' COUNT(*) normally comes back as a number, and the Nothing and DBNull checks cover
            ' the cases where it does not. A count of 0 gives False, and any other value gives
            ' True.
            If Trovato IsNot Nothing AndAlso Trovato IsNot DBNull.Value AndAlso Trovato <> 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that runs the lookup on the caller's connection with no transaction.
    ''' </summary>
    Public Overloads Function RecuperaDefinizioneDistintaAlternativa(ByRef DBdata As OdbcConnection, ByVal Padre As String, ByVal CodiceFiglio As String, ByVal LineaProduzione As String) As DefinizioneDistintaBaseAlternativa
        Try
            'se sono alternativo vado a cercarmi prima sulla tabella DT_DISTIN_ALT poi vado a leggere se nn esiste la definizione del componente principale passo in ingresso
            Return RecuperaDefinizioneDistintaAlternativa(DBdata, Nothing, Padre, CodiceFiglio, LineaProduzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks for the Padre to CodiceFiglio link on the given line in dt_distin_alt first. If there
    ''' is none, it reads the same link from dt_distin. The definition is then built from the row
    ''' found, and the True or False flag passed to the filler tells it which table the row came
    ''' from.
    ''' </summary>
    Public Overloads Function RecuperaDefinizioneDistintaAlternativa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Padre As String, ByVal CodiceFiglio As String, ByVal LineaProduzione As String) As DefinizioneDistintaBaseAlternativa
        Try

            Dim RowFiglio As DataRow
            Dim TabellaFigli As DataTable
            Dim AdapterFigli As OdbcDataAdapter
            Dim DefinizioneDistintaAlternativa As New DefinizioneDistintaBaseAlternativa
            Dim SQLString As String
            Dim ComandoSql As OdbcCommand

            'se sono alternativo vado a cercarmi prima sulla tabella DT_DISTIN_ALT poi vado a leggere se nn esiste la definizione del componente principale passo in ingresso
            SQLString = "SELECT * FROM dt_distin_alt WHERE " _
                                & "DITTA='" & Login.Azienda & "' AND " _
                                & "STATO=''"
            ' This lookup has no validity-date filter, so any active row for the pair and line
            ' matches, whatever its date range.
            SQLString &= " AND CODICE ='" & Utility.ValidateString(If(CodiceFiglio, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "'"
            SQLString &= " AND PADRE='" & Utility.ValidateString(If(Padre, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "'"
            SQLString &= " AND LINEAPRODUZIONE='" & Utility.ValidateString(If(LineaProduzione, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "'"

            If DBdataTran Is Nothing Then
                ComandoSql = New OdbcCommand(SQLString, DBdata)
            Else
                ComandoSql = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            AdapterFigli = New OdbcDataAdapter(ComandoSql)
            TabellaFigli = New DataTable
            AdapterFigli.Fill(TabellaFigli)
            ' If several rows match, each one overwrites the previous result, so the definition
            ' returned comes from the last row that was read.
            If TabellaFigli.Rows.Count > 0 Then
                For Each RowFiglio In TabellaFigli.Rows
                    DefinizioneDistintaAlternativa = RiempiStrutturaDefinizioneDistintaBaseAlternativa(RowFiglio, True)
                Next
            Else
                ' dt_distin has no line-specific columns, so constant IMPEGNASOTTO and ESCLUDI
                ' values ('false') and the requested line are selected as extra columns. This
                ' gives the row the same column set the filler reads from an alternative row.
                SQLString = "SELECT *,'false' as IMPEGNASOTTO,'false' as ESCLUDI,'" & Utility.ValidateString(If(LineaProduzione, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "' AS LINEAPRODUZIONE FROM dt_distin WHERE " _
                                    & "DITTA='" & Login.Azienda & "' AND " _
                                    & "STATO=''"

                SQLString &= " AND CODICE ='" & Utility.ValidateString(If(CodiceFiglio, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "'"
                SQLString &= " AND PADRE='" & Utility.ValidateString(If(Padre, ""), CType(4, TelnoVan.TelnoVan.MatchType)) & "'"

                'recupero i parametri relativamente al Compontente passo in ingresso
                If DBdataTran Is Nothing Then
                    ComandoSql = New OdbcCommand(SQLString, DBdata)
                Else
                    ComandoSql = New OdbcCommand(SQLString, DBdata, DBdataTran)
                End If

                AdapterFigli = New OdbcDataAdapter(ComandoSql)
                TabellaFigli = New DataTable
                AdapterFigli.Fill(TabellaFigli)
                ' If neither table has the link, the loop does not run and the method returns the
                ' empty DefinizioneDistintaBaseAlternativa created at the start. Nothing is
                ' returned only when an exception occurs.
                For Each RowFiglio In TabellaFigli.Rows
                    DefinizioneDistintaAlternativa = RiempiStrutturaDefinizioneDistintaBaseAlternativa(RowFiglio, False)
                Next
            End If

            Return (DefinizioneDistintaAlternativa)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Insermiento di un nuovo figlio associato a un padre selezionato (in DBSINCRODATI)
    ''' </summary>
    ''' <param name="CodiceFiglio">Codice del componente che andrà inserito come figlio</param>
    Public Overloads Function AggiungiFiglio(ByVal CodicePadre As String, ByVal CodiceFiglio As String, ByVal Coefficiente As Decimal, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Sequenza As Integer, ByVal Recupero As Boolean, ByVal Scarto As Decimal, ByVal FaseProduzioneAssociata As String, ByVal RiallineaDistintaProdDaGriglia As Boolean) As Boolean
        ' Transactional wrapper. It opens a connection, begins a transaction, and commits only
        ' when the worker returns True. On any failure it logs, rolls back and returns False, so
        ' the insert, the level update and the realignment are kept together or discarded
        ' together.
        Dim DBSINCRODATI As New OdbcConnection
        Dim DBsincroTran As OdbcTransaction = Nothing

        Try

            DBSINCRODATI.ConnectionString = Login.DBAziendaString
            DBSINCRODATI.Open()
            DBsincroTran = DBSINCRODATI.BeginTransaction()

            If Not AggiungiFiglio(DBSINCRODATI, DBsincroTran, CodicePadre, CodiceFiglio, Coefficiente, DataInizio, DataFine, Sequenza, Recupero, Scarto, FaseProduzioneAssociata, RiallineaDistintaProdDaGriglia) Then
                Throw New Exception("impossibile aggiungere figlio")
            End If

            DBsincroTran.Commit()

            DBSINCRODATI.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBsincroTran is still Nothing if the connection failed to open or the transaction
            ' failed to begin, and in that case there is nothing to roll back.
            If DBsincroTran IsNot Nothing Then DBsincroTran.Rollback()
            Return False
        Finally
            If DBSINCRODATI.State <> ConnectionState.Closed Then DBSINCRODATI.Close()
        End Try
    End Function

    ''' <summary>
    ''' Insermiento di un nuovo figlio associato a un padre selezionato (in DBSINCRODATI)
    ''' </summary>
    ''' <param name="CodiceFiglio">Codice del componente che andrà inserito come figlio</param>
    Public Overloads Function AggiungiFiglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodicePadre As String, ByVal CodiceFiglio As String, ByVal Coefficiente As Decimal, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Sequenza As Integer, ByVal Recupero As Boolean, ByVal Scarto As Decimal, ByVal FaseProduzioneAssociata As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        ' Inserts one standard link in dt_distin. It then raises the child's recorded
        ' bill-of-materials level in an_prod when the new position is deeper, and can realign the
        ' parent's bill from its grid. Any failure returns False, and the caller's transaction is
        ' left for the caller to roll back.
        Dim SQLString As String

        Try

            'compongo la stringa sql di inseriemnto di nuoi figli
            SQLString = "INSERT INTO dt_distin(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,PADRE,CODICE,SEQUENZA,DATAINIZIO,DATAFINE,COEFFICIENTE,FORMULA,RECUPERO,SCARTO,FASEPRODUZIONEASSOCIATA)"
            ' The first values are fixed: INUSE 0, empty USERINUSE and PRGINUSE, the current user
            ' as PWUTENTE, an empty PWPROGRAMMA, the current company, and an empty STATO, so the
            ' new row counts as active for the lookups above.
            SQLString &= " VALUES(0,'','','" & Login.Utente & "','','" & Login.Azienda & "','',"
            SQLString &= "'" & Utility.ValidateString(CodicePadre, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            SQLString &= "'" & Utility.ValidateString(CodiceFiglio, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            SQLString &= Sequenza & ","
            SQLString &= DataInizio & ","
            SQLString &= DataFine & ","
            ' The coefficient is rounded to 8 decimals, and any comma is replaced by a point so
            ' the literal parses as a SQL number under a comma-decimal culture. For example,
            ' 1.234567891 becomes 1.23456789, which a comma culture prints as "1,23456789" and the
            ' Replace turns into "1.23456789".
            SQLString &= Math.Round(Coefficiente, 8).ToString.Replace(",", ".") & ","
            SQLString &= "''" & ","
            If Recupero Then
                SQLString &= "'true',"
            Else
                SQLString &= "'false',"
            End If
            SQLString &= Math.Round(Scarto, 8).ToString.Replace(",", ".") & ","
            SQLString &= "'" & Utility.ValidateString(FaseProduzioneAssociata, CType(4, TelnoVan.TelnoVan.MatchType)) & "')"

            'creo il comendo
            Dim DBdataCmd As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)

            'eseguo la query
            If DBdataCmd.ExecuteNonQuery <> 1 Then
                ' Exactly one inserted row is required; any other count aborts the method before
                ' the level bookkeeping runs.
                Throw New Exception("er_AggiungiFiglio")
            End If

            'calcolo e aggiorno il livello minimo della distinta base
            Dim LivelloPadre As Integer = CalcolaLivelloAttuale(DBdata, DBdataTran, CodicePadre)
            ' The child sits one level below its parent. For example, a parent at level 2 puts the
            ' child at level 3.
            Dim LivelloAttualeComponente As Integer = LivelloPadre + 1

            ''carico nella variabile lock LivelloMinimoDistinta se precedentemente definito
            SQLString = "SELECT LIVELLOMINIMODISTINTABASE FROM an_prod WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CODICE='" & Utility.ValidateString(CodiceFiglio, CType(4, TelnoVan.TelnoVan.MatchType)) & "'"

            ' The an_prod row can belong to the current company or have an empty or NULL DITTA. If
            ' there is no row, or LIVELLOMINIMODISTINTABASE is NULL, no level is written.
            DBdataCmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim LivList As Object = DBdataCmd.ExecuteScalar

            ' The stored level is only ever raised. For example, a stored 1 with a new level of 3
            ' is updated to 3, while a stored 4 is left unchanged, so the value stays at the
            ' deepest level at which the component is used.
            If LivList IsNot Nothing AndAlso LivList IsNot DBNull.Value Then
                'se minore del LivelloMinimodistintabase del componente corrente allora aggiorno il valore
                If LivelloAttualeComponente > Integer.Parse(LivList) Then

                    'setto il nuovo valore di Livello distinta
                    Dim Filtri As New Specialized.StringCollection From {$"(DITTA IS NULL OR DITTA='' OR DITTA='{Login.Azienda}')", $"CODICE='{Utility.ValidateString(CodiceFiglio, CType(4, TelnoVan.TelnoVan.MatchType))}'"}
                    ' SetFlag must report exactly one updated row. If it affects zero rows or more
                    ' than one row, the whole operation fails.
                    If Utility.SetFlag(DBdata, DBdataTran, "an_prod", LivelloAttualeComponente, "LIVELLOMINIMODISTINTABASE", Filtri) <> 1 Then
                        Throw New Exception("er_settalivellominimodistintabase")
                    End If

                End If
            End If

            ' Realignment is optional and runs last, after the insert and the level update. Its
            ' failure makes the method return False, so the transactional wrapper rolls everything
            ' back.
            If RiallineaProdDaGriglia Then
                ' La distinta base del padre deve sempre essere allineata con la griglia 
                If Not RiallineaDistintaProdDaGriglia(DBdata, DBdataTran, CodicePadre) Then Throw New Exception("er_RiallineaDistintaProdDaGriglia")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Insermiento di un nuovo figlio associato a un padre selezionato (in DBSINCRODATI)
    ''' </summary>
    ''' <param name="CodiceFiglio">Codice del componente che andrà inserito come figlio</param>
    Public Overloads Function AggiungiFiglioAlternativo(ByVal CodicePadre As String, ByVal CodiceFiglio As String, ByVal Coefficiente As Decimal, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Sequenza As Integer, ByVal Recupero As Boolean, ByVal Scarto As Decimal, ByVal FaseProduzioneAssociata As String, ByVal LineaProduzione As String, ByVal ImpegnaSotto As Boolean, ByVal Escludi As Boolean) As Boolean
        ' The same transactional wrapper as AggiungiFiglio, around the alternative-table insert,
        ' with the same commit, rollback and close behaviour.
        Dim DBSINCRODATI As New OdbcConnection
        Dim DBsincroTran As OdbcTransaction = Nothing

        Try

            DBSINCRODATI.ConnectionString = Login.DBAziendaString
            DBSINCRODATI.Open()
            DBsincroTran = DBSINCRODATI.BeginTransaction()

            If Not AggiungiFiglioAlternativo(DBSINCRODATI, DBsincroTran, CodicePadre, CodiceFiglio, Coefficiente, DataInizio, DataFine, Sequenza, Recupero, Scarto, FaseProduzioneAssociata, LineaProduzione, ImpegnaSotto, Escludi) Then
                Throw New Exception("impossibile aggiungere figlio")
            End If

            DBsincroTran.Commit()

            DBSINCRODATI.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBsincroTran IsNot Nothing Then DBsincroTran.Rollback()
            Return False
        Finally
            If DBSINCRODATI.State <> ConnectionState.Closed Then DBSINCRODATI.Close()
        End Try
    End Function

    ''' <summary>
    ''' Insermiento di un nuovo figlio associato a un padre selezionato (in DBSINCRODATI)
    ''' </summary>
    ''' <param name="CodiceFiglio">Codice del componente che andrà inserito come figlio</param>
    Public Overloads Function AggiungiFiglioAlternativo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodicePadre As String, ByVal CodiceFiglio As String, ByVal Coefficiente As Decimal, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Sequenza As Integer, ByVal Recupero As Boolean, ByVal Scarto As Decimal, ByVal FaseProduzioneAssociata As String, ByVal LineaProduzione As String, ByVal ImpegnaSotto As Boolean, ByVal Escludi As Boolean) As Boolean
        ' Inserts one link into dt_distin_alt for the given production line. Unlike
        ' AggiungiFiglio, it does no level recalculation and no grid realignment.
        Dim SQLString As String

        Try

            ' Counts the rows on this line where CodicePadre itself appears as a component in the
            ' alternative table. This check does not filter on company or STATO.
            SQLString = "SELECT COUNT(*) FROM dt_distin_alt WHERE LINEAPRODUZIONE='" & Utility.ValidateString(LineaProduzione, CType(4, TelnoVan.TelnoVan.MatchType)) & "' AND CODICE = '" & Utility.ValidateString(CodicePadre, CType(4, TelnoVan.TelnoVan.MatchType)) & "'"
            Dim DBdataCmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim SeAlternativoPadre As Boolean = False
            If DBdataCmd.ExecuteScalar > 0 Then
                'se il padre è alternativo allora anche il nuovo figlio deve esserlo per forza su quella linea 
                SeAlternativoPadre = True
            End If
            'compongo la stringa sql di inseriemnto di nuoi figli
            SQLString = "INSERT INTO dt_distin_alt(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,PADRE,CODICE,SEQUENZA,DATAINIZIO,DATAFINE,COEFFICIENTE,FORMULA,RECUPERO,SCARTO,FASEPRODUZIONEASSOCIATA,LINEAPRODUZIONE,IMPEGNASOTTO,ESCLUDI)"
            SQLString &= " VALUES(0,'','','" & Login.Utente & "','','" & Login.Azienda & "','',"
            SQLString &= "'" & Utility.ValidateString(CodicePadre, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            SQLString &= "'" & Utility.ValidateString(CodiceFiglio, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            SQLString &= Sequenza & ","
            SQLString &= DataInizio & ","
            SQLString &= DataFine & ","
            ' Here the coefficient is rounded to 4 decimals, not the 8 used for dt_distin. For
            ' example, 1.23456 becomes 1.2346 before the comma is swapped for a point.
            SQLString &= Math.Round(Coefficiente, 4).ToString.Replace(",", ".") & ","
            SQLString &= "''" & ","
            If Recupero Then
                SQLString &= "'true',"
            Else
                SQLString &= "'false',"
            End If
            ' Scarto is written without rounding; only the decimal comma is replaced by a point.
            SQLString &= Scarto.ToString.Replace(",", ".") & ","
            SQLString &= "'" & Utility.ValidateString(FaseProduzioneAssociata, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            SQLString &= "'" & Utility.ValidateString(LineaProduzione, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            ' Boolean flags are stored as the string literals 'true' and 'false', in the same way
            ' as RECUPERO.
            If ImpegnaSotto Then
                SQLString &= "'true',"
            Else
                SQLString &= "'false',"
            End If
            If Escludi Then
                SQLString &= "'true'"
            Else
                SQLString &= "'false'"
            End If
            SQLString &= ")"

            'creo il comendo
            DBdataCmd = New OdbcCommand(SQLString, DBdata, DBdataTran)

            'eseguo la query
            If DBdataCmd.ExecuteNonQuery <> 1 Then
                ' Any affected-row count other than one is treated as a failed insert.
                Throw New Exception("er_AggiungiFiglio")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Transactional wrapper for the regrouping operation. The insert, the deletes, the move of
    ''' children and the level update are committed together or rolled back together.
    ''' </summary>
    Public Overloads Function RaggruppaFigli(ByVal CodicePadre As String, ByVal CodiceFiglio As String, ByVal Coefficiente As Decimal, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Sequenza As Integer, ByVal Recupero As Boolean, ByVal Scarto As Decimal, ByVal FaseProduzioneAssociata As String, ByVal RiallineaDistintaProdDaGriglia As Boolean) As Boolean

        Dim DBSINCRODATI As New OdbcConnection
        Dim DBsincroTran As OdbcTransaction = Nothing

        Try

            DBSINCRODATI.ConnectionString = Login.DBAziendaString
            DBSINCRODATI.Open()
            DBsincroTran = DBSINCRODATI.BeginTransaction()

            If Not RaggruppaFigli(DBSINCRODATI, DBsincroTran, CodicePadre, CodiceFiglio, Coefficiente, DataInizio, DataFine, Sequenza, Recupero, Scarto, FaseProduzioneAssociata, RiallineaDistintaProdDaGriglia) Then
                Throw New Exception("impossibile aggiungere figlio")
            End If

            DBsincroTran.Commit()

            DBSINCRODATI.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBsincroTran IsNot Nothing Then DBsincroTran.Rollback()
            Return False
        Finally
            If DBSINCRODATI.State <> ConnectionState.Closed Then DBSINCRODATI.Close()
        End Try
    End Function

    ''' <summary>
    ''' Makes CodiceFiglio a new child of CodicePadre and moves all of the parent's other children
    ''' under it. For example, if P has A, B and C, and G already has B, the method inserts P to G,
    ''' deletes P to B, and moves A and C under G, leaving P to G and G to A, B and C.
    ''' </summary>
    Public Overloads Function RaggruppaFigli(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodicePadre As String, ByVal CodiceFiglio As String, ByVal Coefficiente As Decimal, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Sequenza As Integer, ByVal Recupero As Boolean, ByVal Scarto As Decimal, ByVal FaseProduzioneAssociata As String, ByVal RiallineaProdDaGriglia As Boolean) As Boolean
        Dim SQLString As String

        Try

            'compongo la stringa sql di inseriemnto di nuoi figli
            SQLString = "INSERT INTO dt_distin(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,PADRE,CODICE,SEQUENZA,DATAINIZIO,DATAFINE,COEFFICIENTE,FORMULA,RECUPERO,SCARTO,FASEPRODUZIONEASSOCIATA)"
            SQLString &= " VALUES(0,'','','" & Login.Utente & "','','" & Login.Azienda & "','',"
            SQLString &= "'" & Utility.ValidateString(CodicePadre, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            SQLString &= "'" & Utility.ValidateString(CodiceFiglio, CType(4, TelnoVan.TelnoVan.MatchType)) & "',"
            SQLString &= Sequenza & ","
            SQLString &= DataInizio & ","
            SQLString &= DataFine & ","
            SQLString &= Math.Round(Coefficiente, 8).ToString.Replace(",", ".") & ","
            SQLString &= "''" & ","
            If Recupero Then
                SQLString &= "'true',"
            Else
                SQLString &= "'false',"
            End If
            SQLString &= Math.Round(Scarto, 8).ToString.Replace(",", ".") & ","
            SQLString &= "'" & Utility.ValidateString(FaseProduzioneAssociata, CType(4, TelnoVan.TelnoVan.MatchType)) & "')"

            'creo il comendo
            Dim DBdataCmd As OdbcCommand = New OdbcCommand(SQLString, DBdata, DBdataTran)

            'eseguo la query
            If DBdataCmd.ExecuteNonQuery <> 1 Then
                ' The regrouping continues only if the link to the new intermediate code was
                ' inserted as exactly one row.
                Throw New Exception("er_RaggruppaFigli")
            End If

            ' Rimuovendo il codice 0 tutti i suoi figli diventano automaticamente figli del codice CodiceFiglio
            SQLString = "SELECT CODICE FROM dt_distin WHERE DITTA = '" + Login.Azienda + "' AND PADRE = '" + Utility.ValidateString(CodiceFiglio, CType(4, TelnoVan.TelnoVan.MatchType)) + "'"
            ' Collects the codes that are already children of CodiceFiglio, so that these links
            ' can be removed from CodicePadre before the move instead of being duplicated under
            ' CodiceFiglio.
            Dim elencofigli = Utility.GetIEnumerator(DBdata, DBdataTran, SQLString, Nothing)
            Dim listacodici As New List(Of String)
            While elencofigli.MoveNext
                listacodici.Add(elencofigli.Current("CODICE"))
            End While

            ' If CodiceFiglio has no children yet, there is nothing to delete and this step is
            ' skipped.
            If listacodici.Count > 0 Then

                Dim Filtri As New Specialized.StringCollection()

                Filtri.Add($"DITTA='{Login.Azienda}'")
                Filtri.Add($"PADRE='{Utility.ValidateString(If(CodicePadre, ""), CType(4, TelnoVan.TelnoVan.MatchType))}'")
                Filtri.Add($"CODICE IN ({listacodici.ToSqList(Login)})")

                ' Only a negative result counts as failure here, so deleting zero rows is
                ' accepted.
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_distin", Filtri, False) < 0 Then
                    Throw New Exception("er_EliminaDistinta")
                End If
            End If

            ' Moves every remaining child of CodicePadre under CodiceFiglio. The CODICE <>
            ' CodiceFiglio condition keeps the link just inserted from being turned into a
            ' self-reference.
            SQLString = "UPDATE dt_distin SET PADRE = '" + Utility.ValidateString(CodiceFiglio, CType(4, TelnoVan.TelnoVan.MatchType)) + "' " &
                        "WHERE PADRE = '" + Utility.ValidateString(CodicePadre, CType(4, TelnoVan.TelnoVan.MatchType)) + "' " &
                        "  AND CODICE <> '" + Utility.ValidateString(CodiceFiglio, CType(4, TelnoVan.TelnoVan.MatchType)) + "'" &
                        "  AND DITTA = '" + Login.Azienda + "'"

            DBdataCmd = New OdbcCommand(SQLString, DBdata, DBdataTran)

            ' Zero moved rows is accepted. The level is recalculated only after the move, so it
            ' reflects the new structure.
            If DBdataCmd.ExecuteNonQuery < 0 Then
                Throw New Exception("er_UpdateFigli")
            Else

                Dim livelloNuovoFiglio As Integer = CalcolaLivelloAttuale(DBdata, DBdataTran, CodiceFiglio)

                ' The CASE raises LIVELLOMINIMODISTINTABASE only when the stored value is lower.
                ' For example, a computed level of 3 replaces a stored 2 but leaves a stored 5
                ' unchanged. This update filters by CODICE alone.
                SQLString = String.Format("UPDATE an_prod SET LIVELLOMINIMODISTINTABASE = CASE WHEN LIVELLOMINIMODISTINTABASE < {0} THEN {1} ELSE LIVELLOMINIMODISTINTABASE END",
                                                livelloNuovoFiglio, livelloNuovoFiglio) +
                            String.Format(" WHERE CODICE = '{0}'", Utility.ValidateSQL(CodiceFiglio))
                DBdataCmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
                DBdataCmd.ExecuteNonQuery()
            End If

            ' As in AggiungiFiglio, an optional realignment of the parent's bill runs last, and
            ' its failure rolls back the whole regrouping in the wrapper.
            If RiallineaProdDaGriglia Then
                ' La distinta base del padre deve sempre essere allineata con la griglia 
                If Not RiallineaDistintaProdDaGriglia(DBdata, DBdataTran, CodicePadre) Then Throw New Exception("er_RiallineaDistintaProdDaGriglia")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Transactional wrapper for regrouping on the alternative table. It opens a connection, begins
    ''' a transaction, delegates with the production line and the IMPEGNASOTTO and ESCLUDI flags,
    ''' and commits only when the worker returns True. Otherwise it logs, rolls back and returns
    ''' False.
    ''' </summary>
    Public Overloads Function RaggruppaFigliAlternativo(ByVal CodicePadre As String, ByVal CodiceFiglio As String, ByVal Coefficiente As Decimal, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal Sequenza As Integer, ByVal Recupero As Boolean, ByVal Scarto As Decimal, ByVal FaseProduzioneAssociata As String, ByVal LineaProduzione As String, ByVal ImpegnaSotto As Boolean, ByVal Escludi As Boolean) As Boolean

        Dim DBSINCRODATI As New OdbcConnection
        Dim DBsincroTran As OdbcTransaction = Nothing

        Try

            DBSINCRODATI.ConnectionString = Login.DBAziendaString
            DBSINCRODATI.Open()
            DBsincroTran = DBSINCRODATI.BeginTransaction()

            If Not RaggruppaFigliAlternativo(DBSINCRODATI, DBsincroTran, CodicePadre, CodiceFiglio, Coefficiente, DataInizio, DataFine, Sequenza, Recupero, Scarto, FaseProduzioneAssociata, LineaProduzione, ImpegnaSotto, Escludi) Then
                Throw New Exception("impossibile aggiungere figlio")
            End If

            DBsincroTran.Commit()

            DBSINCRODATI.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBsincroTran IsNot Nothing Then DBsincroTran.Rollback()
            Return False
        Finally
            If DBSINCRODATI.State <> ConnectionState.Closed Then DBSINCRODATI.Close()
        End Try
    End Function

End Class
