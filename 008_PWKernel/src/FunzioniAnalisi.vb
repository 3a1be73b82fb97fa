' Records the filter parameters of an analysis request and clears two groups of per-session work
' tables on a company database reached over ODBC. Every operation comes in two overloads. One
' opens a connection from Login.DBAzienda2String, calls the overload that takes an open
' connection, and closes it again. The other only runs the SQL, so a caller can chain several
' steps on one connection. Rows belong to a session through a key column: the insert fills it from
' Login.SessionID, and the deletes match it exactly or by the Login.IDLogin prefix. Exceptions
' never reach the caller: each method logs them with Utility.LogRecord for Login.Utente and
' returns False.
Imports System.Data.Odbc

Public Class FunzioniAnalisi
    ''' <summary>
    ''' Login state shared by every method: it supplies the connection string, the session and login
    ''' keys written to and matched in the work tables, and the user name passed to the log.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Built in the constructor from the same Login and used here only to log caught exceptions.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' The login structure must be complete before any method runs, because each one reads its
    ''' connection string, keys and user from it.
    ''' </summary>
    Sub New(LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Inserisce i parametri con cui sono state richieste le analisi
    ''' </summary>
    Public Function InserisciParametriPerAnalisiAS400(TipoElemento As String, CodiceElemento As String, CodiceClienteFatturazione As String, CodiceClienteSpedizione As String, DataInizio As Integer, DataFine As Integer,
                       DataInizioConfronto As Integer, DataFineConfronto As String, CodiceProdotto As String, CodiceProdottoFine As String, EunCodiceOrigine As String, CodiceMagazzino As String, CodiceMagazzinoFine As String, TipoInterrogazione As String,
                       CodiceDeposito As String, CodiceDepositoFine As String, CodiceFornitore As String, PortafoglioClienti As String, ClasseMerceologica As String, ClasseMerceologicaFine As String, ValoriA0 As String,
                       Disponibilita As String, Famiglia As String, FamigliaFine As String, Gruppo As String, GruppoFine As String, CateFiscale As String, CateFiscaleFine As String, DataInizioListino As Integer,
                       DataFineListino As Integer, DataConsegnaOrdini As Integer, SottoGruppo As String, SottoGruppoFine As String, Gmv1Da As String, Gmv1A As String, Gmv2Da As String, Gmv2A As String,
                       Gmv3Da As String, Gmv3A As String, Gmv4Da As String, Gmv4A As String, Gmv5Da As String, Gmv5A As String, TipoProdottoDa As String, TipoProdottoA As String, Disegno As String) As Boolean
        ' This overload owns the connection: it is created closed, opened below and closed in
        ' Finally whatever the outcome.
        Dim DBAS400 As New OdbcConnection

        Try
            DBAS400.ConnectionString = Login.DBAzienda2String
            DBAS400.Open()

            ' A False from the inner overload has already been logged there. Throwing makes this
            ' overload log a second entry with this fixed message and return False as well.
            If Not Me.InserisciParametriPerAnalisiAS400(DBAS400, TipoElemento, CodiceElemento, CodiceClienteFatturazione, CodiceClienteSpedizione, DataInizio, DataFine, DataInizioConfronto, DataFineConfronto, CodiceProdotto, CodiceProdottoFine, EunCodiceOrigine, CodiceMagazzino, CodiceMagazzinoFine, TipoInterrogazione,
                       CodiceDeposito, CodiceDepositoFine, CodiceFornitore, PortafoglioClienti, ClasseMerceologica, ClasseMerceologicaFine, ValoriA0, Disponibilita, Famiglia, FamigliaFine, Gruppo, GruppoFine, CateFiscale, CateFiscaleFine, DataInizioListino,
                       DataFineListino, DataConsegnaOrdini, SottoGruppo, SottoGruppoFine, Gmv1Da, Gmv1A, Gmv2Da, Gmv2A, Gmv3Da, Gmv3A, Gmv4Da, Gmv4A, Gmv5Da, Gmv5A, TipoProdottoDa, TipoProdottoA, Disegno) Then Throw New Exception("er_InserisciParametriPerAnalisiAS400")

            ' Closing here and again in Finally is harmless, because OdbcConnection.Close on an
            ' already closed connection does nothing.
            DBAS400.Close()
            Return True

        Catch ex As Exception
            ' Failures to open the connection are logged only here, since the inner overload is
            ' never reached.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            DBAS400.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs on a connection the caller has already opened and leaves it open, so it can share that
    ''' connection with the delete methods. A closed connection makes ExecuteNonQuery throw, which
    ''' is logged and returns False.
    ''' </summary>
    Public Function InserisciParametriPerAnalisiAS400(ByRef DBAS400 As OdbcConnection, TipoElemento As String, CodiceElemento As String, CodiceClienteFatturazione As String, CodiceClienteSpedizione As String, DataInizio As Integer, DataFine As Integer,
                       DataInizioConfronto As Integer, DataFineConfronto As String, CodiceProdotto As String, CodiceProdottoFine As String, EunCodiceOrigine As String, CodiceMagazzino As String, CodiceMagazzinoFine As String, TipoInterrogazione As String,
                       CodiceDeposito As String, CodiceDepositoFine As String, CodiceFornitore As String, PortafoglioClienti As String, ClasseMerceologica As String, ClasseMerceologicaFine As String, ValoriA0 As String,
                       Disponibilita As String, Famiglia As String, FamigliaFine As String, Gruppo As String, GruppoFine As String, CateFiscale As String, CateFiscaleFine As String, DataInizioListino As Integer,
                       DataFineListino As Integer, DataConsegnaOrdini As Integer, SottoGruppo As String, SottoGruppoFine As String, Gmv1Da As String, Gmv1A As String, Gmv2Da As String, Gmv2A As String,
                       Gmv3Da As String, Gmv3A As String, Gmv4Da As String, Gmv4A As String, Gmv5Da As String, Gmv5A As String, TipoProdottoDa As String, TipoProdottoA As String, Disegno As String) As Boolean
        Dim QUERY As String
        Dim CMD As OdbcCommand
        Dim nRecordsAggiornati As Integer

        Try
            ' The column list and the placeholder list each hold 48 entries: first the two columns
            ' SWNUPW and SWDITW filled from Login, then one column for each of the 46 arguments.
            QUERY = "INSERT INTO SCPAR00W ("
            QUERY += "SWNUPW,"
            QUERY += "SWDITW,"
            QUERY += "SWTPEW,"
            QUERY += "SWENTW,"
            QUERY += "SWCLFW,"
            QUERY += "SWCLSW,"
            QUERY += "SWDTIW,"
            QUERY += "SWDTFW,"
            QUERY += "SWDCIW,"
            QUERY += "SWDCFW,"
            QUERY += "SWPARW,"
            QUERY += "SWPAFW,"
            QUERY += "SWMAGW,"
            QUERY += "SWMAFW,"
            QUERY += "SWTPIW,"
            QUERY += "SWDETW,"
            QUERY += "SWDEFW,"
            QUERY += "SWFORW,"
            QUERY += "SWPOCW,"
            QUERY += "SWCMIW,"
            QUERY += "SWCMFW,"
            QUERY += "SWZERW,"
            QUERY += "SWDSNW,"
            QUERY += "SWCORW,"
            QUERY += "SWFAIW,"
            QUERY += "SWFAFW,"
            QUERY += "SWGRIW,"
            QUERY += "SWGRFW,"
            QUERY += "SWPSIW,"
            QUERY += "SWPSFW,"
            QUERY += "SWDLIW,"
            QUERY += "SWDLAW,"
            QUERY += "SWDCOW,"
            QUERY += "SWSGIW,"
            QUERY += "SWSGFW,"
            QUERY += "SWV1IW,"
            QUERY += "SWV1FW,"
            QUERY += "SWV2IW,"
            QUERY += "SWV2FW,"
            QUERY += "SWV3IW,"
            QUERY += "SWV3FW,"
            QUERY += "SWV4IW,"
            QUERY += "SWV4FW,"
            QUERY += "SWV5IW,"
            QUERY += "SWV5FW,"
            QUERY += "SWTRIW,"
            QUERY += "SWTRFW,"
            QUERY += "SWRARW)"
            ' ODBC binds the ? markers strictly by position, so this count must match both the
            ' column count and the number of parameters added below.
            QUERY += " VALUES(?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?,"
            QUERY += "?)"

            ' Parameters follow the column order, not the signature order. For example,
            ' EunCodiceOrigine is the 11th argument but the 24th value, matching column SWCORW. A
            ' new column has to be added at the same position in the column list, the marker list
            ' and this list.
            CMD = New OdbcCommand(QUERY, DBAS400)
            ' The row key is the current session; the delete methods later match it exactly or by
            ' its IDLogin prefix.
            CMD.Parameters.AddWithValue("?", Login.SessionID)
            CMD.Parameters.AddWithValue("?", Login.AliasAzienda)
            CMD.Parameters.AddWithValue("?", TipoElemento)
            CMD.Parameters.AddWithValue("?", CodiceElemento)
            CMD.Parameters.AddWithValue("?", CodiceClienteFatturazione)
            CMD.Parameters.AddWithValue("?", CodiceClienteSpedizione)
            ' The Integer arguments (the date values and their listino and consegna variants) are
            ' bound as integers, and every other argument is bound as a string.
            CMD.Parameters.AddWithValue("?", DataInizio)
            CMD.Parameters.AddWithValue("?", DataFine)
            CMD.Parameters.AddWithValue("?", DataInizioConfronto)
            CMD.Parameters.AddWithValue("?", DataFineConfronto)
            CMD.Parameters.AddWithValue("?", CodiceProdotto)
            CMD.Parameters.AddWithValue("?", CodiceProdottoFine)
            CMD.Parameters.AddWithValue("?", CodiceMagazzino)
            CMD.Parameters.AddWithValue("?", CodiceMagazzinoFine)
            CMD.Parameters.AddWithValue("?", TipoInterrogazione)
            CMD.Parameters.AddWithValue("?", CodiceDeposito)
            CMD.Parameters.AddWithValue("?", CodiceDepositoFine)
            CMD.Parameters.AddWithValue("?", CodiceFornitore)
            CMD.Parameters.AddWithValue("?", PortafoglioClienti)
            CMD.Parameters.AddWithValue("?", ClasseMerceologica)
            CMD.Parameters.AddWithValue("?", ClasseMerceologicaFine)
            CMD.Parameters.AddWithValue("?", ValoriA0)
            CMD.Parameters.AddWithValue("?", Disponibilita)
            CMD.Parameters.AddWithValue("?", EunCodiceOrigine)
            CMD.Parameters.AddWithValue("?", Famiglia)
            CMD.Parameters.AddWithValue("?", FamigliaFine)
            CMD.Parameters.AddWithValue("?", Gruppo)
            CMD.Parameters.AddWithValue("?", GruppoFine)
            CMD.Parameters.AddWithValue("?", CateFiscale)
            CMD.Parameters.AddWithValue("?", CateFiscaleFine)
            CMD.Parameters.AddWithValue("?", DataInizioListino)
            CMD.Parameters.AddWithValue("?", DataFineListino)
            CMD.Parameters.AddWithValue("?", DataConsegnaOrdini)
            CMD.Parameters.AddWithValue("?", SottoGruppo)
            CMD.Parameters.AddWithValue("?", SottoGruppoFine)
            CMD.Parameters.AddWithValue("?", Gmv1Da)
            CMD.Parameters.AddWithValue("?", Gmv1A)
            CMD.Parameters.AddWithValue("?", Gmv2Da)
            CMD.Parameters.AddWithValue("?", Gmv2A)
            CMD.Parameters.AddWithValue("?", Gmv3Da)
            CMD.Parameters.AddWithValue("?", Gmv3A)
            CMD.Parameters.AddWithValue("?", Gmv4Da)
            CMD.Parameters.AddWithValue("?", Gmv4A)
            CMD.Parameters.AddWithValue("?", Gmv5Da)
            CMD.Parameters.AddWithValue("?", Gmv5A)
            CMD.Parameters.AddWithValue("?", TipoProdottoDa)
            CMD.Parameters.AddWithValue("?", TipoProdottoA)
            CMD.Parameters.AddWithValue("?", Disegno)
            ' A String argument passed as Nothing would leave its parameter without a value.
            ' Setting it to an empty string means every column receives a value. Integer arguments
            ' can never be Nothing, so this loop only affects strings.
            For Each Parametro As OdbcParameter In CMD.Parameters
                If Parametro.Value Is Nothing Then Parametro.Value = ""
            Next
            ' Inserts one row. Any database error, such as a value the column cannot hold, is
            ' caught below, and no row is written.
            nRecordsAggiornati = CMD.ExecuteNonQuery

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' SessionID defaults to the literal "SessionID", which the inner overload treats as a marker
    ''' meaning the current Login.SessionID.
    ''' </summary>
    Public Function EliminaParametriPerAnalisiAS400(InteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Dim DBAS400 As New OdbcConnection

        Try
            DBAS400.ConnectionString = Login.DBAzienda2String
            DBAS400.Open()

            ' A False from the inner overload is turned into a second, labelled log entry, the
            ' same way the insert wrapper does it.
            If Not Me.EliminaParametriPerAnalisiAS400(DBAS400, InteroLogin, SessionID) Then Throw New Exception("er_EliminaParametriPerAnalisiAS400")

            DBAS400.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            DBAS400.Close()
        End Try
    End Function
    ''' <summary>
    ''' Caller supplies an open connection, which stays open afterwards. Removing zero rows still
    ''' counts as success.
    ''' </summary>
    Public Function EliminaParametriPerAnalisiAS400(ByRef DBAS400 As OdbcConnection, InteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Dim QUERY As String
        Dim CMD As OdbcCommand
        Dim nRecordsAggiornati As Integer
        Dim Valore As String

        Try
            QUERY = "DELETE FROM SCPAR00W"
            ' Picks one of three targets. With InteroLogin it removes every row whose key starts
            ' with Login.IDLogin. Otherwise it removes the current session's row when SessionID is
            ' the default marker, or the row of the given SessionID. Example: IDLogin "U7" gives
            ' the pattern "U7%", which matches "U7" and "U7-42" but not "XU7".
            If InteroLogin Then
                QUERY += " WHERE SWNUPW LIKE ?"
                Valore = Login.IDLogin & "%"
            Else
                ' Passing the string "SessionID" explicitly behaves exactly like omitting the
                ' argument.
                If SessionID = "SessionID" Then
                    QUERY += " WHERE SWNUPW=?"
                    Valore = Login.SessionID
                Else
                    QUERY += " WHERE SWNUPW=?"
                    Valore = SessionID
                End If
            End If

            CMD = New OdbcCommand(QUERY, DBAS400)
            ' If() sends an empty string when the chosen session value is Nothing. The LIKE
            ' pattern is never Nothing, because concatenation with "%" yields at least "%". With
            ' an empty IDLogin, that pattern matches every non-null key.
            CMD.Parameters.AddWithValue("?", If(Valore, ""))
            nRecordsAggiornati = CMD.ExecuteNonQuery

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection like the other wrappers. A failure in any of the inner deletes makes it
    ''' log and return False.
    ''' </summary>
    Public Function SvuotaTabelleAnalisiMagazzinoAS400(InteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Dim DBAS400 As New OdbcConnection

        Try
            DBAS400.ConnectionString = Login.DBAzienda2String
            DBAS400.Open()

            If Not Me.SvuotaTabelleAnalisiMagazzinoAS400(DBAS400, InteroLogin, SessionID) Then Throw New Exception("er_SvuotaTabelleAnalisiMagazzinoAS400")

            DBAS400.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            DBAS400.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs one DELETE per work table in a fixed sequence. Each one picks its filter exactly as
    ''' EliminaParametriPerAnalisiAS400 does, but on that table's own key column. No transaction is
    ''' used, so if one statement fails, the earlier ones stay applied, the later ones are skipped,
    ''' and the method returns False.
    ''' </summary>
    Public Function SvuotaTabelleAnalisiMagazzinoAS400(ByRef DBAS400 As OdbcConnection, InteroLogin As Boolean, Optional SessionID As String = "SessionID")
        Dim QUERY As String
        Dim CMD As OdbcCommand
        Dim nRecordsAggiornati As Integer
        Dim Valore As String

        Try
            ' SCSMA00W, SSCHM00W and SMBFO00W are keyed on SMNUP, and each of the other tables on
            ' its own ...NUP column. A wrong column name here makes the statement fail and stops
            ' the rest of the sequence.
            QUERY = "DELETE FROM SCSMA00W"
            If InteroLogin Then
                QUERY += " WHERE SMNUP LIKE ?"
                Valore = Login.IDLogin & "%"
            Else
                If SessionID = "SessionID" Then
                    QUERY += " WHERE SMNUP=?"
                    Valore = Login.SessionID
                Else
                    QUERY += " WHERE SMNUP=?"
                    Valore = SessionID
                End If
            End If

            ' A new command is built for each statement and binds exactly one parameter, which is
            ' why each statement's filter has only a single marker.
            CMD = New OdbcCommand(QUERY, DBAS400)
            CMD.Parameters.AddWithValue("?", If(Valore, ""))
            nRecordsAggiornati = CMD.ExecuteNonQuery

            ' SDISM00W is keyed on SDNUP, the same column name used by SCDSP00W further down.
            QUERY = "DELETE FROM SDISM00W"
            If InteroLogin Then
                QUERY += " WHERE SDNUP LIKE ?"
                Valore = Login.IDLogin & "%"
            Else
                If SessionID = "SessionID" Then
                    QUERY += " WHERE SDNUP=?"
                    Valore = Login.SessionID
                Else
                    QUERY += " WHERE SDNUP=?"
                    Valore = SessionID
                End If
            End If

            CMD = New OdbcCommand(QUERY, DBAS400)
            CMD.Parameters.AddWithValue("?", If(Valore, ""))
            nRecordsAggiornati = CMD.ExecuteNonQuery

            QUERY = "DELETE FROM SSCHM00W"
            If InteroLogin Then
                QUERY += " WHERE SMNUP LIKE ?"
                Valore = Login.IDLogin & "%"
            Else
                If SessionID = "SessionID" Then
                    QUERY += " WHERE SMNUP=?"
                    Valore = Login.SessionID
                Else
                    QUERY += " WHERE SMNUP=?"
                    Valore = SessionID
                End If
            End If

            CMD = New OdbcCommand(QUERY, DBAS400)
            CMD.Parameters.AddWithValue("?", If(Valore, ""))
            nRecordsAggiornati = CMD.ExecuteNonQuery

            ' SAPOR00W uses SANUP as its key column.
            QUERY = "DELETE FROM SAPOR00W"
            If InteroLogin Then
                QUERY += " WHERE SANUP LIKE ?"
                Valore = Login.IDLogin & "%"
            Else
                If SessionID = "SessionID" Then
                    QUERY += " WHERE SANUP=?"
                    Valore = Login.SessionID
                Else
                    QUERY += " WHERE SANUP=?"
                    Valore = SessionID
                End If
            End If

            CMD = New OdbcCommand(QUERY, DBAS400)
            CMD.Parameters.AddWithValue("?", If(Valore, ""))
            nRecordsAggiornati = CMD.ExecuteNonQuery

            QUERY = "DELETE FROM SMBFO00W"
            If InteroLogin Then
                QUERY += " WHERE SMNUP LIKE ?"
                Valore = Login.IDLogin & "%"
            Else
                If SessionID = "SessionID" Then
                    QUERY += " WHERE SMNUP=?"
                    Valore = Login.SessionID
                Else
                    QUERY += " WHERE SMNUP=?"
                    Valore = SessionID
                End If
            End If

            CMD = New OdbcCommand(QUERY, DBAS400)
            CMD.Parameters.AddWithValue("?", If(Valore, ""))
            nRecordsAggiornati = CMD.ExecuteNonQuery

            ' SCPOR00W and SCDSP00W are also cleared by SvuotaTabelleAnalisiElementoAS400, so
            ' either method empties these two tables for the same session or login.
            QUERY = "DELETE FROM SCPOR00W"
            If InteroLogin Then
                QUERY += " WHERE SPNUP LIKE ?"
                Valore = Login.IDLogin & "%"
            Else
                If SessionID = "SessionID" Then
                    QUERY += " WHERE SPNUP=?"
                    Valore = Login.SessionID
                Else
                    QUERY += " WHERE SPNUP=?"
                    Valore = SessionID
                End If
            End If

            CMD = New OdbcCommand(QUERY, DBAS400)
            CMD.Parameters.AddWithValue("?", If(Valore, ""))
            nRecordsAggiornati = CMD.ExecuteNonQuery

            QUERY = "DELETE FROM SCPOR00W"
            If InteroLogin Then
                QUERY += " WHERE SPNUP LIKE ?"
                Valore = Login.IDLogin & "%"
            Else
                If SessionID = "SessionID" Then
                    QUERY += " WHERE SPNUP=?"
                    Valore = Login.SessionID
                Else
                    QUERY += " WHERE SPNUP=?"
                    Valore = SessionID
                End If
            End If

            CMD = New OdbcCommand(QUERY, DBAS400)
            CMD.Parameters.AddWithValue("?", If(Valore, ""))
            nRecordsAggiornati = CMD.ExecuteNonQuery

            ' Last table in the sequence: it runs only if all the earlier deletes succeeded.
            QUERY = "DELETE FROM SCDSP00W"
            If InteroLogin Then
                QUERY += " WHERE SDNUP LIKE ?"
                Valore = Login.IDLogin & "%"
            Else
                If SessionID = "SessionID" Then
                    QUERY += " WHERE SDNUP=?"
                    Valore = Login.SessionID
                Else
                    QUERY += " WHERE SDNUP=?"
                    Valore = SessionID
                End If
            End If

            CMD = New OdbcCommand(QUERY, DBAS400)
            CMD.Parameters.AddWithValue("?", If(Valore, ""))
            nRecordsAggiornati = CMD.ExecuteNonQuery

            ' Returned only after every statement has run. The number of deleted rows is neither
            ' counted nor checked, so empty tables also give True.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper pattern as SvuotaTabelleAnalisiMagazzinoAS400: it opens, delegates, closes, and
    ''' logs any failure twice.
    ''' </summary>
    Public Function SvuotaTabelleAnalisiElementoAS400(InteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Dim DBAS400 As New OdbcConnection

        Try
            DBAS400.ConnectionString = Login.DBAzienda2String
            DBAS400.Open()

            If Not Me.SvuotaTabelleAnalisiElementoAS400(DBAS400, InteroLogin, SessionID) Then Throw New Exception("er_SvuotaTabelleAnalisiElementoAS400")

            DBAS400.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            DBAS400.Close()
        End Try
    End Function
    ''' <summary>
    ''' Clears five work tables in sequence on the caller's open connection, with the same three-way
    ''' filter and the same lack of a transaction as the Magazzino variant.
    ''' </summary>
    Public Function SvuotaTabelleAnalisiElementoAS400(ByRef DBAS400 As OdbcConnection, InteroLogin As Boolean, Optional SessionID As String = "SessionID")
        Dim QUERY As String
        Dim CMD As OdbcCommand
        Dim nRecordsAggiornati As Integer
        Dim Valore As String

        Try
            ' SCHEN00W, SCSCA00W and SCFAT00W all share the key column SCNUP.
            QUERY = "DELETE FROM SCHEN00W"
            If InteroLogin Then
                QUERY += " WHERE SCNUP LIKE ?"
                Valore = Login.IDLogin & "%"
            Else
                If SessionID = "SessionID" Then
                    QUERY += " WHERE SCNUP=?"
                    Valore = Login.SessionID
                Else
                    QUERY += " WHERE SCNUP=?"
                    Valore = SessionID
                End If
            End If

            CMD = New OdbcCommand(QUERY, DBAS400)
            CMD.Parameters.AddWithValue("?", If(Valore, ""))
            nRecordsAggiornati = CMD.ExecuteNonQuery

            QUERY = "DELETE FROM SCSCA00W"
            If InteroLogin Then
                QUERY += " WHERE SCNUP LIKE ?"
                Valore = Login.IDLogin & "%"
            Else
                If SessionID = "SessionID" Then
                    QUERY += " WHERE SCNUP=?"
                    Valore = Login.SessionID
                Else
                    QUERY += " WHERE SCNUP=?"
                    Valore = SessionID
                End If
            End If

            CMD = New OdbcCommand(QUERY, DBAS400)
            CMD.Parameters.AddWithValue("?", If(Valore, ""))
            nRecordsAggiornati = CMD.ExecuteNonQuery

            QUERY = "DELETE FROM SCFAT00W"
            If InteroLogin Then
                QUERY += " WHERE SCNUP LIKE ?"
                Valore = Login.IDLogin & "%"
            Else
                If SessionID = "SessionID" Then
                    QUERY += " WHERE SCNUP=?"
                    Valore = Login.SessionID
                Else
                    QUERY += " WHERE SCNUP=?"
                    Valore = SessionID
                End If
            End If

            CMD = New OdbcCommand(QUERY, DBAS400)
            CMD.Parameters.AddWithValue("?", If(Valore, ""))
            nRecordsAggiornati = CMD.ExecuteNonQuery

            ' These last two tables are the same ones the Magazzino variant clears, so running
            ' both methods deletes their rows in whichever call comes first.
            QUERY = "DELETE FROM SCPOR00W"
            If InteroLogin Then
                QUERY += " WHERE SPNUP LIKE ?"
                Valore = Login.IDLogin & "%"
            Else
                If SessionID = "SessionID" Then
                    QUERY += " WHERE SPNUP=?"
                    Valore = Login.SessionID
                Else
                    QUERY += " WHERE SPNUP=?"
                    Valore = SessionID
                End If
            End If

            CMD = New OdbcCommand(QUERY, DBAS400)
            CMD.Parameters.AddWithValue("?", If(Valore, ""))
            nRecordsAggiornati = CMD.ExecuteNonQuery

            QUERY = "DELETE FROM SCDSP00W"
            If InteroLogin Then
                QUERY += " WHERE SDNUP LIKE ?"
                Valore = Login.IDLogin & "%"
            Else
                If SessionID = "SessionID" Then
                    QUERY += " WHERE SDNUP=?"
                    Valore = Login.SessionID
                Else
                    QUERY += " WHERE SDNUP=?"
                    Valore = SessionID
                End If
            End If

            CMD = New OdbcCommand(QUERY, DBAS400)
            CMD.Parameters.AddWithValue("?", If(Valore, ""))
            nRecordsAggiornati = CMD.ExecuteNonQuery

            ' Reached only when all five deletes succeeded. Any earlier exception skips the
            ' remaining tables and returns False through the Catch block.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
