' Reads list records from dt_maga_list into ListaMovimentazione objects and deletes rows from
' st_sitgiadt_ubi, either one by CHIAVE or all of a situation with an optional product code
' filter. Most operations come as a set of overloads: one opens its own ODBC connection from
' Login.DBAziendaString, one borrows a caller's connection, and the one taking a connection and a
' transaction builds and runs the SQL. Every read query keeps only rows whose STATO is null or
' empty and whose DITTA is null, empty or equal to Login.Azienda, and maps each row through
' RiempiStrutturaListaMovimentazione. Failures are logged with Utility.LogRecord and reported as
' False or Nothing, never rethrown, so callers must check the return value.
Imports PWKernel
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Namespace Global.PWKernel
    Partial Public Class FunzioniMagazzino

#Region " Dichiarazione classi & strutture & enumerazioni & costanti & variabili "

#End Region

        ''' <summary>
        ''' Deletes exactly one row by its CHIAVE inside the caller's transaction. A delete count
        ''' other than 1 is a failure: 0 when the key is missing, or more than 1. This method
        ''' neither commits nor rolls back, so on False the caller decides what happens to the
        ''' transaction.
        ''' </summary>
        Public Function EliminaRigaUbiElabSituazGiacenzeInData(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Int32) As Boolean

            Try
                Dim ColonneWhere As New Specialized.StringCollection
                Dim NRigheEliminate As Int32

                ' The key is an Int32 concatenated as is, so no quoting is needed: key 42 gives
                ' the condition "CHIAVE=42".
                ColonneWhere.Add("CHIAVE=" & ChiaveRiga)
                NRigheEliminate = Utility.DeleteRecord(DBdata, DBdataTran, "st_sitgiadt_ubi", ColonneWhere, True)
                ' The key is put into the exception text so the logged error identifies the row
                ' that failed.
                If NRigheEliminate <> 1 Then Throw New Exception("er_delete_st_sitgiadt_ubi_" & ChiaveRiga)

                Return True
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Self-contained variant that opens its own connection and transaction. It commits only
        ''' when the transactional overload reports success, and rolls everything back otherwise.
        ''' </summary>
        Public Function EliminaRigheUbiElabSituazGiacenzeInData(ByVal ChiaveSituazione As Int32, ByVal FiltraCodProd As String) As Boolean

            Dim DBdata As New Odbc.OdbcConnection
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing

            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                DBdataTran = DBdata.BeginTransaction

                ' The inner overload reports failure by returning False rather than throwing, so
                ' it is turned into an exception here to reach the rollback in the Catch.
                If Not EliminaRigheUbiElabSituazGiacenzeInData(DBdata, DBdataTran, ChiaveSituazione, FiltraCodProd) Then Throw New Exception("er_EliminaRigheUbiElabSituazGiacenzeInData")

                DBdataTran.Commit()
                DBdata.Close()

                Return True
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                ' DBdataTran is still Nothing if Open or BeginTransaction failed, and then there
                ' is nothing to roll back.
                If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
                Return False
            Finally
                ' On the success path the connection is already closed, so this only closes it
                ' after an exception.
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try

        End Function

        ''' <summary>
        ''' Deletes every row of one situation, optionally only those of a single product code,
        ''' within the caller's transaction. Unlike the single-row delete, removing zero rows counts
        ''' as success. Only a negative count from Utility.DeleteRecord is treated as an error.
        ''' </summary>
        Public Function EliminaRigheUbiElabSituazGiacenzeInData(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveSituazione As Int32, ByVal FiltraCodProd As String) As Boolean

            Try
                Dim colWhere As New Specialized.StringCollection
                Dim nRig As Int32

                colWhere.Add("CHIAVESITUAZIONE=" & ChiaveSituazione)
                ' A blank or whitespace-only filter adds no product condition, so the whole
                ' situation is cleared. VB's Trim also turns Nothing into "", so Nothing behaves
                ' the same way.
                If Trim(FiltraCodProd) <> "" Then
                    ' Single quotes are doubled so the value stays one SQL literal: O'B becomes
                    ' 'O''B'.
                    colWhere.Add("codiceprodotto='" & Replace(FiltraCodProd, "'", "''") & "'")
                End If
                nRig = Utility.DeleteRecord(DBdata, DBdataTran, "st_sitgiadt_ubi", colWhere, True)
                If nRig < 0 Then Throw New Exception("er_EliminaRigheUbiElabSituazGiacenzeInData_" & ChiaveSituazione)

                Return True
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Copies the row the enumerator is currently on into a new ListaMovimentazione, so the
        ''' caller must already have called MoveNext and got True. Each column goes through CType. A
        ''' DBNull in any of these columns, or a missing column, makes the cast throw, and the
        ''' method then logs the error and returns Nothing instead of a partly filled object.
        ''' </summary>
        Private Function RiempiStrutturaListaMovimentazione(ByVal RigheDati As IEnumerator(Of DataRow)) As ListaMovimentazione

            Try
                Dim Elemento As New ListaMovimentazione

                With Elemento
                    .Inuse = CType(RigheDati.Current("INUSE"), Boolean)
                    .UserInuse = CType(RigheDati.Current("USERINUSE"), String)
                    .PrgInuse = CType(RigheDati.Current("PRGINUSE"), String)
                    .PWUtente = CType(RigheDati.Current("PWUTENTE"), String)
                    .PWData = CType(RigheDati.Current("PWDATA"), Date)
                    .Chiave = CType(RigheDati.Current("CHIAVE"), Integer)
                    .Descrizione = CType(RigheDati.Current("DESCRIZIONE"), String)
                    .Numero = CType(RigheDati.Current("NUMERO"), String)
                    ' DATA and DATAMOVIMENTI are read as Integer, while PWDATA and
                    ' DATAULTIMOAGGIORNAMENTO are read as Date.
                    .Data = CType(RigheDati.Current("DATA"), Integer)
                    ' The stored integer is cast straight to the enum. VB does not check that the
                    ' value is a defined member, so unknown codes pass through unchanged.
                    .Tipo = CType(RigheDati.Current("TIPO"), TipoListaMovimentazione)
                    .MagazzinoOrigine = CType(RigheDati.Current("MAGAZZINOORIGINE"), String)
                    .MagazzinoDestinazione = CType(RigheDati.Current("MAGAZZINODESTINAZIONE"), String)
                    .StatoLista = CType(RigheDati.Current("STATOLISTA"), StatoListaMovimentazione)
                    .Magazziniere = CType(RigheDati.Current("MAGAZZINIERE"), String)
                    .DataUltimoAggiornamento = CType(RigheDati.Current("DATAULTIMOAGGIORNAMENTO"), Date)
                    .ChiaviOrigine = CType(RigheDati.Current("CHIAVIORIGINE"), String)
                    .Entita = CType(RigheDati.Current("ENTITA"), String)
                    ' The column CODICELISTACONF feeds the property CodiceConfigurazione. The list
                    ' filters below compare against the same column.
                    .CodiceConfigurazione = CType(RigheDati.Current("CODICELISTACONF"), String)
                    .ListaOrigine = CType(RigheDati.Current("LISTAORIGINE"), Integer)
                    .TipoChiaviOrigine = CType(RigheDati.Current("TIPOCHIAVIORIGINE"), TipoListaChiaviOrigine)
                    .EsportataModula = CType(RigheDati.Current("ESPORTATAMODULA"), Boolean)
                    .DataMovimenti = CType(RigheDati.Current("DATAMOVIMENTI"), Integer)
                    .ListaOrigineRicrea = CType(RigheDati.Current("LISTAORIGINERICREA"), Integer)
                    .TipoRiaperturaListeDerivate = CType(RigheDati.Current("TIPORIAPERTURALISTEDERIVATE"), TipoRiaperturaLista)
                End With

                Return Elemento
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try

        End Function


        ''' <summary>
        ''' Opens a connection of its own and reads without a transaction. Nothing is returned on
        ''' any error.
        ''' </summary>
        Public Function RecuperaListaMovimentazione(ByVal Chiave As Integer) As ListaMovimentazione

            Dim DBdata As New Odbc.OdbcConnection

            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                Dim Oggetto As ListaMovimentazione

                ' Nothing is passed as the transaction, so the query runs outside any transaction.
                Oggetto = RecuperaListaMovimentazione(DBdata, Nothing, Chiave)

                DBdata.Close()

                Return Oggetto
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try

        End Function

        ''' <summary>
        ''' Lets a caller reuse an open connection without a transaction. The connection stays open,
        ''' because closing it is the caller's job.
        ''' </summary>
        Public Function RecuperaListaMovimentazione(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As ListaMovimentazione

            Try
                Return RecuperaListaMovimentazione(DBdata, Nothing, Chiave)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try

        End Function
        ''' <summary>
        ''' Looks up one list by CHIAVE. When no row matches, the result is the freshly constructed
        ''' ListaMovimentazione rather than Nothing. Nothing is returned only on an error, so
        ''' callers must tell "not found" apart from "failed" by inspecting the object.
        ''' </summary>
        Public Function RecuperaListaMovimentazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As ListaMovimentazione

            Try
                Dim Oggetto As New ListaMovimentazione
                Dim strSQL As String
                Dim RigheDati As IEnumerator(Of DataRow)

                ' Login.Azienda and Chiave are concatenated into the text. The integer key needs
                ' no quoting.
                strSQL = "SELECT * FROM dt_maga_list WHERE " & _
                         "(STATO IS NULL OR STATO='')" & _
                         " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" & _
                         " AND CHIAVE=" & Chiave
                RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL)
                If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & strSQL)

                ' Each matching row overwrites Oggetto, so if several rows match, the last one
                ' returned wins.
                Do While RigheDati.MoveNext
                    Oggetto = RiempiStrutturaListaMovimentazione(RigheDati)
                Loop

                Return Oggetto
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try

        End Function

        ' Overload function to retrieve Lista Movimentazione from its Numero
        ' Returns a ListaMovimentazione instance
        Public Function RecuperaListaMovimentazioneDaNumero(ByVal Numero As String) As ListaMovimentazione
            ' Same connection handling as RecuperaListaMovimentazione(Chiave), with the list
            ' number as the lookup key instead.
            Dim DBdata As New Odbc.OdbcConnection
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                Dim Oggetto As ListaMovimentazione

                Oggetto = RecuperaListaMovimentazioneDaNumero(DBdata, Nothing, Numero)

                DBdata.Close()

                Return Oggetto
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function
        ''' <summary>
        ''' Borrows the caller's connection and leaves it open.
        ''' </summary>
        Public Function RecuperaListaMovimentazioneDaNumero(ByRef DBdata As Odbc.OdbcConnection, ByVal Numero As String) As ListaMovimentazione
            Try
                Return RecuperaListaMovimentazioneDaNumero(DBdata, Nothing, Numero)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function
        ' Overload function to retrieve Lista Movimentazione from its Numero
        ' Returns a ListaMovimentazione instance
        Public Function RecuperaListaMovimentazioneDaNumero(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Numero As String) As ListaMovimentazione
            Try
                Dim Oggetto As New ListaMovimentazione
                Dim strSQL As String
                Dim RigheDati As IEnumerator(Of DataRow)

                ' The number is trimmed and passed through Utility.ValidateString before being
                ' quoted, so surrounding spaces in the argument do not take part in the match.
                strSQL = "SELECT * FROM dt_maga_list WHERE " & _
                         "(STATO IS NULL OR STATO='')" & _
                         " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" & _
                         " AND NUMERO='" & Utility.ValidateString(Trim(Numero), MatchType.AllTextEqual) & "'"

                RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL)
                If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & strSQL)

                ' Numbers are matched as text and may match more than one row. In that case the
                ' last row read is returned, and with no match the empty new object is returned.
                Do While RigheDati.MoveNext
                    Oggetto = RiempiStrutturaListaMovimentazione(RigheDati)
                Loop

                Return Oggetto
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns every list whose state is not closed or cancelled, with optional filters on
        ''' description, type and configured list code. The result is Nothing if the connection or
        ''' the query fails.
        ''' </summary>
        Public Function RecuperaListeMovimentazioneAperte( _
            ByVal Description As String, _
            ByVal Type As TipoListaMovimentazione, _
            ByVal ListCode As String) As ArrayList
            '' Recupera tutte le liste non chiuse (aperte e in conferma).
            Dim DBdata As New Odbc.OdbcConnection
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                Dim ArL As ArrayList = Nothing
                ArL = RecuperaListeMovimentazioneAperte(DBdata, Nothing, Description, Type, ListCode)
                DBdata.Close()
                Return ArL
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function
        ''' <summary>
        ''' Variant that uses the caller's connection without a transaction.
        ''' </summary>
        Public Function RecuperaListeMovimentazioneAperte( _
            ByRef DBdata As Odbc.OdbcConnection, _
            ByVal Description As String, _
            ByVal Type As TipoListaMovimentazione, _
            ByVal ListCode As String) As ArrayList
            Try
                Return RecuperaListeMovimentazioneAperte(DBdata, Nothing, Description, Type, ListCode)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Builds the open-list query step by step and appends one mapped object per row, in
        ''' DESCRIZIONE then NUMERO order.
        ''' </summary>
        Public Function RecuperaListeMovimentazioneAperte( _
            ByRef DBdata As Odbc.OdbcConnection, _
            ByRef DBdataTran As Odbc.OdbcTransaction, _
            ByVal Description As String, _
            ByVal Type As TipoListaMovimentazione, _
            ByVal ListCode As String) As ArrayList
            '' Recupera tutte le liste non chiuse (aperte e in conferma).
            Try
                Dim ArL As New ArrayList

                Dim strSQL As String = "SELECT * FROM dt_maga_list WHERE " & _
                    "(STATO IS NULL OR STATO='') AND " & _
                    "(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND " & _
                    "STATOLISTA<>" & StatoListaMovimentazione.Chiusa_consegnata & " AND " & _
                    "STATOLISTA<>" & StatoListaMovimentazione.Chiusa_non_consegnata & " AND " & _
                    "STATOLISTA<>" & StatoListaMovimentazione.Cancellata
                ' The trimmed description is matched as a substring. For example, "abc" adds
                ' DESCRIZIONE LIKE '%abc%'.
                If (Description IsNot Nothing AndAlso Description.Trim <> "") Then
                    strSQL = strSQL & " AND DESCRIZIONE LIKE '%" & Utility.ValidateString(Description.Trim, MatchType.AllTextEqual) & "%'"
                End If
                ' Any negative Type, typically -1, means "all types", and no TIPO condition is
                ' added.
                If Type > -1 Then
                    strSQL = strSQL & " AND TIPO=" & Type
                End If
                If (ListCode IsNot Nothing AndAlso ListCode.Trim <> "") Then
                    ' Lists with an empty CODICELISTACONF are kept too, so a code filter returns
                    ' the matching lists plus the unconfigured ones. This differs from the exact
                    ' match in RecuperaListeMovimentazioneDaStato.
                    strSQL = strSQL & " AND (CODICELISTACONF = '' OR CODICELISTACONF = '" & Replace(ListCode, "'", "''") & "')"
                End If
                strSQL = strSQL & " ORDER BY DESCRIZIONE,NUMERO"
                Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL)
                If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & strSQL)

                Do While RigheDati.MoveNext
                    ' A row that fails to map adds a Nothing entry, so consumers of the ArrayList
                    ' may meet null elements.
                    ArL.Add(RiempiStrutturaListaMovimentazione(RigheDati))
                Loop

                Return ArL
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Opens its own connection and returns the lists in exactly one state.
        ''' FiltraPerRicreazione is passed through unchanged.
        ''' </summary>
        Public Function RecuperaListeMovimentazioneDaStato(ByVal StatoLista As StatoListaMovimentazione, ByVal Descrizione As String, ByVal Tipo As TipoListaMovimentazione, ByVal CodiceListaPreconfigurata As String, Optional ByVal FiltraPerRicreazione As Boolean = False) As ArrayList

            Dim DBdata As New Odbc.OdbcConnection
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                Dim ArL As ArrayList = Nothing

                ArL = RecuperaListeMovimentazioneDaStato(DBdata, Nothing, StatoLista, Descrizione, Tipo, CodiceListaPreconfigurata, FiltraPerRicreazione)

                DBdata.Close()

                Return ArL
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function

        ''' <summary>
        ''' Uses the caller's connection without a transaction and leaves it open.
        ''' </summary>
        Public Function RecuperaListeMovimentazioneDaStato(ByRef DBdata As Odbc.OdbcConnection, ByVal StatoLista As StatoListaMovimentazione, ByVal Descrizione As String, ByVal Tipo As TipoListaMovimentazione, ByVal CodiceListaPreconfigurata As String, Optional ByVal FiltraPerRicreazione As Boolean = False) As ArrayList
            Try
                Return RecuperaListeMovimentazioneDaStato(DBdata, Nothing, StatoLista, Descrizione, Tipo, CodiceListaPreconfigurata, FiltraPerRicreazione)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Returns the lists whose STATOLISTA equals StatoLista. Description, type and
        ''' configuration code narrow the result only when they are given, and rows are ordered by
        ''' description then number.
        ''' </summary>
        Public Function RecuperaListeMovimentazioneDaStato(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal StatoLista As StatoListaMovimentazione, ByVal Descrizione As String, ByVal Tipo As TipoListaMovimentazione, ByVal CodiceListaPreconfigurata As String, Optional ByVal FiltraPerRicreazione As Boolean = False) As ArrayList

            Try
                Dim ArL As New ArrayList

                Dim strSQL As String = "SELECT * FROM dt_maga_list WHERE " & _
                        "(STATO IS NULL OR STATO='')" & _
                        " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" & _
                        " AND STATOLISTA = " & StatoLista
                ' Here the description is escaped but not trimmed, so leading or trailing spaces
                ' become part of the LIKE pattern. RecuperaListeMovimentazioneAperte trims them.
                If (Descrizione IsNot Nothing AndAlso Descrizione.Trim <> "") Then strSQL = strSQL & " AND DESCRIZIONE LIKE '%" & Replace(Descrizione, "'", "''") & "%'"
                If Tipo > -1 Then strSQL = strSQL & " AND TIPO=" & Tipo
                ' The configuration code must match exactly. Lists with an empty code are not
                ' added as they are in RecuperaListeMovimentazioneAperte.
                If (CodiceListaPreconfigurata IsNot Nothing AndAlso CodiceListaPreconfigurata.Trim <> "") Then strSQL = strSQL & " AND CODICELISTACONF = '" & Replace(CodiceListaPreconfigurata, "'", "''") & "'"
                ' The correlated subquery keeps only lists that no row of dt_maga_list names in
                ' LISTAORIGINERICREA. For example, list 10 is dropped as soon as any row has
                ' LISTAORIGINERICREA=10. That referencing row is not subject to the STATO or DITTA
                ' filters.
                If FiltraPerRicreazione Then strSQL = strSQL & " AND NOT EXISTS (SELECT 1 FROM dt_maga_list dml WHERE dml.LISTAORIGINERICREA = dt_maga_list.CHIAVE)"
                strSQL = strSQL & " ORDER BY DESCRIZIONE,NUMERO"
                Dim RigheDati As IEnumerator(Of DataRow)
                RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL)
                If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & strSQL)

                Do While RigheDati.MoveNext
                    ArL.Add(RiempiStrutturaListaMovimentazione(RigheDati))
                Loop

                Return ArL
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Opens its own connection and returns the lists in one state whose ESPORTATAMODULA flag
        ''' equals EsportataModula.
        ''' </summary>
        Public Function RecuperaListeModula(ByVal StatoLista As StatoListaMovimentazione, ByVal Tipo As TipoListaMovimentazione, ByVal CodiceListaPreconfigurata As String, ByVal EsportataModula As Boolean) As ArrayList
            Dim DBdata As New Odbc.OdbcConnection
            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                Dim ArL As ArrayList = Nothing

                ArL = RecuperaListeModula(DBdata, Nothing, StatoLista, Tipo, CodiceListaPreconfigurata, EsportataModula)

                DBdata.Close()

                Return ArL
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try
        End Function

        ''' <summary>
        ''' Variant that uses the caller's connection and leaves it open.
        ''' </summary>
        Public Function RecuperaListeModula(ByRef DBdata As Odbc.OdbcConnection, ByVal StatoLista As StatoListaMovimentazione, ByVal Tipo As TipoListaMovimentazione, ByVal CodiceListaPreconfigurata As String, ByVal EsportataModula As Boolean) As ArrayList
            Try
                Return RecuperaListeModula(DBdata, Nothing, StatoLista, Tipo, CodiceListaPreconfigurata, EsportataModula)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' Same filters as RecuperaListeMovimentazioneDaStato, except that there is no description
        ''' filter and there is an extra exact condition on the export flag.
        ''' </summary>
        Public Function RecuperaListeModula(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal StatoLista As StatoListaMovimentazione, ByVal Tipo As TipoListaMovimentazione, ByVal CodiceListaPreconfigurata As String, ByVal EsportataModula As Boolean) As ArrayList
            Try
                Dim ArL As New ArrayList

                Dim strSQL As String = "SELECT * FROM dt_maga_list WHERE " & _
                        "(STATO IS NULL OR STATO='')" & _
                        " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" & _
                        " AND STATOLISTA = " & StatoLista
                If Tipo > -1 Then strSQL = strSQL & " AND TIPO=" & Tipo
                If (CodiceListaPreconfigurata IsNot Nothing AndAlso CodiceListaPreconfigurata.Trim <> "") Then strSQL = strSQL & " AND CODICELISTACONF = '" & Replace(CodiceListaPreconfigurata, "'", "''") & "'"
                ' The flag is always applied, converted by Utility.Convert_BooleanToInt, so there
                ' is no way to ask for exported and non-exported lists together.
                strSQL = strSQL & " AND ESPORTATAMODULA=" & (Utility.Convert_BooleanToInt(EsportataModula))
                strSQL = strSQL & " ORDER BY DESCRIZIONE,NUMERO"
                Dim RigheDati As IEnumerator(Of DataRow)
                RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL)
                If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & strSQL)

                Do While RigheDati.MoveNext
                    ArL.Add(RiempiStrutturaListaMovimentazione(RigheDati))
                Loop

                Return ArL
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Looks up a list by origin key and type on a private connection. It delegates to the
        ''' connection-and-transaction overload with no transaction and closes the connection
        ''' afterwards.
        ''' </summary>
        Public Function RecuperaListaMovDaChiaveOrigine(ByVal ChiaveOrigine As Integer, ByVal Tipo As TipoListaMovimentazione) As ListaMovimentazione

            Dim DBdata As New Odbc.OdbcConnection

            Try
                DBdata.ConnectionString = Login.DBAziendaString
                DBdata.Open()
                Dim Oggetto As ListaMovimentazione

                Oggetto = RecuperaListaMovDaChiaveOrigine(DBdata, Nothing, ChiaveOrigine, Tipo)

                DBdata.Close()

                Return Oggetto
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            Finally
                If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            End Try

        End Function

        ''' <summary>
        ''' Passes Nothing as the transaction so the caller's open connection is used outside any
        ''' transaction. The connection is not closed here.
        ''' </summary>
        Public Function RecuperaListaMovDaChiaveOrigine(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveOrigine As Integer, ByVal Tipo As TipoListaMovimentazione) As ListaMovimentazione
            Try
                Return RecuperaListaMovDaChiaveOrigine(DBdata, Nothing, ChiaveOrigine, Tipo)
            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                Return Nothing
            End Try
        End Function


    End Class
End Namespace
