' Reads and writes employee master records in an_hr_dipendenti over ODBC, with the HR coordinates
' table an_hr_dip_coac used to reach employees by UUID or by site responsibility. Most operations
' come as a chain of overloads. The version without a connection opens its own from
' Login.DBAziendaString, the connection-only version passes Nothing as the transaction, and the
' version taking connection and transaction builds the SQL. Every method catches its exceptions,
' logs them with Utility.LogRecord under Login.Utente, and returns Nothing or False, so callers
' must test the result. Reads accept rows whose DITTA is empty, NULL or the current Login.Azienda.
' The write wrappers commit only when the inner overload reports success.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions

Namespace Global.PWKernel
Partial Public Class FunzioniHR


#Region "Dipendenti"

#Region "Recupera"

    ''' <summary>
    ''' Finds the single employee linked to a UUID in an_hr_dip_coac. The subquery uses "=", so it
    ''' must yield at most one CODDIPENDENTE, or the database rejects the query and the method
    ''' returns Nothing. A Nothing result therefore means either no match or an error.
    ''' </summary>
    Public Function RecuperaAnagraficaDatiHRDaUUID(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceUUID As String) As DatiHrDipendente

        Try

            ' The company filter also admits shared rows with an empty or NULL DITTA. The same
            ' CODICE can then come back twice: once shared and once for the current company.
            Dim S As String = "SELECT * FROM an_hr_dipendenti WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"
            ' Concatenating "" turns a Nothing UUID into an empty string before validation, so the
            ' query still runs and simply matches no row.
            S = S & " AND CODICE = (SELECT CODDIPENDENTE FROM an_hr_dip_coac WHERE UUID = '" & Utility.ValidateString(CodiceUUID & "", TelnoVan.TelnoVan.MatchType.Equals) & "')"

            Dim Enumeratore As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, S, Nothing)
            ' A Nothing enumerator is treated as a failure, and the exception text carries the SQL
            ' so the log shows the exact query.
            If Enumeratore Is Nothing Then Throw New Exception("er_GetIEnumerator_" & S)

            Dim Dati As DatiHrDipendente = Nothing

            ' Dati is overwritten on each row, so when both a shared row and a company row match,
            ' the one read last is returned.
            While Enumeratore.MoveNext
                Dati = RiempiStrutturaAnagraficaDatiHr(Enumeratore)
            End While

            Return Dati

        Catch ex As Exception

            ' Logged and swallowed, so the caller sees Nothing exactly as for "not found".
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Opens a private connection for the lookup and closes it before returning. On failure it logs
    ''' and returns Nothing.
    ''' </summary>
    Public Function RecuperaAnagraficaDatiHRResponsabileSede(ByVal CodiceSede As String) As List(Of DatiHrDipendente)

        Dim ConnectionDB As New OdbcConnection

        Try
            ConnectionDB.ConnectionString = Login.DBAziendaString
            ConnectionDB.Open()

            Dim Lista As List(Of DatiHrDipendente) = RecuperaAnagraficaDatiHRResponsabileSede(ConnectionDB, Nothing, CodiceSede)

            ConnectionDB.Close()
            Return Lista

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        Finally
            ' A State other than 0 (Closed) here means the exception came after Open, so the
            ' connection is still released on the error path.
            If ConnectionDB.State <> 0 Then ConnectionDB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Runs the lookup on a connection the caller already owns, without a transaction.
    ''' </summary>
    Public Function RecuperaAnagraficaDatiHRResponsabileSede(ByRef DBdata As OdbcConnection, ByVal CodiceSede As String) As List(Of DatiHrDipendente)

        Try

            Return RecuperaAnagraficaDatiHRResponsabileSede(DBdata, Nothing, CodiceSede)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns the employees flagged RESPONSABILESEDE = 1 whose site list either is empty, meaning
    ''' responsible for every site, or contains CodiceSede as a whole item. An empty list means
    ''' nobody matched, while Nothing means an error.
    ''' </summary>
    Public Function RecuperaAnagraficaDatiHRResponsabileSede(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceSede As String) As List(Of DatiHrDipendente)

        Try

            Dim S As String = "SELECT * FROM an_hr_dipendenti WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"
            S = S & " AND CODICE IN (SELECT CODDIPENDENTE FROM an_hr_dip_coac WHERE RESPONSABILESEDE = 1"
            ' Wrapping LISTASEDI in commas makes the LIKE match whole items only. For LISTASEDI
            ' "01,05,12" and site "05", ",01,05,12," LIKE '%,05,%' matches. Site "5" does not
            ' match, because ",5," never occurs in the string.
            S = S & " AND (LISTASEDI = '' OR CONCAT(',',LISTASEDI,',') LIKE '%," & Utility.ValidateString(CodiceSede, TelnoVan.TelnoVan.MatchType.Equals) & ",%'))"

            Dim Enumeratore As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, S, Nothing)
            If Enumeratore Is Nothing Then Throw New Exception("er_GetIEnumerator_" & S)

            ' A new list is created even when no rows come back, so a caller can tell "no
            ' responsible" (empty) from a failure (Nothing).
            Dim Lista As New List(Of DatiHrDipendente)

            While Enumeratore.MoveNext
                Lista.Add(RiempiStrutturaAnagraficaDatiHr(Enumeratore))
            End While

            Return Lista

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and returns the UUIDs of the current company's rows in
    ''' vl_hr_osp_coac, or Nothing on error.
    ''' </summary>
    Public Function RecuperaListaUUID() As ArrayList

        Dim ConnectionDB As New OdbcConnection

        Try
            ConnectionDB.ConnectionString = Login.DBAziendaString
            ConnectionDB.Open()

            Dim Lista As ArrayList = RecuperaListaUUID(ConnectionDB, Nothing)

            ConnectionDB.Close()
            Return Lista

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        Finally
            If ConnectionDB.State <> 0 Then ConnectionDB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's connection with no transaction.
    ''' </summary>
    Public Function RecuperaListaUUID(ByRef DBdata As OdbcConnection) As ArrayList

        Try

            Return RecuperaListaUUID(DBdata, Nothing)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Collects the UUID column of every row visible to the current company into an untyped
    ''' ArrayList. No ORDER BY is given, so the order is whatever the database returns.
    ''' </summary>
    Public Function RecuperaListaUUID(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As ArrayList

        Try

            Dim S As String = "SELECT * FROM vl_hr_osp_coac WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"

            Dim Enumeratore As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, S, Nothing)
            If Enumeratore Is Nothing Then Throw New Exception("er_GetIEnumerator_" & S)

            Dim Lista As New ArrayList

            While Enumeratore.MoveNext
                ' Current("UUID") is an Object, so elements are stored exactly as the data row
                ' holds them, without conversion to String.
                Lista.Add(Enumeratore.Current("UUID"))
            End While

            Return Lista

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Opens a connection for the role-change chain. A Nothing from the inner overload is raised
    ''' again here, so the failure is logged a second time together with the employee code.
    ''' </summary>
    Public Function RecuperaListaCambiRuoloDipendente(ByVal CodiceDipendente As String) As List(Of String)

        Dim ConnectionDB As New OdbcConnection(Login.DBAziendaString)

        Try
            ConnectionDB.Open()

            Dim Lista As List(Of String) = RecuperaListaCambiRuoloDipendente(ConnectionDB, CodiceDipendente)
            If Lista Is Nothing Then Throw New Exception("er_RecuperaListaCambiRuoloDipendente_" & CodiceDipendente)

            ConnectionDB.Close()
            Return Lista

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        Finally
            If ConnectionDB.State <> 0 Then ConnectionDB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Runs the chain walk on the caller's connection with no transaction.
    ''' </summary>
    Public Function RecuperaListaCambiRuoloDipendente(ByRef DBData As OdbcConnection, ByVal CodiceDipendente As String) As List(Of String)

        Try

            Return RecuperaListaCambiRuoloDipendente(DBData, Nothing, CodiceDipendente)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Follows the ELEMENTOORIGINE links backwards from an employee code. The result lists the
    ''' starting code first, then each origin in turn. For example, if A has origin B, B has origin
    ''' C, and C has an empty origin, the result is {A, B, C}.
    ''' </summary>
    Public Function RecuperaListaCambiRuoloDipendente(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceDipendente As String) As List(Of String)

        Try

            ' The starting code is seeded into the list, so a chain that points back to it is
            ' caught by the Contains check.
            Dim Lista As New List(Of String) From {CodiceDipendente}
            Dim Codice As String = CodiceDipendente

            Do
                Codice = RecuperaElementoOrigineDaCodiceDipendente(DBData, DBDataTran, Codice)
                ' Nothing signals a failed lookup, which aborts the whole walk. A missing or empty
                ' origin arrives as an empty string instead and ends the loop normally.
                If Codice Is Nothing Then Throw New Exception("er_RecuperaElementoOrigineDaCodiceDipendente_" & Codice)

                ' Cycle guard. If C's origin were A in the example, the walk stops with {A, B, C}
                ' instead of looping forever.
                If Lista.Contains(Codice) Then Exit Do

                ' Only non-empty origins are added. The empty string that ends the chain never
                ' appears in the result.
                If Codice.IsNotEmpty Then Lista.Add(Codice)
            Loop While Codice.IsNotEmpty

            Return Lista

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads one employee's ELEMENTOORIGINE with a scalar query. When no row matches, ExecuteScalar
    ''' gives Nothing, and concatenating "" turns it into an empty string, so "no such employee"
    ''' ends the chain just like "no origin".
    ''' </summary>
    Private Function RecuperaElementoOrigineDaCodiceDipendente(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceDipendente As String) As String

        Try

            ' CodiceDipendente.Trim throws on a Nothing code. That exception is caught below, and
            ' the method returns Nothing.
            Dim S As String = "SELECT ELEMENTOORIGINE FROM an_hr_dipendenti WHERE " & Utility.SQL_DittaStato(True, False, "DITTA", "") & " AND CODICE = '" & Utility.ValidateSQL(CodiceDipendente.Trim) & "'"

            Dim Cmd As New OdbcCommand(S, DBData, DBDataTran)

            Return CStr(Cmd.ExecuteScalar & "")

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

#End Region

#Region "Aggiungi"

    ''' <summary>
    ''' Inserts a new employee inside its own transaction. The full overload's False is turned into
    ''' an exception, so the insert is either committed whole or rolled back.
    ''' </summary>
    Public Function InserisciDatiHR(ByVal CodiceElemento As String, ByVal Tipo As String, ByVal Nome As String, ByVal Cognome As String, ByVal Sesso As String, ByVal Cittadinanza As String, _
                                    ByVal DataNascita As Integer, ByVal LocNascita As String, ByVal ProvNascita As String, NazioneNascita As String, _
                                    ByVal LocalitaRes As String, ByVal ViaRes As String, ByVal CivicoRes As String, ByVal CapRes As String, ByVal ProvinciaRes As String, NazioneRes As String, _
                                    ByVal Telefono As String, ByVal Cellulare As String, ByVal Mail As String, ByVal DataInserimentoAzienda As Integer, ByVal ElementoOrigine As String, ByVal RuoloAziendale As String, _
                                    ByVal AreaStudiUni As String, ByVal IndirizzoStudiSuperiori As String, ByVal DataFineRapporto As Integer, _
                                    ByVal Universita As String, ByVal ProvenienzaCandidato As String, _
                                    ByVal CodiceFiscale As String, ByVal Matricola As String, ByVal PosInail As String, ByVal RepartoProd As String, ByVal Responsabile As String, _
                                    ByVal ApprovaPermessi As PermessoApprovazione, ByVal ApprovaStraordinari As PermessoApprovazione, _
                                    ByVal SquadraCosti As String, ByVal TelefonoAziendale As String, ByVal EmailAziendale As String, ByVal CostoOrario As Decimal, _
                                    ByVal Qualifica As String, ByVal Livello As String, ByVal ContrattoApplicato As String, ByVal TipoContratto As FunzioniHR.TipoContratto, ByVal TipoOrarioContratto As FunzioniHR.TipoOrarioContratto, ByVal PercPartTime As Integer, ByVal RAL As Decimal, ByVal Benefit As String, _
                                    ByVal RepartiAbilitati As String, ByVal Sede As String, ByVal ImpiantoDefault As String, ByVal LivelloCoinvolgimentoRich As Integer, ByVal DipendentiCoinvoltiRich As String) As Boolean

        Dim ConnectionDB As New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing

        Try
            ConnectionDB.ConnectionString = Login.DBAziendaString
            ConnectionDB.Open()

            ' The transaction spans both the employee row and the CV row written by the inner
            ' overload.
            Tran = ConnectionDB.BeginTransaction
            If InserisciDatiHR(ConnectionDB, Tran, CodiceElemento, Tipo, Nome, Cognome, Sesso, Cittadinanza, DataNascita, LocNascita, ProvNascita, NazioneNascita, LocalitaRes, _
                               ViaRes, CivicoRes, CapRes, ProvinciaRes, NazioneRes, _
                               Telefono, Cellulare, Mail, DataInserimentoAzienda, ElementoOrigine, RuoloAziendale, AreaStudiUni, IndirizzoStudiSuperiori, DataFineRapporto, Universita, ProvenienzaCandidato, _
                               CodiceFiscale, Matricola, PosInail, RepartoProd, Responsabile, ApprovaPermessi, ApprovaStraordinari, SquadraCosti, TelefonoAziendale, EmailAziendale, CostoOrario, _
                               Qualifica, Livello, ContrattoApplicato, TipoContratto, TipoOrarioContratto, PercPartTime, RAL, Benefit, RepartiAbilitati, Sede, ImpiantoDefault, LivelloCoinvolgimentoRich, DipendentiCoinvoltiRich) = False Then Throw New Exception("er_InserisciDatiHR")

            Tran.Commit()
            ConnectionDB.Close()
            Return True

        Catch ex As Exception

            ' Tran is only non-Nothing once BeginTransaction has succeeded, so rollback is
            ' attempted only on a live transaction.
            If Tran IsNot Nothing Then Tran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If ConnectionDB.State <> 0 Then ConnectionDB.Close()
        End Try


    End Function

    ''' <summary>
    ''' Builds one positional INSERT, so the column list and the VALUES sequence must keep the same
    ''' count and order. A new column needs its value added at exactly the matching position, or
    ''' values shift into the wrong columns.
    ''' </summary>
    Public Function InserisciDatiHR(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String, ByVal Tipo As String, ByVal Nome As String, ByVal Cognome As String, ByVal Sesso As String, ByVal Cittadinanza As String, _
                                    ByVal DataNascita As Integer, ByVal LocNascita As String, ByVal ProvNascita As String, NazioneNascita As String, _
                                    ByVal LocalitaRes As String, ByVal ViaRes As String, ByVal CivicoRes As String, ByVal CapRes As String, ByVal ProvinciaRes As String, NazioneRes As String, _
                                    ByVal Telefono As String, ByVal Cellulare As String, ByVal Mail As String, ByVal DataInserimentoAzienda As Integer, ByVal ElementoOrigine As String, ByVal RuoloAziendale As String, _
                                    ByVal AreaStudiUni As String, ByVal IndirizzoStudiSup As String, ByVal DataFineRapporto As Integer, _
                                    ByVal Universita As String, ByVal ProvenienzaCandidato As String, _
                                    ByVal CodiceFiscale As String, ByVal Matricola As String, ByVal PosInail As String, ByVal RepartoProd As String, ByVal Responsabile As String, _
                                    ByVal ApprovaPermessi As PermessoApprovazione, ByVal ApprovaStraordinari As PermessoApprovazione, _
                                    ByVal SquadraCosti As String, ByVal TelefonoAziendale As String, ByVal EmailAziendale As String, ByVal CostoOrario As Decimal, _
                                    ByVal Qualifica As String, ByVal Livello As String, ByVal ContrattoApplicato As String, ByVal TipoContratto As FunzioniHR.TipoContratto, ByVal TipoOrarioContratto As FunzioniHR.TipoOrarioContratto, ByVal PercPartTime As Integer, ByVal RAL As Decimal, ByVal Benefit As String, _
                                    ByVal RepartiAbilitati As String, ByVal Sede As String, ByVal ImpiantoDefault As String, ByVal LivelloCoinvolgimentoRich As Integer, ByVal DipendentiCoinvoltiRich As String) As Boolean

        Try

            Dim S As String

            S = "INSERT INTO an_hr_dipendenti (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,TIPO,NOME,COGNOME,SESSO,CITTADINANZA,DATANASCITA,LOCNASCITA,PROVNASCITA,NAZNASCITA,LOCALITARES,VIARES,CIVICORES,CAPRES,PROVINCIARES,NAZIONERES,TELEFONO,CELLULARE,MAIL,"
            S = S & "STUDIUNI,DATALAUREA,VOTOLAUREA,STUDISUP,DATASTUDISUP,VOTOSTUDISUP,VALAREALINGUAGGIO,VALAREACOMUNICAZIONE,VALAREAEMOTIVA,VALAREAREALIZZATIVA,VALAREAELEMESTERNI,VALCOMPETPERS,VALCOM,OPINIONI,ESITO,DATACREAZIONE,USERCREAZIONE,ELEMENTOORIGINE,DATAINSAZIENDA,RUOLOAZ,AREASTUDIUNI,"
            S = S & "INDIRIZZOSTUDISUP,DATAFINERAPPORTO,UNIVERSITA,PROVENIENZACANDIDATO,DATAALERT,MESSAGGIOALERT,CODICEFISCALE,MATRICOLA,POSINAIL,REPARTOPROD,RESPONSABILE,APPROVAZIONEPERMESSI,APPROVAZIONESTRAORDINARI,CONTONOTASPESA,CONTOCARTACREDITO,CONTOCASSA,CENTRODICOSTO,VOCEDICOSTO,SQUADRACOSTI,"
            S = S & "TELEFONOAZIENDALE,MAILAZIENDALE,COSTOORARIO,QUALIFICA,LIVELLO,CONTRATTOAPPLICATO,TIPOCONTRATTO,TIPOORARIOCONTRATTO,PERCPARTTIME,RAL,BENEFIT,REPARTIABILITATI,SEDE,IMPIANTODEFAULT,LVLCOINVOLGIRICH,DIPCOINVOLTIRICH)"

            ' These values fill the bookkeeping columns INUSE to STATO. INUSE is 0 and USERINUSE
            ' and PRGINUSE are empty, so the row starts unlocked. PWDATA comes from the database
            ' clock, PWUTENTE and PWPROGRAMMA come from the session, DITTA is the current company,
            ' and STATO is empty.
            S = S & "VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"

            ' CODICE and TIPO come from CodiceElemento and Tipo. CodiceElemento is also the key
            ' later passed to InserisciDatiCV.
            S = S & "'" & Utility.ValidateString(CodiceElemento, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(Tipo, TelnoVan.TelnoVan.MatchType.Equals) & "',"

            S = S & "'" & Utility.ValidateString(Nome, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(Cognome, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(Sesso, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(Cittadinanza, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            ' Dates such as DATANASCITA are integers and go into the SQL unquoted.
            S = S & DataNascita & ","

            S = S & "'" & Utility.ValidateString(LocNascita, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(ProvNascita, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(NazioneNascita, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(LocalitaRes, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(ViaRes, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(CivicoRes, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(CapRes, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(ProvinciaRes, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(NazioneRes, TelnoVan.TelnoVan.MatchType.Equals) & "',"

            S = S & "'" & Utility.ValidateString(Telefono, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(Cellulare, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(Mail, TelnoVan.TelnoVan.MatchType.Equals) & "',"

            'aggiunti campi vuoti per allinearsi alla lunghezza effettiva del record.
            S = S & "'',"
            ' This value and the placeholders that follow fill STUDIUNI to VALCOM in order.
            ' DATALAUREA is 0, VOTOLAUREA and STUDISUP are '', DATASTUDISUP is 0, VOTOSTUDISUP is
            ' '', and the seven evaluation columns from VALAREALINGUAGGIO to VALCOM are 0.
            S = S & "0,"
            S = S & "'',"
            S = S & "'',"
            S = S & "0,"
            S = S & "'',"
            S = S & "0,"
            S = S & "0,"
            S = S & "0,"
            S = S & "0,"
            S = S & "0,"
            S = S & "0,"
            S = S & "0,"
            ' These placeholders fill OPINIONI and ESITO.
            S = S & "'',0,"

            ' DATACREAZIONE is an eight-digit yyyyMMdd number taken from the application machine's
            ' clock, unlike PWDATA, which uses the database's CURRENT_TIMESTAMP. USERCREAZIONE
            ' follows.
            S = S & Date.Now.ToString("yyyyMMdd") & ","
            S = S & "'" & Login.Utente & "',"
            ' ELEMENTOORIGINE is the link that RecuperaListaCambiRuoloDipendente walks to rebuild
            ' an employee's role-change chain.
            S = S & "'" & Utility.ValidateString(ElementoOrigine, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & DataInserimentoAzienda & ","
            S = S & "'" & Utility.ValidateString(RuoloAziendale, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(AreaStudiUni, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(IndirizzoStudiSup, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & DataFineRapporto & ","

            S = S & "'" & Utility.ValidateString(Universita, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(ProvenienzaCandidato, TelnoVan.TelnoVan.MatchType.Equals) & "',"

            ' DATAALERT starts at 0 and MESSAGGIOALERT starts empty.
            S = S & "0,"
            S = S & "'',"

            ' From here on many text fields are trimmed, and concatenating "" turns Nothing into
            ' an empty string, so the Trim call cannot fail.
            S = S & "'" & Utility.ValidateString((CodiceFiscale & "").Trim, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString((Matricola & "").Trim, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString((PosInail & "").Trim, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString((RepartoProd & "").Trim, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString((Responsabile & "").Trim, TelnoVan.TelnoVan.MatchType.Equals) & "',"

            ' The approval enums are stored as their integer values, so the meaning of existing
            ' rows depends on those numeric values staying the same.
            S = S & CInt(ApprovaPermessi) & ","
            S = S & CInt(ApprovaStraordinari) & ","

            ' CONTONOTASPESA, CONTOCARTACREDITO, CONTOCASSA, CENTRODICOSTO and VOCEDICOSTO start
            ' empty.
            S = S & "'',"
            S = S & "'',"
            S = S & "'',"
            S = S & "'',"
            S = S & "'',"

            S = S & "'" & Utility.ValidateString(SquadraCosti, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(TelefonoAziendale, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString(EmailAziendale, TelnoVan.TelnoVan.MatchType.Equals) & "',"

            ' The value is rounded to 6 decimals with midpoints away from zero, then any culture
            ' decimal comma becomes a dot so SQL reads a numeric literal. For example, 12.3456785
            ' becomes 12.345679, which prints as "12,345679" under a comma culture and is written
            ' as 12.345679.
            S = S & Math.Round(CostoOrario, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","

            S = S & "'" & Utility.ValidateString((Qualifica & "").Trim, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString((Livello & "").Trim, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString((ContrattoApplicato & "").Trim, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            ' TIPOCONTRATTO and TIPOORARIOCONTRATTO store the enum integers, like the approval
            ' fields.
            S = S & CInt(TipoContratto) & ","
            S = S & CInt(TipoOrarioContratto) & ","
            S = S & PercPartTime & ","
            ' RAL uses the same rounding and decimal-point handling as COSTOORARIO.
            S = S & Math.Round(RAL, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            S = S & "'" & Utility.ValidateString((Benefit & "").Trim, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString((RepartiAbilitati & "").Trim, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString((Sede & "").Trim, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & "'" & Utility.ValidateString((ImpiantoDefault & "").Trim, TelnoVan.TelnoVan.MatchType.Equals) & "',"
            S = S & LivelloCoinvolgimentoRich & ","
            ' This is the last value, so it has no trailing comma. The parenthesis closing VALUES
            ' follows.
            S = S & "'" & Utility.ValidateString((DipendentiCoinvoltiRich & "").Trim, TelnoVan.TelnoVan.MatchType.Equals) & "'"

            S = S & ")"

            Dim Cmd As New OdbcCommand(S, DBdata, DBdataTran)

            ' Zero affected rows counts as failure, so nothing is committed when the insert
            ' silently does nothing.
            If Cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciDatiHR")

            ' Every new employee also gets a companion CV record with the same code and type and
            ' empty defaults. It uses the same connection and transaction, so a CV failure lets
            ' the wrapper roll back the employee row too.
            If InserisciDatiCV(DBdata, DBdataTran, CodiceElemento, Tipo, "", False, "", "", "", "", "", "", "", "", "", 0, 0) = False Then Throw New Exception("er_InserisciCV_Elemento_" & CodiceElemento)

            Return True

        Catch ex As Exception

            ' The error is logged and reported as False. The transaction is left for the caller to
            ' roll back.
            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

#End Region

#Region "Modifica"

    ''' <summary>
    ''' Updates an employee's master data inside its own transaction, using the same
    ''' commit-or-rollback pattern as the insert wrapper. Tipo, ElementoOrigine, AreaStudiUni,
    ''' IndirizzoStudiSup and Universita are not among its parameters, so they are not passed on
    ''' through this entry point.
    ''' </summary>
    Public Function ModificaDatiAnagrafici(ByVal CodiceElemento As String, ByVal Nome As String, ByVal Cognome As String, ByVal Sesso As String, ByVal Cittadinanza As String, ByVal DataNascita As Integer, ByVal LocNascita As String, ByVal ProvNascita As String, NazioneNascita As String, ByVal LocalitaRes As String, ByVal ViaRes As String, ByVal CivicoRes As String, ByVal CapRes As String, ByVal ProvinciaRes As String, NazioneRes As String, _
                                           ByVal Telefono As String, ByVal Cellulare As String, ByVal Mail As String, ByVal DataInsAzienda As Integer, ByVal RuoloAziendale As String, ByVal DataFineRapporto As Integer, ByVal ProvenienzaCandidato As String, _
                                           ByVal CodiceFiscale As String, ByVal Matricola As String, ByVal PosInail As String, ByVal RepartoProd As String, ByVal Responsabile As String, _
                                           ByVal ApprovaPermessi As PermessoApprovazione, ByVal ApprovaStraordinari As PermessoApprovazione, _
                                           ByVal SquadraCosti As String, ByVal TelefonoAziendale As String, ByVal MailAziendale As String, _
                                           ByVal CostoOrario As Decimal, ByVal Qualifica As String, ByVal Livello As String, _
                                           ByVal ContrattoApplicato As String, ByVal TipoContratto As FunzioniHR.TipoContratto, ByVal TipoOrarioContratto As FunzioniHR.TipoOrarioContratto, ByVal PercPartTime As Integer, _
                                           ByVal RAL As Decimal, ByVal Benefit As String, ByVal RepartiAbilitati As String, ByVal Sede As String, ByVal ImpiantoDefault As String, ByVal LivelloCoinvolgimentoRich As Integer, ByVal DipendentiCoinvoltiRich As String) As Boolean

        Dim ConnectionDB As New OdbcConnection
        Dim Tran As OdbcTransaction = Nothing

        Try
            ConnectionDB.ConnectionString = Login.DBAziendaString
            ConnectionDB.Open()

            Tran = ConnectionDB.BeginTransaction
            If ModificaDatiAnagrafici(ConnectionDB, Tran, CodiceElemento, Nome, Cognome, Sesso, Cittadinanza, DataNascita, LocNascita, ProvNascita, NazioneNascita, LocalitaRes, _
                                      ViaRes, CivicoRes, CapRes, ProvinciaRes, NazioneRes, _
                                      Telefono, Cellulare, Mail, DataInsAzienda, RuoloAziendale, DataFineRapporto, ProvenienzaCandidato, _
                                      CodiceFiscale, Matricola, PosInail, RepartoProd, Responsabile, _
                                      ApprovaPermessi, ApprovaStraordinari, SquadraCosti, TelefonoAziendale, MailAziendale, CostoOrario, Qualifica, Livello, _
                                      ContrattoApplicato, TipoContratto, TipoOrarioContratto, PercPartTime, _
                                      RAL, Benefit, RepartiAbilitati, Sede, ImpiantoDefault, LivelloCoinvolgimentoRich, DipendentiCoinvoltiRich) = False Then Throw New Exception("er_ModificaDatiHR")

            Tran.Commit()
            ConnectionDB.Close()
            Return True

        Catch ex As Exception

            ' As with the insert, rollback runs only when the transaction was actually begun.
            If Tran IsNot Nothing Then Tran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If ConnectionDB.State <> 0 Then ConnectionDB.Close()
        End Try


    End Function

#End Region

#End Region

End Class
End Namespace
