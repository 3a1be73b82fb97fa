Option Strict Off
Option Explicit On

Imports System.Data.Odbc

Partial Public Class FunzioniAnagrafiche

    ''' <summary> Controlla la presenza di altre fasi di stampaggio attive oltre a quella indicata </summary>
    ''' <param name="DBdata">         La connection string dell'azienda</param>
    ''' <param name="DBdataTran">     La transazione aperta in precedenza</param>
    ''' <param name="CodiceFase">     Nome fase da escludere dal controllo</param>
    ''' <returns>                     "0" = presente, "1" = non presente, "2" = errore</returns>
    Public Function ControllaPresenzaFasiStampaggio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                    ByVal CodiceFase As String) As String
        Try
            Dim Sql As String = ""
            ' Rows with a null or empty DITTA are counted together with the logged company's rows.
            ' Only rows with a null or empty STATO count, so cancelled phases are ignored.
            Sql = "SELECT COUNT(*) FROM an_prz_fasi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Me.Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            Sql &= " AND STAMPAGGIO=1"
            ' When CodiceFase is null or blank, no phase is excluded and the count covers every
            ' active stamping phase.
            If If(CodiceFase, "").Trim <> "" Then Sql &= " AND CODICE<>'" & Me.Utility.ValidateString(CodiceFase, TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "'"
            Dim cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' ExecuteScalar returns an Object, and under Option Strict Off it is compared with 0
            ' late-bound. The Integer results are converted to the String return type, so callers
            ' receive "0" when at least one other active stamping phase exists, "1" when there is
            ' none, and "2" on error. Note that "0" means found.
            If cmd.ExecuteScalar > 0 Then Return 0
            Return 1
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return 2
        End Try
    End Function

    ''' <summary> Inserisce le caratteristiche dell'impianto di produzione </summary>
    ''' <param name="Codice">                     Il codice dell'impianto</param>
    ''' <param name="Descrizione">                La descrizione dell'impianto</param>
    ''' <param name="TipoOperazione">             Il tipo di operazione dell'impianto</param>
    ''' <param name="Impianto">                   Il codice dell'impianto meccanico</param>
    ''' <param name="CodiceAttrezzo">             Il codice attrezzo</param>
    ''' <param name="SingolaPassata">             True = la fase in oggetto può essere eseguita isolatamente rispetto alle altre;False = richiede la successiva esecuzione delle altre fasi produttive</param>
    ''' <param name="VoceDiCosto">                La voce di costo associata all'impianto (di norma 100=Produzione)</param>
    ''' <param name="ChiusuraProduzione">         True = può effettuare lo scarico a prodotti finiti;False = non può effettuare lo scarico a prodotti finiti</param>
    ''' <param name="MagazzinoPrelievo">          Il codice del magazzino di prelievo associato all'impianto</param>
    ''' <param name="MagazzinoVersamento">        Il codice del magazzino di versamento associato all'impianto</param>
    ''' <param name="SoggettaRilevazione">        Se True, indica che il gestisce la fase in rilevazione</param>
    ''' <param name="SoggettaCoQu">               Se True, indica che il gestisce la fase in rilevazione per conto di terzi</param>
    ''' <param name="AutoProgramma">              Se True, indica che il gestisce la fase in rilevazione automaticamente</param>
    ''' <param name="NomePrgPrz">                 Nome del programma caricato localmente dalla rilevazione di produzione</param>
    ''' <param name="NoMovMaga">                  Se True indica che non verrano creati i movimenti di magazzino per questa fase </param>
    ''' <param name="QtaRilevazioneDefault">      Quantità di rilevazione magazzino di default </param>
    ''' <param name="TipoVersamento">             Tipo di calcolo quantità in rilevazione</param>
    ''' <param name="isStoccaggio">               Indica se il fase gestisce automaticamente lo spostamento su ubicazione di stoccaggio predefinita </param>
    ''' <param name="StoccaggioDefault">          Indica se la fase è quella predefinita per lo stoccaggio </param>
    ''' <param name="isStampaggio">               Indica se la fase corrente viene utilizzata per il calcolo dei pezzi stampati su macchina </param>
    ''' <param name="AggiornaStoccaggioDef">      True = Aggiorna con stoccaggio false la fase predefinita di stoccaggio (solo se <paramref name="StoccaggioDefault"/>) è true </param>
    ''' <param name="AggiornaStampaggioDef">      True = Aggiorna con stammpaggio false la fase corrente predefinita di computo (solo se <paramref name="isStampaggio"/>) è true</param>
    ''' <returns>                                 True = OK, False = errore</returns>
    Public Function InserisciAnagraficaFasediProduzione(ByVal Codice As String, ByVal Descrizione As String,
                                                        ByVal TipoOperazione As TipoImpiantoProduzione, ByVal Impianto As String,
                                                        ByVal CodiceAttrezzo As String, ByVal SingolaPassata As Boolean,
                                                        ByVal VoceDiCosto As String, ByVal ChiusuraProduzione As Boolean,
                                                        ByVal MagazzinoPrelievo As String, ByVal MagazzinoVersamento As String,
                                                        ByVal SoggettaRilevazione As Boolean, ByVal SoggettaCoQu As Boolean,
                                                        ByVal AutoProgramma As Boolean, ByVal NomePrgPrz As String,
                                                        ByVal NoMovMaga As Boolean, ByVal QtaRilevazioneDefault As Decimal, ByVal TipoVersamento As TipoVersamento,
                                                        ByVal isStoccaggio As Boolean, ByVal StoccaggioDefault As Boolean,
                                                        ByVal isStampaggio As Boolean,
                                                        ByVal AggiornaStoccaggioDef As Boolean, ByVal AggiornaStampaggioDef As Boolean) As Boolean
        ' This opens a dedicated connection and transaction around the nested overload, so the
        ' insert and the optional default-flag updates commit or roll back together.
        Dim DBdata As New OdbcConnection
        Dim DBTransaction As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            'Apro la transazione
            DBTransaction = DBdata.BeginTransaction
            ' A False from the nested call is turned into an exception so the rollback path below
            ' runs.
            If Not Me.InserisciAnagraficaFasediProduzione(DBdata, DBTransaction, Codice, Descrizione, TipoOperazione, Impianto, CodiceAttrezzo, SingolaPassata,
                                                      VoceDiCosto, ChiusuraProduzione, MagazzinoPrelievo, MagazzinoVersamento, SoggettaRilevazione, SoggettaCoQu, AutoProgramma,
                                                      NomePrgPrz, NoMovMaga, QtaRilevazioneDefault, TipoVersamento, isStoccaggio, StoccaggioDefault, isStampaggio,
                                                      AggiornaStoccaggioDef, AggiornaStampaggioDef) Then Throw New Exception("er_InserisciAnagraficaFasediProduzione")
            ' The commit is reached only after every statement in the nested call has succeeded.
            DBTransaction.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' DBTransaction is Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not DBTransaction Is Nothing Then DBTransaction.Rollback()
            Return False
        Finally
            ' On success the connection is already closed. This only closes a connection that an
            ' exception left open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary> Inserisce le caratteristiche dell'impianto di produzione </summary>
    ''' <param name="Codice">                     Il codice dell'impianto</param>
    ''' <param name="Descrizione">                La descrizione dell'impianto</param>
    ''' <param name="TipoOperazione">             Il tipo di operazione dell'impianto</param>
    ''' <param name="Impianto">                   Il codice dell'impianto meccanico</param>
    ''' <param name="CodiceAttrezzo">             Il codice attrezzo</param>
    ''' <param name="SingolaPassata">             True = la fase in oggetto può essere eseguita isolatamente rispetto alle altre;False = richiede la successiva esecuzione delle altre fasi produttive</param>
    ''' <param name="VoceDiCosto">                La voce di costo associata all'impianto (di norma 100=Produzione)</param>
    ''' <param name="ChiusuraProduzione">         True = può effettuare lo scarico a prodotti finiti;False = non può effettuare lo scarico a prodotti finiti</param>
    ''' <param name="MagazzinoPrelievo">          Il codice del magazzino di prelievo associato all'impianto</param>
    ''' <param name="MagazzinoVersamento">        Il codice del magazzino di versamento associato all'impianto</param>
    ''' <param name="SoggettaRilevazione">        Se True, indica che il gestisce la fase in rilevazione</param>
    ''' <param name="SoggettaCoQu">               Se True, indica che il gestisce la fase in rilevazione per conto di terzi</param>
    ''' <param name="AutoProgramma">              Se True, indica che il gestisce la fase in rilevazione automaticamente</param>
    ''' <param name="NomePrgPrz">                 Nome del programma caricato localmente dalla rilevazione di produzione</param>
    ''' <param name="NoMovMaga">                  Se True indica che non verrano creati i movimenti di magazzino per questa fase </param>
    ''' <param name="QtaRilevazioneDefault">      Quantità di rilevazione magazzino di default </param>
    ''' <param name="TipoVersamento">             Tipo di calcolo quantità in rilevazione</param>
    ''' <param name="isStoccaggio">               Indica se il fase gestisce automaticamente lo spostamento su ubicazione di stoccaggio predefinita </param>
    ''' <param name="StoccaggioDefault">          Indica se la fase è quella predefinita per lo stoccaggio </param>
    ''' <param name="isStampaggio">               Indica se la fase corrente viene utilizzata per il calcolo dei pezzi stampati su macchina </param>
    ''' <param name="AggiornaStoccaggioDef">      True = Aggiorna con stoccaggio false la fase predefinita di stoccaggio (solo se <paramref name="StoccaggioDefault"/>) è true </param>
    ''' <param name="AggiornaStampaggioDef">      True = Aggiorna con stammpaggio false la fase corrente predefinita di computo (solo se <paramref name="isStampaggio"/>) è true</param>
    ''' <returns>                                 True = OK, False = errore</returns>
    Public Function InserisciAnagraficaFasediProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                        ByVal Codice As String, ByVal Descrizione As String, ByVal TipoOperazione As TipoImpiantoProduzione, ByVal Impianto As String,
                                                        ByVal CodiceAttrezzo As String, ByVal SingolaPassata As Boolean,
                                                        ByVal VoceDiCosto As String, ByVal ChiusuraProduzione As Boolean,
                                                        ByVal MagazzinoPrelievo As String, ByVal MagazzinoVersamento As String,
                                                        ByVal SoggettaRilevazione As Boolean, ByVal SoggettaCoQu As Boolean,
                                                        ByVal AutoProgramma As Boolean, ByVal NomePrgPrz As String,
                                                        ByVal NoMovMaga As Boolean, ByVal QtaRilevazioneDefault As Decimal, ByVal TipoVersamento As TipoVersamento,
                                                        ByVal isStoccaggio As Boolean, ByVal StoccaggioDefault As Boolean,
                                                        ByVal isStampaggio As Boolean,
                                                        ByVal AggiornaStoccaggioDef As Boolean, ByVal AggiornaStampaggioDef As Boolean) As Boolean
        ' This works inside the caller's connection and transaction and never commits or rolls
        ' back. When it returns False the caller must roll back, because the insert may already
        ' have run before a later step failed.
        Try
            Dim Sql As String = ""
            Sql = "INSERT INTO an_prz_fasi (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,"
            Sql &= "TIPOOPERAZIONE,IMPIANTO,CODICEATTREZZO,SINGOLAPASSATA,VOCEDICOSTO,CHIUSURAPRODUZIONE,MAGAZZINOPRELIEVO,MAGAZZINOVERSAMENTO,SOGGETTARILEVAZIONE,SOGGETTACOQU,AUTOPROGRAMMA,"
            Sql &= "NOMEPRGPRZ,NOMOVMAGA,QTARILEVAZIONEDEFAULT,TIPOVERSAMENTO,STOCCAGGIO,STOCCAGGIODEF,STAMPAGGIO)"
            Sql &= " VALUES(0,'','',"
            Sql &= "CURRENT_TIMESTAMP,'" & Me.Login.Utente & "','" & Me.Login.ApplicazioneDelTab & "',"
            Sql &= "'" & Me.Utility.ValidateString(Me.Login.Azienda, TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "','',"
            Sql &= "'" & Me.Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            Sql &= "'" & Me.Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            ' There is no Case Else. Any other TipoOperazione value appends nothing, so the VALUES
            ' list is one value shorter than the column list and the INSERT fails.
            Select Case TipoOperazione
                Case TipoImpiantoProduzione.Interno
                    Sql &= "'I',"
                Case TipoImpiantoProduzione.Esterno
                    Sql &= "'E',"
            End Select
            ' Null strings are replaced with an empty string before quoting, so these columns
            ' receive '' rather than breaking the statement.
            Sql &= "'" & Me.Utility.ValidateString(If(Impianto, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            Sql &= "'" & Me.Utility.ValidateString(If(CodiceAttrezzo, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            ' SINGOLAPASSATA, CHIUSURAPRODUZIONE and SOGGETTARILEVAZIONE are written as the quoted
            ' text 'true' or 'false'. The other flags go unquoted through Convert_BooleanToInt.
            ' Keep each column's format when adding or changing flags.
            Sql &= "'" & SingolaPassata.ToString.ToLower & "',"
            Sql &= "'" & Me.Utility.ValidateString(If(VoceDiCosto, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            Sql &= "'" & ChiusuraProduzione.ToString.ToLower & "',"
            Sql &= "'" & Me.Utility.ValidateString(If(MagazzinoPrelievo, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            Sql &= "'" & Me.Utility.ValidateString(If(MagazzinoVersamento, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            Sql &= "'" & SoggettaRilevazione.ToString.ToLower & "',"
            Sql &= Me.Utility.Convert_BooleanToInt(SoggettaCoQu) & ","
            Sql &= Me.Utility.Convert_BooleanToInt(AutoProgramma) & ","
            Sql &= "'" & Me.Utility.ValidateString(If(NomePrgPrz, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            Sql &= Me.Utility.Convert_BooleanToInt(NoMovMaga) & ","
            ' The value is rounded to six decimals with halves away from zero, then formatted with
            ' the current culture. Replace turns a comma decimal separator into the dot the SQL
            ' literal needs. Example: 2.5000005 becomes 2.500001, which prints as "2,500001" under
            ' an Italian culture and is sent as 2.500001.
            Sql &= Math.Round(QtaRilevazioneDefault, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            ' The enum is stored as its underlying integer, so renumbering TipoVersamento members
            ' changes the meaning of rows already saved.
            Sql &= CInt(TipoVersamento) & ","
            Sql &= Me.Utility.Convert_BooleanToInt(isStoccaggio) & ","
            Sql &= Me.Utility.Convert_BooleanToInt(StoccaggioDefault) & ","
            Sql &= Me.Utility.Convert_BooleanToInt(isStampaggio)
            Sql &= ")"
            Dim cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' The insert must report exactly one row. Anything else raises an error before the
            ' default flags are touched.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAnagraficaFasediProduzione_Dati")
            ' This runs after the insert, so the new row already exists. CODICE<> keeps the flag
            ' on the row just written and clears it only on the previous default. If this is True
            ' while StoccaggioDefault is False, no row is left as default.
            If AggiornaStoccaggioDef Then
                Sql = "UPDATE an_prz_fasi"
                Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
                Sql &= " PWUTENTE='" & Me.Login.Utente & "',"
                Sql &= " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"
                Sql &= " STOCCAGGIODEF=0"
                Sql &= " WHERE STOCCAGGIODEF=1 AND CODICE<>'" & Me.Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "'"
                Sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
                ' This update must change exactly one row. If no other phase has STOCCAGGIODEF=1,
                ' ExecuteNonQuery returns 0; if two or more do, it returns more than 1. Either way
                ' the exception makes the method return False, and the wrapper rolls back the
                ' insert as well. The WHERE has no STATO condition, so the count covers every row
                ' of this company and the shared ones.
                If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaStoccaggioDef")
            End If
            ' This follows the same order and rule as the stocking update above. It is meaningful
            ' only when isStampaggio is True; otherwise no phase is left flagged for stamping.
            If AggiornaStampaggioDef Then
                Sql = "UPDATE an_prz_fasi"
                Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
                Sql &= " PWUTENTE='" & Me.Login.Utente & "',"
                Sql &= " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"
                Sql &= " STAMPAGGIO=0"
                Sql &= " WHERE STAMPAGGIO=1 AND CODICE<>'" & Me.Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "'"
                Sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
                ' Same rule for STAMPAGGIO: exactly one other row with STAMPAGGIO=1 must be
                ' cleared. Otherwise the method returns False and the new phase is rolled back
                ' with it.
                If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaStampaggioDef")
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary> Modifica le caratteristiche dell'impianto di produzione </summary>
    ''' <param name="Codice">                     Il codice dell'impianto</param>
    ''' <param name="Descrizione">                La descrizione dell'impianto</param>
    ''' <param name="TipoOperazione">             Il tipo di operazione dell'impianto</param>
    ''' <param name="Impianto">                   Il codice dell'impianto meccanico</param>
    ''' <param name="CodiceAttrezzo">             Il codice attrezzo</param>
    ''' <param name="SingolaPassata">             True = la fase in oggetto può essere eseguita isolatamente rispetto alle altre;False = richiede la successiva esecuzione delle altre fasi produttive</param>
    ''' <param name="VoceDiCosto">                La voce di costo associata all'impianto (di norma 100=Produzione)</param>
    ''' <param name="ChiusuraProduzione">         True = può effettuare lo scarico a prodotti finiti;False = non può effettuare lo scarico a prodotti finiti</param>
    ''' <param name="MagazzinoPrelievo">          Il codice del magazzino di prelievo associato all'impianto</param>
    ''' <param name="MagazzinoVersamento">        Il codice del magazzino di versamento associato all'impianto</param>
    ''' <param name="SoggettaRilevazione">        Se True, indica che il gestisce la fase in rilevazione</param>
    ''' <param name="SoggettaCoQu">               Se True, indica che il gestisce la fase in rilevazione per conto di terzi</param>
    ''' <param name="AutoProgramma">              Se True, indica che il gestisce la fase in rilevazione automaticamente</param>
    ''' <param name="NomePrgPrz">                 Nome del programma caricato localmente dalla rilevazione di produzione</param>
    ''' <param name="NoMovMaga">                  Se True indica che non verrano creati i movimenti di magazzino per questa fase </param>
    ''' <param name="QtaRilevazioneDefault">      Quantità di rilevazione magazzino di default </param>
    ''' <param name="TipoVersamento">             Tipo di calcolo quantità in rilevazione</param>
    ''' <param name="isStoccaggio">               Indica se il fase gestisce automaticamente lo spostamento su ubicazione di stoccaggio predefinita </param>
    ''' <param name="StoccaggioDefault">          Indica se la fase è quella predefinita per lo stoccaggio </param>
    ''' <param name="isStampaggio">               Indica se la fase corrente viene utilizzata per il calcolo dei pezzi stampati su macchina </param>
    ''' <param name="AggiornaStoccaggioDef">      True = Aggiorna con stoccaggio false la fase predefinita di stoccaggio (solo se <paramref name="StoccaggioDefault"/>) è true </param>
    ''' <param name="AggiornaStampaggioDef">      True = Aggiorna con stammpaggio false la fase corrente predefinita di computo (solo se <paramref name="isStampaggio"/>) è true</param>
    ''' <returns>                                 True = OK, False = errore</returns>
    Public Function ModificaAnagraficaFasediProduzione(ByVal Codice As String, ByVal Descrizione As String, ByVal TipoOperazione As TipoImpiantoProduzione, ByVal Impianto As String,
                                                       ByVal CodiceAttrezzo As String, ByVal SingolaPassata As Boolean,
                                                       ByVal VoceDiCosto As String, ByVal ChiusuraProduzione As Boolean,
                                                       ByVal MagazzinoPrelievo As String, ByVal MagazzinoVersamento As String,
                                                       ByVal SoggettaRilevazione As Boolean, ByVal SoggettaCoQu As Boolean,
                                                       ByVal AutoProgramma As Boolean, ByVal NomePrgPrz As String,
                                                       ByVal NoMovMaga As Boolean, ByVal QtaRilevazioneDefault As Decimal, ByVal TipoVersamento As TipoVersamento,
                                                       ByVal isStoccaggio As Boolean, ByVal StoccaggioDefault As Boolean,
                                                       ByVal isStampaggio As Boolean,
                                                       ByVal AggiornaStoccaggioDef As Boolean, ByVal AggiornaStampaggioDef As Boolean) As Boolean
        ' This has the same structure as the insert wrapper. The phase update and the optional
        ' default-flag updates commit or roll back as one unit.
        Dim DBdata As New OdbcConnection
        Dim DBTransaction As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            'Apro la transazione
            DBTransaction = DBdata.BeginTransaction
            If Not Me.ModificaAnagraficaFasediProduzione(DBdata, DBTransaction, Codice, Descrizione, TipoOperazione, Impianto, CodiceAttrezzo, SingolaPassata,
                                                      VoceDiCosto, ChiusuraProduzione, MagazzinoPrelievo, MagazzinoVersamento, SoggettaRilevazione, SoggettaCoQu, AutoProgramma,
                                                      NomePrgPrz, NoMovMaga, QtaRilevazioneDefault, TipoVersamento, isStoccaggio, StoccaggioDefault, isStampaggio,
                                                      AggiornaStoccaggioDef, AggiornaStampaggioDef) Then Throw New Exception("er_ModificaAnagraficaFasediProduzione")
            DBTransaction.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If Not DBTransaction Is Nothing Then DBTransaction.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary> Modifica le caratteristiche dell'impianto di produzione </summary>
    ''' <param name="Codice">                     Il codice dell'impianto</param>
    ''' <param name="Descrizione">                La descrizione dell'impianto</param>
    ''' <param name="TipoOperazione">             Il tipo di operazione dell'impianto</param>
    ''' <param name="Impianto">                   Il codice dell'impianto meccanico</param>
    ''' <param name="CodiceAttrezzo">             Il codice attrezzo</param>
    ''' <param name="SingolaPassata">             True = la fase in oggetto può essere eseguita isolatamente rispetto alle altre;False = richiede la successiva esecuzione delle altre fasi produttive</param>
    ''' <param name="VoceDiCosto">                La voce di costo associata all'impianto (di norma 100=Produzione)</param>
    ''' <param name="ChiusuraProduzione">         True = può effettuare lo scarico a prodotti finiti;False = non può effettuare lo scarico a prodotti finiti</param>
    ''' <param name="MagazzinoPrelievo">          Il codice del magazzino di prelievo associato all'impianto</param>
    ''' <param name="MagazzinoVersamento">        Il codice del magazzino di versamento associato all'impianto</param>
    ''' <param name="SoggettaRilevazione">        Se True, indica che il gestisce la fase in rilevazione</param>
    ''' <param name="SoggettaCoQu">               Se True, indica che il gestisce la fase in rilevazione per conto di terzi</param>
    ''' <param name="AutoProgramma">              Se True, indica che il gestisce la fase in rilevazione automaticamente</param>
    ''' <param name="NomePrgPrz">                 Nome del programma caricato localmente dalla rilevazione di produzione</param>
    ''' <param name="NoMovMaga">                  Se True indica che non verrano creati i movimenti di magazzino per questa fase </param>
    ''' <param name="QtaRilevazioneDefault">      Quantità di rilevazione magazzino di default </param>
    ''' <param name="TipoVersamento">             Tipo di calcolo quantità in rilevazione</param>
    ''' <param name="isStoccaggio">               Indica se il fase gestisce automaticamente lo spostamento su ubicazione di stoccaggio predefinita </param>
    ''' <param name="StoccaggioDefault">          Indica se la fase è quella predefinita per lo stoccaggio </param>
    ''' <param name="isStampaggio">               Indica se la fase corrente viene utilizzata per il calcolo dei pezzi stampati su macchina </param>
    ''' <param name="AggiornaStoccaggioDef">      True = Aggiorna con stoccaggio false la fase predefinita di stoccaggio (solo se <paramref name="StoccaggioDefault"/>) è true </param>
    ''' <param name="AggiornaStampaggioDef">      True = Aggiorna con stammpaggio false la fase corrente predefinita di computo (solo se <paramref name="isStampaggio"/>) è true</param>
    ''' <returns>                                 True = OK, False = errore</returns>
    Public Function ModificaAnagraficaFasediProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                       ByVal Codice As String, ByVal Descrizione As String, ByVal TipoOperazione As TipoImpiantoProduzione, ByVal Impianto As String,
                                                       ByVal CodiceAttrezzo As String, ByVal SingolaPassata As Boolean,
                                                       ByVal VoceDiCosto As String, ByVal ChiusuraProduzione As Boolean,
                                                       ByVal MagazzinoPrelievo As String, ByVal MagazzinoVersamento As String,
                                                       ByVal SoggettaRilevazione As Boolean, ByVal SoggettaCoQu As Boolean,
                                                       ByVal AutoProgramma As Boolean, ByVal NomePrgPrz As String,
                                                       ByVal NoMovMaga As Boolean, ByVal QtaRilevazioneDefault As Decimal, ByVal TipoVersamento As TipoVersamento,
                                                       ByVal isStoccaggio As Boolean, ByVal StoccaggioDefault As Boolean,
                                                       ByVal isStampaggio As Boolean,
                                                       ByVal AggiornaStoccaggioDef As Boolean, ByVal AggiornaStampaggioDef As Boolean) As Boolean
        ' This works on the caller's connection and transaction and never commits or rolls back.
        ' On False the caller must roll back, since the main update may already have been applied.
        Try
            Dim Sql As String
            Sql = "UPDATE an_prz_fasi"
            Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE='" & Me.Login.Utente & "',"
            Sql &= " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"
            Sql &= " DESCRIZIONE='" & Me.Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            ' Any other TipoOperazione value leaves TIPOOPERAZIONE out of the SET list, so the
            ' stored value stays as it was.
            Select Case TipoOperazione
                Case TipoImpiantoProduzione.Interno
                    Sql &= "TIPOOPERAZIONE='I',"
                Case TipoImpiantoProduzione.Esterno
                    Sql &= "TIPOOPERAZIONE='E',"
            End Select
            Sql &= " IMPIANTO='" & Me.Utility.ValidateString(If(Impianto, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            Sql &= " CODICEATTREZZO='" & Me.Utility.ValidateString(If(CodiceAttrezzo, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            ' These three flags keep the quoted lowercase text form used by the insert; the ones
            ' below use Convert_BooleanToInt.
            Sql &= " SINGOLAPASSATA='" & SingolaPassata.ToString.ToLower & "',"
            Sql &= " VOCEDICOSTO='" & Me.Utility.ValidateString(If(VoceDiCosto, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            Sql &= " CHIUSURAPRODUZIONE='" & ChiusuraProduzione.ToString.ToLower & "',"
            Sql &= " MAGAZZINOPRELIEVO='" & Me.Utility.ValidateString(If(MagazzinoPrelievo, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            Sql &= " MAGAZZINOVERSAMENTO='" & Me.Utility.ValidateString(If(MagazzinoVersamento, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            Sql &= " SOGGETTARILEVAZIONE='" & SoggettaRilevazione.ToString.ToLower & "',"
            Sql &= " SOGGETTACOQU=" & Me.Utility.Convert_BooleanToInt(SoggettaCoQu) & ","
            Sql &= " AUTOPROGRAMMA=" & Me.Utility.Convert_BooleanToInt(AutoProgramma) & ","
            Sql &= " NOMEPRGPRZ='" & Me.Utility.ValidateString(If(NomePrgPrz, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "',"
            Sql &= " NOMOVMAGA=" & Me.Utility.Convert_BooleanToInt(NoMovMaga) & ","
            ' Same conversion as the insert: round to six decimals away from zero, then swap a
            ' comma separator for a dot. For example, 0.1234565 is stored as 0.123457.
            Sql &= " QTARILEVAZIONEDEFAULT=" & Math.Round(QtaRilevazioneDefault, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Sql &= " TIPOVERSAMENTO=" & CInt(TipoVersamento) & ","
            Sql &= " STOCCAGGIO=" & Me.Utility.Convert_BooleanToInt(isStoccaggio) & ","
            Sql &= " STOCCAGGIODEF=" & Me.Utility.Convert_BooleanToInt(StoccaggioDefault) & ","
            Sql &= " STAMPAGGIO=" & Me.Utility.Convert_BooleanToInt(isStampaggio)
            ' The row is selected by CODICE alone, with no DITTA condition. A null code becomes ''
            ' before matching.
            Sql &= " WHERE CODICE='" & Me.Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "'"
            Dim cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Exactly one row must be updated. A code that does not exist, or one repeated across
            ' rows, makes the method return False.
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaImpiantoProduzione_Dati")
            ' The phase's own row is updated first, so CODICE<> leaves the flag just written and
            ' clears the other default. If StoccaggioDefault was passed False, no default remains.
            If AggiornaStoccaggioDef Then
                Sql = "UPDATE an_prz_fasi"
                Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
                Sql &= " PWUTENTE='" & Me.Login.Utente & "',"
                Sql &= " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"
                Sql &= " STOCCAGGIODEF=0"
                Sql &= " WHERE STOCCAGGIODEF=1 AND CODICE<>'" & Me.Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "'"
                Sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
                ' Exactly one other row with STOCCAGGIODEF=1 must be cleared. Zero or several
                ' matches make the method return False, and the wrapper also rolls back the edit
                ' made above.
                If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaStoccaggioDef")
            End If
            If AggiornaStampaggioDef Then
                Sql = "UPDATE an_prz_fasi"
                Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
                Sql &= " PWUTENTE='" & Me.Login.Utente & "',"
                Sql &= " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"
                Sql &= " STAMPAGGIO=0"
                Sql &= " WHERE STAMPAGGIO=1 AND CODICE<>'" & Me.Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "'"
                Sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
                ' Exactly one other row with STAMPAGGIO=1 must be cleared. Any other count returns
                ' False and the whole edit is rolled back by the wrapper.
                If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaStampaggioDef")
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary> Annulla la fase di Produzione rendendola non più utilizzabile </summary>
    ''' <param name="Codice">     Il codice del fase di Produzione </param>
    ''' <returns>               True = OK, False = errore</returns>
    Public Function AnnullaAnagraficaFasediProduzione(ByVal Codice As String) As Boolean
        ' A separate connection and transaction wrap the single status change, so a failure leaves
        ' STATO untouched.
        Dim DBdata As New OdbcConnection
        Dim DBTransaction As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            'Apro la transazione
            DBTransaction = DBdata.BeginTransaction
            'Annullo la fase di produzione
            If Not Me.AnnullaAnagraficaFasediProduzione(DBdata, DBTransaction, Codice) Then Throw New Exception("er_AnnullaAnagraficaFasediProduzione")
            DBTransaction.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If Not DBTransaction Is Nothing Then DBTransaction.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary> Annulla la fase di Produzione rendendola non più utilizzabile </summary>
    ''' <param name="Codice">     Il codice del fase di Produzione</param>
    ''' <returns>               True = OK, False = errore</returns>
    Public Function AnnullaAnagraficaFasediProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                      ByVal Codice As String) As Boolean
        Try
            Dim AppoggioSQL As New Specialized.StringCollection
            AppoggioSQL.Add("CODICE='" & Me.Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "'")
            ' STATO is set to the cancelled value through SetFlag, filtered on CODICE. Any result
            ' other than 1 is treated as failure. The caller owns the transaction.
            If Me.Utility.SetFlag(DBdata, DBdataTran, "an_prz_fasi", FileManager.FileDictionary.Stati.Annullato, "STATO", AppoggioSQL) <> 1 Then Throw New Exception("er_AnnullaAnagraficaFasediProduzione")
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary> Ripristina la fase di Produzione rendendola nuovamente utilizzabile </summary>
    ''' <param name="Codice">     Il codice del fase di Produzione</param>
    ''' <returns>               True = OK, False = errore</returns>
    Public Function RipristinaAnagraficaFasediProduzione(ByVal Codice As String) As Boolean
        ' A separate connection and transaction wrap the single status change, so a failure leaves
        ' STATO untouched.
        Dim DBdata As New OdbcConnection
        Dim DBTransaction As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            'Apro la transazione
            DBTransaction = DBdata.BeginTransaction
            'Ripristino la fase di produzione
            If Not Me.RipristinaAnagraficaFasediProduzione(DBdata, DBTransaction, Codice) Then Throw New Exception("er_RipristinaAnagraficaFasediProduzione")
            DBTransaction.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If Not DBTransaction Is Nothing Then DBTransaction.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary> Ripristina la fase di Produzione rendendola nuovamente utilizzabile </summary>
    ''' <param name="Codice">     Il codice del fase di Produzione</param>
    ''' <returns>               True = OK, False = errore</returns>
    Public Function RipristinaAnagraficaFasediProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                       ByVal Codice As String) As Boolean
        Try
            Dim AppoggioSQL As New Specialized.StringCollection
            AppoggioSQL.Add("CODICE='" & Me.Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "'")
            ' STATO is set back to the active value, filtered on CODICE. Any result other than 1
            ' is a failure, and the caller owns the transaction.
            If Me.Utility.SetFlag(DBdata, DBdataTran, "an_prz_fasi", FileManager.FileDictionary.Stati.Attivo, "STATO", AppoggioSQL) <> 1 Then Throw New Exception("er_RipristinaAnagraficaFasediProduzione")
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary> Controlla se il codice fase di Produzione inserito sia univoco </summary>
    ''' <param name="Codice">     Il codice del fase di Produzione</param>
    ''' <returns>               True = OK, False = errore</returns>
    Public Function ControllaCodiceUnivocoAnagraficaFasediProduzione(ByVal Codice As String) As Boolean
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            ' The nested result becomes the return value. Passing Nothing selects the branch below
            ' that builds the command without a transaction.
            ControllaCodiceUnivocoAnagraficaFasediProduzione = Me.ControllaCodiceUnivocoAnagraficaFasediProduzione(DBdata, Nothing, Codice)
            DBdata.Close()
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary> Controlla se il codice di un fase di Produzione sia univoco </summary>
    ''' <param name="Codice">     Il codice del fase di produzione</param>
    ''' <returns>               True = OK, False = errore</returns>
    Public Function ControllaCodiceUnivocoAnagraficaFasediProduzione(ByRef DBdata As OdbcConnection,
                                                                     ByVal Codice As String) As Boolean
        Try
            Return Me.ControllaCodiceUnivocoAnagraficaFasediProduzione(DBdata, Nothing, Codice)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary> Controlla se il codice di un fase di Produzione sia univoco </summary>
    ''' <param name="Codice">     Il codice del fase di produzione</param>
    ''' <returns>               True = OK, False = errore</returns>
    Public Function ControllaCodiceUnivocoAnagraficaFasediProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                                     ByVal Codice As String) As Boolean
        Try
            ' This counts every row with the code, whatever its STATO or DITTA, so a cancelled
            ' phase still occupies its code. True means no row was found.
            Dim Sql As String = "SELECT COUNT(*) FROM an_prz_fasi WHERE CODICE='" & Me.Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "'"
            Dim cmd As OdbcCommand = Nothing
            ' The command is bound to a transaction only when one is passed, so the check also
            ' works on a plain open connection.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Sql, DBdata)
            Else
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' False covers both "code already used" and any error, so callers cannot tell the two
            ' apart from the result alone.
            If cmd.ExecuteScalar > 0 Then Return False
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary> Riempe la struttura RepartoProduzione con i dati della riga corrente </summary>
    Private Function RiempiStrutturaRepartoProduzione(ByVal RigheDati As IEnumerator(Of DataRow)) As RepartoProduzione
        Try
            ' Every column is converted with CType. A DBNull in any of them throws, and the method
            ' then logs and returns Nothing instead of a partly filled value. TIPO is cast
            ' straight to TipoReparto, so the stored number must match an enum member.
            Return New RepartoProduzione With {
                .Stato = CType(RigheDati.Current("STATO"), String),
                .Codice = CType(RigheDati.Current("CODICE"), String),
                .Descrizione = CType(RigheDati.Current("DESCRIZIONE"), String),
                .CostoOrarioManodopera = CType(RigheDati.Current("COSTOORARIOMANODOPERA"), Decimal),
                .Tipo = CType(RigheDati.Current("TIPO"), TipoReparto),
                .DipendentiSempreCoinvolti = CType(RigheDati.Current("DIPCOINVOLTIRICH"), String)
            }
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary> Recupera una struttura RepartoProduzione
    ''' </summary>
    ''' <param name="Codice">       Il codice del reparto da cercare</param>
    ''' <returns>
    ''' </returns>
    Public Function RecuperaRepartoProduzione(ByVal Codice As String) As RepartoProduzione
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Appoggio As RepartoProduzione = Me.RecuperaRepartoProduzione(DBData, Nothing, Codice)
            ' A missing department, or one found with a blank code, ends in the catch block, so
            ' this overload logs it and returns Nothing. The overloads that take a connection
            ' return Nothing without logging when no row matches.
            If If(Appoggio.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaRepartoProduzione_" & Codice)
            DBData.Close()
            Return Appoggio
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary> Recupera una struttura RepartoProduzione
    ''' </summary>
    ''' <param name="Codice">         Il codice del reparto da cercare </param>
    ''' <returns>
    ''' </returns>
    Public Function RecuperaRepartoProduzione(ByRef DBData As OdbcConnection, ByVal Codice As String) As RepartoProduzione
        Try
            Return Me.RecuperaRepartoProduzione(DBData, Nothing, Codice)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary> Recupera una struttura RepartoProduzione
    ''' </summary>
    ''' <param name="Codice">         Il codice del reparto da cercare </param>
    ''' <returns>
    ''' </returns>
    Public Function RecuperaRepartoProduzione(ByRef DBData As OdbcConnection,
                                              ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As RepartoProduzione
        Try
            Dim Appoggio As RepartoProduzione
            ' The code is trimmed here before matching, unlike the phase lookups above. For
            ' example, " R1 " looks up "R1".
            Dim Sql As String = "SELECT * FROM an_prz_reparti WHERE CODICE = '" & Me.Utility.ValidateString(If(Codice, "").Trim, TelnoVan.TelnoVan.MatchType.Stringa_SQL) & "'"
            Dim Righe As IEnumerator(Of DataRow) = Me.Utility.GetIEnumerator(DBData, DBDataTran, Sql, Nothing)
            ' A Nothing enumerator means the query could not be run. The SQL is included in the
            ' message so it appears in the log.
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator " & Sql)
            Appoggio = Nothing
            ' Only the first row is read; any further rows with the same code are ignored.
            If Righe.MoveNext Then
                Appoggio = Me.RiempiStrutturaRepartoProduzione(Righe)
            End If
            Return Appoggio
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
