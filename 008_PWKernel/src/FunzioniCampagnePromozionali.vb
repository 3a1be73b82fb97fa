' Reads, locks, inserts and updates promotional campaign rows in dt_promo over ODBC, with
' per-language descriptions in dt_promo_desc and an optional row in dt_urlrewrite. Most public
' operations come in pairs: one overload opens its own connection and transaction, calls the
' overload that takes an existing connection and transaction, commits on success and rolls back on
' failure, then closes the connection in Finally. The inner overloads log exceptions through
' Utility.LogRecord and report failure by return value (Nothing, False, -1 or Errore) instead of
' throwing, so the outer overloads turn those values into exceptions to force the rollback. Record
' locks use the USERINUSE and PRGINUSE columns through Utility's lock helpers under the program
' name GestioneCampagnePromozionali. ImpostaModalitaCampagna combines the lock check with locking
' or unlocking to choose edit or view mode.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Collections.Specialized
Imports System.IO

Partial Public Class FunzioniCampagnePromozionali

    ''' <summary>
    ''' Login context shared by every method: it supplies the connection string, user, session ID,
    ''' login ID and company written into rows and lock filters.
    ''' </summary>
    Dim Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper built from the same Login; all querying, locking, string validation and error logging
    ''' goes through it.
    ''' </summary>
    Dim Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Login must be assigned before Utility is created, because the helper is built from it.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Copies the enumerator's current row into a new campaign, so the caller must already have
    ''' called MoveNext. An exception while reading or assigning any column is logged and turns the
    ''' result into Nothing.
    ''' </summary>
    Private Function RiempiStrutturaCampagnaPromozionale(ByRef RigheDati As IEnumerator(Of DataRow), ByVal DescrizioniInLingua As ArrayList) As CampagnaPromozionale

        Try
            Dim LocCampagna As New CampagnaPromozionale

            LocCampagna.Chiave = RigheDati.Current("CHIAVE")
            LocCampagna.Codice = RigheDati.Current("CODICE")
            LocCampagna.Descrizione = RigheDati.Current("DESCRIZIONE")

            LocCampagna.ValiditaDa = RigheDati.Current("VALIDITADA")
            LocCampagna.ValiditaA = RigheDati.Current("VALIDITAA")
            LocCampagna.ValiditaWebDa = RigheDati.Current("VALIDITAWEBDA")
            LocCampagna.ValiditaWebA = RigheDati.Current("VALIDITAWEBA")
            LocCampagna.UrlRewrite = RigheDati.Current("URLREWRITE")
            LocCampagna.Nazione = RigheDati.Current("NAZIONE")
            LocCampagna.InsDescPromo = RigheDati.Current("INSDESCPROMO")

            If (DescrizioniInLingua IsNot Nothing) Then
                ' ArrayList.Clone is a shallow copy, so the campaign gets its own list while
                ' sharing the element objects. When the list is Nothing, the property keeps its
                ' default.
                LocCampagna.DescrizioniInLingua = DescrizioniInLingua.Clone()
            End If

            Return LocCampagna

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a private connection with no transaction and delegates to the four-argument overload.
    ''' It returns Nothing on any failure.
    ''' </summary>
    Public Function RecuperaCampagnaPromozionale(ByVal Chiave As Integer, ByVal MultiLingua As Boolean) As CampagnaPromozionale

        Dim DBdata As New OdbcConnection(Login.DBAziendaString)

        Try
            DBdata.Open()

            Dim LocCampagna As CampagnaPromozionale

            'PASSO DI NULL IL TRANSACTION SCOPE
            LocCampagna = RecuperaCampagnaPromozionale(DBdata, CType(Nothing, OdbcTransaction), Chiave, MultiLingua)

            ' The connection is closed here on success; Finally closes it again only if an
            ' exception left it open.
            DBdata.Close()


            Return LocCampagna

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection without a transaction. The caller keeps ownership and
    ''' must close it.
    ''' </summary>
    Public Function RecuperaCampagnaPromozionale(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal MultiLingua As Boolean) As CampagnaPromozionale

        Try

            'PASSO DI NULL IL TRANSACTION SCOPE
            Dim LocCampagna As CampagnaPromozionale = RecuperaCampagnaPromozionale(DBdata, CType(Nothing, OdbcTransaction), Chiave, MultiLingua)

            Return LocCampagna

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Core read. Campagna starts as an empty new object, so a key with no matching row returns
    ''' that empty object rather than Nothing. If several rows match, the last one wins. A row that
    ''' fails to load makes the helper return Nothing, and that Nothing overwrites Campagna.
    ''' </summary>
    Public Function RecuperaCampagnaPromozionale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal MultiLingua As Boolean) As CampagnaPromozionale
        Try

            Dim Campagna As New CampagnaPromozionale

            Dim DescrizioniInLingua As ArrayList = Nothing
            If MultiLingua Then
                Dim FunzioniL As New FunzioniLingue(Login)

                ' Language descriptions are loaded first, on the same connection and transaction,
                ' and then attached to every row read below.
                DescrizioniInLingua = FunzioniL.RecuperaListaLingue(DBdata, DBdataTran, "dt_promo_desc", Chiave, True)

            End If

            ' Chiave is an Integer, so the concatenation can only produce a numeric literal such
            ' as WHERE CHIAVE=42.
            Dim OSQL As String = "SELECT * FROM dt_promo" & " WHERE CHIAVE=" & Chiave
            Dim EnumLista As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, OSQL)

            ' A Nothing enumerator is turned into an exception so the failing query text is
            ' written to the log.
            If (EnumLista Is Nothing) Then
                Throw New Exception("er_GetIEnumerator_" & OSQL)
            End If

            Do While (EnumLista.MoveNext)

                Campagna = RiempiStrutturaCampagnaPromozionale(EnumLista, DescrizioniInLingua)

            Loop

            Return Campagna

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Takes the lock in its own transaction. The commit happens only when the inner overload
    ''' returns True; otherwise the rollback undoes any partial lock write.
    ''' </summary>
    Public Function BloccaRecordCampagna(ByVal Chiave As Integer) As Boolean

        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Me.BloccaRecordCampagna(DBdata, DBdataTran, Chiave) = False Then
                Throw New Exception("er_BloccaRecordCampagna")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' If the record is already locked, by anyone, nothing is written and True is returned. A True
    ''' result therefore does not by itself show that this session holds the lock.
    ''' </summary>
    Public Function BloccaRecordCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            Dim Wheres As New StringCollection

            Wheres.Add("CHIAVE=" & Chiave)

            If Utility.IsDBRecordLock(DBdata, DBdataTran, Wheres, "dt_promo", True).isLock = False Then
                ' The same helper is called with False, with the same table and program name, by
                ' SbloccaRecordCampagna to release locks.
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_promo", Wheres, True, "SessionID", "GestioneCampagnePromozionali", True) Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try
    End Function
    ''' <summary>
    ''' The literal default "SessionID" is a sentinel: it means "the current login's session" rather
    ''' than a real session value.
    ''' </summary>
    Public Function SbloccaRecordCampagna(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Me.SbloccaRecordCampagna(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) = False Then
                Throw New Exception("er_SbloccaRecordCampagna")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Builds the WHERE conditions that pick which dt_promo locks to release. No CHIAVE condition
    ''' is added, so every row matching the holder and the program is released, not a single
    ''' campaign.
    ''' </summary>
    Public Function SbloccaRecordCampagna(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim Wheres As New StringCollection

            If SbloccaInteroLogin Then
                ' Whole-login mode matches any USERINUSE value that begins with Login.IDLogin. For
                ' example, IDLogin 7 yields USERINUSE LIKE'7%', which covers every session value
                ' starting with 7.
                Wheres.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The sentinel value selects this login's own SessionID.
                If SessionID = "SessionID" Then
                    Wheres.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    ' Single quotes are doubled so an explicit session value stays inside the SQL
                    ' literal. For example, O'K becomes 'O''K'.
                    Wheres.Add("USERINUSE='" & Replace(SessionID, "'", "''") & "'")
                End If

            End If

            ' Restricting PRGINUSE keeps locks that other programs hold on dt_promo untouched.
            Wheres.Add("PRGINUSE='GestioneCampagnePromozionali'")

            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_promo", Wheres, False, "SessionID", "GestioneCampagnePromozionali", True) Then
                Throw New Exception("er_DBRecordLock")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Imposta le modalita di visualizzazione modifica visualizza della scheda compresa l'eventuale lock del Test.
    ''' </summary>
    ''' <param name="ModalitaDaImpostare">Modalit voluta: Modifica, 
    ''' se l'utente non ha i permessi ritorna un errore; visualizza
    ''' Nessuna modalit passata: Visualizza, sempre permessa.</param>
    ''' <param name="RecordLock"> Destrutturato lo stato del lock del Test</param>
    ''' <param name="ChiaveCampagna"></param>
    ''' <returns>TelnoVan.TelnoVan.ModalitaScheda.Modifica = 1
    '''          TelnoVan.TelnoVan.ModalitaScheda.Visualizza = 0
    '''          TelnoVan.TelnoVan.ModalitaScheda.Errore = -1 </returns>
    Public Function ImpostaModalitaCampagna(ByVal ChiaveCampagna As Integer,
                                            ByRef RecordLock As TelnoVan.TelnoVan.RecordLock,
                                            Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda

        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBTran As OdbcTransaction = Nothing

        Try
            'APRO CONNESSIONE SU DBDATA. 
            DBdata.Open()
            'APRO LA TRANSAZIONE E LO SALVO IN DBTRAN. DA QUI' IN AVANTI UTILIZZO DBTRAN
            DBTran = DBdata.BeginTransaction

            ' The inner overload may lock or unlock inside DBTran. The commit below makes that
            ' change stick even when the returned mode is Visualizza or Errore, because the inner
            ' overload reports errors without throwing.
            Dim Modalita As ModalitaScheda = ImpostaModalitaCampagna(DBdata,
                                                   DBTran,
                                                   ChiaveCampagna,
                                                   RecordLock,
                                                   ModalitaDaImpostare)

            DBTran.Commit()
            DBdata.Close()

            Return Modalita

        Catch ex As Exception

            If (DBTran IsNot Nothing) Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return ModalitaScheda.Errore

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If

        End Try

    End Function
    ''' <summary>
    ''' ChiaveFattura carries the campaign key. RecordLock is ByRef, so the caller gets back the
    ''' lock state read at the start, even when this overload later locks or unlocks.
    ''' </summary>
    Public Function ImpostaModalitaCampagna(ByRef DB As OdbcConnection,
                                            ByRef DBdataTran As OdbcTransaction,
                                            ByVal ChiaveFattura As Integer,
                                            ByRef RecordLock As TelnoVan.TelnoVan.RecordLock,
                                            Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda

        Try

            'FACCIO UNA VERIFICA PER VEDERE SE IL RECORD E' GIA' LOCCATO, PER OTTIMIZZARE LA FASE SUCCESSIVA CHE PREVEDE 
            'UNDELETE DEL RECORD NEL CASO PARTA L'AUTOLOCK DEL RECORD STESSO ALLA PRIMA SELECT.
            'METTENDO QUA LA VERIFICA SENZ'AUTOLOCK RIDUCO I TEMPI DI LETTURA DATI SE QUALCUNO HA IL RECORD BLOCCATO CREANDO
            'UNA LOOP ESTERNA (LA FUNZIONE DEL CALLER) E BLOCCANDO TUTTO 
            RecordLock = Me.Utility.IsDBRecordLock(DB, DBdataTran, New StringCollection From {"CHIAVE=" & ChiaveFattura}, "dt_promo", True)

            ' Locked branch: every path returns. The WEB check below is therefore reached only
            ' when the holder is not this session. ModalitaDaImpostare is compared in lower case,
            ' so the match ignores case.
            If (RecordLock.isLock = True) Then
                'SE IL RECORD E' BLOCCATO 
                'SE SONO IO CHE HO IL LOCK
                If RecordLock.UserCode = Login.SessionID Then
                    ' When this session holds the lock, a view request still reports Modifica, and
                    ' nothing is unlocked.
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        'un caso se sono io ad aver bloccato in modifica lo posso ancora bloccare in visualizza
                        Return ModalitaScheda.Modifica
                    Else
                        'casi di errore (non dovrebbero mai entrare qua) 
                        If Me.SbloccaRecordCampagna(DB, DBdataTran, False) Then
                            ' Any other request from the lock holder releases all of this
                            ' session's campaign locks. Visualizza is returned when the release
                            ' succeeds, and Modifica when it fails, because the lock is then still
                            ' held.
                            Return ModalitaScheda.Visualizza
                        Else
                            Return ModalitaScheda.Modifica
                        End If
                    End If
                End If
                'SE LO HO BLOCCATO DA WEB bloccato in modifica lo posso ancora bloccare in visualizza
                If RecordLock.UserCode = "WEB" And ModalitaDaImpostare.ToLower = "visualizza" Then
                    ' A lock held under the user code WEB plus a view request reports Modifica.
                    ' Every other foreign lock forces Visualizza.
                    Return ModalitaScheda.Modifica
                Else
                    'a blocco
                    Return ModalitaScheda.Visualizza
                End If

                'RICHIESTA VISUALIZZAZIONE
            Else
                'SE IL RECORD NON E' BLOCCATO
                If ModalitaDaImpostare.ToLower <> "modifica" Then
                    ' Unlocked branch: anything other than "modifica", including the default empty
                    ' string, yields view mode without taking a lock.
                    Return ModalitaScheda.Visualizza
                End If
                'RICHIESTA MODIFICA
                If Me.BloccaRecordCampagna(DB, DBdataTran, ChiaveFattura) Then
                    ' The record was unlocked when checked, so BloccaRecordCampagna really
                    ' attempts the lock here. If the lock fails, the result falls back to
                    ' Visualizza rather than Errore.
                    Return ModalitaScheda.Modifica
                Else
                    Return ModalitaScheda.Visualizza
                End If
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ModalitaScheda.Errore
        End Try

    End Function
    ''' <summary>
    ''' The validity dates arrive as String and are converted to Integer when passed to the inner
    ''' overload. A value that cannot convert throws, which rolls back and returns -1.
    ''' </summary>
    Public Function InserisciCampagna(ByVal Codice As String, ByVal Descrizione As String, ByVal ValiditaDA As String, ByVal ValiditaA As String,
                                        ByVal ValiditaWebDA As String, ByVal ValiditaWebA As String, ByVal MultiLingua As Boolean, ByVal UrlRewrite As String, ByVal DescrizioniInLingua As ArrayList, ByVal Nazione As Integer,
                                        ByVal InsDescPromo As Boolean) As Integer

        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim LocChiavePromo As Integer = InserisciCampagna(DBdata, DBdataTran, Codice, Descrizione, ValiditaDA, ValiditaA, ValiditaWebDA, ValiditaWebA, MultiLingua, UrlRewrite, DescrizioniInLingua, Nazione, InsDescPromo)
            ' The inner overload signals failure with -1, so any key of zero or less is treated as
            ' failure before committing.
            If LocChiavePromo <= 0 Then Throw New Exception("er_InserisciCampagna")
            DBdataTran.Commit()
            DBdata.Close()

            Return LocChiavePromo

        Catch ex As Exception
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return -1

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function InserisciCampagna(ByRef DBdata As OdbcConnection,
                                      ByRef DBdataTran As OdbcTransaction,
                                      ByVal Codice As String,
                                      ByVal Descrizione As String,
                                      ByVal ValiditaDA As Integer,
                                      ByVal ValiditaA As Integer,
                                      ByVal ValiditaWebDA As Integer,
                                      ByVal ValiditaWebA As Integer,
                                      ByVal MultiLingua As Boolean,
                                      ByVal UrlRewrite As String,
                                      ByVal DescrizioniInLingua As ArrayList,
                                      ByVal Nazione As Integer,
                                      ByVal InsDescPromo As Boolean) As Integer


        Try

            ' The key is MAX(CHIAVE)+1 read inside the same transaction, starting at 1 for an
            ' empty table. For example, MAX 41 gives 42.
            Dim Chiave As Integer = 1
            Dim OSQL As String = "SELECT MAX(CHIAVE) FROM dt_promo"

            Dim CMD As New OdbcCommand(OSQL, DBdata, DBdataTran)

            ' Appending "" turns a NULL result from MAX on an empty table into "", which keeps
            ' Chiave at 1.
            Dim UltimaChiave As String = CMD.ExecuteScalar & ""

            If Not UltimaChiave = "" Then
                Chiave = Integer.Parse(UltimaChiave) + 1
            End If

            'Se dobbiamo inserire le descrizioni in multilingua e non abbiamo il valore della descrizione
            'in italiano (lingua di deafult), utilizziamo quella comunque presente
            If (MultiLingua AndAlso DescrizioniInLingua IsNot Nothing AndAlso String.IsNullOrEmpty(Descrizione)) Then
                Dim DescrLingua As FunzioniLingue.StrutturaLingua

                For Each Lingua In DescrizioniInLingua
                    DescrLingua = CType(Lingua, FunzioniLingue.StrutturaLingua)
                    If (String.IsNullOrWhiteSpace(Descrizione) OrElse
                        DescrLingua.Lingua = "IT") Then
                        Descrizione = DescrLingua.Valore
                    End If
                Next
            End If


            ' The new row starts unlocked (INUSE 0, empty USERINUSE and PRGINUSE) with PWDATA set
            ' by the database. ODBC placeholders are positional, so the 13 parameters added below
            ' must follow exactly the order of the 13 question marks: PWUTENTE, PWPROGRAMMA,
            ' DITTA, CHIAVE, CODICE, DESCRIZIONE, the four validity values, URLREWRITE, NAZIONE
            ' and INSDESCPROMO.
            OSQL = "INSERT INTO dt_promo (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            OSQL &= "CHIAVE,CODICE,DESCRIZIONE,VALIDITADA,VALIDITAA,VALIDITAWEBDA,VALIDITAWEBA,URLREWRITE,NAZIONE,INSDESCPROMO)"
            OSQL &= " VALUES(0,'','',"
            OSQL &= "CURRENT_TIMESTAMP" & ",?,?,"
            OSQL &= "?,'',"
            OSQL &= "?,"
            OSQL &= "?,"
            OSQL &= "?,"
            OSQL &= "?,"
            OSQL &= "?,"
            OSQL &= "?,"
            OSQL &= "?,?,"
            OSQL &= "?,"
            OSQL &= "?)"
            CMD = New OdbcCommand(OSQL, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("?", Login.Utente & "")
            CMD.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            CMD.Parameters.AddWithValue("?", Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Strong) & "")
            CMD.Parameters.AddWithValue("?", Chiave)
            CMD.Parameters.AddWithValue("?", Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.Strong) & "")
            CMD.Parameters.AddWithValue("?", Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Strong) & "")
            CMD.Parameters.AddWithValue("?", ValiditaDA)
            CMD.Parameters.AddWithValue("?", ValiditaA)
            CMD.Parameters.AddWithValue("?", ValiditaWebDA)
            CMD.Parameters.AddWithValue("?", ValiditaWebA)
            CMD.Parameters.AddWithValue("?", Utility.ValidateString(UrlRewrite, TelnoVan.TelnoVan.MatchType.Strong) & "")
            CMD.Parameters.AddWithValue("?", Nazione)
            CMD.Parameters.AddWithValue("?", Utility.Convert_BooleanToInt(InsDescPromo))
            ' Anything other than exactly one inserted row counts as failure.
            If (CMD.ExecuteNonQuery <> 1) Then
                Throw New Exception("er_Inserisci")
            End If

            'AGGIORNAMENTO URL REWRITE
            If UrlRewrite <> "" Then

                ' The rewrite row links the new key, stored as text in CODICE with TIPOCODICE 'X',
                ' to the URL, and starts with CONFERMATO 'false'.
                OSQL = "INSERT INTO dt_urlrewrite"
                OSQL &= " (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,TIPOCODICE,CODICE,URLREWRITE,CONFERMATO) VALUES"
                OSQL = OSQL & " (0,'','','','',?" &
                ",'','X',?,?,'false')"
                CMD = New OdbcCommand(OSQL, DBdata, DBdataTran)
                CMD.Parameters.AddWithValue("?", Login.Azienda & "")
                CMD.Parameters.AddWithValue("?", Chiave.ToString())
                CMD.Parameters.AddWithValue("?", Utility.ValidateString(UrlRewrite, TelnoVan.TelnoVan.MatchType.Strong) & "")

                If CMD.ExecuteNonQuery() <= 0 Then
                    Throw New Exception("er_inser")
                End If

            End If

            ' Each language entry is copied into a new structure carrying the new Chiave and the
            ' login's company. The caller's list and its entries are left as they were.
            If (MultiLingua AndAlso DescrizioniInLingua IsNot Nothing) Then

                Dim ListaDescrizioni As New ArrayList
                Dim LinguaOriginale As FunzioniLingue.StrutturaLingua

                For Each Lingua In DescrizioniInLingua
                    LinguaOriginale = CType(Lingua, FunzioniLingue.StrutturaLingua)

                    Dim DescrizioneCampagna As FunzioniLingue.StrutturaLingua
                    DescrizioneCampagna = New FunzioniLingue.StrutturaLingua

                    DescrizioneCampagna.Codice = Chiave
                    DescrizioneCampagna.Lingua = LinguaOriginale.Lingua
                    DescrizioneCampagna.Valore = LinguaOriginale.Valore
                    DescrizioneCampagna.Ditta = Login.Azienda

                    ListaDescrizioni.Add(DescrizioneCampagna)

                Next

                Dim FunzioniL As New FunzioniLingue(Login)
                ' Descriptions are written in the same transaction, so a failure here lets the
                ' outer overload roll back the dt_promo and dt_urlrewrite inserts too.
                If FunzioniL.InserisciValori(DBdata, DBdataTran, "dt_promo_desc", ListaDescrizioni, True) = False Then
                    Throw New Exception("er_InserisciValori")
                End If

            End If

            ' On failure this overload only logs and returns -1. The rollback is left to whichever
            ' caller owns the transaction.
            Return Chiave

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return -1

        End Try
    End Function
#Region "MODIFICA"
    ''' <summary>
    ''' Runs the connection-taking ModificaCampagna inside a private transaction. A False result is
    ''' turned into an exception so that the rollback path runs and False is returned.
    ''' </summary>
    Public Function ModificaCampagna(ByVal ChiaveCampagna As Integer, ByVal Descrizione As String, ByVal ValiditaDa As Integer, ByVal Validitaa As Integer,
                                     ByVal ValiditaWebDa As Integer, ByVal ValiditaWebA As Integer, ByVal MultiLingua As Boolean, ByVal UrlRewrite As String, ByVal DescrizioniInLingua As ArrayList, ByVal Nazione As Integer, ByVal InsDescPromo As Boolean) As Boolean

        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If ModificaCampagna(DBdata, DBdataTran, ChiaveCampagna, Descrizione, ValiditaDa, Validitaa,
                                ValiditaWebDa, ValiditaWebA, MultiLingua, UrlRewrite, DescrizioniInLingua, Nazione, InsDescPromo) = False Then
                Throw New Exception("er_ModificaCampagna")
            End If
            ' The commit happens only after the update has reported success; Finally then ensures
            ' the connection is closed.
            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)

            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
#End Region

End Class
