' Reads, inserts, edits and deletes the hour-detail rows of dt_ticket_ore, and keeps the ticket's
' effective-hours total in step with them. Each write comes as a pair of overloads. The public
' entry point opens its own ODBC connection and transaction, calls the overload that takes a
' connection and transaction, and commits only on a positive result. The inner overload can also
' join a caller's transaction. The inner write overloads catch their own errors and report them
' only through the return value, so every caller must check that value before committing. When a
' row's ChiaveOrigine is 0 and the ticket is not in manual hour counting, the change in minutes is
' converted to hours and passed to AggiornaOreTeoricheEffettiveTicket inside the same transaction.
Imports System.Data.SqlClient
Imports TelnoVan.Extensions
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Riempie la struttura DettaglioOre con i valori forniti 
    ''' </summary>
    ''' <param name="Riga">Riga estratta tramite il comando Select dal database</param>
    ''' <returns>struttura DettaglioOre, vuota in caso di errore</returns>
    Public Function RiempiStrutturaDettaglioOre(ByVal Riga As DataRow) As DettaglioOre
        ' Any cast failure is caught, logged and turned into Nothing rather than a partly filled
        ' object. Examples are a NULL in CHIAVE, UTENTE, MINUTITOTALI, PROVENIENZA, CHIAVEORIGINE
        ' or NOTA, or a value of the wrong type. Callers must therefore test for Nothing.
        Try
            Dim Ritorno As New DettaglioOre()
            Ritorno.Chiave = CType(Riga.Item("CHIAVE"), Integer)
            Ritorno.ChiaveTicket = CType(Riga.Item("CHIAVETICKET"), Integer)
            Ritorno.Utente = CType(Riga.Item("UTENTE"), String)
            ' Only the two date columns are guarded against DBNull. When a date column is NULL,
            ' its field keeps the default that DettaglioOre gives it.
            If Not Riga.Item("DATAINIZIO") Is DBNull.Value Then Ritorno.DataInizio = CType(Riga.Item("DATAINIZIO"), Date)
            If Not Riga.Item("DATAFINE") Is DBNull.Value Then Ritorno.DataFine = CType(Riga.Item("DATAFINE"), Date)
            Ritorno.MinutiTotali = CType(Riga.Item("MINUTITOTALI"), Integer)
            Ritorno.Provenienza = CType(Riga.Item("PROVENIENZA"), String)
            Ritorno.ChiaveOrigine = CType(Riga.Item("CHIAVEORIGINE"), Integer)
            Ritorno.Nota = CType(Riga.Item("NOTA"), String)

            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Riempie la struttura ConfigurazioneDettaglioOre con i valori forniti 
    ''' </summary>
    ''' <param name="RigheDati">Riga estratta tramite il comando Select dal database</param>
    ''' <returns>struttura ConfigurazioneDettaglioOre, vuota in caso di errore</returns>
    Public Function RiempiStrutturaConfigurazioneDettaglioOre(ByVal RigheDati As System.Collections.IEnumerator) As ConfigurazioneDettaglioOre
        ' Values are read from RigheDati.Current, so the caller must already have positioned the
        ' enumerator with MoveNext. Current is typed Object, so each column lookup is late-bound
        ' at run time.
        Try
            Dim Ritorno As New ConfigurazioneDettaglioOre()

            Ritorno.Chiave = CInt(RigheDati.Current("CHIAVE"))
            Ritorno.Argomento = CStr(RigheDati.Current("ARGOMENTO"))
            Ritorno.Tipologia = CStr(RigheDati.Current("TIPOLOGIA"))
            Ritorno.CodiceConfParam = CStr(RigheDati.Current("CONFPARAM"))
            Ritorno.NomeConfParam = CStr(RigheDati.Current("NOMEPARAM"))
            ' The DBRIF text goes through the DBSelectionFromString extension to become the
            ' DBRiferimento selection value, rather than being stored as plain text.
            Ritorno.DBRiferimento = CStr(RigheDati.Current("DBRIF")).DBSelectionFromString()
            Ritorno.TabellaRiferimento = CStr(RigheDati.Current("TABRIF"))
            Ritorno.ColonnaRiferimento = CStr(RigheDati.Current("CODRIF"))
            Ritorno.ColonnaChiaveRiferimento = CStr(RigheDati.Current("CODKRIF"))
            Ritorno.CondizioniProject = CStr(RigheDati.Current("CONDIZIONIPRJ"))
            Ritorno.CondizioniDati = CStr(RigheDati.Current("CONDIZIONIDATI"))
            Ritorno.LinkRiferimento = CStr(RigheDati.Current("LINK"))
            Ritorno.DatiMostrati = CStr(RigheDati.Current("MOSTRADATI"))
            Ritorno.CampoUtente = CStr(RigheDati.Current("CAMPOUTENTE"))
            Ritorno.CampoDataInizio = CStr(RigheDati.Current("CAMPODATAINIZIO"))
            Ritorno.CampoDataFine = CStr(RigheDati.Current("CAMPODATAFINE"))
            ' CInt on a NULL or non-numeric value throws here. The catch below then discards the
            ' whole structure and returns Nothing.
            Ritorno.ModalitaRecuperoOre = CInt(RigheDati.Current("MODALITARECUPEROORE"))
            Ritorno.TipoElemento = CInt(RigheDati.Current("TIPOELEMENTO"))
            Ritorno.CampoTotaleOre = CStr(RigheDati.Current("CAMPOORETOTALI"))

            Ritorno.CssIcona = CStr(RigheDati.Current("CSSICONA"))

            Ritorno.GruppoConfigurazioni = CStr(RigheDati.Current("GRUPPOCONF"))

            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary> 
    ''' INSERISCE UN DETTAGLIO ORE PER UNO SPECIFICO TICKET
    ''' </summary> 
    ''' <returns>  Restituisce la chiave inserita o -1 in caso di errore</returns>
    Public Function InesrisciDettaglioOreProject(ByVal ChiaveTicket As Integer, ByVal Utente As String, ByVal DataInizio As Date, ByVal DataFine As Date, ByVal MinutiTotali As Integer, ByVal Provenienza As String, ByVal ChiaveOrigine As String, ByVal Nota As String) As Integer
        ' The connection is created outside the Try so that Finally can always reach it.
        ' DBTransaction starts as Nothing, so the catch rolls back only if BeginTransaction was
        ' actually reached.
        Dim DitteDB As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBTransaction As Odbc.OdbcTransaction = Nothing
        Try
            DitteDB.Open()
            DBTransaction = DitteDB.BeginTransaction()
            ' ChiaveOrigine arrives as a string and is converted here. Non-numeric text throws
            ' inside the Try, so the transaction is rolled back and -1 is returned.
            Dim Chiave As Integer = InesrisciDettaglioOreProject(DitteDB, DBTransaction, ChiaveTicket, Utente, DataInizio, DataFine, MinutiTotali, Provenienza, CInt(ChiaveOrigine), Nota)
            ' The inner overload swallows its own exceptions and returns -1 on failure. The key is
            ' therefore the only failure signal, and throwing here turns it into a rollback.
            If Chiave <= 0 Then
                Throw New Exception("er_InerisciDettaglioOreProject")
            End If

            DBTransaction.Commit()
            DitteDB.Close()
            Return Chiave
        Catch ex As Exception
            If Not DBTransaction Is Nothing Then
                DBTransaction.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' State 0 is ConnectionState.Closed, so the connection is closed here only when an
            ' early failure left it open.
            If DitteDB.State <> 0 Then DitteDB.Close()
        End Try

    End Function
    ''' <summary> 
    ''' INSERISCE UN DETTAGLIO ORE PER UNO SPECIFICO TICKET
    ''' </summary> 
    ''' <returns>  Restituisce la chiave inserita o -1 in caso di errore</returns>
    Public Function InesrisciDettaglioOreProject(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal Utente As String, ByVal DataInizio As Date, ByVal DataFine As Date, ByVal MinutiTotali As Integer, ByVal Provenienza As String, ByVal ChiaveOrigine As Integer, ByVal Nota As String) As Integer

        Try
            Dim Ritorno As Integer = 0

            ' The next key is the highest existing CHIAVE plus one, read inside the caller's
            ' transaction. For example, if the highest key is 41, the new row gets 42. On an empty
            ' table MAX is NULL, and COALESCE yields 1.
            Dim strDttOre As String = "SELECT COALESCE(MAX(CHIAVE)+1, 1) FROM dt_ticket_ore"
            Dim cmdDttOre As New Odbc.OdbcCommand(strDttOre, DBdata, DBdataTran)
            ' Concatenating with an empty string turns a Nothing or DBNull result into empty text
            ' before Trim. An empty scalar then leaves Ritorno at 0, which the next check rejects.
            Dim SuccChiaveDttOre As String = (cmdDttOre.ExecuteScalar() & "").trim()
            If SuccChiaveDttOre <> "" Then
                Ritorno = Integer.Parse(SuccChiaveDttOre)
            End If
            If Ritorno <= 0 Then Throw New Exception("er_InerisciDettaglioOreProject_CalcoloChiave")
            ' The column list and the VALUES built below must stay in the same order. INUSE,
            ' USERINUSE and PRGINUSE are fixed as 0, '' and ''. PWDATA takes the server timestamp.
            ' PWUTENTE and PWPROGRAMMA are bound as parameters.
            strDttOre = "INSERT INTO dt_ticket_ore (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVETICKET,UTENTE,DATAINIZIO,DATAFINE,MINUTITOTALI,PROVENIENZA,CHIAVEORIGINE,NOTA)"
            strDttOre += " VALUES(0,'','',"
            strDttOre += "CURRENT_TIMESTAMP,?,?,"
            ' DITTA becomes a placeholder only when UsaDittaNuovo is set; otherwise it is an empty
            ' literal. The matching parameter further down is added under the same condition,
            ' because ODBC binds each ? by position.
            If UsaDittaNuovo Then
                strDttOre += "?,"
            Else
                strDttOre += "'',"
            End If
            strDttOre += "'',"
            strDttOre += Ritorno & ","
            strDttOre += ChiaveTicket & ","
            strDttOre += "'" & Utility.ValidateString(Utente, MatchType.AGZ) & "',"
            ' The escaped quotes in the format string become part of the output, so the value is
            ' already a quoted SQL literal. Seconds are forced to 00, so a start at 09:15:42 is
            ' stored as 09:15:00. A date that fails IsValidDate is written as NULL.
            strDttOre += If(DataInizio.IsValidDate(), DataInizio.ToString("\'yyyy-MM-dd HH:mm:00\'", System.Globalization.CultureInfo.InvariantCulture), "NULL") & ","
            strDttOre += If(DataFine.IsValidDate(), DataFine.ToString("\'yyyy-MM-dd HH:mm:00\'", System.Globalization.CultureInfo.InvariantCulture), "NULL") & ","
            strDttOre += MinutiTotali & ","
            strDttOre += "'" & Utility.ValidateString(Provenienza, MatchType.AGZ) & "',"
            strDttOre += CType(ChiaveOrigine, Integer) & ","
            ' A Nothing note is replaced by empty text before validation. The note uses the Strict
            ' and Spazio match flags instead of the AGZ flag used for Utente and Provenienza.
            strDttOre += "'" & Utility.ValidateString(If(Nota, ""), MatchType.Strict Or MatchType.Spazio) & "')"

            cmdDttOre = New Odbc.OdbcCommand(strDttOre, DBdata, DBdataTran)
            ' ODBC ignores these parameter names. Only the order of the Add calls ties them to the
            ' ? markers: PWUTENTE, then PWPROGRAMMA, then DITTA when present.
            cmdDttOre.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmdDttOre.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If UsaDittaNuovo Then cmdDttOre.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Any row count other than exactly one is treated as a failed insert.
            If cmdDttOre.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InerisciDettaglioOreProject")
            End If
            ' Only rows with ChiaveOrigine 0 feed the ticket total. The ticket is reread inside
            ' the same transaction, so the update starts from its current values.
            If ChiaveOrigine = 0 Then
                Dim InfoTicket As Ticket = RecuperaTicket(DBdata, DBdataTran, ChiaveTicket)
                If InfoTicket.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTicket")
                End If
                If Not InfoTicket.ConteggioOreManuale Then
                    ' Minutes are turned into hours with floating division. For example, 90
                    ' minutes adds 1.5, so OreEffettive goes from 2.0 to 3.5. The theoretical and
                    ' derived values are passed back unchanged.
                    If Not AggiornaOreTeoricheEffettiveTicket(DBdata, DBdataTran, ChiaveTicket, InfoTicket.OreTeoriche, InfoTicket.OreEffettive + Convert.ToDouble(MinutiTotali) / 60, InfoTicket.OreTeoricheDerivate, InfoTicket.OreEffettiveDerivate) Then
                        Throw New Exception("er_AggiornaOreTeoricheEffettiveTicket_" & ChiaveTicket)
                    End If
                End If

            End If

            Return Ritorno
        Catch ex As Exception
            ' The error is logged and -1 returned without any rollback, which is left to whoever
            ' owns the transaction. If only the hour update failed, the inserted row stays pending
            ' in that transaction until it is rolled back.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function
    ''' <summary> 
    ''' Modifica un dettaglio ore esistente
    ''' </summary> 
    ''' <returns> restituisce la chiave del dettaglio ore modificato o -1 in caso di errore</returns>
    Public Function ModificaDettaglioOreProject(ByVal ChiaveDettaglio As Integer, ByVal Utente As String, ByVal DataInizio As Date, ByVal DataFine As Date, ByVal MinutiTotali As Integer, ByVal Provenienza As String, ByVal ChiaveOrigine As String, ByVal Nota As String) As Integer
        Dim TickeDB As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBTransaction As Odbc.OdbcTransaction = Nothing
        Try
            TickeDB.Open()
            DBTransaction = TickeDB.BeginTransaction()
            ' Provenienza and ChiaveOrigine are accepted by this entry point but not forwarded, so
            ' an edit leaves those two columns as they were.
            Dim Chiave As Integer = ModificaDettaglioOreProject(TickeDB, DBTransaction, ChiaveDettaglio, Utente, DataInizio, DataFine, MinutiTotali, Nota)
            If Chiave <= 0 Then
                Throw New Exception("er_InerisciDettaglioOreProject")
            End If

            DBTransaction.Commit()
            TickeDB.Close()
            Return Chiave
        Catch ex As Exception
            If DBTransaction IsNot Nothing Then DBTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' As in the other entry points, the connection is closed only if a failure left it
            ' open.
            If TickeDB.State <> 0 Then TickeDB.Close()
        End Try

    End Function
    ''' <summary> 
    ''' Modifica un dettaglio ore esistente
    ''' </summary> 
    ''' <returns> restituisce la chiave del dettaglio ore modificato o -1 in caso di errore</returns>
    Public Function ModificaDettaglioOreProject(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDettaglio As Integer, ByVal Utente As String, ByVal DataInizio As Date, ByVal DataFine As Date, ByVal MinutiTotali As Integer, ByVal Nota As String) As Integer

        Try
            ' The existing row is read before the update because its old minutes, ticket key and
            ' ChiaveOrigine drive the hour adjustment afterwards.
            Dim InfoDettaglio As DettaglioOre = RecuperaDettaglioOreProject(DBdata, DBdataTran, ChiaveDettaglio)
            If InfoDettaglio.Chiave <= 0 Then
                Throw New Exception("er_RecuperaDettaglioOreProject_" & ChiaveDettaglio)
            End If
            Dim strDttOre As String = "UPDATE dt_ticket_ore SET"
            strDttOre += " PWDATA=CURRENT_TIMESTAMP,"
            strDttOre += " PWUTENTE=?,"
            strDttOre += " PWPROGRAMMA=?,"
            strDttOre += " UTENTE = '" & Utility.ValidateString(Utente, MatchType.AGZ) & "',"
            strDttOre += " DATAINIZIO = " & If(DataInizio.IsValidDate(), DataInizio.ToString("\'yyyy-MM-dd HH:mm:00\'", System.Globalization.CultureInfo.InvariantCulture), "NULL") & ","
            strDttOre += " DATAFINE = " & If(DataFine.IsValidDate(), DataFine.ToString("\'yyyy-MM-dd HH:mm:00\'", System.Globalization.CultureInfo.InvariantCulture), "NULL") & ","
            strDttOre += " MINUTITOTALI = " & MinutiTotali & ","
            strDttOre += " NOTA = '" & Utility.ValidateString(If(Nota, ""), MatchType.Strict Or MatchType.Spazio) & "'"
            ' The key is appended as a number. When UsaDittaNuovo is set, a row belonging to
            ' another company, with a non-empty different DITTA, is not matched. The update then
            ' affects zero rows and fails below.
            strDttOre += " WHERE CHIAVE=" & ChiaveDettaglio
            If UsaDittaNuovo Then
                strDttOre += " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            End If

            ' The parameters are bound by position: PWUTENTE and PWPROGRAMMA in the SET list, then
            ' DITTA at the end of the WHERE clause.
            Dim cmdDttOre As New Odbc.OdbcCommand(strDttOre, DBdata, DBdataTran)
            cmdDttOre.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmdDttOre.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If UsaDittaNuovo Then cmdDttOre.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If cmdDttOre.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaDettaglioOreProject")
            End If
            ' ChiaveOrigine is taken from the stored row, because this overload has no origin
            ' parameter.
            If InfoDettaglio.ChiaveOrigine = 0 Then
                Dim InfoTicket As Ticket = RecuperaTicket(DBdata, DBdataTran, InfoDettaglio.ChiaveTicket)
                If InfoTicket.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTicket")
                End If
                If Not InfoTicket.ConteggioOreManuale Then
                    ' Only the difference between the new and old minutes is applied. Going from
                    ' 60 to 90 minutes adds 0.5 hours; going from 90 to 30 subtracts 1.0 hour.
                    If Not AggiornaOreTeoricheEffettiveTicket(DBdata, DBdataTran, InfoDettaglio.ChiaveTicket, InfoTicket.OreTeoriche, InfoTicket.OreEffettive + Convert.ToDouble(MinutiTotali - InfoDettaglio.MinutiTotali) / 60, InfoTicket.OreTeoricheDerivate, InfoTicket.OreEffettiveDerivate) Then
                        Throw New Exception("er_AggiornaOreTeoricheEffettiveTicket_" & InfoDettaglio.ChiaveTicket)
                    End If
                End If
            End If

            Return ChiaveDettaglio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function
    ''' <summary> 
    ''' Elimina un dettaglio ore esistente
    ''' </summary> 
    ''' <returns> restituisce True se la cancellazione di un dettaglio ore avviene Correttamente False in caso contrario</returns>
    Public Function EliminaDettaglioOreProject(ByVal Chiave As Integer) As Boolean
        Dim ProjectDB As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBTransaction As Odbc.OdbcTransaction = Nothing
        Try
            ProjectDB.Open()
            DBTransaction = ProjectDB.BeginTransaction()
            If Not EliminaDettaglioOreProject(ProjectDB, DBTransaction, Chiave) Then
                Throw New Exception("er_EliminaDettaglioOreProject_" & Chiave)
            End If

            DBTransaction.Commit()
            ProjectDB.Close()
            Return True
        Catch ex As Exception
            If Not DBTransaction Is Nothing Then DBTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Unlike the other entry points, this Finally tests explicitly for the Open state
            ' before closing.
            If ProjectDB.State = ConnectionState.Open Then ProjectDB.Close()
        End Try

    End Function
    ''' <summary> 
    ''' Elimina un dettaglio ore esistente
    ''' </summary> 
    ''' <returns> restituisce True se la cancellazione di un dettaglio ore avviene Correttamente False in caso contrario</returns>
    Public Function EliminaDettaglioOreProject(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            ' The row is read before it is deleted, because its minutes and ticket key are needed
            ' for the adjustment and are gone after the delete.
            Dim InfoDettaglio As DettaglioOre = RecuperaDettaglioOreProject(DBdata, DBdataTran, Chiave)
            If InfoDettaglio.Chiave <= 0 Then
                Throw New Exception("er_RecuperaDettaglioOreProject_" & Chiave)
            End If
            Dim CondizioniWhere As New System.Collections.Specialized.StringCollection()
            CondizioniWhere.Add("CHIAVE=" & Chiave)
            If UsaDittaNuovo Then
                ' With UsaDittaNuovo set, the current company is concatenated directly into the
                ' condition text. Rows of other companies are therefore excluded from the delete.
                CondizioniWhere.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            End If

            ' Only a negative result counts as failure. A result of zero still falls into the Else
            ' branch, and the row's minutes are subtracted from the ticket anyway.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ticket_ore", CondizioniWhere) < 0 Then
                Throw New Exception("er_EliminaDettaglioOreProject_" & Chiave)
            Else
                ' Aggiornamento ore effettive
                If InfoDettaglio.ChiaveOrigine = 0 Then
                    Dim InfoTicket As Ticket = RecuperaTicket(DBdata, DBdataTran, InfoDettaglio.ChiaveTicket)
                    If InfoTicket.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTicket")
                    End If
                    If Not InfoTicket.ConteggioOreManuale Then
                        ' The deleted row's minutes are removed from the effective hours. For
                        ' example, 45 minutes takes 0.75 hours off the total.
                        If Not AggiornaOreTeoricheEffettiveTicket(DBdata, DBdataTran, InfoDettaglio.ChiaveTicket, InfoTicket.OreTeoriche, InfoTicket.OreEffettive - Convert.ToDouble(InfoDettaglio.MinutiTotali) / 60, InfoTicket.OreTeoricheDerivate, InfoTicket.OreEffettiveDerivate) Then
                            Throw New Exception("er_AggiornaOreTeoricheEffettiveTicket_" & InfoDettaglio.ChiaveTicket)
                        End If
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary> 
    ''' Recupera tutti i dettagli ore associati al ticket specificato
    ''' <param name="ChiaveTicket">Chiave del ticket da considerare</param>
    ''' </summary> 
    ''' <returns> restituisce nessuno se ci sono problemi o i record trovati</returns>
    Public Function RecuperaDettagliOreProject(ByVal ChiaveTicket As Integer, Optional ByVal DataInizio As Date = Nothing, Optional ByVal DataFine As Date = Nothing) As List(Of DettaglioOre)
        ' The connection string is assigned inside the Try, so a failure to open is logged and
        ' turned into Nothing.
        Dim ProjectDB As New Odbc.OdbcConnection()

        Try
            ProjectDB.ConnectionString = Login.DBAziendaString
            ProjectDB.Open()
            ' Nothing is passed as the transaction, so the read runs outside any transaction on
            ' this private connection.
            Dim Ritorno As List(Of DettaglioOre) = RecuperaDettagliOreProject(ProjectDB, Nothing, ChiaveTicket, DataInizio, DataFine)
            ProjectDB.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If ProjectDB.State <> 0 Then ProjectDB.Close()
        End Try

    End Function
    ''' <summary> 
    ''' Recupera tutti i dettagli ore associati al ticket specificato
    ''' <param name="ChiaveTicket">Chiave del ticket da considerare</param>
    ''' </summary> 
    ''' <returns> restituisce nessuno se ci sono problemi o i record trovati</returns>
    Public Function RecuperaDettagliOreProject(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveTicket As Integer, Optional ByVal DataInizio As Date = Nothing, Optional ByVal DataFine As Date = Nothing) As List(Of DettaglioOre)
        Try
            ' Forwards to the full overload with no transaction, on a connection the caller owns.
            Return RecuperaDettagliOreProject(DBdata, Nothing, ChiaveTicket, DataInizio, DataFine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary> 
    ''' Recupera tutti i dettagli ore associati al ticket specificato
    ''' <param name="ChiaveTicket">Chiave del ticket da considerare</param>
    ''' </summary> 
    ''' <returns> restituisce nessuno se ci sono problemi o i record trovati</returns>
    Public Function RecuperaDettagliOreProject(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveTicket As Integer, Optional ByVal DataInizio As Date = Nothing, Optional ByVal DataFine As Date = Nothing) As List(Of DettaglioOre)

        Try
            ' The base filter comes from SQL_DittaStato for the current company mode. The ticket
            ' key is appended as a plain number.
            Dim SQL As String = "SELECT * FROM dt_ticket_ore WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo)
            SQL += " AND CHIAVETICKET=" & ChiaveTicket

            ' The two bounds form an overlap test on date parts only. A row is kept if it ends on
            ' or after the range start and starts on or before the range end. A detail from day 5
            ' to day 7 matches a range from day 6 to day 10; a detail ending on day 4 does not.
            ' Each bound is added only when IsValidDate accepts it, so either side can be left
            ' open. While the start bound is in use, a row with NULL DATAFINE fails the SQL
            ' comparison and is dropped.
            If DataInizio.IsValidDate Then
                SQL += " AND " & Utility.SQL_DateTimeToDate("DATAFINE") & " >= '" & DataInizio.ToString("yyyy-MM-dd") & "'"
            End If
            If DataFine.IsValidDate Then
                SQL += " AND " & Utility.SQL_DateTimeToDate("DATAINIZIO") & " <= '" & DataFine.ToString("yyyy-MM-dd") & "'"
            End If
            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
            Dim Ritorno As New List(Of DettaglioOre)
            ' Each row reached by MoveNext is mapped and appended. If the mapping returns Nothing,
            ' that Nothing is appended as well, so the list can contain Nothing entries.
            While Righe.MoveNext()
                Ritorno.Add(RiempiStrutturaDettaglioOre(Righe))
            End While
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary> 
    ''' Recupera tutti i dettagli ore associati all'utente specificato
    ''' <param name="Utente">utente da considerare</param>
    ''' </summary> 
    ''' <returns> restituisce nessuno se ci sono problemi o i record trovati</returns>
    Public Function RecuperaDettagliOreUtente(ByVal Utente As String, ByVal DataInizio As Date, ByVal DataFine As Date) As List(Of DettaglioOre)
        Dim ProjectDB As New Odbc.OdbcConnection()

        Try
            ProjectDB.ConnectionString = Login.DBAziendaString
            ProjectDB.Open()
            ' Passes Nothing as the transaction, as the ticket-based reader does.
            Dim Ritorno As List(Of DettaglioOre) = RecuperaDettagliOreUtente(ProjectDB, Nothing, Utente, DataInizio, DataFine)
            ProjectDB.Close()
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If ProjectDB.State <> 0 Then ProjectDB.Close()
        End Try

    End Function
    ''' <summary> 
    ''' Recupera tutti i dettagli ore associati all'utente specificato
    ''' <param name="Utente">utente da considerare</param>
    ''' </summary> 
    ''' <returns> restituisce nessuno se ci sono problemi o i record trovati</returns>
    Public Function RecuperaDettagliOreUtente(ByRef DBdata As Odbc.OdbcConnection, ByVal Utente As String, ByVal DataInizio As Date, ByVal DataFine As Date) As List(Of DettaglioOre)
        Try
            ' Forwards to the full overload with no transaction, on a connection the caller owns.
            Return RecuperaDettagliOreUtente(DBdata, Nothing, Utente, DataInizio, DataFine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary> 
    ''' Recupera tutti i dettagli ore associati all'utente specificato
    ''' <param name="Utente">utente da considerare</param>
    ''' </summary> 
    ''' <returns> restituisce nessuno se ci sono problemi o i record trovati</returns>
    Public Function RecuperaDettagliOreUtente(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Utente As String, ByVal DataInizio As Date, ByVal DataFine As Date) As List(Of DettaglioOre)

        Try

            Dim SQL As String = "SELECT * FROM dt_ticket_ore WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo)
            ' The user name passes through the same AGZ validation applied on insert and update
            ' before being quoted into the filter.
            SQL += " AND UTENTE = '" & Utility.ValidateString(Utente, MatchType.AGZ) & "'"

            ' Unlike the ticket-based query, both date bounds are always applied with no
            ' IsValidDate check. The parentheses group the two bounds so they form one overlap
            ' condition on date parts.
            SQL += " AND (" & Utility.SQL_DateTimeToDate("DATAFINE") & " >= '" & DataInizio.ToString("yyyy-MM-dd") & "'"

            SQL += " AND " & Utility.SQL_DateTimeToDate("DATAINIZIO") & " <= '" & DataFine.ToString("yyyy-MM-dd") & "')"

            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQL)
            Dim Ritorno As New List(Of DettaglioOre)
            While Righe.MoveNext()
                ' As in the ticket reader, each row is mapped in turn, and a Nothing returned by a
                ' failed mapping is still appended.
                Ritorno.Add(RiempiStrutturaDettaglioOre(Righe))
            End While
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

End Class
