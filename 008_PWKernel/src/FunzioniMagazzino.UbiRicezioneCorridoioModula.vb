Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Text.RegularExpressions

Partial Public Class FunzioniMagazzino

#Region "Liste - DBCONFANAGLISTE"

#Region "Liste - CONFIGURAZIONE"

    Public Function RipristinaConfigurazioneListeMovimentazioni(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean

        Try

            ' Dichiaro una collection nella quale aggiungerò i campi da aggiornare.
            Dim CampiUpdate As New StringCollection

            ' Restores the row with this CODICE on the caller's connection and transaction.
            ' Nothing is committed here, so the caller decides whether the change persists.
            CampiUpdate.Add("CODICE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.AllString) & "'")

            ' Riabilita un record sul database.
            If Utility.SetFlag(DBData, DBDataTran, "dt_maga_list_preset", "", "STATO", CampiUpdate) <> 1 Then Throw New Exception("er_RipristinaAnagraficaListeMovimentazioni_" & Codice)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try


    End Function

    Public Function SbloccaRecordConfigurazioneListeMovimentazioni(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            ' Apro connessione al database e innesco la transazione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The inner overload does the unlock within this transaction, and a False result
            ' throws so the catch rolls everything back.
            If Not SbloccaRecordConfigurazioneListeMovimentazioni(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaRecordAnagraficaListeMovimentazioni")

            ' Commit e chiudi la connessione col database
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' Ripristina le impostazioni sul database in caso di errore
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' Chiudo il database
            If DBdata.State <> 0 Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sblocca i record bloccati, eseguito sul DB passato e senza iniziare una transizione su database.
    ''' </summary>
    ''' <param name="DBdata">Connessione database aperta da utilizzare.</param>
    ''' <returns>True / False</returns>
    Public Function SbloccaRecordConfigurazioneListeMovimentazioni(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Try

            Dim WhereSblocco As StringCollection
            WhereSblocco = New StringCollection
            ' Costruisco la where condition in funzione se mi è stato richiesto di sbloccare tutti i record lockati o solo una parte utilizzando la SessionID passata o non passata
            ' Tutti
            If SbloccaInteroLogin Then
                ' LIKE with a trailing % matches every USERINUSE value that begins with
                ' Login.IDLogin, so every lock of this login whose USERINUSE starts that way is
                ' released, not only the current session's.
                WhereSblocco.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' Solo della SessionID corrente
                If SessionID = "SessionID" Then
                    WhereSblocco.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    ' Solo della SessionID passata
                    WhereSblocco.Add("USERINUSE='" & Utility.ValidateString(SessionID, TelnoVan.TelnoVan.MatchType.AllString) & "'")
                End If
            End If
            WhereSblocco.Add("PRGINUSE='GestioneMagazzino'")
            ' Only locks written with the "GestioneMagazzino" program tag are released, so locks
            ' taken by other programs on the same rows, even by the same user, stay in place.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_maga_list_preset", WhereSblocco, False, "SessionID", "GestioneMagazzino", True) Then Throw New Exception("er_BloccaRecord")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Blocca un record in funzione della presenza o meno di blocco sul record stesso, inizia una transizione su database.
    ''' </summary>
    ''' <returns>True / False</returns>
    Public Function BloccaRecordConfigurazioneListeMovimentazioni(ByVal Codice As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            ' Apro connessione al database e innesco la Transazione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' Blocco il record
            If Not BloccaRecordConfigurazioneListeMovimentazioni(DBdata, DBdataTran, Codice) Then Throw New Exception("er_BloccaRecord")

            ' Commit e chiudi la connessione col database
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Chiudo il database
            If DBdata.State <> 0 Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Blocca un record in funzione della presenza o meno di blocco sul record stesso, eseguito sul DB passato e senza iniziare una transizione su database.
    ''' </summary>
    ''' <param name="DBdata">Connessione database aperta da utilizzare</param>
    ''' <returns>True / False</returns>
    Public Function BloccaRecordConfigurazioneListeMovimentazioni(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean

        Try

            ' Blocco Record su Azienda
            Dim WhereBlocco As New StringCollection
            WhereBlocco.Add("CODICE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.AllString) & "'")
            ' When the record already shows a lock, nothing is written and the function still
            ' returns True. True therefore means "the record is locked", not "this session holds
            ' the lock".
            If Not Utility.IsDBRecordLock(DBdata, DBdataTran, WhereBlocco, "dt_maga_list_preset", True).isLock Then
                ' The lock value is Login.SessionID with the "GestioneMagazzino" tag. The unlock
                ' paths filter on those same values, so both must change together.
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_maga_list_preset", WhereBlocco, True, Login.SessionID, "GestioneMagazzino", True) Then Throw New Exception("er_BloccaRecord")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Liste - Movimentazioni"

    ''' <summary>
    ''' Crea la descrizione della lista aggiungendo al template selezionato le varie sezioni del database corrispondenti a Ciclo, Prodotto, Magazzino....
    ''' </summary>
    ''' <param name="DescrizioneLista">Stringa contenente il template da sostituire con i valori.</param>
    ''' <param name="Numero">Numero della lista</param>
    ''' <param name="Data">Data registrazione lista.</param>
    ''' <param name="RagioneElemento">Codice della ragione prelievo.</param>
    ''' <param name="NumeroDDT">Numero dell'ordine.</param>
    ''' <param name="Commessa">Numero della commessa dell'ordine.</param>
    ''' <param name="Impianto">Id del progetto sull'ordine.</param>
    ''' <param name="CodiceProdotto">Codice prodotto da prelevare.</param>
    ''' <param name="DescrizioneProdotto">Descrizione del prodotto da prelevare.</param>
    ''' <returns>True / False</returns>
    Public Function CreaDescrizioneLista(ByRef DescrizioneLista As String, ByVal Numero As String, ByVal NumeroDDT As String, ByVal Data As String, ByVal RagioneElemento As String, ByVal Commessa As String, ByVal Impianto As String, ByVal CodiceProdotto As String, ByVal DescrizioneProdotto As String)

        Try

            ' Each Replace runs on the result of the previous one, so a value inserted early that
            ' contains a later placeholder is replaced as well. For example, Data="%NUMERO%" with
            ' Numero="7" gives "7".
            DescrizioneLista = DescrizioneLista.Replace("%DATA%", Data)
            DescrizioneLista = DescrizioneLista.Replace("%NUMERODDT%", NumeroDDT)
            DescrizioneLista = DescrizioneLista.Replace("%RAGIONE%", RagioneElemento)
            ' "%NUMERO%" is not a substring of "%NUMERODDT%", so moving this line does not affect
            ' the DDT placeholder.
            DescrizioneLista = DescrizioneLista.Replace("%NUMERO%", Numero)
            DescrizioneLista = DescrizioneLista.Replace("%COMMESSA%", Commessa)
            DescrizioneLista = DescrizioneLista.Replace("%IMPIANTO%", Impianto)
            DescrizioneLista = DescrizioneLista.Replace("%CODICEPRODOTTO%", CodiceProdotto)
            DescrizioneLista = DescrizioneLista.Replace("%DESCRIZIONEPRODOTTO%", DescrizioneProdotto)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Per una descrizione lista passata come stringa e un hashtable contenente le sostituzioni dei valori da utilizzare, riempie all'interno della stringa passata tutti i valori importati dall'hashtable.
    ''' Le chiavi alla descrizione lista vengono salvate in un oggetto Hashtable, e passate alla funzione, senza necessariamente chiamare le singole funzioni specializzate nel caricamento delle stesse.
    ''' Esempio di chiamata: Se le chiavi elencate trovate nella descrizione lista sono una relative al Lotto e ubicazione dal quale si vuole prelevare il prodotto, si cerca sul database il valore e più valori di ubicazione e lotto, e si passano le chiavi trovate all'hashtable con relativi valori possibili, poi si chiama la funzione.
    ''' </summary>
    ''' <param name="DescrizioneLista">Stringa contente la descrizione lista, con le chiavi da sostituire con il rispettivo valore.</param>
    ''' <param name="HashDescrizioni">Hashtable contente chiavi e valori, le chiavi dovranno corrispondere a quelle all'interno della stringa DescrizioneLista.</param>
    ''' <param name="RimuoviNonValorizzati">True: rimuove dalla stringa DescrizioneLista le chiavi non trovate nel Hashtable; False: mantiene dalla stringa DescrizioneLista le chiavi non trovate nel Hashtable.</param>
    ''' <returns>True / False</returns>
    Public Function CreaDescrizioneLista(ByRef DescrizioneLista As String, ByVal HashDescrizioni As Hashtable, ByVal RimuoviNonValorizzati As Boolean) As Boolean

        Try

            Dim IDescrizioneLista As IDictionaryEnumerator = HashDescrizioni.GetEnumerator
            While IDescrizioneLista.MoveNext
                Dim DictDescrizioneLista As DictionaryEntry = CType(IDescrizioneLista.Current, DictionaryEntry)
                ' A Hashtable has no fixed enumeration order. If a value contains another key,
                ' whether that key is replaced too depends on which entry is enumerated first.
                DescrizioneLista = DescrizioneLista.Replace(DictDescrizioneLista.Key, DictDescrizioneLista.Value)
            End While
            ' Any %word% token left after the substitutions is removed, including tokens that came
            ' in through inserted values. \w covers only letters, digits and underscore, so tokens
            ' containing other characters stay. For example, "Lista %NUMERO% %LOTTO%" with only
            ' %NUMERO%=12 becomes "Lista 12 ".
            If RimuoviNonValorizzati Then DescrizioneLista = Regex.Replace(DescrizioneLista, "%\w+%", "")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Liste - PRELIEVO PRODOTTO"

    Public Function CalcolaPrelieviLista(ByVal ChiaveLista As Int32) As Int32

        Dim DBdata As New OdbcConnection

        Try

            ' Apro connessione al database
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing

            Dim ValCalcolaPrelieviLista As Int32 = CalcolaPrelieviLista(DBdata, DBdataTran, ChiaveLista)
            DBdata.Close()

            Return ValCalcolaPrelieviLista

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' -1 signals failure. No valid count can be negative, so callers can test for it.
            Return -1
        Finally
            ' Chiudo il database
            If DBdata.State <> 0 Then DBdata.Close()
        End Try

    End Function

    Public Function CalcolaPrelieviLista(ByRef DBdata As OdbcConnection, ByVal ChiaveLista As Int32) As Int32

        Try

            ' Passing Nothing makes the command run without a transaction.
            Return CalcolaPrelieviLista(DBdata, Nothing, ChiaveLista)

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try

    End Function

    Public Function CalcolaPrelieviLista(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveLista As Int32) As Int32

        Try

            ' ChiaveLista is an Int32, so only digits and a sign can reach the SQL text.
            Dim SQLString As String = "SELECT COALESCE(COUNT(*), 0) AS NUMEROPREL FROM vl_maga_list_rowprel WHERE CHIAVELISTA = " & ChiaveLista

            Dim DBDatacmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBDatacmd = New OdbcCommand(SQLString, DBdata)
            Else
                DBDatacmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            ' Returns the number of pick rows in the view for the list, 0 when there are none. The
            ' caller must tell -1 (error) apart from a real count.
            Return CInt(DBDatacmd.ExecuteScalar)

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try

    End Function

#End Region

#End Region

#Region "UBI DI RICEZIONE DEFAULT DAL BARCODE"

    ''' <summary>
    ''' Crea una struttura Configurazione con all'interno gli stessi dati inseriti nel database già passati sottoforma di campi tabella.
    ''' </summary>
    ''' <param name="RigheDati">Enumeratore alle righe del DataTable.</param>
    ''' <returns>Struttura Configurazione popolata.</returns>
    Private Function RiempiStrutturaConfigurazioneUbiDefault(ByVal RigheDati As IEnumerator) As FunzioniMagazzino.ConfigurazioneUbiRicezioneDefault

        Try

            Dim CurrUbiDef As New FunzioniMagazzino.ConfigurazioneUbiRicezioneDefault

            ' The column names must match those returned by SELECT * on pw_confubiricedefault. A
            ' missing column throws, and the function then returns Nothing.
            CurrUbiDef.Magazzino = RigheDati.Current("MAGAZZINO")
            CurrUbiDef.LivelloProdotto = RigheDati.Current("LIVELLOPROD")
            CurrUbiDef.Ubicazione = RigheDati.Current("UBICAZIONE")
            CurrUbiDef.CodiceLista = RigheDati.Current("CODICELISTA")

            Return CurrUbiDef

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' Nothing here is assigned in the caller's loop, so a failed row replaces any earlier
            ' match.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Prende l'ubicazione di ricezione di default per una tipologia di prodotto all'interno della tabella pw_confubiricedefault. Apre e chiude automaticamente la connessione al database.
    ''' </summary>
    ''' <param name="Magazzino">Magazzino del prodotto.</param>
    ''' <param name="Livello">Livello prodotto del prodotto.</param>
    ''' <returns>Struttura ConfigurazioneUbiRicezioneDefault popolata.</returns>
    Public Function RecuperaUbiRicezioneDaLivelloProdotto(ByVal Magazzino As String, ByVal Livello As FunzioniProdotti.LivelloProdotto) As FunzioniMagazzino.ConfigurazioneUbiRicezioneDefault

        Dim DBdata As New Odbc.OdbcConnection

        Try

            ' Apro connessione al database
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The connection is closed in Finally after the lookup, whether it succeeds or fails.
            Dim CurrUbiDef = RecuperaUbiRicezioneDaLivelloProdotto(DBdata, Magazzino, Livello)

            Return CurrUbiDef

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' Chiudo il database
            If DBdata.State <> 0 Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Prende l'ubicazione di ricezione di default per una tipologia di prodotto all'interno della tabella pw_confubiricedefault.
    ''' </summary>
    ''' <param name="DBdata">Connessione al deatabase.</param>
    ''' <param name="Magazzino">Magazzino del prodotto.</param>
    ''' <param name="Livello">Livello prodotto del prodotto.</param>
    ''' <returns>Struttura ConfigurazioneUbiRicezioneDefault popolata.</returns>
    Public Function RecuperaUbiRicezioneDaLivelloProdotto(ByRef DBdata As OdbcConnection, ByVal Magazzino As String, ByVal Livello As FunzioniProdotti.LivelloProdotto) As FunzioniMagazzino.ConfigurazioneUbiRicezioneDefault

        Try

            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaUbiRicezioneDaLivelloProdotto(DBdata, DBdataTran, Magazzino, Livello)

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Prende l'ubicazione di ricezione di default per una tipologia di prodotto all'interno della tabella pw_confubiricedefault.
    ''' </summary>
    ''' <param name="DBData">Connessione al databasa.</param>
    ''' <param name="Magazzino">Magazzino del prodotto.</param>
    ''' <param name="Livello">Livello prodotto del prodotto.</param>
    ''' <param name="DBDataTran">Transazione su database, se attiva.</param>
    ''' <returns>Struttura ConfigurazioneUbiRicezioneDefault popolata.</returns>
    Public Function RecuperaUbiRicezioneDaLivelloProdotto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Magazzino As String, ByVal Livello As FunzioniProdotti.LivelloProdotto) As FunzioniMagazzino.ConfigurazioneUbiRicezioneDefault

        Try

            Dim CurrUbiDef As New FunzioniMagazzino.ConfigurazioneUbiRicezioneDefault

            ' Costruisco l'SQLString con la Where
            Dim SQLString As String = "SELECT * FROM pw_confubiricedefault" _
                                      & " WHERE " _
                                      & "(DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"

            ' Livello is an enum, so concatenation appends its numeric value. Only MAGAZZINO is
            ' sent as a parameter.
            SQLString &= " AND MAGAZZINO = ? AND LIVELLOPROD = " & Livello

            ' Aggiungo la WHERE al DBDatacmd e istanzio il DBDataAdapter e il DTRecord
            Dim DBDatacmd As OdbcCommand = Nothing
            ' The command joins the caller's transaction only when one is passed. With Nothing it
            ' runs outside any transaction on the given connection.
            If DBDataTran Is Nothing Then DBDatacmd = New OdbcCommand(SQLString, DBData) Else DBDatacmd = New OdbcCommand(SQLString, DBData, DBDataTran)
            ' ODBC binds "?" markers by position, not by name. This DITTA parameter must be added
            ' before MAGAZZINO to match the order of the markers in SQLString.
            DBDatacmd.Parameters.AddWithValue("@DITTA", If(Me.Login.Azienda, ""))
            DBDatacmd.Parameters.AddWithValue("@MAGAZZINO", If(Magazzino, ""))
            Dim DBDataadp As New OdbcDataAdapter(DBDatacmd)
            Dim DTRecord As New DataTable

            ' Riempo il DataTable con i dati
            DBDataadp.Fill(DTRecord)
            Dim CurrRow As IEnumerator = DTRecord.Rows.GetEnumerator
            ' When several rows match, the last one read wins. When none match, the freshly
            ' created empty CurrUbiDef is returned.
            While CurrRow.MoveNext

                CurrUbiDef = RiempiStrutturaConfigurazioneUbiDefault(CurrRow)

            End While

            Return CurrUbiDef

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Calcola l'ubicazione di ricezione per un prodotto, in base al livello prodotto. Apre e chiude automaticamente la connessione al database.
    ''' </summary>
    ''' <param name="CodiceMagazzino">Magazzino del prodotto.</param>
    ''' <param name="CodiceProdotto">Codice del prodotto.</param>
    ''' <param name="UbiDefault">Ubicazione da utilizzare se non configurata per il livello prodotto.</param>
    ''' <returns>Ubicazione di ricezione.</returns>
    Public Function CalcoloUbiRicezioneDefault(ByVal CodiceMagazzino As String, ByVal CodiceProdotto As String, ByVal UbiDefault As String) As String

        Dim DBdata As New OdbcConnection

        Try

            ' Apro connessione al database
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing

            Return CalcoloUbiRicezioneDefault(DBdata, DBdataTran, CodiceMagazzino, CodiceProdotto, UbiDefault)

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' Chiudo il database
            If DBdata.State <> 0 Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Calcola l'ubicazione di ricezione per un prodotto, in base al livello prodotto.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database.</param>
    ''' <param name="CodiceMagazzino">Magazzino del prodotto.</param>
    ''' <param name="CodiceProdotto">Codice del prodotto.</param>
    ''' <param name="UbiDefault">Ubicazione da utilizzare se non configurata per il livello prodotto.</param>
    ''' <returns>Ubicazione di ricezione.</returns>
    Public Function CalcoloUbiRicezioneDefault(ByRef DBdata As OdbcConnection, ByVal CodiceMagazzino As String, ByVal CodiceProdotto As String, ByVal UbiDefault As String) As String

        Try

            Dim DBdataTran As OdbcTransaction = Nothing
            Return CalcoloUbiRicezioneDefault(DBdata, DBdataTran, CodiceMagazzino, CodiceProdotto, UbiDefault)

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Calcola l'ubicazione di ricezione per un prodotto, in base al livello prodotto.
    ''' </summary>
    ''' <param name="DBdata">Connessione al database.</param>
    ''' <param name="DBdataTran">Transazione su database, se attiva.</param>
    ''' <param name="CodiceMagazzino">Magazzino del prodotto.</param>
    ''' <param name="CodiceProdotto">Codice del prodotto.</param>
    ''' <param name="UbiDefault">Ubicazione da utilizzare se non configurata per il livello prodotto.</param>
    ''' <returns>Ubicazione di ricezione.</returns>
    Public Function CalcoloUbiRicezioneDefault(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceMagazzino As String, ByVal CodiceProdotto As String, ByVal UbiDefault As String) As String

        Try

            Dim FunzProdotti As New FunzioniProdotti(Login)
            ' A second FunzioniMagazzino is built on the same Login, so the lookup uses the same
            ' company and the same connection and transaction passed in.
            Dim FunzMagazzino As New FunzioniMagazzino(Login)

            ' Prelevo il prodotto
            Dim Prodotto As FunzioniProdotti.Prodotto = FunzProdotti.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)
            ' A product whose code comes back blank after trimming is treated as not found. The
            ' function then fails instead of falling back to UbiDefault.
            If If(Prodotto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)

            ' Cerco l'ubicazione configurata per il livello prodotto
            Dim UbiRicezione As FunzioniMagazzino.ConfigurazioneUbiRicezioneDefault = FunzMagazzino.RecuperaUbiRicezioneDaLivelloProdotto(DBdata, DBdataTran, CodiceMagazzino, Prodotto.LivelloProd)
            ' The configured location wins only when it is non-blank after trimming. In every
            ' other case the caller's UbiDefault is returned unchanged.
            If If(UbiRicezione.Ubicazione, "").Trim <> "" Then Return UbiRicezione.Ubicazione

            Return UbiDefault

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region "CORRIDOIO MODULA"

    ''' <summary>
    ''' Crea una struttura CorridoioModula con all'interno gli stessi dati inseriti nel database già passati sottoforma di campi tabella.
    ''' </summary>
    ''' <param name="RigheDati">Enumeratore alle righe del DataTable.</param>
    ''' <returns>Struttura CorridoioModula popolata.</returns>
    Private Function RiempiStrutturaCorridoioModula(ByVal RigheDati As IEnumerator) As FunzioniMagazzino.CorridoioModula

        Try

            Dim CorrMod As New FunzioniMagazzino.CorridoioModula

            ' The column names must match pw_modula_corridoi. Any error makes this return Nothing,
            ' which overwrites the caller's result for that row.
            CorrMod.Codice = RigheDati.Current("CODICE")
            CorrMod.Magazzino = RigheDati.Current("MAGAZZINO")
            CorrMod.Ubicazione = RigheDati.Current("UBICAZIONE")
            CorrMod.Scaffale = RigheDati.Current("SCAFFALE")
            CorrMod.Area = RigheDati.Current("AREA")

            Return CorrMod

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Prende il corridoio di Modula utilizzando il suo codice.
    ''' </summary>
    ''' <param name="Codice">Codice del corridoio.</param>
    ''' <returns>Struttura CorridoioModula con i dati del corridoio. Se non trova nulla, ritorna una struttura con al proprio interno una CorridoioModula vuota, e corrispondenti condfigurazioni.</returns>
    Public Function RecuperaCorridoioModula(ByVal Codice As String) As FunzioniMagazzino.CorridoioModula

        Dim DBData As New Odbc.OdbcConnection

        Try

            ' Apro connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBdataTran As OdbcTransaction = Nothing

            ' The lookup runs with no transaction on a connection opened just for it.
            Dim CorrModula = RecuperaCorridoioModula(DBData, DBdataTran, Codice)
            DBData.Close()

            Return CorrModula

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' Chiudo il database
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Prende il corridoio di Modula utilizzando il suo codice.
    ''' </summary>
    ''' <param name="DBData">Connessione a database sulla quale eseguire la ricerca.</param>
    ''' <param name="Codice">Codice del corridoio.</param>
    ''' <returns>Struttura CorridoioModula con i dati del corridoio. Se non trova nulla, ritorna una struttura con al proprio interno una CorridoioModula vuota, e corrispondenti condfigurazioni.</returns>
    Public Function RecuperaCorridoioModula(ByRef DBData As OdbcConnection, ByVal Codice As String) As FunzioniMagazzino.CorridoioModula

        Try

            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaCorridoioModula(DBData, DBDataTran, Codice)

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Prende il corridoio di Modula utilizzando il suo codice.
    ''' </summary>
    ''' <param name="DBData">Connessione a database sulla quale eseguire la ricerca.</param>
    ''' <param name="Codice">Codice del corridoio.</param>
    ''' <param name="DBDataTran">Transazione su database.</param>
    ''' <returns>Struttura CorridoioModula con i dati del corridoio. Se non trova nulla, ritorna una struttura con al proprio interno una CorridoioModula vuota, e corrispondenti condfigurazioni.</returns>
    Public Function RecuperaCorridoioModula(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As FunzioniMagazzino.CorridoioModula

        Try

            ' Costruzione SQL String
            Dim SQLString As String = "SELECT * FROM pw_modula_corridoi WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"

            ' Aggiungo la Where condition
            SQLString &= " AND CODICE = ?"

            ' Aggiungo la WHERE al cmd e istanzio il DBDataAdapter e il DTRecord
            Dim DBDatacmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then DBDatacmd = New OdbcCommand(SQLString, DBData) Else DBDatacmd = New OdbcCommand(SQLString, DBData, DBDataTran)
            ' Parameters are positional: DITTA fills the first "?" and CODICE the second. Adding
            ' them in another order would swap the values.
            DBDatacmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' The code is validated before binding, and Nothing becomes "" so the parameter always
            ' carries a value.
            DBDatacmd.Parameters.AddWithValue("@CODICE", If(Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.AllString), ""))
            Dim DBdataadp As New OdbcDataAdapter(DBDatacmd)
            Dim DTRecord As New DataTable

            ' Riempo il DataTable con i dati
            DBdataadp.Fill(DTRecord)

            Dim CurrRow As IEnumerator = DTRecord.Rows.GetEnumerator
            Dim CorridoioModula As New FunzioniMagazzino.CorridoioModula
            ' Several matches leave the last row. No match leaves the empty CorridoioModula
            ' created above instead of Nothing.
            While CurrRow.MoveNext

                CorridoioModula = RiempiStrutturaCorridoioModula(CurrRow)

            End While

            Return CorridoioModula

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Prende il corridoio di Modula utilizzando una combinazione di Ubicazione, Scaffale e Area.
    ''' </summary>
    ''' <param name="Ubicazione">Ubicazione cercata.</param>
    ''' <param name="Scaffale">Scaffale cercato.</param>
    ''' <param name="Area">Area cercata.</param>
    ''' <returns>Struttura CorridoioModula con i dati del corridoio. Se non trova nulla, ritorna una struttura con al proprio interno una CorridoioModula vuota, e corrispondenti condfigurazioni.</returns>
    Public Function RecuperaCorridoioModulaDaUbiScaffArea(ByVal Ubicazione As String, ByVal Scaffale As String, ByVal Area As String) As FunzioniMagazzino.CorridoioModula

        Dim DBData As New Odbc.OdbcConnection

        Try

            ' Apro connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBdataTran As OdbcTransaction = Nothing

            Dim CorrModula = RecuperaCorridoioModulaDaUbiScaffArea(DBData, DBdataTran, Ubicazione, Scaffale, Area)
            DBData.Close()

            Return CorrModula

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' Chiudo il database
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Prende il corridoio di Modula utilizzando una combinazione di Ubicazione, Scaffale e Area.
    ''' </summary>
    ''' <param name="DBData">Connessione a database sulla quale eseguire la ricerca.</param>
    ''' <param name="Ubicazione">Ubicazione cercata.</param>
    ''' <param name="Scaffale">Scaffale cercato.</param>
    ''' <param name="Area">Area cercata.</param>
    ''' <returns>Struttura CorridoioModula con i dati del corridoio. Se non trova nulla, ritorna una struttura con al proprio interno una CorridoioModula vuota, e corrispondenti condfigurazioni.</returns>
    Public Function RecuperaCorridoioModulaDaUbiScaffArea(ByRef DBData As OdbcConnection, ByVal Ubicazione As String, ByVal Scaffale As String, ByVal Area As String) As FunzioniMagazzino.CorridoioModula

        Try

            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaCorridoioModulaDaUbiScaffArea(DBData, DBDataTran, Ubicazione, Scaffale, Area)

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

End Class
