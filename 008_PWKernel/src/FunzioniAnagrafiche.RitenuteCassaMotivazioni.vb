' Looks up accounting master data for the current company over ODBC: reasons from an_motiv_notecr
' and an_motiv_fattele, withholding entries from an_ritacconto, cassa entries from an_cassa,
' Enasarco entries, and the set of ledger accounts used by withholding and Enasarco. Most lookups
' come as a family of overloads. One opens its own connection from Login.DBAziendaString and
' closes it in Finally, one takes an open connection and passes Nothing as the transaction, and
' the last builds and runs the command. Rows become objects through the private RiempiStruttura
' helpers. Every public method logs any exception with Utility.LogRecord and Login.Utente and
' returns Nothing, so a failure looks the same to the caller as a missing row.
Imports TelnoVan.LogReport
Imports TelnoVan
Imports PWPasswordManager
Imports System.IO
Imports System.Data.Odbc
Imports ConvalidateSerialKey.ConvalidaSerial

Partial Public Class FunzioniAnagrafiche


#Region "Gestione motivazione"
    ''' <summary>
    ''' Recupera la motivazione a partire dal codice
    ''' </summary>
    Public Function RecuperaMotivazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Motivazione
        ' Reads the active reason (STATO null or empty) with the given code that is visible to the
        ' current company. It uses the caller's connection and, when it is not Nothing, the
        ' caller's transaction; it returns Nothing when no row matches or on error.
        Try
            Dim SQLString As String

            ' A null or empty DITTA marks a row shared by all companies, so both shared rows and
            ' rows of Login.Azienda qualify. If both exist for one code, the result is whichever
            ' row the loop below reads last, and with no ORDER BY that order is up to the
            ' database.
            SQLString = "SELECT * FROM an_motiv_notecr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            SQLString = SQLString & " AND CODICE = ?"

            Dim SQLComando As OdbcCommand = Nothing
            ' When the caller has a pending transaction on this connection, the command has to be
            ' created with it, because ODBC refuses to run a command on that connection without
            ' it.
            If DBDataTran Is Nothing Then
                SQLComando = New OdbcCommand(SQLString, DBData)
            Else
                SQLComando = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            ' ODBC binds ? markers by position, not by name, so these AddWithValue calls must
            ' follow the order of the markers in SQLString: DITTA first, then CODICE.
            SQLComando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' The first & "" turns a Nothing code into an empty string so Trim cannot throw on it.
            ' The second one makes sure a Nothing from ValidateString is bound as an empty string.
            SQLComando.Parameters.AddWithValue("CODICE", Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.Alfanumeric) & "")
            Dim SQLAdapter As New OdbcDataAdapter(SQLComando)
            Dim ElencoMotivazione As New DataTable
            SQLAdapter.Fill(ElencoMotivazione)
            Dim i As IEnumerator = ElencoMotivazione.Rows.GetEnumerator
            Dim Ret As Motivazione
            Ret = Nothing
            ' Each row overwrites Ret, so only the last row read survives; an empty table leaves
            ' Ret as Nothing.
            While i.MoveNext
                Ret = RiempiStrutturaMotivazione(i)
            End While
            Return Ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' For callers without a connection: opens a dedicated one on Login.DBAziendaString and
    ''' delegates to the overload that takes only the connection.
    ''' </summary>
    Public Function RecuperaMotivazionePerFattEle(ByRef DBDataTran As OdbcTransaction, ByVal Codice As String, ByVal Elemento As String) As Motivazione
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ret As Motivazione = RecuperaMotivazionePerFattEle(DBData, Codice, Elemento)
            DBData.Close()
            Return Ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Only the error path reaches this with the connection still open. On success, Close
            ' has already run and State is Closed, so nothing is closed twice.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, so the full overload creates its command without one.
    ''' </summary>
    Public Function RecuperaMotivazionePerFattEle(ByRef DBData As OdbcConnection, ByVal Codice As String, ByVal Elemento As String) As Motivazione
        Try
            Return RecuperaMotivazionePerFattEle(DBData, Nothing, Codice, Elemento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as RecuperaMotivazione, but in an_motiv_fattele and keyed by both CODICE and
    ''' ELEMENTO. It returns the last matching active row, or Nothing.
    ''' </summary>
    Public Function RecuperaMotivazionePerFattEle(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String, ByVal Elemento As String) As Motivazione
        Try

            Dim SQLString As String

            ' The three ? markers are filled in order by DITTA, CODICE and ELEMENTO below. Adding
            ' or moving a condition means moving the matching AddWithValue call to the same
            ' position.
            SQLString = "SELECT * FROM an_motiv_fattele WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
            SQLString = SQLString & " AND CODICE = ?"
            SQLString = SQLString & " AND ELEMENTO = ?"

            Dim SQLComando As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                SQLComando = New OdbcCommand(SQLString, DBData)
            Else
                SQLComando = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            SQLComando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            SQLComando.Parameters.AddWithValue("CODICE", Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.Alfanumeric) & "")
            ' Elemento is normalised like Codice: Nothing becomes empty, blanks are trimmed, then
            ' ValidateString is applied.
            SQLComando.Parameters.AddWithValue("ELEMENTO", Utility.ValidateString((Elemento & "").Trim, TelnoVan.TelnoVan.MatchType.Alfanumeric) & "")
            Dim SQLAdapter As New OdbcDataAdapter(SQLComando)
            Dim ElencoMotivazione As New DataTable
            SQLAdapter.Fill(ElencoMotivazione)
            Dim i As IEnumerator = ElencoMotivazione.Rows.GetEnumerator
            Dim Ret As Motivazione
            Ret = Nothing
            ' As in RecuperaMotivazione, a later row replaces an earlier one, and no rows leave
            ' Nothing.
            While i.MoveNext
                Ret = RiempiStrutturaMotivazione(i)
            End While
            Return Ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
#End Region

#Region "Ritenuta d'acconto"
    ''' <summary>
    ''' Maps the current reader row to a RitenutaAcconto, so the reader must already be positioned
    ''' by Read. CStr and CDec throw on a null or missing column. In that case the error is logged
    ''' and Nothing is returned, and the caller's loop stores that Nothing for the row.
    ''' </summary>
    Private Function RiempiStrutturaRitenutaAcconto(ByRef RigheDati As IDataReader) As RitenutaAcconto
        Try
            Return New RitenutaAcconto With {.Codice = CStr(RigheDati("CODICE")),
                                             .Descrizione = CStr(RigheDati("DESCRIZIONE")),
                                             .Percentuale = CDec(RigheDati("PERCENTUALE")),
                                             .PercentualeImponibile = CDec(RigheDati("PERCENTUALEIMPO")),
                                             .ContoCOGE = CStr(RigheDati("CONTOCOGE")),
                                             .CausalePag = CStr(RigheDati("CAUSALEPAG"))}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le informazioni della ritenuta da codice
    ''' </summary>
    Public Function RecuperaRitenutaAccontoDaCodice(ByVal Codice As String) As RitenutaAcconto
        ' Opens a connection on Login.DBAziendaString, runs the lookup outside any transaction and
        ' closes the connection. Finally closes it if Open or the lookup threw first.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ret As RitenutaAcconto
            Ret = RecuperaRitenutaAccontoDaCodice(DBData, Nothing, Codice)
            DBData.Close()
            Return Ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for an open connection with no active transaction.
    ''' </summary>
    Public Function RecuperaRitenutaAccontoDaCodice(ByRef DBdata As OdbcConnection, ByVal Codice As String) As RitenutaAcconto
        Try
            Return RecuperaRitenutaAccontoDaCodice(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the withholding entry with this code for the current company or a shared one. Unlike
    ''' the reason lookups, there is no STATO filter, and Trim is not called on the code before
    ''' ValidateString.
    ''' </summary>
    Public Function RecuperaRitenutaAccontoDaCodice(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As RitenutaAcconto
        Try
            Dim Dimenticabile As RitenutaAcconto
            Dimenticabile = Nothing

            Dim SqlString As String = "SELECT * FROM an_ritacconto WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            SqlString += " AND CODICE=?"


            Dim cmdMyCommand As OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                cmdMyCommand = New OdbcCommand(SqlString, DBdata, DBTran)
            Else
                cmdMyCommand = New OdbcCommand(SqlString, DBdata)
            End If
            ' Bound in marker order: DITTA first, CODICE second.
            cmdMyCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            cmdMyCommand.Parameters.AddWithValue("CODICE", Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.Alfanumeric) & "")
            Dim daMydataAdapter As New OdbcDataAdapter(cmdMyCommand)
            Dim dtMydataTable As New DataTable
            daMydataAdapter.Fill(dtMydataTable)
            ' Fill has already copied the rows into dtMydataTable, so this reader walks in-memory
            ' rows, and closing it does not affect DBdata.
            Dim Reader As IDataReader = dtMydataTable.CreateDataReader()
            ' Each row replaces Dimenticabile, so the last matching row is returned, and no row
            ' gives Nothing.
            While Reader.Read
                Dimenticabile = RiempiStrutturaRitenutaAcconto(Reader)
            End While
            Reader.Close()

            Return Dimenticabile

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ricerca della ritenuta a partire da percentuale e causale pagamento
    ''' </summary>
    Public Function RecuperaRitenutaAccontoDaPercentualeCausalePag(ByVal Percentuale As Decimal, ByVal CausalePag As String) As RitenutaAcconto
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ret As RitenutaAcconto
            Ret = RecuperaRitenutaAccontoDaPercentualeCausalePag(DBData, Nothing, Percentuale, CausalePag)
            DBData.Close()
            Return Ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for an open connection with no active transaction.
    ''' </summary>
    Public Function RecuperaRitenutaAccontoDaPercentualeCausalePag(ByRef DBdata As OdbcConnection, ByVal Percentuale As Decimal, ByVal CausalePag As String) As RitenutaAcconto
        Try
            Return RecuperaRitenutaAccontoDaPercentualeCausalePag(DBdata, Nothing, Percentuale, CausalePag)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds a withholding entry by percentage and payment reason instead of by code. Several
    ''' entries may share both values, and the last one read is returned.
    ''' </summary>
    Public Function RecuperaRitenutaAccontoDaPercentualeCausalePag(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Percentuale As Decimal, ByVal CausalePag As String) As RitenutaAcconto
        Try
            Dim Dimenticabile As RitenutaAcconto
            Dimenticabile = Nothing

            Dim SqlString As String = "SELECT * FROM an_ritacconto WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' The percentage goes into the SQL text rather than a parameter, so only two ? markers
            ' remain. It is rounded to six decimals, then the culture's comma is swapped for a
            ' dot: under an Italian culture 20.5 prints as "20,5" and becomes "20.5", and
            ' 4.1234567 becomes 4.123457.
            SqlString += " AND PERCENTUALE=" & Math.Round(Percentuale, 6).ToString.Replace(",", ".")
            SqlString += " AND  CAUSALEPAG=?"

            Dim cmdMyCommand As OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                cmdMyCommand = New OdbcCommand(SqlString, DBdata, DBTran)
            Else
                cmdMyCommand = New OdbcCommand(SqlString, DBdata)
            End If
            ' Bound in marker order, DITTA then CAUSALEPAG; the literal percentage takes no
            ' parameter.
            cmdMyCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            cmdMyCommand.Parameters.AddWithValue("CAUSALEPAG", Utility.ValidateString((CausalePag & "").Trim, TelnoVan.TelnoVan.MatchType.Alfanumeric) & "")
            Dim daMydataAdapter As New OdbcDataAdapter(cmdMyCommand)
            Dim dtMydataTable As New DataTable
            daMydataAdapter.Fill(dtMydataTable)
            Dim Reader As IDataReader = dtMydataTable.CreateDataReader()
            While Reader.Read
                Dimenticabile = RiempiStrutturaRitenutaAcconto(Reader)
            End While
            Reader.Close()

            Return Dimenticabile

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resituisce tutti i conti per la ritenuta d'acconto e Enasarco presenti 
    ''' </summary>
    Public Function RecuperaContiCogeRitenutaEnasarco(ByVal CercaRitenuta As Boolean, ByVal CercaEnasarco As Boolean) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ret As ArrayList
            Ret = RecuperaContiCogeRitenutaEnasarco(DBData, Nothing, CercaRitenuta, CercaEnasarco)
            DBData.Close()
            Return Ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for an open connection with no active transaction.
    ''' </summary>
    Public Function RecuperaContiCogeRitenutaEnasarco(ByRef DBdata As OdbcConnection, ByVal CercaRitenuta As Boolean, ByVal CercaEnasarco As Boolean) As ArrayList
        Try
            Return RecuperaContiCogeRitenutaEnasarco(DBdata, Nothing, CercaRitenuta, CercaEnasarco)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a list of distinct, trimmed ledger accounts: from an_ritacconto when CercaRitenuta is
    ''' True and from an_enasarco when CercaEnasarco is True. With both False no query runs and an
    ''' empty list comes back; on error the result is Nothing.
    ''' </summary>
    Public Function RecuperaContiCogeRitenutaEnasarco(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal CercaRitenuta As Boolean, ByVal CercaEnasarco As Boolean) As ArrayList
        Try
            Dim Dimenticabile As New ArrayList

            Dim SqlString As String = ""
            Dim cmdMyCommand As OdbcCommand = Nothing
            Dim daMydataAdapter As OdbcDataAdapter = Nothing
            Dim dtMydataTable As DataTable = Nothing
            Dim Reader As IDataReader = Nothing

            ' The withholding pass runs first, so its accounts lead the list, in the order the
            ' database returns them.
            If CercaRitenuta Then
                SqlString = "SELECT DISTINCT CONTOCOGE FROM an_ritacconto WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                If DBTran IsNot Nothing Then
                    cmdMyCommand = New OdbcCommand(SqlString, DBdata, DBTran)
                Else
                    cmdMyCommand = New OdbcCommand(SqlString, DBdata)
                End If
                cmdMyCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                daMydataAdapter = New OdbcDataAdapter(cmdMyCommand)
                dtMydataTable = New DataTable
                daMydataAdapter.Fill(dtMydataTable)
                Reader = dtMydataTable.CreateDataReader()
                While Reader.Read
                    ' SQL DISTINCT removes duplicates only within one table and before trimming.
                    ' This Contains check, which compares strings by value and is case sensitive,
                    ' also drops repeats across the two tables and repeats that differ only by
                    ' padding: "4010" from an_ritacconto and "4010 " from an_enasarco end up as
                    ' one "4010".
                    If Not Dimenticabile.Contains((Reader("CONTOCOGE") & "").trim) Then
                        Dimenticabile.Add((Reader("CONTOCOGE") & "").trim)
                    End If
                End While
                Reader.Close()
            End If

            ' Reuses the command, adapter, table and reader variables with new instances. The list
            ' carries over from the withholding pass, so the Contains check below also sees those
            ' accounts.
            If CercaEnasarco Then
                SqlString = "SELECT DISTINCT CONTOCOGE FROM an_enasarco WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                If DBTran IsNot Nothing Then
                    cmdMyCommand = New OdbcCommand(SqlString, DBdata, DBTran)
                Else
                    cmdMyCommand = New OdbcCommand(SqlString, DBdata)
                End If
                cmdMyCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                daMydataAdapter = New OdbcDataAdapter(cmdMyCommand)
                dtMydataTable = New DataTable
                daMydataAdapter.Fill(dtMydataTable)
                Reader = dtMydataTable.CreateDataReader()
                While Reader.Read
                    If Not Dimenticabile.Contains((Reader("CONTOCOGE") & "").trim) Then
                        Dimenticabile.Add((Reader("CONTOCOGE") & "").trim)
                    End If
                End While
                Reader.Close()
            End If

            Return Dimenticabile


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Anagrafica delle casse/bollo"

    ''' <summary>
    ''' Maps the current reader row to a Cassa from the five columns shown. A null or missing column
    ''' makes CStr or CDec throw, which is logged and yields Nothing for that row.
    ''' </summary>
    Private Function RiempiStrutturaCassa(ByRef RigheDati As IDataReader) As Cassa
        Try
            Return New Cassa With {.Codice = CStr(RigheDati("CODICE")),
                                   .Descrizione = CStr(RigheDati("DESCRIZIONE")),
                                   .Percentuale = CDec(RigheDati("PERCENTUALE")),
                                   .CodVoceSpesa = CStr(RigheDati("CODVOCESPESA")),
                                   .TipoCassa = CStr(RigheDati("TIPOCASSA"))}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le informazioni della cassa da codice
    ''' </summary>
    Public Function RecuperaCassaDaCodice(ByVal Codice As String) As Cassa
        ' Same open, delegate and close pattern as the other connection-less overloads, here for
        ' an_cassa.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ret As Cassa
            Ret = RecuperaCassaDaCodice(DBData, Nothing, Codice)
            DBData.Close()
            Return Ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for an open connection with no active transaction.
    ''' </summary>
    Public Function RecuperaCassaDaCodice(ByRef DBdata As OdbcConnection, ByVal Codice As String) As Cassa
        Try
            Return RecuperaCassaDaCodice(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the last an_cassa row with this code for the current company or a shared one, or
    ''' Nothing. As with withholding, Trim is not called on the code before ValidateString.
    ''' </summary>
    Public Function RecuperaCassaDaCodice(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Codice As String) As Cassa
        Try
            Dim Dimenticabile As Cassa
            Dimenticabile = Nothing

            Dim SqlString As String = "SELECT * FROM an_cassa WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            SqlString += " AND CODICE=?"

            Dim cmdMyCommand As OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                cmdMyCommand = New OdbcCommand(SqlString, DBdata, DBTran)
            Else
                cmdMyCommand = New OdbcCommand(SqlString, DBdata)
            End If
            cmdMyCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            cmdMyCommand.Parameters.AddWithValue("CODICE", Utility.ValidateString(Codice & "", TelnoVan.TelnoVan.MatchType.Alfanumeric) & "")
            Dim daMydataAdapter As New OdbcDataAdapter(cmdMyCommand)
            Dim dtMydataTable As New DataTable
            daMydataAdapter.Fill(dtMydataTable)
            Dim Reader As IDataReader = dtMydataTable.CreateDataReader()
            While Reader.Read
                Dimenticabile = RiempiStrutturaCassa(Reader)
            End While
            Reader.Close()

            Return Dimenticabile

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera le casse che hanno la stessa percentuale e lo stesso tipo cassa
    ''' </summary>
    Public Function RecuperaCassaDaPercentualeTipoCassa(ByVal Percentuale As Decimal, ByVal TipoCassa As String) As Cassa
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ret As Cassa
            Ret = RecuperaCassaDaPercentualeTipoCassa(DBData, Nothing, Percentuale, TipoCassa)
            DBData.Close()
            Return Ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for an open connection with no active transaction.
    ''' </summary>
    Public Function RecuperaCassaDaPercentualeTipoCassa(ByRef DBdata As OdbcConnection, ByVal Percentuale As Decimal, ByVal TipoCassa As String) As Cassa
        Try
            Return RecuperaCassaDaPercentualeTipoCassa(DBdata, Nothing, Percentuale, TipoCassa)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Several casse can share a percentage and TIPOCASSA, but only one object comes back: the last
    ''' row read among them. No match gives Nothing.
    ''' </summary>
    Public Function RecuperaCassaDaPercentualeTipoCassa(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Percentuale As Decimal, ByVal TipoCassa As String) As Cassa
        Try
            Dim Dimenticabile As Cassa
            Dimenticabile = Nothing

            Dim SqlString As String = "SELECT * FROM an_cassa WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' The percentage uses the same literal formatting as for withholding (six decimals,
            ' comma turned into a dot), so the two ? markers are DITTA and TIPOCASSA, bound in
            ' that order.
            SqlString += " AND PERCENTUALE=" & Math.Round(Percentuale, 6).ToString.Replace(",", ".")
            SqlString += " AND TIPOCASSA=?"

            Dim cmdMyCommand As OdbcCommand = Nothing
            If DBTran IsNot Nothing Then
                cmdMyCommand = New OdbcCommand(SqlString, DBdata, DBTran)
            Else
                cmdMyCommand = New OdbcCommand(SqlString, DBdata)
            End If
            cmdMyCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' TipoCassa is trimmed and validated like the other text keys before binding.
            cmdMyCommand.Parameters.AddWithValue("TIPOCASSA", Utility.ValidateString((TipoCassa & "").Trim, TelnoVan.TelnoVan.MatchType.Alfanumeric) & "")
            Dim daMydataAdapter As New OdbcDataAdapter(cmdMyCommand)
            Dim dtMydataTable As New DataTable
            daMydataAdapter.Fill(dtMydataTable)
            Dim Reader As IDataReader = dtMydataTable.CreateDataReader()
            While Reader.Read
                Dimenticabile = RiempiStrutturaCassa(Reader)
            End While
            Reader.Close()

            Return Dimenticabile

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region

#Region "Anagrafica Enasarco"
    ''' <summary>
    ''' Maps the current reader row to an Enasarco. The conversion rules match the other
    ''' RiempiStruttura helpers, so a null in any of the five columns gives Nothing after logging.
    ''' </summary>
    Private Function RiempiStrutturaEnasarco(ByRef RigheDati As IDataReader) As Enasarco
        Try
            Return New Enasarco With {.Codice = CStr(RigheDati("CODICE")),
                                      .Descrizione = CStr(RigheDati("DESCRIZIONE")),
                                      .Percentuale = CDec(RigheDati("PERCENTUALE")),
                                      .ContoCOGE = CStr(RigheDati("CONTOCOGE")),
                                      .CausalePag = CStr(RigheDati("CAUSALEPAG"))}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutte le informazioni dell'enasarco a partire dal codice
    ''' </summary>
    Public Function RecuperaEnasarcoDaCodice(ByVal Codice As String) As Enasarco
        ' Opens its own connection on Login.DBAziendaString and delegates with Nothing as the
        ' transaction. On error it logs and returns Nothing, and Finally closes any connection
        ' left open.
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ret As Enasarco
            Ret = RecuperaEnasarcoDaCodice(DBData, Nothing, Codice)
            DBData.Close()
            Return Ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region
End Class
