' Loads user records from the an_utenti table and turns each row into a StrutturaUtente through
' RiempiStrutturaUtente. Each lookup is reached through a chain of overloads. The outer one opens
' and closes its own ODBC connection from Login.DBString. The middle one reuses a caller's open
' connection and passes Nothing as the transaction. The last one also takes the caller's
' transaction and builds and runs the query. Errors are logged with Login.Utente and become
' Nothing, or stResult.Err for the IDMicrosoft lookup, instead of being rethrown. The IDMicrosoft
' lookup can also bind an account to a WINUSER value whose CODICE comes from a delegate, then read
' that account back.
Imports System.Data.Odbc
Imports System.Collections
Imports TelnoVan.Extensions
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.Component

Partial Public Class FunzioniPegasoWeb

#Region "Structure"

    ''' <summary>
    ''' Copies the row the enumerator currently points at into a new StrutturaUtente. The caller
    ''' must already have called MoveNext and got True, because Current is indexed late-bound by
    ''' column name and must be a DataRow. It accepts both the plain enumerator of DataTable.Rows
    ''' and the IEnumerator(Of DataRow) from Utility.GetIEnumerator. Any failure, such as a missing
    ''' column or a value that cannot be converted, is logged and yields Nothing instead of a partly
    ''' filled record.
    ''' </summary>
    Private Function RiempiStrutturaUtente(ByVal RigheDati As IEnumerator) As StrutturaUtente

        Try
            Dim NewItem As New StrutturaUtente

            ' Appending an empty string turns a DBNull column into "", so these text fields never
            ' hold DBNull.
            NewItem.Stato = RigheDati.Current("STATO") & ""
            NewItem.Codice = RigheDati.Current("CODICE") & ""
            NewItem.UserName = RigheDati.Current("UTENTE") & ""
            NewItem.Password = RigheDati.Current("PASSWORD") & ""
            NewItem.Nome = RigheDati.Current("NOME") & ""
            NewItem.Cognome = RigheDati.Current("COGNOME") & ""
            NewItem.EMail = RigheDati.Current("EMAIL") & ""
            NewItem.Lingua = RigheDati.Current("LINGUA") & ""
            NewItem.Stampante = RigheDati.Current("STAMPANTE") & ""
            NewItem.UtenteZetaFax = RigheDati.Current("UTENTEZETAFAX") & ""
            NewItem.GruppoAziende = RigheDati.Current("GRUPPOAZIENDE") & ""
            ' The flag stays False when the column is null or empty. Otherwise Boolean.Parse needs
            ' True or False text in any case; any other text throws and sends the whole row to the
            ' Catch.
            NewItem.AmministratoreSito = False
            If RigheDati.Current("AMMINISTRATORESITO") & "" <> "" Then NewItem.AmministratoreSito = Boolean.Parse(RigheDati.Current("AMMINISTRATORESITO"))

            NewItem.AbilitaEsterno = False
            If RigheDati.Current("ABILITAESTERNO") & "" <> "" Then NewItem.AbilitaEsterno = Boolean.Parse(RigheDati.Current("ABILITAESTERNO"))

            ' From here on, columns are assigned without the empty-string guard. If one of them is
            ' DBNull and the target field cannot take it, the assignment throws and the method
            ' returns Nothing.
            NewItem.GiorniValiditaPassword = RigheDati.Current("GIORNIVALIDITAPASSWORD")
            NewItem.DataPassword = RigheDati.Current("DATAPASSWORD")
            NewItem.NumMaxSchede = RigheDati.Current("NUMMAXSCHEDE")
            ' DBNull.ToString gives "", so a null TIPO maps to Pegasoweb just like "I". A code
            ' other than "", "I", "E" or "S" matches no case and leaves Tipo at its default.
            Select Case RigheDati.Current("TIPO").ToString()
                Case "", "I"
                    NewItem.Tipo = TipologiaUtente.Pegasoweb
                Case "E"
                    NewItem.Tipo = TipologiaUtente.Pegasoweb_Esterno
                Case "S"
                    NewItem.Tipo = TipologiaUtente.Pegaso
            End Select
            NewItem.Responsabile = RigheDati.Current("RESPONSABILE")
            NewItem.PassComplex = RigheDati.Current("PASSCOMPLEX")
            NewItem.WinUser = RigheDati.Current("WINUSER")
            NewItem.AutoWin = RigheDati.Current("AUTOWIN")
            NewItem.Colore = RigheDati.Current("COLORE")

            NewItem.TipoLoginAbilitati = RigheDati.Current("LOGINABILITATI")
            ' The three last-access fields are copied only when DATAULTIMOACCESSO is not null;
            ' otherwise they keep their default values.
            If Not DBNull.Value.Equals(RigheDati.Current("DATAULTIMOACCESSO")) Then
                NewItem.DataUltimoAccesso = RigheDati.Current("DATAULTIMOACCESSO")
                NewItem.AppUltimoAccesso = RigheDati.Current("APPULTIMOACCESSO")
                NewItem.TipoUltimoAccesso = RigheDati.Current("TIPOULTIMOACCESSO")
            End If

            NewItem.TentativiLogin = RigheDati.Current("NUMTENTATIVILOGIN")
            NewItem.CultureInfo = RigheDati.Current("CULTUREINFO")

            RiempiStrutturaUtente = NewItem
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RiempiStrutturaUtente = Nothing
        End Try

    End Function

#End Region

#Region " Utenti "

    ''' <summary>
    ''' Opens a private connection for the lookup by CODICE. The Finally block closes it when the
    ''' open or the query threw before the explicit Close.
    ''' </summary>
    Public Function RecuperaUtente(ByVal CodiceUtente As String) As StrutturaUtente

        Dim DBsys As New OdbcConnection

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            RecuperaUtente = RecuperaUtente(DBsys, Nothing, CodiceUtente)
            DBsys.Close()

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtente = Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses a connection the caller has already opened and still owns; no transaction is attached.
    ''' </summary>
    Public Function RecuperaUtente(ByRef DBsys As OdbcConnection, ByVal CodiceUtente As String) As StrutturaUtente

        Try
            RecuperaUtente = RecuperaUtente(DBsys, Nothing, CodiceUtente)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtente = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the matching row mapped by RiempiStrutturaUtente. With no match it returns the
    ''' unfilled StrutturaUtente created at the start, not Nothing, so callers must tell an empty
    ''' record from a found one by its contents. Nothing means an error was logged.
    ''' </summary>
    Public Function RecuperaUtente(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal CodiceUtente As String) As StrutturaUtente

        Try
            Dim NewItem As New StrutturaUtente
            Dim strSQL As String
            Dim comm As OdbcCommand
            Dim rs As OdbcDataAdapter
            Dim dt As DataTable

            ' The code goes into the SQL text after passing through Utility.ValidateString with
            ' the Generic match type, not as a bound parameter.
            strSQL = "SELECT * FROM an_utenti WHERE CODICE='" & Utility.ValidateString(CodiceUtente, TelnoVan.TelnoVan.MatchType.Generic) & "'"

            comm = Nothing
            ' When the caller supplies a transaction, the command must be enlisted in it. ADO.NET
            ' refuses to run a command that lacks the pending transaction of its connection.
            If DBsysTran Is Nothing Then
                comm = New OdbcCommand(strSQL, DBsys)
            Else
                comm = New OdbcCommand(strSQL, DBsys, DBsysTran)
            End If

            rs = New OdbcDataAdapter(comm)
            dt = New DataTable
            rs.Fill(dt)

            'leggo la riga
            Dim RigheDati As IEnumerator = dt.Rows.GetEnumerator
            ' Each row overwrites NewItem, so with duplicate codes the last row read wins. If
            ' mapping fails on that last row, the result is Nothing.
            While RigheDati.MoveNext
                NewItem = RiempiStrutturaUtente(RigheDati)
            End While

            RecuperaUtente = NewItem

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtente = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection for the credential lookup and always closes it in Finally.
    ''' </summary>
    Public Function RecuperaUtenteDaUserNamePassword(ByVal UserName As String, ByVal Password As String) As StrutturaUtente

        Dim DBsys As New OdbcConnection

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            RecuperaUtenteDaUserNamePassword = RecuperaUtenteDaUserNamePassword(DBsys, Nothing, UserName, Password)
            DBsys.Close()

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtenteDaUserNamePassword = Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reuses the caller's connection without a transaction.
    ''' </summary>
    Public Function RecuperaUtenteDaUserNamePassword(ByRef DBsys As OdbcConnection, ByVal UserName As String, ByVal Password As String) As StrutturaUtente

        Try
            RecuperaUtenteDaUserNamePassword = RecuperaUtenteDaUserNamePassword(DBsys, Nothing, UserName, Password)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtenteDaUserNamePassword = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds the user whose UTENTE and PASSWORD both match. The given password is first passed
    ''' through Utility.CryptData, so the PASSWORD column is compared with that function's output,
    ''' not with the plain text.
    ''' </summary>
    Public Function RecuperaUtenteDaUserNamePassword(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal UserName As String, ByVal Password As String) As StrutturaUtente

        Try
            Dim NewItem As New StrutturaUtente
            Dim strSQL As String
            Dim comm As OdbcCommand
            Dim rs As OdbcDataAdapter
            Dim dt As DataTable

            ' ODBC binds the ? markers by position, so the parameters below must be added in the
            ' same order as the markers; their names are ignored.
            strSQL = "SELECT * FROM an_utenti WHERE UTENTE=?"
            strSQL = strSQL & " AND PASSWORD=?"

            comm = Nothing
            If DBsysTran Is Nothing Then
                comm = New OdbcCommand(strSQL, DBsys)
            Else
                comm = New OdbcCommand(strSQL, DBsys, DBsysTran)
            End If
            ' If(value, "") replaces Nothing with an empty string, both for the user name and for
            ' a Nothing result from CryptData.
            comm.Parameters.AddWithValue("@UTENTE", If(UserName, ""))
            comm.Parameters.AddWithValue("@PASSWORD", If(Utility.CryptData(Password), ""))

            rs = New OdbcDataAdapter(comm)
            dt = New DataTable
            rs.Fill(dt)

            'leggo la riga
            Dim righeDatiPass As IEnumerator = dt.Rows.GetEnumerator
            ' As in the CODICE lookup, no match returns an empty StrutturaUtente and several
            ' matches keep the last.
            While righeDatiPass.MoveNext
                NewItem = RiempiStrutturaUtente(righeDatiPass)
            End While

            RecuperaUtenteDaUserNamePassword = NewItem

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtenteDaUserNamePassword = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same connection-owning pattern, keyed on the UTENTEZETAFAX column.
    ''' </summary>
    Public Function RecuperaUtenteDaUserZetaFax(ByVal UserZetafax As String) As StrutturaUtente

        Dim DBsys As New OdbcConnection

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            RecuperaUtenteDaUserZetaFax = RecuperaUtenteDaUserZetaFax(DBsys, Nothing, UserZetafax)
            DBsys.Close()

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtenteDaUserZetaFax = Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try

    End Function

    Public Function RecuperaUtenteDaUserZetaFax(ByRef DBsys As OdbcConnection, ByVal UserZetafax As String) As StrutturaUtente

        Try
            RecuperaUtenteDaUserZetaFax = RecuperaUtenteDaUserZetaFax(DBsys, Nothing, UserZetafax)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtenteDaUserZetaFax = Nothing
        End Try

    End Function

    Public Function RecuperaUtenteDaUserZetaFax(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal UserZetafax As String) As StrutturaUtente

        Try
            Dim NewItem As New StrutturaUtente
            Dim strSQL As String
            Dim comm As OdbcCommand
            Dim rs As OdbcDataAdapter
            Dim dt As DataTable

            strSQL = "SELECT * FROM an_utenti WHERE UTENTEZETAFAX=?"

            comm = Nothing
            If DBsysTran Is Nothing Then
                comm = New OdbcCommand(strSQL, DBsys)
            Else
                comm = New OdbcCommand(strSQL, DBsys, DBsysTran)
            End If
            ' A Nothing name becomes "". In SQL this matches only rows whose UTENTEZETAFAX is the
            ' empty string, not rows where it is null.
            comm.Parameters.AddWithValue("@UTENTEZETAFAX", If(UserZetafax, ""))

            rs = New OdbcDataAdapter(comm)
            dt = New DataTable
            rs.Fill(dt)

            'leggo la riga
            Dim righeDatiZetaFax As IEnumerator = dt.Rows.GetEnumerator
            While righeDatiZetaFax.MoveNext
                NewItem = RiempiStrutturaUtente(righeDatiZetaFax)
            End While

            RecuperaUtenteDaUserZetaFax = NewItem

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtenteDaUserZetaFax = Nothing
        End Try

    End Function

#Region "RecuperaUtenteDaIDMicrosoft"

    ''' <summary>
    ''' Permette di recuperare i dati dell'utente a partire da IDMicrosoft
    ''' </summary>
    ''' <param name="IDMicrosoft"></param>
    ''' <param name="Utente">ByRef in modo da poter ottimizzare l'eseguzione della query su DB quando richiamata nella stessa thread da VerificaIDMicrosoftPresente e RecuperaUtenteDaIDMicrosoft</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaUtenteDaIDMicrosoft(ByVal IDMicrosoft As String, ByRef Utente As StrutturaUtente, ByVal RecuperoDaMS As RecuperoUtenteDaMSDelegate) As stResult

        ' Unlike the other lookups, the user data comes back through the ByRef Utente and the
        ' outcome through stResult. A connection failure gives stResult.Err.
        Dim DBsys As New OdbcConnection

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            RecuperaUtenteDaIDMicrosoft = RecuperaUtenteDaIDMicrosoft(DBsys, Nothing, IDMicrosoft, Utente, RecuperoDaMS)
            DBsys.Close()

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtenteDaIDMicrosoft = stResult.Err
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try

    End Function

    ''' <summary>
    ''' Permette di recuperare i dati dell'utente a partire da IDMicrosoft
    ''' </summary>
    ''' <param name="IDMicrosoft"></param>
    ''' <param name="Utente">ByRef in modo da poter ottimizzare l'eseguzione della query su DB quando richiamata nella stessa thread da VerificaIDMicrosoftPresente e RecuperaUtenteDaIDMicrosoft</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaUtenteDaIDMicrosoft(ByRef DBsys As OdbcConnection, ByVal IDMicrosoft As String, ByRef Utente As StrutturaUtente,
                                                ByVal RecuperoDaMS As RecuperoUtenteDaMSDelegate) As stResult

        ' Reuses the caller's connection without a transaction; any exception that escapes becomes
        ' stResult.Err.
        Try
            RecuperaUtenteDaIDMicrosoft = RecuperaUtenteDaIDMicrosoft(DBsys, Nothing, IDMicrosoft, Utente, RecuperoDaMS)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtenteDaIDMicrosoft = stResult.Err
        End Try

    End Function

    ''' <summary>
    ''' Permette di recuperare i dati dell'utente a partire da IDMicrosoft
    ''' </summary>
    ''' <param name="IDMicrosoft"></param>
    ''' <param name="Utente">ByRef in modo da poter ottimizzare l'eseguzione della query su DB quando richiamata nella stessa thread da VerificaIDMicrosoftPresente e RecuperaUtenteDaIDMicrosoft</param>
    ''' <param name="RecuperoDaMS">Funzione per il recupero vlore del CODICE a partire dai servizi MS</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaUtenteDaIDMicrosoft(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal IDMicrosoft As String, ByRef Utente As StrutturaUtente,
                                                ByVal RecuperoDaMS As RecuperoUtenteDaMSDelegate) As stResult

        Try

            Dim strSQL As String
            Dim rs As IEnumerator(Of DataRow)

            ' Single quotes are doubled so the value stays one SQL literal; for example, a'b
            ' becomes 'a''b'.
            strSQL = "SELECT * FROM an_utenti WHERE WINUSER='" & Replace(IDMicrosoft, "'", "''") & "'"
            ' Only the first row returned is read, so with duplicate WINUSER values the first one
            ' wins.
            rs = Utility.GetIEnumerator(DBsys, DBsysTran, strSQL, Nothing)
            If rs.MoveNext Then

                ' A direct WINUSER match fills Utente and ends with isValid; the delegate is not
                ' consulted.
                Utente = RiempiStrutturaUtente(rs)

                RecuperaUtenteDaIDMicrosoft = stResult.isValid
                Exit Function

            Else

                Dim CodiceUtente As String = ""

                ' Without a delegate the code stays empty and the call ends with withoutData. A
                ' delegate that throws is logged and ends the call at once with Err, before any
                ' update.
                If Not RecuperoDaMS Is Nothing Then
                    Try
                        CodiceUtente = RecuperoDaMS(Login, Utility, DBsys, DBsysTran)
                    Catch Err As Exception
                        Utility.LogRecord(Err, Login.Utente)
                        CodiceUtente = ""
                        Return stResult.Err
                    End Try
                End If

                ' A non-empty code from the delegate binds this IDMicrosoft to that user by
                ' writing it into WINUSER.
                If CodiceUtente.IsNotEmpty Then
                    strSQL = ("UPDATE an_utenti" _
                        & " SET WINUSER = '" & Utility.ValidateString(IDMicrosoft, TelnoVan.TelnoVan.MatchType.Generic) & "'" _
                        & " WHERE CODICE = '" & Utility.ValidateString(CodiceUtente, TelnoVan.TelnoVan.MatchType.Generic) & "'")
                    ' Exactly one row must change. Zero rows (an unknown CODICE) or several rows
                    ' raise an exception, which the outer Catch logs and turns into Err. Inside a
                    ' caller's transaction, committing or rolling back the update is left to the
                    ' caller.
                    If New OdbcCommand(strSQL, DBsys, DBsysTran).ExecuteNonQuery() <> 1 Then
                        Throw New Exception("er_UPDATE an_utenti " & CodiceUtente)
                    Else
                        ' The user is read back by WINUSER, so Utente reflects the row as it
                        ' stands after the update.
                        strSQL = "SELECT * FROM an_utenti WHERE WINUSER='" & Replace(IDMicrosoft, "'", "''") & "'"
                        rs = Utility.GetIEnumerator(DBsys, DBsysTran, strSQL, Nothing)
                        If rs.MoveNext Then

                            Utente = RiempiStrutturaUtente(rs)

                            RecuperaUtenteDaIDMicrosoft = stResult.isValid
                            Exit Function

                        End If
                    End If
                End If

            End If

            ' Reached when no row matched and either the delegate gave no code or the read-back
            ' found nothing; Utente is left as passed.
            RecuperaUtenteDaIDMicrosoft = stResult.withoutData

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtenteDaIDMicrosoft = stResult.Err
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Recupera un utente a fronte di un elemento collegato
    ''' </summary>
    ''' <param name="ElementoCollegato">Viene passato un obbligato diverso da zero</param>
    ''' <param name="TipoElemento">Viene passato un tipo di elemento collegato</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaUtenteDaElementoCollegato(ByVal ElementoCollegato As String, ByVal TipoElemento As TipoEleCollegato) As ArrayList

        ' Opens its own connection for the linked-element lookup; on failure the result is
        ' Nothing, not an empty list.
        Dim DBsys As New OdbcConnection

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            RecuperaUtenteDaElementoCollegato = RecuperaUtenteDaElementoCollegato(DBsys, Nothing, ElementoCollegato, TipoElemento)
            DBsys.Close()

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtenteDaElementoCollegato = Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reuses the caller's connection without a transaction.
    ''' </summary>
    Public Function RecuperaUtenteDaElementoCollegato(ByRef DBsys As OdbcConnection, ByVal ElementoCollegato As String,
                                                      ByVal TipoElemento As TipoEleCollegato) As ArrayList

        Try
            RecuperaUtenteDaElementoCollegato = RecuperaUtenteDaElementoCollegato(DBsys, Nothing, ElementoCollegato, TipoElemento)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtenteDaElementoCollegato = Nothing
        End Try

    End Function

    Public Function RecuperaUtenteDaElementoCollegato(ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction,
                                                      ByVal ElementoCollegato As String, ByVal TipoElemento As TipoEleCollegato) As ArrayList

        Try
            ' Starts with an empty ArrayList, so no linked users gives an empty list while an
            ' error gives Nothing.
            RecuperaUtenteDaElementoCollegato = New ArrayList

            Dim NewItem As StrutturaUtente
            Dim strSQL As String
            Dim comm As OdbcCommand
            Dim rs As OdbcDataAdapter
            Dim dt As DataTable

            ' Users are chosen through an_utenti_leel. The link row must match the element code
            ' and type, and its DITTA must be null, empty, or equal to Login.Azienda bound to the
            ' single ? marker. CStr on the enum writes its numeric value, so a member worth 3
            ' yields TIPOELEMENTO = 3.
            strSQL = "SELECT * FROM an_utenti WHERE CODICE IN ( SELECT CODICEUTENTE FROM an_utenti_leel WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND CODICEELEMENTO='" & Utility.ValidateString(ElementoCollegato, TelnoVan.TelnoVan.MatchType.Generic) & "' AND TIPOELEMENTO = " & CStr(TipoElemento) & ")"

            comm = Nothing
            If DBsysTran Is Nothing Then
                comm = New OdbcCommand(strSQL, DBsys)
            Else
                comm = New OdbcCommand(strSQL, DBsys, DBsysTran)
            End If
            ' A Nothing company becomes "", and then only links with a null or empty DITTA match.
            comm.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            rs = New OdbcDataAdapter(comm)
            dt = New DataTable
            rs.Fill(dt)

            'leggo la riga
            Dim RigheDati As IEnumerator = dt.Rows.GetEnumerator
            ' Every mapped row is appended, including Nothing when RiempiStrutturaUtente fails on
            ' that row, so callers may meet Nothing entries.
            While RigheDati.MoveNext
                NewItem = RiempiStrutturaUtente(RigheDati)
                RecuperaUtenteDaElementoCollegato.Add(NewItem)
            End While

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtenteDaElementoCollegato = Nothing
        End Try

    End Function

#Region "RecuperaUtentePerLogin"

    ''' <summary>
    ''' Opens its own connection and passes it, with Nothing as the transaction, to the overload
    ''' taking a connection, a transaction and the user name. Errors are logged and return Nothing.
    ''' </summary>
    Public Function RecuperaUtenteDaUserName(ByVal UserName As String) As StrutturaUtente

        Dim DBsys As New OdbcConnection

        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()
            RecuperaUtenteDaUserName = RecuperaUtenteDaUserName(DBsys, Nothing, UserName)
            DBsys.Close()

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaUtenteDaUserName = Nothing
        Finally
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
        End Try

    End Function

#End Region

#End Region

End Class
