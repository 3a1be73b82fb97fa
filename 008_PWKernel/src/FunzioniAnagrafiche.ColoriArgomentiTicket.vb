Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniAnagrafiche

#Region " Variabili e Proprietà "


#End Region

#Region " Metodi Pubblici "

#Region " Colori"

    ''' <summary>
    ''' Reads one colour by its numeric code, optionally limited to the current company's rows and
    ''' shared rows, and returns it as a Colore filled by RiempiStrutturaColore. The delete, cancel
    ''' and restore colour overloads use it as an existence check, treating a CodiceColore of zero
    ''' or less as not found.
    ''' </summary>
    Public Function RecuperaColore(ByRef DBdata As OdbcConnection,
                                   ByRef DBdataTran As OdbcTransaction,
                                   ByVal Codice As Integer,
                                   ByVal UsaDitta As Boolean) As Colore

        Try

            ' Returned unchanged when no row matches, so a missing code gives the same result as a
            ' failed query.
            Dim StrutturaReturn As New Colore
            ' Codice is an Integer, so it is concatenated as a bare number: Codice = 7 gives
            ' "SELECT * FROM pw_color WHERE CODICE=7".
            Dim StrSQL As String = "SELECT * FROM pw_color WHERE CODICE=" & Codice
            'Se modificato al campo ditta correggere anche in c16-AnagraficaColori
            If UsaDitta Then
                ' Accepts rows not tied to any company (DITTA NULL or empty) as well as rows of
                ' Login.Azienda; with UsaDitta False every company's row with that code can match.
                StrSQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            ' When the connection already has a pending local transaction, the ODBC provider
            ' requires the command to carry it, which is why the transaction is attached whenever
            ' one is supplied.
            Dim dbcom As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbcom = New OdbcCommand(StrSQL, DBdata)
            Else
                dbcom = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If

            Dim dbRead As OdbcDataReader = dbcom.ExecuteReader
            ' Each row read overwrites the previous result, so if several rows share the code (for
            ' example one shared and one company-specific), the last one returned by the database
            ' wins.
            While dbRead.Read
                StrutturaReturn = RiempiStrutturaColore(dbRead)
            End While
            ' The reader is closed before returning because the callers go on to run a delete or
            ' update on the same connection, which cannot start while a reader is still open on
            ' it.
            dbRead.Close()

            Return StrutturaReturn

        Catch ex As Exception
            ' Errors are logged and swallowed; the caller receives a new, unfilled Colore and
            ' cannot tell a failure from a missing row.
            Utility.LogRecord(ex, Login.Utente)
            Return New Colore
        End Try

    End Function

    ''' <summary>Inserisce record su colori</summary>
    ''' <remarks>4P20220922</remarks>
    Public Function InserisciColore(ByVal DescrizioneColore As String,
                                    ByVal CodiceHexColore As String,
                                    ByVal UsaDitta As Boolean) As Boolean

        ' Used only to build the exception message that moves control to the rollback branch.
        Const Mymodule As String = "InserisciColore"
        Dim TranCliDBParam As OdbcTransaction = Nothing
        ' Each wrapper call owns a fresh connection, so its transaction is independent of any
        ' other work in progress.
        Dim ConnCliDBParam As New OdbcConnection

        Try

            'Apro connessione al db parametri
            ConnCliDBParam.ConnectionString = Login.DBAziendaString
            ' If Open fails, TranCliDBParam is still Nothing, which is why the catch checks it
            ' before rolling back.
            ConnCliDBParam.Open()

            'avvio transazione sul database parametri
            TranCliDBParam = ConnCliDBParam.BeginTransaction

            'inserimento record su database parametri
            If Not InserisciColore(ConnCliDBParam, TranCliDBParam, DescrizioneColore, CodiceHexColore, UsaDitta) Then Throw New Exception("er_" & Mymodule)

            ' Reached only when the inner overload returned True; any False is turned into an
            ' exception above and never committed.
            TranCliDBParam.Commit()
            ConnCliDBParam.Close()
            Return True

        Catch ex As Exception
            ' Undoes the insert when the inner overload reported failure or the commit itself
            ' threw.
            If TranCliDBParam IsNot Nothing Then TranCliDBParam.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Covers the exception paths, where the explicit Close before Return True was skipped.
            If ConnCliDBParam.State <> ConnectionState.Closed Then ConnCliDBParam.Close()
        End Try

    End Function

    ''' <summary>Inserisce record su colori</summary>
    Public Function InserisciColore(ByRef DBdata As OdbcConnection,
                                    ByRef DBdataTran As OdbcTransaction,
                                    ByVal DescrizioneColore As String,
                                    ByVal CodiceHexColore As String,
                                    ByVal UsaDitta As Boolean) As Boolean
        Try

            ' The column order here must match the VALUES list built below, item for item.
            Dim StrSQL As String = "INSERT INTO pw_color " &
                                   "(INUSE," &
                                   "USERINUSE," &
                                   "PRGINUSE," &
                                   "PWDATA," &
                                   "PWUTENTE," &
                                   "PWPROGRAMMA," &
                                   "DITTA," &
                                   "STATO," &
                                   "DESCRIZIONE," &
                                   "CODCOLORE)"

            ' INUSE is written as 0 and USERINUSE and PRGINUSE as empty; PWDATA comes from the
            ' database clock, not the client, while PWUTENTE and PWPROGRAMMA record the current
            ' user and application.
            StrSQL &= " VALUES(0,'','',CURRENT_TIMESTAMP," &
                      "'" & Login.Utente & "'," &
                      "'" & Login.ApplicazioneDelTab & "',"
            'Se modificato al campo ditta correggere anche in c16-AnagraficaColori
            If UsaDitta Then
                ' With UsaDitta the row belongs to the current company; otherwise DITTA is empty,
                ' which the company filters used elsewhere in this class also accept.
                StrSQL &= "'" & Login.Azienda & "',"
            Else
                StrSQL &= "'',"
            End If
            ' New colours start with an empty STATO, the same value RipristinaColore writes back
            ' after AnnullaColore has set it to 'A'.
            StrSQL &= "'',"
            ' Description and hex code are bound as parameters instead of being concatenated, so
            ' quotes in them do not affect the statement.
            StrSQL &= "?," &
                      "?" &
                      ")"

            Dim dbCom As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbCom = New OdbcCommand(StrSQL, DBdata)
            Else
                dbCom = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            ' OdbcCommand binds "?" markers by position and ignores the parameter names, so these
            ' two Add calls must stay in the same order as DESCRIZIONE and CODCOLORE in the
            ' statement; Nothing is sent as an empty string.
            dbCom.Parameters.AddWithValue("@DESCRIZIONE", If(DescrizioneColore, ""))
            dbCom.Parameters.AddWithValue("@CODCOLORE", If(CodiceHexColore, ""))

            Dim recordInseriti As Integer = dbCom.ExecuteNonQuery
            ' An insert that reports no affected row is treated as a failure, so the wrapper rolls
            ' back.
            If recordInseriti <= 0 Then Throw New Exception("er_InserisciColore")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>Modifica record su colori</summary>
    ''' <remarks>4P20220922</remarks>
    Public Function ModificaColore(ByVal Codice As Integer,
                                   ByVal DescrizioneColore As String,
                                   ByVal CodiceHexColore As String,
                                   ByVal UsaDitta As Boolean) As Boolean

        Const Mymodule As String = "ModificaColore"
        Dim TranCliDBParam As OdbcTransaction = Nothing
        Dim ConnCliDBParam As New OdbcConnection

        Try

            'Apro connessione al db parametri
            ConnCliDBParam.ConnectionString = Login.DBAziendaString
            ConnCliDBParam.Open()

            'avvio transazione sul database parametri
            TranCliDBParam = ConnCliDBParam.BeginTransaction

            'modifico record su database parametri
            If Not ModificaColore(ConnCliDBParam, TranCliDBParam, Codice, DescrizioneColore, CodiceHexColore, UsaDitta) Then Throw New Exception("er_" & Mymodule)

            TranCliDBParam.Commit()
            ConnCliDBParam.Close()
            Return True

        Catch ex As Exception
            If TranCliDBParam IsNot Nothing Then TranCliDBParam.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ConnCliDBParam.State <> ConnectionState.Closed Then ConnCliDBParam.Close()
        End Try

    End Function

    ''' <summary>Modifica Record su colori</summary>
    ''' <remarks>4P20220922</remarks>
    Public Function ModificaColore(ByRef DBdata As OdbcConnection,
                                       ByRef DBdataTran As OdbcTransaction,
                                       ByVal Codice As Integer,
                                       ByVal DescrizioneColore As String,
                                   ByVal CodiceHexColore As String,
                                       ByVal UsaDitta As Boolean) As Boolean
        Try

            ' Only audit fields, description and hex code are changed; DITTA, STATO and the in-use
            ' fields keep their stored values.
            Dim StrSql As String = "UPDATE pw_color SET"
            StrSql &= " PWDATA=CURRENT_TIMESTAMP,"
            StrSql &= " PWUTENTE='" & Login.Utente & "',"
            StrSql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' The description is inlined after Utility.ValidateString with MatchType.Stringa,
            ' while the hex code on the next line goes through the single "?" parameter.
            StrSql &= " DESCRIZIONE='" & Utility.ValidateString(If(DescrizioneColore, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            StrSql &= " CODCOLORE=?"

            ' The row is identified only by its numeric code, optionally narrowed by the company
            ' filter below.
            StrSql &= " WHERE CODICE = " & Codice

            'Se modificato al campo ditta correggere anche in c16-AnagraficaColori
            If UsaDitta Then
                StrSql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            ' The transaction is passed even when it is Nothing, which gives a command with no
            ' transaction; this overload is therefore usable on its own connection too.
            Dim dbCom As OdbcCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
            dbCom.Parameters.AddWithValue("@CODCOLORE", If(CodiceHexColore, ""))

            Dim recordInseriti As Integer = dbCom.ExecuteNonQuery
            ' Exactly one row must change: zero (unknown code, or a row of another company) and
            ' more than one (the same code visible as shared and company rows) both fail and roll
            ' back.
            If recordInseriti <> 1 Then Throw New Exception("er_modificacolore")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>Elimina record da tabella dei colori </summary>
    ''' <remarks>4P20220922</remarks>
    Public Function EliminaColore(ByVal Codice As String,
                                    ByVal UsaDitta As Boolean) As Boolean

        Const Mymodule As String = "EliminaColore"
        Dim TranCliDBParam As OdbcTransaction = Nothing
        Dim ConnCliDBParam As New OdbcConnection

        Try

            'Apro connessione al db parametri
            ConnCliDBParam.ConnectionString = Login.DBAziendaString
            ConnCliDBParam.Open()

            'avvio transazione sul database parametri
            TranCliDBParam = ConnCliDBParam.BeginTransaction

            'cancello record dalla tabella colori 
            If Not EliminaColore(ConnCliDBParam, TranCliDBParam, Codice, UsaDitta) Then Throw New Exception("er_" & Mymodule)

            TranCliDBParam.Commit()
            ConnCliDBParam.Close()
            Return True

        Catch ex As Exception
            If TranCliDBParam IsNot Nothing Then TranCliDBParam.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ConnCliDBParam.State <> ConnectionState.Closed Then ConnCliDBParam.Close()
        End Try

    End Function

    ''' <summary>Elimina record dalla tabella dei colori</summary>
    ''' <remarks>4P20220922</remarks>
    Public Function EliminaColore(ByRef DBdata As OdbcConnection,
                                     ByRef DBdataTran As OdbcTransaction,
                                     ByVal Codice As String,
                                     ByVal UsaDitta As Boolean) As Boolean
        Try

            ' Codice arrives as a string and is converted with CInt, so "12" becomes 12; text that
            ' cannot be converted throws, which is caught and reported as False.
            Dim Cmx As Colore = RecuperaColore(DBdata, DBdataTran, CInt(Codice), UsaDitta)
            ' Stops before deleting when the colour is not visible under the same company filter
            ' in this transaction.
            If Cmx.CodiceColore <= 0 Then Throw New Exception("er_RecuperaColore_" & Codice)

            Dim sc As New StringCollection
            ' The delete condition uses the code read back from the database rather than the
            ' caller's string.
            sc.Add("CODICE=" & CStr(Cmx.CodiceColore))
            If UsaDitta Then
                sc.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            End If
            ' The result of Utility.DeleteRecord is compared as a count: zero or less fails, so
            ' the wrapper rolls back instead of committing a delete that removed nothing.
            If Utility.DeleteRecord(DBdata, DBdataTran, "pw_color", sc, True) <= 0 Then Throw New Exception("er_delete_pw_color_" & Codice)
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>Annulla record nella tabella dei colori</summary>
    ''' <remarks>4P20220922</remarks>
    Public Function AnnullaColore(ByVal Codice As String,
                               ByVal UsaDitta As Boolean) As Boolean

        Const Mymodule As String = "AnnullaColore"
        Dim TranCliDBParam As OdbcTransaction = Nothing
        Dim ConnCliDBParam As New OdbcConnection

        Try

            'apro connessione al db parametri
            ConnCliDBParam.ConnectionString = Login.DBAziendaString
            ConnCliDBParam.Open()

            'avvio transazione sul database parametri
            TranCliDBParam = ConnCliDBParam.BeginTransaction

            'annullo record nella tabella dei colori
            If Not AnnullaColore(ConnCliDBParam, TranCliDBParam, Codice, UsaDitta) Then Throw New Exception("er_" & Mymodule)

            TranCliDBParam.Commit()
            ConnCliDBParam.Close()
            Return True

        Catch ex As Exception
            If TranCliDBParam IsNot Nothing Then TranCliDBParam.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ConnCliDBParam.State <> ConnectionState.Closed Then ConnCliDBParam.Close()
        End Try

    End Function

    ''' <summary>Annulla record nella tabella dei colori</summary>
    ''' <remarks>4P20220922</remarks>
    Public Function AnnullaColore(ByRef DBdata As OdbcConnection,
                                  ByRef DBdataTran As OdbcTransaction,
                                  ByVal Codice As String,
                                  ByVal UsaDitta As Boolean
                                 ) As Boolean
        Try

            ' Same existence check as EliminaColore, run inside the same transaction so the cancel
            ' acts only on a colour it has just read.
            Dim Cmx As Colore = RecuperaColore(DBdata, DBdataTran, CInt(Codice), UsaDitta)
            If Cmx.CodiceColore <= 0 Then Throw New Exception("Er_RecuperaColore")

            ' The conditions are collected in a StringCollection for Utility.SetFlag; with
            ' UsaDitta the company condition comes first, then the code.
            Dim sc As New StringCollection
            If UsaDitta Then
                sc.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            End If
            sc.Add("CODICE = " & CStr(Cmx.CodiceColore))
            ' Writes 'A' into STATO for the matching rows, and anything other than exactly 1 in
            ' the returned value is treated as failure, so a code visible twice also rolls back.
            If Utility.SetFlag(DBdata, DBdataTran, "pw_color", "A", "STATO", sc) <> 1 Then Throw New Exception("er_AnnullaColore")
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>Ripristina Record nella tabella dei colori</summary>
    ''' <remarks>4P20220922</remarks>
    Public Function RipristinaColore(ByVal Codice As String,
                               ByVal UsaDitta As Boolean) As Boolean

        Const Mymodule As String = "Ripristinacolore"
        Dim TranCliDBParam As OdbcTransaction = Nothing
        Dim ConnCliDBParam As New OdbcConnection

        Try

            'apro connessione al db parametri
            ConnCliDBParam.ConnectionString = Login.DBAziendaString
            ConnCliDBParam.Open()

            'avvio transazione sul database parametri
            TranCliDBParam = ConnCliDBParam.BeginTransaction

            'ripristino record nella tabella dei colori
            If Not RipristinaColore(ConnCliDBParam, TranCliDBParam, Codice, UsaDitta) Then Throw New Exception("er_" & Mymodule)

            TranCliDBParam.Commit()
            ConnCliDBParam.Close()
            Return True

        Catch ex As Exception
            If TranCliDBParam IsNot Nothing Then TranCliDBParam.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ConnCliDBParam.State <> ConnectionState.Closed Then ConnCliDBParam.Close()
        End Try

    End Function

    ''' <summary>Ripristina Record nella tabella dei colori</summary>
    ''' <remarks>4P20220922</remarks>
    Public Function RipristinaColore(ByRef DBdata As OdbcConnection,
                                  ByRef DBdataTran As OdbcTransaction,
                                  ByVal Codice As String,
                                  ByVal UsaDitta As Boolean
                                 ) As Boolean
        Try

            ' Restore repeats the read-back used by cancel and delete, so a restore of an unknown
            ' code fails before any update is attempted.
            Dim Cmx As Colore = RecuperaColore(DBdata, DBdataTran, CInt(Codice), UsaDitta)
            If Cmx.CodiceColore <= 0 Then Throw New Exception("Er_RecuperaColore")

            Dim sc As New StringCollection
            If UsaDitta Then
                sc.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            End If
            sc.Add("CODICE = " & CStr(Cmx.CodiceColore))
            ' Writes the empty STATO that a new colour starts with, reversing the 'A' set by
            ' AnnullaColore; the returned value must be exactly 1.
            If Utility.SetFlag(DBdata, DBdataTran, "pw_color", "", "STATO", sc) <> 1 Then Throw New Exception("er_RipristinaColore")
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region " Argomenti Ticket"

    ''' <summary>Inserisce record su argomenti ticket</summary>
    ''' <remarks>4P20220922</remarks>
    Public Function InserisciArgomentoTicket(ByVal Codice As String,
                                             ByVal Descrizione As String,
                                             ByVal GrupUtentiAss As String,
                                             ByVal Colore As Integer,
                                             ByVal Icona As Integer,
                                             ByVal GGAlert1InizioDefault As Integer,
                                             ByVal GGAlert2InizioDefault As Integer,
                                             ByVal GGAlert1FineDefault As Integer,
                                             ByVal GGAlert2FineDefault As Integer,
                                             ByVal TipoDocDefault As String,
                                             ByVal UsaDitta As Boolean) As Boolean

        ' Used only to label the logged failure when the inner insert returns False.
        Const Mymodule As String = "InserisciArgomento"
        Dim TranCliDBParam As OdbcTransaction = Nothing
        Dim ConnCliDBParam As New OdbcConnection

        Try

            'Apro connessione al db parametri
            ConnCliDBParam.ConnectionString = Login.DBAziendaString
            ' Same connection and transaction lifecycle as the colour wrappers: open, begin,
            ' delegate, then commit or roll back.
            ConnCliDBParam.Open()

            'avvio transazione sul database parametri
            TranCliDBParam = ConnCliDBParam.BeginTransaction

            'inserimento record su database parametri
            If Not InserisciArgomentoTicket(ConnCliDBParam, TranCliDBParam, Codice, Descrizione, GrupUtentiAss, Colore, Icona,
                                            GGAlert1InizioDefault, GGAlert2InizioDefault, GGAlert1FineDefault, GGAlert2FineDefault,
                                            TipoDocDefault, UsaDitta) Then Throw New Exception("er_InserisciColore")

            ' Committed only after the inner overload confirmed exactly one inserted row.
            TranCliDBParam.Commit()
            ConnCliDBParam.Close()
            Return True

        Catch ex As Exception
            If TranCliDBParam IsNot Nothing Then TranCliDBParam.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ConnCliDBParam.State <> ConnectionState.Closed Then ConnCliDBParam.Close()
        End Try

    End Function

    ''' <summary>Inserisce record su argomenti ticket</summary>
    Public Function InserisciArgomentoTicket(ByRef DBdata As OdbcConnection,
                                   ByRef DBdataTran As OdbcTransaction,
                                   ByVal Codice As String,
                                   ByVal Descrizione As String,
                                   ByVal GrupUtentiAss As String,
                                   ByVal Colore As Integer,
                                   ByVal Icona As Integer,
                                   ByVal GGAlert1InizioDefault As Integer,
                                   ByVal GGAlert2InizioDefault As Integer,
                                   ByVal GGAlert1FineDefault As Integer,
                                   ByVal GGAlert2FineDefault As Integer,
                                   ByVal TipoDocDefault As String,
                                   ByVal UsaDitta As Boolean) As Boolean

        Dim StrSql As String = ""

        Try

            ' Eighteen columns are listed here, and the VALUES list built below must supply
            ' exactly eighteen items in the same order.
            StrSql = "INSERT INTO an_ticket_argo" &
                     " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,GRUPUTENTIASS,COLORE,ICONA,GGALERT1INIZIODEFAULT,GGALERT2INIZIODEFAULT,GGALERT1FINEDEFAULT,GGALERT2FINEDEFAULT,TIPODOCDEFAULT)" &
                     " VALUES(0,'','',"

            ' The timestamp is taken from the database server; user and application come from the
            ' current Login.
            StrSql &= "CURRENT_TIMESTAMP," &
                      "'" & Login.Utente & "'," &
                      "'" & Login.ApplicazioneDelTab & "',"

            ' With UsaDitta the topic is stored under Login.Azienda, otherwise with an empty
            ' DITTA.
            If UsaDitta Then
                StrSql &= "'" & Login.Azienda & "',"
            Else
                StrSql &= "'',"
            End If

            ' STATO starts empty, then CODICE, DESCRIZIONE and GRUPUTENTIASS are "?" parameters,
            ' the six integers are written as literals and TIPODOCDEFAULT is the last "?"; for
            ' example Colore = 5, Icona = 2 and alerts 1, 3, 0, 0 give "'',?,?,?,5,2,1,3,0,0,?)".
            StrSql &= "''," &
                      "?," &
                      "?," &
                      "?," &
                      Colore & "," &
                      Icona & "," &
                      GGAlert1InizioDefault & "," &
                      GGAlert2InizioDefault & "," &
                      GGAlert1FineDefault & "," &
                      GGAlert2FineDefault & "," &
                      "?" &
                      ")"

            Dim dbCom As OdbcCommand = Nothing

            ' When no transaction is supplied the command is created with Nothing and runs outside
            ' any transaction on DBdata.
            If DBdataTran IsNot Nothing Then
                dbCom = New OdbcCommand(StrSql, DBdata, DBdataTran)
            Else
                dbCom = New OdbcCommand(StrSql, DBdata, Nothing)
            End If
            ' ODBC binds by position, so these four Add calls follow the order of the four "?"
            ' markers: CODICE, DESCRIZIONE, GRUPUTENTIASS, TIPODOCDEFAULT; Nothing becomes an
            ' empty string.
            dbCom.Parameters.AddWithValue("@CODICE", If(Codice, ""))
            dbCom.Parameters.AddWithValue("@DESCRIZIONE", If(Descrizione, ""))
            dbCom.Parameters.AddWithValue("@GRUPUTENTIASS", If(GrupUtentiAss, ""))
            dbCom.Parameters.AddWithValue("@TIPODOCDEFAULT", If(TipoDocDefault, ""))

            Dim recordInseriti As Integer = dbCom.ExecuteNonQuery
            ' Anything other than one inserted row is logged with the topic code and reported as
            ' False.
            If recordInseriti <> 1 Then Throw New Exception("er_InserisciArgomento_" & Codice)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>Modifica Record su argomenti ticket</summary>
    ''' <remarks>4P20220924</remarks>
    Public Function ModificaArgomentoTicket(ByVal Codice As String,
                                            ByVal Descrizione As String,
                                            ByVal GrupUtentiAss As String,
                                            ByVal Colore As Integer,
                                            ByVal Icona As Integer,
                                            ByVal GGAlert1InizioDefault As Integer,
                                            ByVal GGAlert2InizioDefault As Integer,
                                            ByVal GGAlert1FineDefault As Integer,
                                            ByVal GGAlert2FineDefault As Integer,
                                            ByVal TipoDocDefault As String,
                                            ByVal UsaDitta As Boolean) As Boolean

        ' Used only in the message that sends a False result to the rollback branch.
        Const Mymodule As String = "ModificaArgomentoTicket"
        Dim TranCliDBParam As OdbcTransaction = Nothing
        Dim ConnCliDBParam As New OdbcConnection

        Try

            'Apro connessione al db parametri
            ConnCliDBParam.ConnectionString = Login.DBAziendaString
            ConnCliDBParam.Open()

            'avvio transazione sul database parametri
            TranCliDBParam = ConnCliDBParam.BeginTransaction

            'modifico record su database parametri
            If Not ModificaArgomentoTicket(ConnCliDBParam, TranCliDBParam, Codice, Descrizione, GrupUtentiAss, Colore, Icona,
                                           GGAlert1InizioDefault, GGAlert2InizioDefault, GGAlert1FineDefault, GGAlert2FineDefault,
                                           TipoDocDefault, UsaDitta) Then Throw New Exception("er_" & Mymodule)

            ' Reached only when the inner update changed exactly one row.
            TranCliDBParam.Commit()
            ConnCliDBParam.Close()
            Return True

        Catch ex As Exception
            If TranCliDBParam IsNot Nothing Then TranCliDBParam.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ConnCliDBParam.State <> ConnectionState.Closed Then ConnCliDBParam.Close()
        End Try

    End Function

    ''' <summary>Modifica Record su argomenti</summary>
    Public Function ModificaArgomentoTicket(ByRef DBdata As OdbcConnection,
                                        ByRef DBdataTran As OdbcTransaction,
                                        ByVal Codice As String,
                                        ByVal Descrizione As String,
                                        ByVal GrupUtentiAss As String,
                                        ByVal Colore As Integer,
                                        ByVal Icona As Integer,
                                        ByVal GGAlert1InizioDefault As Integer,
                                        ByVal GGAlert2InizioDefault As Integer,
                                        ByVal GGAlert1FineDefault As Integer,
                                        ByVal GGAlert2FineDefault As Integer,
                                        ByVal TipoDocDefault As String,
                                        ByVal UsaDitta As Boolean) As Boolean
        Try

            ' Every descriptive field is rewritten on each call, so a caller changing one value
            ' must still pass the current values of all the others.
            Dim StrSql As String = "UPDATE an_ticket_argo SET"
            StrSql &= " PWDATA=CURRENT_TIMESTAMP,"
            StrSql &= " PWUTENTE='" & Login.Utente & "',"
            StrSql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' As in ModificaColore, the description is inlined after ValidateString, while
            ' GRUPUTENTIASS, TIPODOCDEFAULT and CODICE are bound as parameters.
            StrSql &= " DESCRIZIONE='" & Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            StrSql &= " GRUPUTENTIASS=?,"
            ' The integers are concatenated as literals; Colore = 5 gives " COLORE=5,".
            StrSql &= " COLORE=" & Colore & ","
            StrSql &= " ICONA=" & Icona & ","
            StrSql &= " GGALERT1INIZIODEFAULT=" & GGAlert1InizioDefault & ","
            StrSql &= " GGALERT2INIZIODEFAULT=" & GGAlert2InizioDefault & ","
            StrSql &= " GGALERT1FINEDEFAULT=" & GGAlert1FineDefault & ","
            StrSql &= " GGALERT2FINEDEFAULT=" & GGAlert2FineDefault & ","
            StrSql &= " TIPODOCDEFAULT=?"
            ' The topic code is matched through a parameter exactly as passed, without trimming,
            ' unlike the cancel and restore overloads.
            StrSql &= " WHERE CODICE = ?"

            If UsaDitta Then
                StrSql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            ' The transaction is passed as given, even when it is Nothing.
            Dim dbCom As OdbcCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
            ' Positional binding again: the order GRUPUTENTIASS, TIPODOCDEFAULT, CODICE must match
            ' the three "?" markers in the statement.
            dbCom.Parameters.AddWithValue("@GRUPUTENTIASS", If(GrupUtentiAss, ""))
            dbCom.Parameters.AddWithValue("@TIPODOCDEFAULT", If(TipoDocDefault, ""))
            dbCom.Parameters.AddWithValue("@CODICE", If(Codice, ""))

            Dim recordInseriti As Integer = dbCom.ExecuteNonQuery
            ' Exactly one row must change; an unknown code, a row hidden by the company filter or
            ' a code visible twice all fail.
            If recordInseriti <> 1 Then Throw New Exception("er_modificaargomento")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>Elimina record da tabella degli argomenti ticket </summary>
    ''' <remarks>4P20220924</remarks>
    Public Function EliminaArgomentoTicket(ByVal Codice As String,
                                            ByVal UsaDitta As Boolean) As Boolean

        ' Used only in the exception that triggers rollback when the inner delete fails.
        Const Mymodule As String = "EliminaArgomentoTicket"
        Dim TranCliDBParam As OdbcTransaction = Nothing
        Dim ConnCliDBParam As New OdbcConnection

        Try

            'Apro connessione al db parametri
            ConnCliDBParam.ConnectionString = Login.DBAziendaString
            ConnCliDBParam.Open()

            'avvio transazione sul database parametri
            TranCliDBParam = ConnCliDBParam.BeginTransaction

            'cancello record dalla tabella argomenti ticket
            If Not EliminaArgomentoTicket(ConnCliDBParam, TranCliDBParam, Codice, UsaDitta) Then Throw New Exception("er_" & Mymodule)

            ' Committed only after the inner delete reported at least one removed row.
            TranCliDBParam.Commit()
            ConnCliDBParam.Close()
            Return True

        Catch ex As Exception
            If TranCliDBParam IsNot Nothing Then TranCliDBParam.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ConnCliDBParam.State <> ConnectionState.Closed Then ConnCliDBParam.Close()
        End Try

    End Function

    ''' <summary>Elimina record dalla tabella degli argomenti ticket</summary>
    ''' <remarks>4P20220924</remarks>
    Public Function EliminaArgomentoTicket(ByRef DBdata As OdbcConnection,
                                       ByRef DBdataTran As OdbcTransaction,
                                       ByVal Codice As String,
                                       ByVal UsaDitta As Boolean) As Boolean
        Try

            Dim sc As New StringCollection
            ' Codice & "" turns Nothing into an empty string; the code is validated and quoted but
            ' not trimmed, so surrounding spaces take part in the match.
            sc.Add("CODICE='" & Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.Stringa) & "'")
            If UsaDitta Then
                ' Unlike the other company filters in this class, this one has no DITTA IS NULL
                ' branch, so with UsaDitta a topic whose DITTA is NULL does not match and the
                ' delete reports failure.
                sc.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")
            End If
            ' A result of zero or less is treated as nothing deleted and rolls back; unlike the
            ' colour delete, there is no read-back first, so the delete condition is the only
            ' existence check.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_ticket_argo", sc, True) <= 0 Then Throw New Exception("er_delete_an_ticket_argo_" & Codice)
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>Annulla record nella tabella degli argomenti ticket</summary>
    ''' <remarks>4P20220924</remarks>
    Public Function AnnullaArgomentoTicket(ByVal Codice As String,
                               ByVal UsaDitta As Boolean) As Boolean

        ' Used only in the message of the exception that leads to rollback.
        Const Mymodule As String = "AnnullaArgomentoTicket"
        Dim TranCliDBParam As OdbcTransaction = Nothing
        Dim ConnCliDBParam As New OdbcConnection

        Try

            'apro connessione al db parametri
            ConnCliDBParam.ConnectionString = Login.DBAziendaString
            ConnCliDBParam.Open()

            'avvio transazione sul database parametri
            TranCliDBParam = ConnCliDBParam.BeginTransaction

            'annullo record nella tabella degli argomenti ticket
            If Not AnnullaArgomentoTicket(ConnCliDBParam, TranCliDBParam, Codice, UsaDitta) Then Throw New Exception("Er_" & Mymodule)

            ' Committed only after the inner overload confirmed exactly one row flagged.
            TranCliDBParam.Commit()
            ConnCliDBParam.Close()
            Return True

        Catch ex As Exception
            If TranCliDBParam IsNot Nothing Then TranCliDBParam.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ConnCliDBParam.State <> ConnectionState.Closed Then ConnCliDBParam.Close()
        End Try

    End Function

    ''' <summary>Annulla record nella tabella degli argomenti ticket</summary>
    ''' <remarks>4P20220924</remarks>
    Public Function AnnullaArgomentoTicket(ByRef DBdata As OdbcConnection,
                                    ByRef DBdataTran As OdbcTransaction,
                                    ByVal Codice As String,
                                    ByVal UsaDitta As Boolean
                                   ) As Boolean
        Try

            ' The company condition, when present, is added before the code condition; both are
            ' passed together to Utility.SetFlag.
            Dim scw As New StringCollection
            If UsaDitta Then
                scw.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            End If

            ' The code is trimmed before validation, so " T01 " matches the stored "T01" here,
            ' whereas ModificaArgomentoTicket and EliminaArgomentoTicket compare it untrimmed.
            scw.Add("CODICE='" & Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "'")

            ' Sets STATO to 'A' and requires a returned value of exactly 1, so a code visible both
            ' as shared and as company row fails and rolls back.
            If Utility.SetFlag(DBdata, DBdataTran, "an_ticket_argo", "A", "STATO", scw) <> 1 Then Throw New Exception("er_AnnullaArgomentoTicket")
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>Ripristina record nella tabella degli argomenti ticket</summary>
    ''' <remarks>4P20220924</remarks>
    Public Function RipristinaArgomento(ByVal Codice As String,
                               ByVal UsaDitta As Boolean) As Boolean

        ' Used only in the exception message that triggers rollback.
        Const Mymodule As String = "RipristinaArgomento"
        Dim TranCliDBParam As OdbcTransaction = Nothing
        Dim ConnCliDBParam As New OdbcConnection

        Try

            'apro connessione al db parametri
            ConnCliDBParam.ConnectionString = Login.DBAziendaString
            ConnCliDBParam.Open()

            'avvio transazione sul database parametri
            TranCliDBParam = ConnCliDBParam.BeginTransaction

            'ripristino record nella tabella degli argomenti ticket
            If Not RipristinaArgomento(ConnCliDBParam, TranCliDBParam, Codice, UsaDitta) Then Throw New Exception("Er_" & Mymodule)

            ' Committed only after the inner overload confirmed exactly one row restored.
            TranCliDBParam.Commit()
            ConnCliDBParam.Close()
            Return True

        Catch ex As Exception
            If TranCliDBParam IsNot Nothing Then TranCliDBParam.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If ConnCliDBParam.State <> ConnectionState.Closed Then ConnCliDBParam.Close()
        End Try

    End Function

    ''' <summary>Ripristina record nella tabella degli argomenti ticket</summary>
    ''' <remarks>4P20220924</remarks>
    Public Function RipristinaArgomento(ByRef DBdata As OdbcConnection,
                                  ByRef DBdataTran As OdbcTransaction,
                                  ByVal Codice As String,
                                  ByVal UsaDitta As Boolean
                                 ) As Boolean
        Try
            ' Builds the same conditions as AnnullaArgomentoTicket, so restore and cancel always
            ' address the same rows.
            Dim scw As New StringCollection
            If UsaDitta Then
                scw.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            End If

            ' Trimmed like in AnnullaArgomentoTicket; Nothing becomes an empty code, which
            ' normally matches no row and fails the count check.
            scw.Add("CODICE='" & Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "'")
            ' Writes the empty STATO that a new topic starts with, reversing the 'A' set by the
            ' cancel; the returned value must be exactly 1.
            If Utility.SetFlag(DBdata, DBdataTran, "an_ticket_argo", "", "STATO", scw) <> 1 Then Throw New Exception("er_RipristinaArgomento")
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region " Gestione Priorità Ordini C/V"
    ''' <summary>
    ''' Sets an order's priority inside its own transaction on the company database, delegating to
    ''' the overload that takes the connection and transaction and committing only when it returns
    ''' True.
    ''' </summary>
    Public Function SettaPriorita(ByVal TipoOrdine As String, ByVal ChiaveOrdine As Integer, ByVal Priorita As Priorita) As Boolean
        Dim TranCliDBParam As OdbcTransaction = Nothing
        Dim ConnCliDBParam As New OdbcConnection

        Try
            ConnCliDBParam.ConnectionString = Login.DBAziendaString
            ConnCliDBParam.Open()
            TranCliDBParam = ConnCliDBParam.BeginTransaction
            ' A False result is turned into an exception so that the catch below rolls back
            ' instead of committing.
            If Not SettaPriorita(ConnCliDBParam, TranCliDBParam, TipoOrdine, ChiaveOrdine, Priorita) Then Throw New Exception("er_SettaPriorita")
            TranCliDBParam.Commit()
            ConnCliDBParam.Close()
            Return True

        Catch ex As Exception
            ' TranCliDBParam is still Nothing when Open failed, so the rollback is attempted only
            ' after BeginTransaction succeeded.
            If TranCliDBParam IsNot Nothing Then TranCliDBParam.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Ensures the connection is released on the exception paths, where the Close before
            ' Return True was not reached.
            If ConnCliDBParam.State <> ConnectionState.Closed Then ConnCliDBParam.Close()
        End Try

    End Function

#End Region

#End Region

End Class
