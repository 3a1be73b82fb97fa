' Reads, inserts, updates, cancels and restores company header rows in the an_aziende_int table
' over ODBC, keyed by CODICE. Reads, inserts and updates each come in two forms: an outer overload
' that opens its own connection from Login.DBString (and, for writes, its own transaction,
' committed on success and rolled back on failure), and an inner overload that works on a
' connection and transaction supplied by the caller, so several operations can share one unit of
' work. Rows are read into a DataTable and mapped to an IntestazioneAzienda by
' RiempiStrutturaIntestazioneAzienda. Exceptions raised in a method body are logged through
' Utility.LogRecord with Login.Utente, and the method then returns Nothing or False instead of
' propagating them. Cancel and restore do not use their own SQL; they change the STATO column
' through Utility.SetFlag.
Imports System.Data.Odbc

Partial Public Class FunzioniPegasoWeb

#Region "Intestazione Azienda"


    ''' <summary>
    ''' Copies the reader's current row into a new IntestazioneAzienda, one property per column,
    ''' looking each column up by name. A missing column, or a value that cannot be converted to the
    ''' property's type, raises an exception. That exception is logged and the whole row becomes
    ''' Nothing, so no partly filled object is ever returned. The reader is only read here; it is
    ''' never advanced or closed.
    ''' </summary>
    Private Function RiempiStrutturaIntestazioneAzienda(ByRef DBRead As IDataReader) As IntestazioneAzienda
        Try
            Return New IntestazioneAzienda With { _
                      .Codice = DBRead("CODICE"), _
                      .RagioneSociale = DBRead("RAGIONESOCIALE"), _
                      .Recapito1 = DBRead("RECAPITO1"), _
                      .Recapito2 = DBRead("RECAPITO2"), _
                      .Recapito3 = DBRead("RECAPITO3"), _
                      .Telefono1 = DBRead("TELEFONO1"), _
                      .Telefono2 = DBRead("TELEFONO2"), _
                      .Telefono3 = DBRead("TELEFONO3"), _
                      .Telefono4 = DBRead("TELEFONO4"), _
                      .Telefono5 = DBRead("TELEFONO5"), _
                      .Mail1 = DBRead("MAIL1"), _
                      .Mail2 = DBRead("MAIL2"), _
                      .Mail3 = DBRead("MAIL3"), _
                      .Mail4 = DBRead("MAIL4"), _
                      .Mail5 = DBRead("MAIL5"), _
                      .Web = DBRead("WEB"), _
                      .PartitaIva = DBRead("PARTITAIVA"), _
                      .CodiceFiscale = DBRead("CODICEFISCALE"), _
                      .CapSociale = DBRead("CAPSOCIALE"), _
                      .Cciaa = DBRead("CCIAA"), _
                      .RegistroImp = DBRead("REGISTROIMP"), _
                      .Rea = DBRead("REA"), _
                      .Nmeccanografico = DBRead("NMECCANOGRAFICO") _
                      }
        Catch ex As Exception
            ' Callers cannot tell a mapping failure from "no row found", because both reach them
            ' as Nothing.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone read with no transaction. It opens a private connection, delegates to the
    ''' three-argument overload with a Nothing transaction, and returns the record, or Nothing if no
    ''' row matches or anything fails.
    ''' </summary>
    Public Function RecuperaIntestazioneAzienda(ByVal Codice As String) As IntestazioneAzienda

        Dim DBsys As New OdbcConnection

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            ' The result is fully materialised in memory before the connection is closed, because
            ' the inner overload copies the rows into a DataTable first.
            Dim ret As IntestazioneAzienda = RecuperaIntestazioneAzienda(DBsys, Nothing, Codice)

            DBsys.Close()
            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' A State of 0 is ConnectionState.Closed. This closes the connection on the exception
            ' path, after an Open succeeded but a later step threw; on the normal path the
            ' explicit Close above has already run.
            If DBsys.State <> 0 Then DBsys.Close()
        End Try

    End Function

    ''' <summary>
    ''' For callers that hold an open connection without a pending transaction. It is the same as
    ''' calling the core overload with Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaIntestazioneAzienda(ByRef DBsys As OdbcConnection, ByVal Codice As String) As IntestazioneAzienda
        Try
            Return RecuperaIntestazioneAzienda(DBsys, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core read. It selects every column of the rows whose CODICE equals Codice. It works on the
    ''' caller's connection, which it does not open or close, and joins the transaction when one is
    ''' given.
    ''' </summary>
    Public Function RecuperaIntestazioneAzienda(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Codice As String) As IntestazioneAzienda
        Try
            Dim Ris As IntestazioneAzienda
            ' Ris stays Nothing when no row matches, and that is how callers, including
            ' ModificaIntestazioneAzienda, detect a missing record.
            Ris = Nothing

            Dim strSQL As String = "SELECT * FROM an_aziende_int WHERE CODICE=?"
            Dim dbReadCmd As OdbcCommand

            dbReadCmd = New OdbcCommand(strSQL, DBsys)
            ' When the connection has a pending local transaction, ODBC requires every command on
            ' it to carry that transaction, so the command is rebuilt with it. Otherwise it would
            ' fail when executed.
            If DBsysTran IsNot Nothing Then dbReadCmd = New OdbcCommand(strSQL, DBsys, DBsysTran)
            ' ODBC binds the ? placeholders by position, not by name, so "@CODICE" is only a
            ' label. Appending "" turns a Nothing code into an empty string, so the query matches
            ' CODICE='' and not NULL.
            dbReadCmd.Parameters.AddWithValue("@CODICE", Codice & "")
            Dim da As New OdbcDataAdapter(dbReadCmd)
            Dim dt As New DataTable
            ' Fill buffers every matching row into the DataTable, so the reader below walks memory
            ' rather than the live connection, and the connection is free for further commands in
            ' the same transaction.
            da.Fill(dt)
            Dim DBRead As IDataReader = dt.CreateDataReader()

            ' Each row overwrites Ris, so if several rows share the code, the last one returned
            ' wins. If a row fails to map, Ris becomes Nothing for that row.
            Do While DBRead.Read()

                Ris = RiempiStrutturaIntestazioneAzienda(DBRead)
            Loop

            DBRead.Close()
            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone insert. It opens a connection, starts a transaction, runs the inner insert and
    ''' commits only if that insert reports success. It returns True on commit and False after
    ''' logging and rolling back.
    ''' </summary>
    Public Function InserisciIntestazioneAzienda(ByVal CodiceAzienda As String, _
                                                             ByVal RagioneSociale As String, _
                                                             ByVal Recapito1 As String, _
                                                             ByVal Recapito2 As String, _
                                                             ByVal Recapito3 As String, _
                                                             ByVal Telefono1 As String, _
                                                             ByVal Telefono2 As String, _
                                                             ByVal Telefono3 As String, _
                                                             ByVal Telefono4 As String, _
                                                             ByVal Telefono5 As String, _
                                                             ByVal Mail1 As String, _
                                                             ByVal Mail2 As String, _
                                                             ByVal Mail3 As String, _
                                                             ByVal Mail4 As String, _
                                                             ByVal Mail5 As String, _
                                                             ByVal Web As String, _
                                                             ByVal PartitaIva As String, _
                                                             ByVal CodiceFiscale As String, _
                                                             ByVal CapSociale As String, _
                                                             ByVal Cciaa As String, _
                                                             ByVal RegistroImp As String, _
                                                             ByVal Rea As String, _
                                                             ByVal Nmeccanografico As String) As Boolean

        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            ' The transaction is opened before any write, so a failed insert leaves nothing
            ' behind.
            DBsysTran = DBsys.BeginTransaction

            If Not InserisciIntestazioneAzienda(DBsys, DBsysTran, _
                                       CodiceAzienda, RagioneSociale, Recapito1, Recapito2, Recapito3, Telefono1, Telefono2, Telefono3, Telefono4, Telefono5, Mail1, Mail2, Mail3, Mail4, Mail5, Web, PartitaIva, CodiceFiscale, CapSociale, Cciaa, RegistroImp, Rea, Nmeccanografico) Then

                ' The inner overload reports failure as False instead of throwing. Turning that
                ' into an exception routes it to the Catch block, which performs the rollback.
                Throw New Exception("Impossibile creare azienda")
            End If
            DBsysTran.Commit()
            DBsys.Close()
            Return True

        Catch ex As Exception
            ' DBsysTran is still Nothing when Open or BeginTransaction itself failed, and then
            ' there is nothing to roll back.
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The connection is closed here on the failure path, after the rollback. On success it
            ' was already closed after the commit.
            If DBsys.State <> 0 Then DBsys.Close()
        End Try

    End Function
    ''' <summary>
    ''' Inner insert. It needs an open DBsys and the transaction begun on it, because both are
    ''' passed to the command constructor, and it neither commits nor rolls back. It returns True
    ''' only when the INSERT affects at least one row.
    ''' </summary>
    Public Function InserisciIntestazioneAzienda(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal CodiceAzienda As String, _
                                                            ByVal RagioneSociale As String, _
                                                            ByVal Recapito1 As String, _
                                                            ByVal Recapito2 As String, _
                                                            ByVal Recapito3 As String, _
                                                            ByVal Telefono1 As String, _
                                                            ByVal Telefono2 As String, _
                                                            ByVal Telefono3 As String, _
                                                            ByVal Telefono4 As String, _
                                                            ByVal Telefono5 As String, _
                                                            ByVal Mail1 As String, _
                                                            ByVal Mail2 As String, _
                                                            ByVal Mail3 As String, _
                                                            ByVal Mail4 As String, _
                                                            ByVal Mail5 As String, _
                                                            ByVal Web As String, _
                                                            ByVal PartitaIva As String, _
                                                            ByVal CodiceFiscale As String, _
                                                            ByVal CapSociale As String, _
                                                            ByVal Cciaa As String, _
                                                            ByVal RegistroImp As String, _
                                                            ByVal Rea As String, _
                                                            ByVal Nmeccanografico As String) As Boolean


        Dim sqlStr As String
        Try
            ' The license check runs before any SQL. When Login.validLicense is false, the
            ' exception is logged and False is returned, so the outer overload rolls back without
            ' ever having written.
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            sqlStr = ""
            sqlStr = "INSERT INTO an_aziende_int "
            sqlStr += " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,CODICE,STATO,RAGIONESOCIALE,RECAPITO1,RECAPITO2,RECAPITO3,TELEFONO1,TELEFONO2,TELEFONO3,TELEFONO4,TELEFONO5,MAIL1,MAIL2,MAIL3,MAIL4,MAIL5,WEB,PARTITAIVA,CODICEFISCALE,CAPSOCIALE,CCIAA,REGISTROIMP,REA,NMECCANOGRAFICO) "
            ' The lock-tracking columns INUSE, USERINUSE and PRGINUSE are written as literals (0,
            ' '' and ''), so a new row starts unlocked. PWDATA takes the database's
            ' CURRENT_TIMESTAMP, not the client's clock.
            sqlStr += "VALUES(0,'','',"
            sqlStr += " CURRENT_TIMESTAMP,?,?,"
            sqlStr += "?,"
            ' STATO is written as an empty string, the same value RipristinaIntestazioneAzienda
            ' writes, so a new header starts in the non-cancelled state.
            ' AnnullaIntestazioneAzienda writes "A" instead.
            sqlStr += "'',"
            ' The 30 columns receive 5 literals and 25 positional placeholders: 2 for audit, 1 for
            ' the code, 4 for the name and addresses, 5 for the phones, 5 for the mails and 8 for
            ' the web and registration data. The parameters below must be added in exactly this
            ' order.
            sqlStr += "?,?,?,?,"
            sqlStr += "?,?,?,?,?,"
            sqlStr += "?,?,?,?,?,"
            sqlStr += "?,?,?,?,?,?,?,?"
            sqlStr += ")"

            Dim dbWriteCmd As OdbcCommand
            dbWriteCmd = New OdbcCommand(sqlStr, DBsys, DBsysTran)
            ' PWUTENTE and PWPROGRAMMA come from the Login session, not from the arguments. Every
            ' "& """ in this block turns a Nothing argument into an empty string, so these columns
            ' are never written as NULL.
            dbWriteCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            dbWriteCmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            dbWriteCmd.Parameters.AddWithValue("@CODICE", CodiceAzienda & "")
            dbWriteCmd.Parameters.AddWithValue("@RAGIONESOCIALE", RagioneSociale & "")
            dbWriteCmd.Parameters.AddWithValue("@RECAPITO1", Recapito1 & "")
            dbWriteCmd.Parameters.AddWithValue("@RECAPITO2", Recapito2 & "")
            dbWriteCmd.Parameters.AddWithValue("@RECAPITO3", Recapito3 & "")
            dbWriteCmd.Parameters.AddWithValue("@TELEFONO1", Telefono1 & "")
            dbWriteCmd.Parameters.AddWithValue("@TELEFONO2", Telefono2 & "")
            dbWriteCmd.Parameters.AddWithValue("@TELEFONO3", Telefono3 & "")
            dbWriteCmd.Parameters.AddWithValue("@TELEFONO4", Telefono4 & "")
            dbWriteCmd.Parameters.AddWithValue("@TELEFONO5", Telefono5 & "")
            dbWriteCmd.Parameters.AddWithValue("@MAIL1", Mail1 & "")
            dbWriteCmd.Parameters.AddWithValue("@MAIL2", Mail2 & "")
            dbWriteCmd.Parameters.AddWithValue("@MAIL3", Mail3 & "")
            dbWriteCmd.Parameters.AddWithValue("@MAIL4", Mail4 & "")
            dbWriteCmd.Parameters.AddWithValue("@MAIL5", Mail5 & "")
            dbWriteCmd.Parameters.AddWithValue("@WEB", Web & "")
            dbWriteCmd.Parameters.AddWithValue("@PARTITAIVA", PartitaIva & "")
            dbWriteCmd.Parameters.AddWithValue("@CODICEFISCALE", CodiceFiscale & "")
            dbWriteCmd.Parameters.AddWithValue("@CAPSOCIALE", CapSociale & "")
            dbWriteCmd.Parameters.AddWithValue("@CCIAA", Cciaa & "")
            dbWriteCmd.Parameters.AddWithValue("@REGISTROIMP", RegistroImp & "")
            dbWriteCmd.Parameters.AddWithValue("@REA", Rea & "")
            dbWriteCmd.Parameters.AddWithValue("@NMECCANOGRAFICO", Nmeccanografico & "")
            ' An insert that affects zero rows is treated as failure and goes through the Catch
            ' block, so the caller sees False.
            If dbWriteCmd.ExecuteNonQuery() <= 0 Then
                Throw New Exception("impossibile inserire intestazione azienda")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone update. It follows the same connection, transaction, commit and rollback pattern
    ''' as the standalone insert, and it wraps the inner ModificaIntestazioneAzienda, which does the
    ''' lookup and the UPDATE.
    ''' </summary>
    Public Function ModificaIntestazioneAzienda(ByVal CodiceAzienda As String, _
                                                             ByVal RagioneSociale As String, _
                                                             ByVal Recapito1 As String, _
                                                             ByVal Recapito2 As String, _
                                                             ByVal Recapito3 As String, _
                                                             ByVal Telefono1 As String, _
                                                             ByVal Telefono2 As String, _
                                                             ByVal Telefono3 As String, _
                                                             ByVal Telefono4 As String, _
                                                             ByVal Telefono5 As String, _
                                                             ByVal Mail1 As String, _
                                                             ByVal Mail2 As String, _
                                                             ByVal Mail3 As String, _
                                                             ByVal Mail4 As String, _
                                                             ByVal Mail5 As String, _
                                                             ByVal Web As String, _
                                                             ByVal PartitaIva As String, _
                                                             ByVal CodiceFiscale As String, _
                                                             ByVal CapSociale As String, _
                                                             ByVal Cciaa As String, _
                                                             ByVal RegistroImp As String, _
                                                             ByVal Rea As String, _
                                                             ByVal Nmeccanografico As String) As Boolean


        Dim DBsys As New OdbcConnection
        Dim DBsysTran As OdbcTransaction = Nothing

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            DBsysTran = DBsys.BeginTransaction

            If Not ModificaIntestazioneAzienda(DBsys, DBsysTran, _
                                       CodiceAzienda, RagioneSociale, Recapito1, Recapito2, Recapito3, Telefono1, Telefono2, Telefono3, Telefono4, Telefono5, Mail1, Mail2, Mail3, Mail4, Mail5, Web, PartitaIva, CodiceFiscale, CapSociale, Cciaa, RegistroImp, Rea, Nmeccanografico) Then

                ' As with the insert, a False from the inner overload is turned into an exception
                ' so that the Catch block rolls back.
                Throw New Exception("Impossibile modificare intestazione  azienda")
            End If
            DBsysTran.Commit()
            DBsys.Close()
            Return True

        Catch ex As Exception
            If DBsysTran IsNot Nothing Then DBsysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBsys.State <> 0 Then DBsys.Close()
        End Try


    End Function
    ''' <summary>
    ''' Inner update. It first re-reads the existing header inside the caller's transaction, then
    ''' overwrites all descriptive columns and the audit fields. CODICE, STATO and the INUSE lock
    ''' columns are left untouched.
    ''' </summary>
    Public Function ModificaIntestazioneAzienda(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal CodiceAzienda As String, _
                                                            ByVal RagioneSociale As String, _
                                                            ByVal Recapito1 As String, _
                                                            ByVal Recapito2 As String, _
                                                            ByVal Recapito3 As String, _
                                                            ByVal Telefono1 As String, _
                                                            ByVal Telefono2 As String, _
                                                            ByVal Telefono3 As String, _
                                                            ByVal Telefono4 As String, _
                                                            ByVal Telefono5 As String, _
                                                            ByVal Mail1 As String, _
                                                            ByVal Mail2 As String, _
                                                            ByVal Mail3 As String, _
                                                            ByVal Mail4 As String, _
                                                            ByVal Mail5 As String, _
                                                            ByVal Web As String, _
                                                            ByVal PartitaIva As String, _
                                                            ByVal CodiceFiscale As String, _
                                                            ByVal CapSociale As String, _
                                                            ByVal Cciaa As String, _
                                                            ByVal RegistroImp As String, _
                                                            ByVal Rea As String, _
                                                            ByVal Nmeccanografico As String) As Boolean


        Dim DBReadCmd As OdbcCommand

        Try

            ' The lookup shares the caller's connection and transaction, so it sees rows inserted
            ' earlier in the same unit of work. If no row matches, the result is Nothing, and
            ' reading .Codice raises an exception that the Catch block logs; the method then
            ' returns False without running the UPDATE.
            Dim intStazOld As IntestazioneAzienda = RecuperaIntestazioneAzienda(DBsys, DBsysTran, CodiceAzienda)
            ' A record whose stored code is blank is rejected before anything is written.
            If (intStazOld.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaIntestazioneAzienda")
            End If

            ' The SET list holds 24 placeholders and the WHERE clause one more, 25 in all. The
            ' parameter additions below follow this exact order, with the code last.
            Dim strUpdt As String = "UPDATE an_aziende_int"

            strUpdt += " SET PWDATA=CURRENT_TIMESTAMP,"
            strUpdt += " PWUTENTE=?,"
            strUpdt += " PWPROGRAMMA=?,"
            strUpdt += " RAGIONESOCIALE=?,"
            strUpdt += " RECAPITO1=?,"
            strUpdt += " RECAPITO2=?,"
            strUpdt += " RECAPITO3=?,"
            strUpdt += " TELEFONO1=?,"
            strUpdt += " TELEFONO2=?,"
            strUpdt += " TELEFONO3=?,"
            strUpdt += " TELEFONO4=?,"
            strUpdt += " TELEFONO5=?,"
            strUpdt += " MAIL1=?,"
            strUpdt += " MAIL2=?,"
            strUpdt += " MAIL3=?,"
            strUpdt += " MAIL4=?,"
            strUpdt += " MAIL5=?,"
            strUpdt += " WEB=?,"

            strUpdt += " PARTITAIVA=?,"
            strUpdt += " CODICEFISCALE=?,"
            strUpdt += " CAPSOCIALE=?,"
            strUpdt += " CCIAA=?,"
            strUpdt += " REGISTROIMP=?,"
            strUpdt += " REA=?,"
            strUpdt += " NMECCANOGRAFICO=?"

            strUpdt += " WHERE CODICE=?"

            DBReadCmd = New OdbcCommand(strUpdt, DBsys, DBsysTran)
            DBReadCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBReadCmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBReadCmd.Parameters.AddWithValue("@RAGIONESOCIALE", RagioneSociale & "")
            DBReadCmd.Parameters.AddWithValue("@RECAPITO1", Recapito1 & "")
            DBReadCmd.Parameters.AddWithValue("@RECAPITO2", Recapito2 & "")
            DBReadCmd.Parameters.AddWithValue("@RECAPITO3", Recapito3 & "")
            DBReadCmd.Parameters.AddWithValue("@TELEFONO1", Telefono1 & "")
            DBReadCmd.Parameters.AddWithValue("@TELEFONO2", Telefono2 & "")
            DBReadCmd.Parameters.AddWithValue("@TELEFONO3", Telefono3 & "")
            DBReadCmd.Parameters.AddWithValue("@TELEFONO4", Telefono4 & "")
            DBReadCmd.Parameters.AddWithValue("@TELEFONO5", Telefono5 & "")
            DBReadCmd.Parameters.AddWithValue("@MAIL1", Mail1 & "")
            DBReadCmd.Parameters.AddWithValue("@MAIL2", Mail2 & "")
            DBReadCmd.Parameters.AddWithValue("@MAIL3", Mail3 & "")
            DBReadCmd.Parameters.AddWithValue("@MAIL4", Mail4 & "")
            DBReadCmd.Parameters.AddWithValue("@MAIL5", Mail5 & "")
            DBReadCmd.Parameters.AddWithValue("@WEB", Web & "")
            DBReadCmd.Parameters.AddWithValue("@PARTITAIVA", PartitaIva & "")
            DBReadCmd.Parameters.AddWithValue("@CODICEFISCALE", CodiceFiscale & "")
            DBReadCmd.Parameters.AddWithValue("@CAPSOCIALE", CapSociale & "")
            DBReadCmd.Parameters.AddWithValue("@CCIAA", Cciaa & "")
            DBReadCmd.Parameters.AddWithValue("@REGISTROIMP", RegistroImp & "")
            DBReadCmd.Parameters.AddWithValue("@REA", Rea & "")
            DBReadCmd.Parameters.AddWithValue("@NMECCANOGRAFICO", Nmeccanografico & "")
            ' The WHERE value is the code read back from the existing record, not the raw
            ' argument. It must be added last to match the final placeholder.
            DBReadCmd.Parameters.AddWithValue("@CODICE", intStazOld.Codice & "")
            ' Zero affected rows counts as failure. The exception message carries the code that
            ' was used.
            If DBReadCmd.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_modificaaiNTESTAZIONEzienda_" & intStazOld.Codice)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Marks a header as cancelled by setting STATO to "A" through Utility.SetFlag, which receives
    ''' the connection string rather than an open connection, so this change is not part of any
    ''' caller's transaction. Any result from SetFlag other than 1 is treated as failure and returns
    ''' False.
    ''' </summary>
    Public Function AnnullaIntestazioneAzienda(ByVal CodiceAzienda As String) As Boolean


        Try

            Dim CompCriteri As New Specialized.StringCollection
            ' The criterion is passed to SetFlag as literal SQL text, with the code run through
            ' Utility.ValidateString and wrapped in single quotes, because SetFlag takes text
            ' conditions rather than parameters.
            CompCriteri.Add("CODICE='" & Utility.ValidateString(CodiceAzienda & "", TelnoVan.TelnoVan.MatchType.StringType) & "'")

            If Utility.SetFlag(Login.DBString, "an_aziende_int", "A", "STATO", CompCriteri) <> 1 Then
                Throw New Exception("er_annullaIntestazioneazienda_" & CodiceAzienda)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Undoes AnnullaIntestazioneAzienda by writing an empty STATO, the same value a fresh insert
    ''' receives. Like the cancel, it uses its own connection through SetFlag and accepts only a
    ''' result of 1.
    ''' </summary>
    Public Function RipristinaIntestazioneAzienda(ByVal CodiceAzienda As String) As Boolean


        Try

            Dim CompCriteri As New Specialized.StringCollection
            ' The criterion is built the same way as in the cancel method, so both methods always
            ' target the same row for a given code.
            CompCriteri.Add("CODICE='" & Utility.ValidateString(CodiceAzienda & "", TelnoVan.TelnoVan.MatchType.StringType) & "'")
            If Utility.SetFlag(Login.DBString, "an_aziende_int", "", "STATO", CompCriteri) <> 1 Then
                Throw New Exception("er_ripristinaintestazioneAzienda_" & CodiceAzienda)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


#End Region

End Class
