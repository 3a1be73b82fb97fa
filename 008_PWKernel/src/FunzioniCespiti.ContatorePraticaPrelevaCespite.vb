' Handles asset data and the yearly "PRATICA" counter. It deletes a practice-activity attachment
' together with its stored file, hands out and confirms practice numbers in pw_contatori, releases
' the counter rows held by a session or login, reads an asset row from an_prod_cesp, checks a
' product's asset flag and inserts an asset. Most operations come in pairs. A public overload
' opens its own connection from Login.DBAziendaString, starts a transaction, calls the overload
' that takes a connection and transaction, then commits or rolls back. The inner overload does the
' work inside the caller's transaction. Failures are logged through Utility.LogRecord and returned
' as False or Nothing, never rethrown. A number from RecuperaProssimoContatoreNumeroPratica is
' later passed to SettaContatoreNumeroPratica, which either records it or only releases the
' counter.
Imports System.Data
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Linq
Imports System.Collections.Generic
Imports System.Web

Partial Public Class FunzioniCespiti


    ''' <summary>
    ''' Runs entirely inside the caller's two transactions and neither commits nor rolls back. If
    ''' EliminaFile fails, the attachment row has already been deleted in DBdataTran, and only the
    ''' caller's rollback restores it. A key that is not numeric makes CInt throw, so the method
    ''' returns False.
    ''' </summary>
    Public Function EliminaAllegatoAttivitaPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveAllegato As String, ByVal UsaDitta As Boolean) As Boolean

        Try

            Dim AllegatoPratica As AllegatoPratica

            AllegatoPratica = RecuperaAllegatoPratica(DBdata, DBdataTran, CInt(ChiaveAllegato), UsaDitta)
            ' A key of zero or less means no attachment was found. Nothing is deleted and the
            ' method still returns True.
            If (AllegatoPratica.Chiave > 0) Then

                Dim Filtri As New Specialized.StringCollection
                Filtri.Add("CHIAVE=" & CInt(ChiaveAllegato).ToString)
                If (UsaDitta = True) Then
                    ' With UsaDitta, a row matches if it has no company or belongs to the current
                    ' company, so shared rows can be deleted too.
                    Filtri.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') ")
                End If
                ' DeleteRecord's result is treated as a row count: zero or fewer deleted rows
                ' counts as failure, and the file removal is skipped.
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_cespiti_prat_att_all", Filtri, True) <= 0 Then
                    Throw New Exception("er_delete_dt_cespiti_prat_att_all_" & ChiaveAllegato)
                End If

                Dim Documentale As New FunzioniDocumentale(Login)
                ' The stored document is removed only after its row is gone. Both the data and
                ' archive transactions are passed, so the caller must commit or roll back both
                ' together.
                If Documentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, AllegatoPratica.CodiceDocumento) = False Then
                    Throw New Exception("er_EliminaFile")
                End If

            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens a dedicated connection and transaction so that the counter increment made by the inner
    ''' overload is committed on its own. Returns Nothing if any step fails.
    ''' </summary>
    Public Function RecuperaProssimoContatoreNumeroPratica(ByVal AnnoContatore As Integer, ByVal UsaDitta As Boolean) As String


        Dim ProssimoNumero As String
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ProssimoNumero = RecuperaProssimoContatoreNumeroPratica(DBdata, DBdataTran, AnnoContatore, UsaDitta)
            If ProssimoNumero Is Nothing Then
                Throw New Exception("er_RecuperaProssimoContatoreNumeroOffertaVendita")
            End If

            ' The commit makes the increment permanent even if the number is never used.
            ' SettaContatoreNumeroPratica later decides whether the stored counter is changed.
            DBdataTran.Commit()

            DBdata.Close()

            Return ProssimoNumero

        Catch ex As Exception
            If DBdataTran Is Nothing = False Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Gets the next counter value for the year and builds the practice number as the last two
    ''' digits of the year plus the value padded to four digits. Example: year 2024 and value 37
    ''' give "24" &amp; "0037" = "240037". PadLeft never truncates, so value 12345 gives "2412345".
    ''' A one-digit year makes Remove(0, 2) throw, and the method returns Nothing.
    ''' </summary>
    Public Function RecuperaProssimoContatoreNumeroPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal AnnoContatore As Integer, ByVal UsaDitta As Boolean) As String

        Try

            Dim ProssimoNumero As Integer = 0

            ' With UsaDitta the counter is scoped to Login.Azienda; otherwise an empty company
            ' code is passed.
            If UsaDitta = True Then
                ' The result goes through ToString before CInt, so any value whose text is not
                ' numeric throws and the method returns Nothing.
                ProssimoNumero = CInt(Utility.GetNextNumber(DBdata, DBdataTran, "PRATICA", Login.Azienda, True, True, CInt(AnnoContatore), "", "Funzioni Cespiti").ToString)
            Else
                ProssimoNumero = CInt(Utility.GetNextNumber(DBdata, DBdataTran, "PRATICA", "", True, True, CInt(AnnoContatore), "", "Funzioni Cespiti").ToString)
            End If

            ' Zero or a negative value is treated as a failed allocation, not as a valid number.
            If ProssimoNumero <= 0 Then
                Throw New Exception("er_GetNextNumber")
            End If

            Dim NumeroPratica As String
            NumeroPratica = AnnoContatore.ToString.Remove(0, 2) & ProssimoNumero.ToString.PadLeft(4, "0"c)

            Return NumeroPratica

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Same connection-and-transaction wrapper pattern as above, around the inner
    ''' SettaContatoreNumeroPratica. Any False result or exception rolls the transaction back.
    ''' </summary>
    Public Function SettaContatoreNumeroPratica(ByVal NumeroPratica As String, ByVal Confermato As Boolean, ByVal UsaDitta As Boolean) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Me.SettaContatoreNumeroPratica(DBdata, DBdataTran, NumeroPratica, Confermato, UsaDitta) = False Then
                Throw New Exception("er_SettaContatoreNumeroOffertaVendita")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran Is Nothing = False Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reads back a number built by RecuperaProssimoContatoreNumeroPratica. The first two
    ''' characters are the year, read as a year of the current century, and the rest is the counter
    ''' value. When Confermato is False, the stored counter is left as it is and only a held counter
    ''' row is released. A blank number releases every PRATICA counter row held by the current
    ''' session.
    ''' </summary>
    Public Function SettaContatoreNumeroPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroPratica As String, ByVal Confermato As Boolean, ByVal UsaDitta As Boolean) As Boolean

        Try

            If (NumeroPratica Is Nothing OrElse NumeroPratica.Trim = "") = False Then

                Dim NumeroPrativaInt As Integer
                Dim AnnoPratica As Integer

                ' Example: "240037" loses its first two characters, leaving "0037", which parses
                ' to 37. A number with fewer than two characters or non-numeric digits throws, and
                ' the method returns False.
                NumeroPrativaInt = Integer.Parse(NumeroPratica.Remove(0, 2))
                ' The two-digit prefix is read as a year of the current century; "24" gives 2024.
                AnnoPratica = Date.Now.Year - Date.Now.Year Mod 100 + Integer.Parse(NumeroPratica.Substring(0, 2))

                ' Confirmation path: the stored counter is compared with the number before
                ' anything is written.
                If Confermato = True Then

                    Dim Sql As String
                    ' With UsaDitta, the query accepts rows with no company or the current
                    ' company. It reads NUMERO for the PRATICA code and the derived year.
                    Sql = "SELECT NUMERO FROM pw_contatori WHERE "
                    If UsaDitta = True Then
                        Sql &= " ( DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND "
                    End If
                    Sql = Sql & " CODICE='PRATICA' AND ANNO=" & AnnoPratica
                    Dim Comando As New OdbcCommand(Sql, DBdata, DBdataTran)
                    Dim ContatoreAttuale As String
                    ' ExecuteScalar gives Nothing when no row exists and DBNull when NUMERO is
                    ' null. Concatenating with "" turns both into an empty string, so the empty
                    ' check below covers the case of no counter yet.
                    ContatoreAttuale = CStr(Comando.ExecuteScalar() & "")

                    'ContatoreAttuale valori possibili:
                    '1) VUOTO: non abbiamo mai usato questo contatore.
                    '2) CONTAPLUS+1 = NumeroPratica: NumeroPratica è il successivo a CONTAPLUS

                    If (ContatoreAttuale Is Nothing OrElse ContatoreAttuale.Trim = "") = True OrElse Integer.Parse(ContatoreAttuale) + 1 = NumeroPrativaInt Then

                        ' Reached when no counter exists yet, or when the stored value is exactly
                        ' one below the number. Example: stored 36 and number 37, so 37 is
                        ' written. If the stored value were 40, because later numbers were already
                        ' handed out, the Else branch runs and the counter is not moved back.
                        If UsaDitta = True Then
                            ' The company code is passed only when UsaDitta; otherwise "" is
                            ' passed, matching the scoping used when the number was allocated.
                            If Utility.SetNextNumber(DBdata, DBdataTran, "PRATICA", NumeroPrativaInt, Login.Azienda, AnnoPratica, "") = False Then
                                Throw New Exception("er_SetNextNumber")
                            End If
                        Else
                            If Utility.SetNextNumber(DBdata, DBdataTran, "PRATICA", NumeroPrativaInt, "", AnnoPratica, "") = False Then
                                Throw New Exception("er_SetNextNumber")
                            End If
                        End If

                    Else
                        'Elimino CONTAPLUS....se c'è
                        Dim Filtri As New Specialized.StringCollection
                        ' Filters on PRATICA and the derived year. The counter row is unlocked
                        ' only if IsDBRecordLock reports a lock, so an unlocked row needs no extra
                        ' write.
                        Filtri.Add("CODICE='PRATICA'")
                        Filtri.Add("ANNO=" & AnnoPratica)
                        ' UnlockCounter receives an empty string for the fifth argument and
                        ' UsaDitta for the company scoping. A False result becomes an exception
                        ' and the method returns False.
                        If (Utility.IsDBRecordLock(DBdata, DBdataTran, Filtri, "pw_contatori", UsaDitta)).isLock = True Then
                            If Utility.UnlockCounter(DBdata, DBdataTran, "PRATICA", AnnoPratica, "", UsaDitta) = False Then
                                Throw New Exception("er_UnlockCounter")
                            End If
                        End If

                    End If

                Else
                    'Elimino CONTAPLUS....se c'è
                    Dim Filtri As New Specialized.StringCollection
                    ' The number was not confirmed, so the stored counter keeps whatever value
                    ' GetNextNumber left. Only a lock on the year's PRATICA row is released, using
                    ' the same filters as the confirmation path.
                    Filtri.Add("CODICE='PRATICA'")
                    Filtri.Add("ANNO=" & AnnoPratica)
                    If (Utility.IsDBRecordLock(DBdata, DBdataTran, Filtri, "pw_contatori", UsaDitta)).isLock = True Then
                        If Utility.UnlockCounter(DBdata, DBdataTran, "PRATICA", AnnoPratica, "", UsaDitta) = False Then
                            Throw New Exception("er_UnlockCounter")
                        End If
                    End If

                End If

            Else
                ' The literal "SessionID" selects Login.SessionID. This overload opens its own
                ' connection and commits separately, so the release is not undone if the caller's
                ' DBdataTran is rolled back.
                If SbloccaContatore(False, UsaDitta, "SessionID") = False Then
                    Throw New Exception("er_SbloccaContatore")
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Wrapper that gives the inner SbloccaContatore its own connection and transaction. The
    ''' default SessionID value is the same "SessionID" literal that the inner overload reads as
    ''' "current session".
    ''' </summary>
    Public Function SbloccaContatore(ByVal SbloccaInteroLogin As Boolean, ByVal UsaDitta As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Me.SbloccaContatore(DBdata, DBdataTran, SbloccaInteroLogin, UsaDitta, SessionID) = False Then
                Throw New Exception("er_SbloccaContatore")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran Is Nothing = False Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Selects PRATICA counter rows whose PRGINUSE is GETNEXTNUMBER and whose USERINUSE matches a
    ''' login or session. These filters go to Utility.DBRecordLock with False as the fifth argument.
    ''' A False result from DBRecordLock is raised as an exception and returned as False.
    ''' </summary>
    Public Function SbloccaContatore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, ByVal UsaDitta As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Try

            Dim Filtri As New Specialized.StringCollection

            If SbloccaInteroLogin = True Then
                ' LIKE with a trailing % matches every USERINUSE that starts with the login id, so
                ' rows held by any session of that login are included.
                Filtri.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal "SessionID" acts as a marker for Login.SessionID. Any other value is
                ' used as given, with single quotes doubled so it stays inside the SQL literal.
                If SessionID = "SessionID" Then
                    Filtri.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    Filtri.Add("USERINUSE='" & SessionID.Replace("'", "''") & "'")
                End If
            End If

            Filtri.Add("PRGINUSE='GETNEXTNUMBER'")
            Filtri.Add("CODICE='PRATICA'")
            If Utility.DBRecordLock(DBdata, DBdataTran, "pw_contatori", Filtri, False, "SessionID", "GETNEXTNUMBER", UsaDitta) = False Then
                Throw New Exception("er_BloccaRecord")
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Fills one Cespite from the current row. Every column except NOTA and DITTA is converted directly, so a
    ''' DBNull in any of them throws and Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaCespite(ByVal RigheDati As IEnumerator, ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota) As Cespite

        Try

            Dim Cespite As New Cespite

            ' RigheDati.Current is an Object, so indexing it by column name is resolved at run
            ' time against the DataRow.
            Cespite.Inuse = CBool(RigheDati.Current("INUSE"))
            Cespite.Userinuse = CStr(RigheDati.Current("USERINUSE"))
            Cespite.Prginuse = CStr(RigheDati.Current("PRGINUSE"))
            Cespite.PWData = CDate(RigheDati.Current("PWDATA"))
            Cespite.PWUtente = CStr(RigheDati.Current("PWUTENTE"))
            Cespite.PWProgramma = CStr(RigheDati.Current("PWPROGRAMMA"))
            Cespite.Stato = CStr(RigheDati.Current("STATO"))
            ' Appending "" turns a DBNull DITTA into an empty string, so rows without a company
            ' load correctly.
            Cespite.Ditta = CStr(RigheDati.Current("DITTA") & "")
            Cespite.CodiceProdotto = CStr(RigheDati.Current("CODICEPRODOTTO"))
            Cespite.CodiceAlias1 = CStr(RigheDati.Current("CODICEALIAS1"))
            Cespite.CodiceAlias2 = CStr(RigheDati.Current("CODICEALIAS2"))
            Cespite.DescCespite = CStr(RigheDati.Current("DESCCESPITE"))
            ' Alienato is stored as an Integer here. InserisciCespite converts it back with CBool,
            ' so any non-zero value counts as disposed.
            Cespite.Alienato = CInt(RigheDati.Current("ALIENATO"))
            Cespite.DataAlienazione = CInt(RigheDati.Current("DATAALIENAZIONE"))
            Cespite.Matricola = CStr(RigheDati.Current("MATRICOLA"))
            Cespite.Categoria = CStr(RigheDati.Current("CATEGORIA"))
            Cespite.NormaCEE = CBool(RigheDati.Current("NORMACEE"))
            Cespite.Marca = CStr(RigheDati.Current("MARCA"))
            Cespite.Modello = CStr(RigheDati.Current("MODELLO"))
            Cespite.DataCostruzione = CInt(RigheDati.Current("DATACOSTRUZIONE"))
            Cespite.AnnoAmmortamentoIniziale = CInt(RigheDati.Current("ANNOAMMORTAMENTOINIZIALE"))
            Cespite.AnnoAmmortamentoAttuale = CInt(RigheDati.Current("ANNOAMMORTAMENTOATTUALE"))
            Cespite.CategoriaContabile = CStr(RigheDati.Current("CATEGORIACONTABILE"))
            Cespite.LineaProdotto = CStr(RigheDati.Current("LINEAPRODOTTO"))
            Cespite.UnitaProduttiva = CStr(RigheDati.Current("UNITAPRODUTTIVA"))
            Cespite.AnnoAcquisto = CInt(RigheDati.Current("ANNOACQUISTO"))
            Cespite.ValoreAcquisto = CDec(RigheDati.Current("VALOREACQUISTO"))
            Cespite.ValoreResiduo = CDec(RigheDati.Current("VALORERESIDUO"))
            Cespite.ValoreFondoAtt = CDec(RigheDati.Current("VALOREFONDOATT"))
            Cespite.ValoreTotCespite = CDec(RigheDati.Current("VALORETOTCESPITE"))
            Cespite.RifAcquisto = CStr(RigheDati.Current("RIFACQUISTO"))
            ' Nota is filled only for the TextBox and Html modes. Any other mode leaves Nota at
            ' the Cespite default. Each mode escapes the text differently through ValidateString.
            If ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox Then
                Cespite.Nota = Utility.ValidateString(CStr(RigheDati.Current("NOTA") & ""), TelnoVan.TelnoVan.MatchType.UsaAlmenoReplaceCaratteriSpeciali) & ""
            ElseIf ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html Then
                Cespite.Nota = Utility.ValidateString(CStr(RigheDati.Current("NOTA") & ""), TelnoVan.TelnoVan.MatchType.DaConvertireInStringaPerHTMLinClient) & ""
            End If
            Cespite.Capitalizzato = CBool(RigheDati.Current("CAPITALIZZATO"))
            Cespite.ImportoAlienazione = CDec(RigheDati.Current("IMPORTOALIENAZIONE"))
            Cespite.RifAlienazione = CStr(RigheDati.Current("RIFALIENAZIONE"))
            Cespite.DipendenteAssegnato = CStr(RigheDati.Current("DIPASSEGNATO"))
            Cespite.DataAssegnazione = CInt(RigheDati.Current("DATAASSEGNAZIONE"))
            Cespite.Famiglia = CStr(RigheDati.Current("FAMIGLIA"))
            Cespite.CespitePadre = CStr(RigheDati.Current("CESPITEPADRE"))

            Return Cespite

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a plain connection with no transaction, because the lookup only reads. Returns Nothing
    ''' when no row matches or on any error.
    ''' </summary>
    Public Function PrelevaCespite(ByVal codeProdotto As String, ByVal UsaDitta As Boolean, ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota) As Cespite

        Dim DBDati As New OdbcConnection
        Dim Cespite As Cespite

        Try

            Cespite = Nothing
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            Cespite = Me.PrelevaCespite(DBDati, Nothing, codeProdotto, UsaDitta, ModalitaRestituzioneNota)

            DBDati.Close()

            Return Cespite

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reuses the caller's open connection with no transaction. The note mode defaults to TextBox.
    ''' </summary>
    Public Function PrelevaCespite(ByRef DBdata As OdbcConnection, ByVal codeProdotto As String, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As Cespite

        Try

            Dim Cespite As Cespite

            Cespite = Me.PrelevaCespite(DBdata, Nothing, codeProdotto, UsaDitta, ModalitaRestituzioneNota)

            Return Cespite

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Filters the product code down to alphanumeric characters before putting it into the SQL.
    ''' Every matching row is loaded in turn, and each one replaces the previous result. With
    ''' UsaDitta, a shared row and a company row can both match, and whichever comes last in the
    ''' result wins. No rows gives Nothing. If the last row fails to load, the result is also
    ''' Nothing.
    ''' </summary>
    Public Function PrelevaCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal codeProdotto As String, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzioneNota As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As Cespite

        Try

            Dim Sql As String
            Dim Comando As OdbcCommand
            Dim Cespite As Cespite

            Cespite = Nothing
            Sql = "SELECT * FROM an_prod_cesp WHERE CODICEPRODOTTO='" & Utility.ValidateString(codeProdotto, TelnoVan.TelnoVan.MatchType.CaratteriAlfanumerici) & "'"
            If UsaDitta = True Then
                Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            End If
            If DBdata Is Nothing Then
                Comando = New OdbcCommand(Sql, DBdata)
            Else
                Comando = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim da As OdbcDataAdapter
            da = New OdbcDataAdapter(Comando)
            Dim dt As New DataTable
            ' OdbcDataAdapter.Fill opens the connection if it is closed and closes it again
            ' afterwards. An already open connection stays open.
            da.Fill(dt)
            Dim RigheDati As IEnumerator

            RigheDati = dt.Rows.GetEnumerator
            Do While RigheDati.MoveNext

                Cespite = RiempiStrutturaCespite(RigheDati, ModalitaRestituzioneNota)
            Loop
            Return Cespite

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Wrapper with its own connection and no transaction. False means not an asset, product not
    ''' found, or an error; callers cannot tell these apart.
    ''' </summary>
    Public Function ControllaIfCespite(ByVal codeProdotto As String) As Boolean

        Dim DBDati As New OdbcConnection

        Try

            Dim bolCespite As Boolean
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            bolCespite = Me.ControllaIfCespite(DBDati, Nothing, codeProdotto)

            DBDati.Close()

            Return bolCespite

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Reuses the caller's connection and passes no transaction.
    ''' </summary>
    Public Function ControllaIfCespite(ByRef DBdata As OdbcConnection, ByVal codeProdotto As String) As Boolean

        Try
            Dim bolCespite As Boolean
            bolCespite = Me.ControllaIfCespite(DBdata, Nothing, codeProdotto)
            Return bolCespite

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the product through FunzioniProdotti and returns its Cespite flag. An empty Codice
    ''' means the product was not found. That case is raised, logged and returned as False, the same
    ''' value as a product that is not an asset.
    ''' </summary>
    Public Function ControllaIfCespite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal codeProdotto As String) As Boolean

        Try

            Dim funz As New FunzioniProdotti(Login)
            Dim classProdotto As FunzioniProdotti.Prodotto
            classProdotto = funz.PrelevaProdotto(DBdata, DBdataTran, codeProdotto, False, False)
            If classProdotto.Codice = "" Then
                Throw New Exception("er_PrelevaProdotto_" & codeProdotto)
            Else
                Return classProdotto.Cespite
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Unpacks the Cespite into the detailed InserisciCespite overload inside one transaction.
    ''' Inuse, Userinuse, Prginuse, the PW audit fields, Stato, Ditta, DipendenteAssegnato and
    ''' DataAssegnazione are not passed. A Nothing argument throws on first access, so the
    ''' transaction is rolled back and the method returns False.
    ''' </summary>
    Public Function InserisciCespite(ByVal Cespite As Cespite, ByVal UsaDitta As Boolean) As Boolean

        Dim DBDati As New OdbcConnection
        Dim DBDatiTran As OdbcTransaction = Nothing

        Try

            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            DBDatiTran = DBDati.BeginTransaction

            If InserisciCespite(DBDati, DBDatiTran, Cespite.CodiceProdotto, Cespite.CodiceAlias1, Cespite.CodiceAlias2, Cespite.DescCespite, CBool(Cespite.Alienato), Cespite.DataAlienazione, Cespite.Matricola, Cespite.Categoria, Cespite.NormaCEE, Cespite.Marca, Cespite.Modello, Cespite.DataCostruzione, Cespite.AnnoAmmortamentoIniziale, Cespite.AnnoAmmortamentoAttuale, Cespite.CategoriaContabile, Cespite.LineaProdotto, Cespite.UnitaProduttiva, Cespite.AnnoAcquisto, Cespite.ValoreAcquisto, Cespite.ValoreResiduo, Cespite.ValoreFondoAtt, Cespite.ValoreTotCespite, Cespite.RifAcquisto, Cespite.Nota, Cespite.Capitalizzato, Cespite.ImportoAlienazione, Cespite.RifAlienazione, Cespite.Famiglia, Cespite.CespitePadre, UsaDitta) = False Then
                Throw New Exception("Er_InsertCespite_" & Cespite.CodiceProdotto)
            End If

            DBDatiTran.Commit()

            DBDati.Close()

            Return True

        Catch ex As Exception
            ' The error is logged before the rollback. If the connection failed to open,
            ' DBDatiTran is still Nothing and no rollback is tried.
            Utility.LogRecord(ex, Login.Utente)
            If DBDatiTran Is Nothing = False Then
                DBDatiTran.Rollback()
            End If
            Return False
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try

    End Function

End Class
