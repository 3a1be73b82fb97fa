' Maintains the warehouse addresses stored in an_maga_indi: inserting a row, updating one,
' choosing the default address of a warehouse, cancelling or restoring rows, and deleting them.
' Most public operations come in pairs. The outer overload opens its own connection from
' Login.DBAziendaString, begins a transaction and calls the inner overload. It commits when the
' inner one returns True and rolls back when it returns False or throws. The inner overload takes
' a connection and transaction from its caller and never commits, so several calls can be grouped
' in one unit of work. Inner methods catch their own exceptions, log them through
' Utility.LogRecord and report failure only through their return value. Write statements stamp
' PWUTENTE, PWDATA and PWPROGRAMMA with the session user, the current timestamp and the
' application.
Imports System.IO
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMagazzino

#Region "Gestione Indirizzi"

#Region "Inserimento"

    ''' <summary>
    ''' Inserts one address row inside the caller's transaction and returns its new CODICE, or -1
    ''' when anything throws. The key is computed in SQL as one more than the largest CODICE in the
    ''' whole table, not per company or warehouse. The method then reads it back by session ID. It
    ''' does not commit or roll back, because the connection and transaction belong to the caller.
    ''' </summary>
    Private Function InserisciIndirizzo_Dati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceMagazzino As String, _
                                              ByVal Descrizione As String, ByVal Indirizzo As String, ByVal Civico As String, _
                                              ByVal Localita As String, ByVal Provincia As String, _
                                              ByVal Cap As String, ByVal Nazione As String, ByVal Telefono As String, _
                                              ByVal Fax As String, ByVal Cellulare As String, ByVal Web As String, _
                                              ByVal Predefinito As String, ByVal Email As String, ByVal Nota As String, _
                                              ByVal CodAS400 As String, ByVal CodiceGLN As String) As Integer
        ' Holds the code returned on success. It is assigned only after the read-back, so every
        ' exception path returns -1 instead.
        Dim Codice As Integer
        Try
            Dim DBCommand As Odbc.OdbcCommand = Nothing
            Dim Righe As Integer
            Dim StringaSql As String = ""
            StringaSql = "INSERT INTO an_maga_indi (INUSE,PRGINUSE,USERINUSE,PWUTENTE,PWDATA,PWPROGRAMMA,DITTA,STATO,CODICE,CODICEMAGAZZINO,DESCRIZIONE,INDIRIZZO,CIVICO,LOCALITA,PROVINCIA,CAP,NAZIONE,TELEFONO,FAX,CELLULARE,WEB,PREDEFINITO,EMAIL,NOTA,CODAS400,CODICEGLN)"
            ' INUSE is 0 and PRGINUSE is empty, while USERINUSE gets the session ID. That session
            ' ID is the only thing the read-back query below uses to find this row again.
            StringaSql = StringaSql + " VALUES(0,'','" & Login.SessionID & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Login.Utente & "", MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql + "CURRENT_TIMESTAMP,"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Login.ApplicazioneDelTab & "", MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Login.Azienda & "", MatchType.StringaSenzaAccenti) & "',"
            ' STATO starts empty, the same value the restore methods write. The cancel methods
            ' write 'A' instead.
            StringaSql = StringaSql + "'" & "" & "',"
            ' MAX over an empty table yields NULL, so COALESCE makes the first code 1. With an
            ' existing maximum of 41, the new row gets 42. The alias NEWK lets the subquery read
            ' the table being inserted into.
            StringaSql = StringaSql + "(SELECT COALESCE(MAX(CODICE)+1,1)" & " FROM an_maga_indi AS NEWK),"
            StringaSql = StringaSql + "'" & Utility.ValidateString(CodiceMagazzino, MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Descrizione, MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Indirizzo, MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Civico, MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Localita, MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Provincia, MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Cap, MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Nazione, MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Telefono, MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Fax, MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Cellulare, MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Web, MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Predefinito, MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(Email, MatchType.StringaSenzaAccenti) & "',"
            ' Nota and CodAS400 go through the StringaSQLInjection mode, while every other field
            ' uses StringaSenzaAccenti. ModificaIndirizzo applies the same pairing, so keep the
            ' two in step when changing either one.
            StringaSql = StringaSql + "'" & Utility.ValidateString(Nota, MatchType.StringaSQLInjection) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(CodAS400, MatchType.StringaSQLInjection) & "',"
            StringaSql = StringaSql + "'" & Utility.ValidateString(CodiceGLN, MatchType.StringaSenzaAccenti) & "')"
            DBCommand = New Odbc.OdbcCommand(StringaSql, DBdata, DBdataTran)
            Righe = DBCommand.ExecuteNonQuery()
            ' An insert that affects no rows is turned into an exception, so the catch below makes
            ' the method return -1.
            If Righe <= 0 Then Throw New Exception("er_InserisciIndirizzo_Dati")
            Dim IDInserito As Integer = 0
            ' Takes the highest CODICE among rows tagged with this session's ID. The new row was
            ' given a code above every existing one and is visible inside the same transaction.
            ' For example, if this session already owns rows 10 and 42 and the insert produced 43,
            ' the query returns 43.
            StringaSql = "SELECT MAX(CODICE) FROM an_maga_indi WHERE USERINUSE='" & Login.SessionID & "'"
            DBCommand = New Odbc.OdbcCommand(StringaSql, DBdata, DBdataTran)
            ' Concatenating "" turns a Nothing result into an empty string. In that case the parse
            ' is skipped and the method returns 0. A non-numeric value makes Integer.Parse throw,
            ' which leads to -1.
            Dim tmp As String = DBCommand.ExecuteScalar & ""
            If tmp <> "" Then
                IDInserito = Integer.Parse(tmp)
            End If
            Codice = IDInserito
        Catch ex As Exception
            ' Only logs and returns -1. Undoing the insert is left to whoever owns the
            ' transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
        Return Codice
    End Function

#End Region

#Region "modifica"

    ''' <summary>
    ''' Updates one address in its own connection and transaction. It commits only when the inner
    ''' overload reports success. It returns False on any failure, after rolling back.
    ''' </summary>
    Public Function ModificaIndirizzo(ByVal Codice As String, _
                                         ByVal Descrizione As String, ByVal Indirizzo As String, ByVal Civico As String, _
                                         ByVal Localita As String, ByVal Provincia As String, _
                                         ByVal Cap As String, ByVal Nazione As String, ByVal Telefono As String, _
                                         ByVal Fax As String, ByVal Cellulare As String, ByVal Web As String, _
                                         ByVal Email As String, ByVal Note As String, ByVal CodAS400 As String, ByVal CodiceGLN As String, _
                                         Optional ByVal Tabella As String = "an_maga_indi", _
                                         Optional ByVal WhereCondictions As System.Collections.Specialized.StringCollection = Nothing, _
                                         Optional ByVal Stato As String = Nothing, _
                                         Optional ByVal Predefinito As String = Nothing) As Boolean


        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            'AUDIT=Modificato indirizzo di {Tabella}
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction()

            ' Forwards every argument unchanged, including Tabella, WhereCondictions, Stato and
            ' Predefinito. The inner overload therefore sees exactly the caller's choices.
            Dim Result As Boolean = Me.ModificaIndirizzo(DBdata, DBTran, Codice, Descrizione, Indirizzo, Civico, Localita, Provincia, Cap, Nazione, Telefono, Fax, Cellulare, Web, Email, Note, CodAS400, CodiceGLN, Tabella, WhereCondictions, Stato, Predefinito)
            If Result Then
                DBTran.Commit()
            Else
                DBTran.Rollback()
            End If
            DBdata.Close()
            Return Result

        Catch ex As Exception
            ' DBTran is still Nothing when Open or BeginTransaction failed, so rollback is
            ' attempted only once a transaction actually exists.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on paths where an exception skipped the explicit Close above.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds and runs an UPDATE on Tabella inside the caller's transaction. Tabella defaults to
    ''' an_maga_indi but can name any table with the same columns. The row is found by CODICE and
    ''' the session company, plus any extra predicates in WhereCondictions. CODICEMAGAZZINO is never
    ''' changed here. The method returns False when the statement throws or matches no row.
    ''' </summary>
    Public Function ModificaIndirizzo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTrann As Odbc.OdbcTransaction, _
                                      ByVal Codice As String, ByVal Descrizione As String, ByVal Indirizzo As String, ByVal Civico As String, _
                                         ByVal Localita As String, ByVal Provincia As String, _
                                         ByVal Cap As String, ByVal Nazione As String, ByVal Telefono As String, _
                                         ByVal Fax As String, ByVal Cellulare As String, ByVal Web As String, _
                                         ByVal Email As String, ByVal Note As String, ByVal CodAS400 As String, ByVal CodiceGLN As String, _
                                         Optional ByVal Tabella As String = "an_maga_indi", _
                                         Optional ByVal WhereCondictions As System.Collections.Specialized.StringCollection = Nothing, _
                                         Optional ByVal Stato As String = Nothing, _
                                         Optional ByVal Predefinito As String = Nothing) As Boolean

        Try

            Dim StringaSql As String
            StringaSql = "UPDATE " & Tabella
            ' Each value is concatenated with "" before validation, so a Nothing argument writes
            ' an empty column instead of failing.
            StringaSql = StringaSql & " SET PWUTENTE='" & Utility.ValidateString(Login.Utente & "", MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql & " PWDATA=CURRENT_TIMESTAMP,"
            StringaSql = StringaSql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            StringaSql = StringaSql & " DESCRIZIONE='" & Utility.ValidateString(Descrizione & "", MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql & " INDIRIZZO='" & Utility.ValidateString(Indirizzo & "", MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql & " CIVICO='" & Utility.ValidateString(Civico & "", MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql & " LOCALITA='" & Utility.ValidateString(Localita & "", MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql & " PROVINCIA='" & Utility.ValidateString(Provincia & "", MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql & " CAP='" & Utility.ValidateString(Cap & "", MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql & " NAZIONE='" & Utility.ValidateString(Nazione & "", MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql & " TELEFONO='" & Utility.ValidateString(Telefono & "", MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql & " FAX='" & Utility.ValidateString(Fax & "", MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql & " CELLULARE='" & Utility.ValidateString(Cellulare & "", MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql & " EMAIL='" & Utility.ValidateString(Email & "", MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql & " WEB='" & Utility.ValidateString(Web & "", MatchType.StringaSenzaAccenti) & "',"
            StringaSql = StringaSql & " NOTA='" & Utility.ValidateString(Note & "", MatchType.StringaSQLInjection) & "',"
            StringaSql = StringaSql & " CODAS400='" & Utility.ValidateString(CodAS400 & "", MatchType.StringaSQLInjection) & "',"
            StringaSql = StringaSql & " CODICEGLN='" & Utility.ValidateString(CodiceGLN & "", MatchType.StringaSenzaAccenti) & "',"
            ' Stato and Predefinito are written only when not Nothing. Passing Nothing leaves the
            ' stored value untouched, while passing "" clears it.
            If Stato IsNot Nothing Then
                StringaSql = StringaSql & " STATO='" & Utility.ValidateString(Stato & "", MatchType.StringaSenzaAccenti) & "',"
            End If
            If Predefinito IsNot Nothing Then
                StringaSql = StringaSql & " PREDEFINITO='" & Utility.ValidateString(Predefinito & "", MatchType.StringaSenzaAccenti) & "',"
            End If
            ' Every SET clause above ends with a comma, so the last one is trimmed before the
            ' WHERE is appended directly after it.
            If StringaSql.EndsWith(",") Then StringaSql = StringaSql.Remove(StringaSql.Length - 1, 1)
            ' CODICE is bound through the ODBC positional placeholder. OdbcCommand matches "?"
            ' marks by the order parameters are added, not by the "@CODICE" name.
            StringaSql = StringaSql & "WHERE CODICE=? AND DITTA='" & Login.Azienda & "'"
            ' estendo la condizione a livello di codici 
            If WhereCondictions IsNot Nothing Then
                ' Each entry is appended verbatim after " AND ", so entries must be complete SQL
                ' predicates. For example, "CODICEMAGAZZINO='M1'" produces "... AND
                ' CODICEMAGAZZINO='M1'". Entries must not contain "?", since only one parameter is
                ' supplied.
                Dim s As String
                Dim r As System.Collections.Specialized.StringEnumerator = WhereCondictions.GetEnumerator
                While r.MoveNext
                    s = r.Current
                    StringaSql = StringaSql & " AND " & s
                End While
            End If
            Dim comando As Odbc.OdbcCommand = New Odbc.OdbcCommand(StringaSql, DBdata, DBTrann)
            comando.Parameters.AddWithValue("@CODICE", Codice & "")
            ' Matching no row is treated as failure. That happens when the code does not exist for
            ' this company or an extra condition excludes it. The outer overload then rolls back.
            If comando.ExecuteNonQuery() <= 0 Then Throw New Exception("er_modificaindirizzo_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Imposta predefinito"

    ''' <summary>
    ''' Makes one address the default for a warehouse, using its own connection and transaction. The
    ''' clear step and the set step are committed together or not at all.
    ''' </summary>
    Public Function SettaIndirizzoPredefinito(ByVal Codice As String, ByVal CodiceMagazzino As String, Optional ByVal Tabella As String = "an_maga_indi") As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            'AUDIT=Inidirizzo PREDEFINITO sul magazzino {CodiceMagazzino}: {Tabella}
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction()

            Dim Result As Boolean = Me.SettaIndirizzoPredefinito(DBdata, DBTran, Codice, CodiceMagazzino, Tabella)
            If Result Then
                DBTran.Commit()
            Else
                DBTran.Rollback()
            End If
            DBdata.Close()
            Return Result

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Works in two steps inside the caller's transaction. First it clears PREDEFINITO on every
    ''' address of the warehouse for this company, then it sets 'S' on the chosen address. A caller
    ''' using its own transaction must roll back on False. Otherwise the first step stays applied
    ''' and the warehouse is left with no default.
    ''' </summary>
    Public Function SettaIndirizzoPredefinito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTrann As Odbc.OdbcTransaction, ByVal Codice As String, ByVal CodiceMagazzino As String, Optional ByVal Tabella As String = "an_maga_indi") As Boolean

        Try

            'annullo i predefinito
            Dim StringaSql As String
            StringaSql = "UPDATE " & Tabella
            StringaSql = StringaSql & " SET PWUTENTE='" & Login.Utente & "',"
            StringaSql = StringaSql & " PWDATA=CURRENT_TIMESTAMP,"
            StringaSql = StringaSql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            StringaSql = StringaSql & " PREDEFINITO=''"
            StringaSql = StringaSql & " WHERE DITTA='" & Login.Azienda & "' AND CODICEMAGAZZINO=?"
            Dim Comando As Odbc.OdbcCommand = New Odbc.OdbcCommand(StringaSql, DBdata, DBTrann)
            Comando.Parameters.AddWithValue("@CODICEMAGAZZINO", CodiceMagazzino & "")
            ' The row count of the clearing step is not checked. A warehouse with no addresses
            ' yet, which gives zero rows, is acceptable.
            Dim Righe As Integer = Comando.ExecuteNonQuery()
            ' imposto il prescelto
            StringaSql = "UPDATE " & Tabella
            StringaSql = StringaSql & " SET PWUTENTE='" & Login.Utente & "',"
            StringaSql = StringaSql & " PWDATA=CURRENT_TIMESTAMP,"
            StringaSql = StringaSql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            StringaSql = StringaSql & " PREDEFINITO='S'"
            StringaSql = StringaSql & " WHERE DITTA='" & Login.Azienda & "' AND CODICEMAGAZZINO=?"
            StringaSql = StringaSql & " AND CODICE=?"
            ' The same command object is reused, so @CODICEMAGAZZINO is still the first parameter
            ' and @CODICE is added second. That order matches the two "?" marks in the new text.
            Comando.CommandText = StringaSql
            Comando.Parameters.AddWithValue("@CODICE", Codice & "")
            Righe = Comando.ExecuteNonQuery()
            ' Exactly one row must become the default. A count of 0 means the code is not an
            ' address of that warehouse in this company. A count of 2 would mean two rows share
            ' that code. Either case makes the method return False.
            If Righe <> 1 Then Throw New Exception("er_settaindirizzopredefinito")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Annullamento"

    ''' <summary>
    ''' Cancels every address of a warehouse in its own connection and transaction. It returns the
    ''' inner overload's result after committing or rolling back.
    ''' </summary>
    Public Function AnnullaIndirizziMagazzino(ByVal CodiceMagazzino As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            'AUDIT=Annullati indirizzi De LA DITTA - Magazzino CODICEMAGAZZINO 
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction()

            Dim Result As Boolean = Me.AnnullaIndirizziMagazzino(DBdata, DBTran, CodiceMagazzino)
            If Result Then
                DBTran.Commit()
            Else
                DBTran.Rollback()
            End If
            DBdata.Close()
            Return Result

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sets STATO to 'A' on all addresses of the warehouse for the session company, always on
    ''' an_maga_indi.
    ''' </summary>
    Public Function AnnullaIndirizziMagazzino(ByRef DBdata As Odbc.OdbcConnection, _
                                                  ByRef DBDataTran As Odbc.OdbcTransaction, _
                                                  ByVal CodiceMagazzino As String) As Boolean

        Try

            Dim StringaSql As String
            StringaSql = "UPDATE an_maga_indi"
            StringaSql = StringaSql & " SET PWUTENTE='" & Login.Utente & "',"
            StringaSql = StringaSql & " PWDATA=CURRENT_TIMESTAMP,"
            StringaSql = StringaSql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            StringaSql = StringaSql & " STATO='A'"
            StringaSql = StringaSql & " WHERE DITTA='" & Login.Azienda & "' AND CODICEMAGAZZINO=?"
            Dim Comando As Odbc.OdbcCommand = New Odbc.OdbcCommand(StringaSql, DBdata, DBDataTran)
            Comando.Parameters.AddWithValue("@CODICEMAGAZZINO", CodiceMagazzino & "")
            Dim Righe As Integer = Comando.ExecuteNonQuery()
            ' Only a negative count is an error. A warehouse with no addresses updates zero rows
            ' and still returns True.
            If Righe < 0 Then
                Throw New Exception("er_annullaindirizzimagazzino")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Ripristino"

    ''' <summary>
    ''' Restores every cancelled address of a warehouse, mirroring AnnullaIndirizziMagazzino with
    ''' its own connection and transaction.
    ''' </summary>
    Public Function RipristinaIndirizziMagazzino(ByVal CodiceMagazzino As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            'AUDIT=Ripristinati indirizzi De LA DITTA - Magazzino CODICEMAGAZZINO 
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction()

            Dim Result As Boolean = Me.RipristinaIndirizziMagazzino(DBdata, DBTran, CodiceMagazzino)
            If Result Then
                DBTran.Commit()
            Else
                DBTran.Rollback()
            End If
            DBdata.Close()
            Return Result

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Resets STATO to empty on all addresses of the warehouse for the session company, which
    ''' undoes the 'A' written by the cancel method.
    ''' </summary>
    Public Function RipristinaIndirizziMagazzino(ByRef DBdata As Odbc.OdbcConnection, _
                                                  ByRef DBDataTran As Odbc.OdbcTransaction, _
                                                  ByVal CodiceMagazzino As String) As Boolean

        Try

            Dim StringaSql As String
            StringaSql = "UPDATE an_maga_indi"
            StringaSql = StringaSql & " SET PWUTENTE='" & Login.Utente & "',"
            StringaSql = StringaSql & " PWDATA=CURRENT_TIMESTAMP,"
            StringaSql = StringaSql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            StringaSql = StringaSql & " STATO=''"
            StringaSql = StringaSql & " WHERE DITTA='" & Login.Azienda & "' AND CODICEMAGAZZINO=?"
            Dim Comando As Odbc.OdbcCommand = New Odbc.OdbcCommand(StringaSql, DBdata, DBDataTran)
            Comando.Parameters.AddWithValue("@CODICEMAGAZZINO", CodiceMagazzino & "")
            Dim Righe As Integer = Comando.ExecuteNonQuery()
            ' As with cancelling, zero matched rows still count as success.
            If Righe < 0 Then Throw New Exception("er_ripristinaindirizzimagazzino")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Eliminazione"

    ''' <summary>
    ''' Deletes every address of a warehouse in its own connection and transaction, committing only
    ''' when the inner overload succeeds.
    ''' </summary>
    Public Function EliminaIndirizziMagazzino(ByVal CodiceMagazzino As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            'AUDIT=Eliminati indirizzi De LA DITTA - Magazzino CODICEMAGAZZINO 
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction()

            Dim Result As Boolean = Me.EliminaIndirizziMagazzino(DBdata, DBTran, CodiceMagazzino)
            If Result Then
                DBTran.Commit()
            Else
                DBTran.Rollback()
            End If
            DBdata.Close()
            Return Result

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Delegates the delete to Utility.DeleteRecord. It passes the table name and a list of
    ''' ready-made predicates on company and warehouse code, instead of bound parameters.
    ''' </summary>
    Public Function EliminaIndirizziMagazzino(ByRef DBData As Odbc.OdbcConnection, _
                                                  ByRef DBDataTran As Odbc.OdbcTransaction, _
                                                  ByVal CodiceMagazzino As String) As Boolean


        Try

            Dim Where As New System.Collections.Specialized.StringCollection
            Where.Add("DITTA='" & Login.Azienda & "'")
            ' The predicate is a literal, so single quotes are doubled to keep the value inside
            ' the SQL string. A code of AB'1 becomes 'AB''1'. Concatenating "" makes a Nothing
            ' code compare as an empty string.
            Where.Add("CODICEMAGAZZINO='" & (CodiceMagazzino & "").Replace("'", "''") & "'")
            Dim Righe As Integer = Me.Utility.DeleteRecord(DBData, DBDataTran, "an_maga_indi", Where, True)
            ' Only a negative result is an error. Deleting from a warehouse without addresses
            ' returns True.
            If Righe < 0 Then Throw New Exception("er_eliminaindirizzimagazzino")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#End Region

#Region "gestione indirizzi di secondo livello"


#Region "Annullamento"

    ''' <summary>
    ''' Cancels a single address, identified by its code and warehouse, in its own connection and
    ''' transaction.
    ''' </summary>
    Public Function AnnullaIndirizzo(ByVal CodiceIndirizzo As String, ByVal CodiceMagazzino As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            ' AUDIT=Annullato indirizzo di secondo livello Magazzino <CODICEMAGAZZINO VAL2gagazzino="{CodiceMagazzino}" Indirizzo="{CodiceIndirizzo}"></CODICEMAGAZZINO>
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction()

            Dim Result As Boolean = Me.AnnullaIndirizzo(DBdata, DBTran, CodiceIndirizzo, CodiceMagazzino)
            If Result Then
                DBTran.Commit()
            Else
                DBTran.Rollback()
            End If
            DBdata.Close()
            Return Result

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sets STATO to 'A' on the row matching company, warehouse and address code. Unlike
    ''' ModificaIndirizzo, matching no row is not treated as failure here.
    ''' </summary>
    Public Function AnnullaIndirizzo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTrann As Odbc.OdbcTransaction, _
                                        ByVal CodiceIndirizzo As String, ByVal CodiceMagazzino As String) As Boolean

        Try

            Dim StringaSql As String
            StringaSql = "UPDATE an_maga_indi"
            StringaSql = StringaSql & " SET PWUTENTE='" & Login.Utente & "',"
            StringaSql = StringaSql & " PWDATA=CURRENT_TIMESTAMP,"
            StringaSql = StringaSql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            StringaSql = StringaSql & " STATO='A'"
            StringaSql = StringaSql & " WHERE DITTA='" & Login.Azienda & "' AND CODICEMAGAZZINO=?"
            StringaSql = StringaSql & " AND CODICE=?"
            Dim Comando As Odbc.OdbcCommand = New Odbc.OdbcCommand(StringaSql, DBdata, DBTrann)
            ' The parameters are added in the same order as the "?" marks: warehouse first, then
            ' address code. Swapping these lines would bind each value to the wrong column.
            Comando.Parameters.AddWithValue("@CODICEMAGAZZINO", CodiceMagazzino & "")
            Comando.Parameters.AddWithValue("@CODICE", CodiceIndirizzo & "")
            Dim Righe As Integer = Comando.ExecuteNonQuery()
            If Righe < 0 Then
                Throw New Exception("er_annullaindirizzo")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Ripristino"

    ''' <summary>
    ''' Restores a single cancelled address in its own connection and transaction.
    ''' </summary>
    Public Function RipristinaIndirizzo(ByVal CodiceIndirizzo As String, ByVal CodiceMagazzino As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            'AUDIT=Ripristinato indirizzo di secondo livello Magazzino <CODICEMAGAZZINO VAL2gagazzino="{CodiceMagazzino}" Indirizzo="{CodiceIndirizzo}"></CODICEMAGAZZINO>
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction()

            Dim Result As Boolean = Me.RipristinaIndirizzo(DBdata, DBTran, CodiceIndirizzo, CodiceMagazzino)
            If Result Then
                DBTran.Commit()
            Else
                DBTran.Rollback()
            End If
            DBdata.Close()
            Return Result

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Resets STATO to empty on one address, selected exactly as in AnnullaIndirizzo. The parameter
    ''' order of warehouse then code follows the placeholders.
    ''' </summary>
    Public Function RipristinaIndirizzo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTrann As Odbc.OdbcTransaction, _
                                        ByVal CodiceIndirizzo As String, ByVal CodiceMagazzino As String) As Boolean

        Try

            Dim StringaSql As String
            StringaSql = "UPDATE an_maga_indi"
            StringaSql = StringaSql & " SET PWUTENTE='" & Login.Utente & "',"
            StringaSql = StringaSql & " PWDATA=CURRENT_TIMESTAMP,"
            StringaSql = StringaSql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            StringaSql = StringaSql & " STATO=''"
            StringaSql = StringaSql & " WHERE DITTA='" & Login.Azienda & "' AND CODICEMAGAZZINO=?"
            StringaSql = StringaSql & " AND CODICE=?"
            Dim Comando As Odbc.OdbcCommand = New Odbc.OdbcCommand(StringaSql, DBdata, DBTrann)
            Comando.Parameters.AddWithValue("@CODICEMAGAZZINO", CodiceMagazzino & "")
            Comando.Parameters.AddWithValue("@CODICE", CodiceIndirizzo & "")
            Dim Righe As Integer = Comando.ExecuteNonQuery()
            ' Zero matched rows still returns True, the same rule as the cancel counterpart.
            If Righe < 0 Then Throw New Exception("er_ripristinaindirizzo")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region


#Region "Eliminazione"

    ''' <summary>
    ''' Deletes a single address of a warehouse in its own connection and transaction.
    ''' </summary>
    Public Function EliminaIndirizzo(ByVal CodiceIndirizzo As String, ByVal CodiceMagazzino As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            'AUDIT=Eliminato indirizzo di secondo livello Magazzino <CODICEMAGAZZINO VAL2gagazzino="{CodiceMagazzino}" Indirizzo="{CodiceIndirizzo}"></CODICEMAGAZZINO>
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction()

            Dim Result As Boolean = Me.EliminaIndirizzo(DBdata, DBTran, CodiceIndirizzo, CodiceMagazzino)
            If Result Then
                DBTran.Commit()
            Else
                DBTran.Rollback()
            End If
            DBdata.Close()
            Return Result

        Catch ex As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Builds three literal predicates, for company, address code and warehouse code, and passes
    ''' them to Utility.DeleteRecord. A missing row produces no error.
    ''' </summary>
    Public Function EliminaIndirizzo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTrann As Odbc.OdbcTransaction, _
                                      ByVal CodiceIndirizzo As String, ByVal CodiceMagazzino As String) As Boolean


        Try

            Dim Where As New System.Collections.Specialized.StringCollection
            Where.Add("DITTA='" & Login.Azienda & "'")
            ' CODICE is compared as a quoted string with doubled quotes, the same form used for
            ' the warehouse code.
            Where.Add("CODICE='" & (CodiceIndirizzo & "").Replace("'", "''") & "'")
            Where.Add("CODICEMAGAZZINO='" & (CodiceMagazzino & "").Replace("'", "''") & "'")
            Dim Righe As Integer = Me.Utility.DeleteRecord(DBdata, DBTrann, "an_maga_indi", Where, True)
            If Righe < 0 Then Throw New Exception("er_eliminaindirizzo")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#End Region


End Class
