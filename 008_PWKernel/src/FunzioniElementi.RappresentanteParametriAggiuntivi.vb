' Keeps fiscal representative rows in an_enti_rappf and extra element parameter rows in
' an_enti_pagg for the current company, and reads the extra parameter configuration from
' pw_enti_confpagg. Most operations come in pairs: an outer overload opens a connection from
' Login.DBAziendaString, begins a transaction, calls the overload that takes a connection and
' transaction, then commits, or rolls back when that overload returns False. The inner overloads
' log any exception and return False (or -1), so several of them can be chained by a caller under
' one transaction. Every write first checks Login.validLicense, and the shown inserts and updates
' stamp rows with Login.Utente and Login.ApplicazioneDelTab. Cancel and restore only switch STATO
' to "A" or "" through Utility.SetFlag, while delete removes rows through Utility.DeleteRecord.
Imports System.Data.Odbc

Imports TelnoVan
Imports System.Web
Imports System.IO
Imports Siberix.ReportWriter

Partial Public Class FunzioniElementi

#Region "Rappresentante fiscale"
    ''' <summary>
    ''' Inserts one representative row inside the caller's transaction and returns its CHIAVE. It
    ''' returns -1 when the license check fails, the insert does not affect exactly one row, or any
    ''' other exception is logged. It returns 0 when the key cannot be read back, so callers should
    ''' treat any value &lt;= 0 as failure.
    ''' </summary>
    Private Function InserisciRappresentanteFiscale_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoElemento As String, ByVal Elemento As String, ByVal Denominazione As String, ByVal Nazione As Integer, _
                                                         ByVal PartitaIva As String, ByVal CodiceFiscale As String, ByVal Persona As String, ByVal Nome As String, ByVal Cognome As String, _
                                                         ByVal Titolo As String, ByVal CodEori As String) As Integer
        Try

            ' Throwing here sends control to the catch, which logs the error and returns -1
            ' without touching the table.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim QT As String

            ' ODBC placeholders are positional. The first ? is USERINUSE, followed by PWUTENTE,
            ' PWPROGRAMMA and DITTA, while INUSE, PRGINUSE and STATO get literal values. The
            ' AddWithValue calls below must keep exactly this order, because the "@" names are not
            ' used to match placeholders.
            QT = "INSERT INTO an_enti_rappf (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,TIPOELEMENTO,ELEMENTO,DENOMINAZIONE,NAZIONE,PARTITAIVA,CODICEFISCALE,PERSONA,NOME,COGNOME,TITOLO,CODEORI)"
            QT &= "VALUES(0,'',?,"
            QT &= "CURRENT_TIMESTAMP,?,?,"
            QT &= "?,"
            QT &= "'',"
            ' Computes the new key in SQL: with an existing maximum of 41 the row gets 42, and on
            ' an empty table MAX is NULL, so COALESCE yields 1.
            QT &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_enti_rappf AS NEWK),"
            QT &= "?,?,?,?,?,?,?,?,?,?,?)"

            Dim Reader As New OdbcCommand(QT, DBdata, DBdataTran)
            ' Stores the session id in USERINUSE, which the read-back query below uses to find
            ' this row again.
            Reader.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Reader.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Reader.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Each text value is turned from Nothing into "" by If(x, ""), then filtered by
            ' Utility.ValidateString in SOLO_NUMERI_LETTERE_SPAZI mode. The trailing & "" keeps
            ' the parameter a non-null string.
            Reader.Parameters.AddWithValue("@DITTA", Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@TIPOELEMENTO", Utility.ValidateString(If(TipoElemento, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@ELEMENTO", Utility.ValidateString(If(Elemento, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@DENOMINAZIONE", Utility.ValidateString(If(Denominazione, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            ' The country is an Integer and is passed unfiltered.
            Reader.Parameters.AddWithValue("@NAZIONE", Nazione)
            Reader.Parameters.AddWithValue("@PARTITAIVA", Utility.ValidateString(If(PartitaIva, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@CODICEFISCALE", Utility.ValidateString(If(CodiceFiscale, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@PERSONA", Utility.ValidateString(If(Persona, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@NOME", Utility.ValidateString(If(Nome, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@COGNOME", Utility.ValidateString(If(Cognome, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@TITOLO", Utility.ValidateString(If(Titolo, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@CODEORI", Utility.ValidateString(If(CodEori, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            ' Anything other than exactly one inserted row is treated as a failure.
            If Reader.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRappresentanteFiscale_Dati")

            Dim LastKey As Integer = 0
            ' Reads the key back as the largest CHIAVE carrying this session id. It runs on the
            ' same transaction, so it sees the uncommitted row just inserted, whose key was the
            ' table maximum plus one.
            QT = "SELECT MAX(CHIAVE) FROM an_enti_rappf WHERE USERINUSE=?"
            Dim Reader1 As New OdbcCommand(QT, DBdata, DBdataTran)
            Reader1.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            ' An empty scalar result leaves Value as "", so LastKey stays 0 and that is what the
            ' method returns.
            Dim Value As String = Reader1.ExecuteScalar & ""
            If Value <> "" Then
                LastKey = Integer.Parse(Value)
            End If
            InserisciRappresentanteFiscale_Dati = LastKey

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs the modification in its own transaction, so the representative update and any
    ''' representatives added to shipment destinations are committed together or rolled back
    ''' together.
    ''' </summary>
    Public Function ModificaRappresentanteFiscale(ByVal Chiave As Integer, ByVal Denominazione As String, ByVal Nazione As Integer, _
                                                  ByVal PartitaIva As String, ByVal CodiceFiscale As String, ByVal Persona As String, ByVal Nome As String, ByVal Cognome As String, _
                                                  ByVal Titolo As String, ByVal CodEori As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The inner overload reports failure as False instead of throwing. This turns False
            ' into an exception so the catch can roll back.
            If ModificaRappresentanteFiscale(DBdata, DBdataTran, Chiave, Denominazione, Nazione, PartitaIva, CodiceFiscale, Persona, Nome, Cognome, Titolo, CodEori) = False Then
                Throw New Exception("er_ModificaRappresentanteFiscale")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            ModificaRappresentanteFiscale = True

        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, so there is
            ' nothing to roll back in that case.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ModificaRappresentanteFiscale = False
        Finally
            ' Closes a connection left open by an exception. On success the explicit Close above
            ' has already run, so this does nothing.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the existing representative and its element. When the element is a customer that is
    ''' its own billing customer, the new data is also inserted as a representative for each
    ''' shipment destination that has none. Only then is the representative row updated. Inserts may
    ''' already have run when it returns False, so the caller must roll back.
    ''' </summary>
    Public Function ModificaRappresentanteFiscale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Denominazione As String, ByVal Nazione As Integer, _
                                                  ByVal PartitaIva As String, ByVal CodiceFiscale As String, ByVal Persona As String, ByVal Nome As String, ByVal Cognome As String, _
                                                  ByVal Titolo As String, ByVal CodEori As String) As Boolean
        Try

            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim QT As String

            ' The lookup runs on the caller's transaction, so it can see rows written earlier in
            ' the same transaction.
            Dim Rappresentante As RappresentanteFiscale = PrelevaAnagraficaRappresentanteFiscale(DBdata, DBdataTran, Chiave)

            ' A key <= 0 from the lookup is treated as "not found", and the missing key is put
            ' into the error text.
            If Rappresentante.Chiave <= 0 Then Throw New Exception("er_PrelevaAnagraficaRappresentanteFiscale_" & Chiave)

            ' Fetches the owning element without its addresses. A null or blank Codice below
            ' counts as "element not found".
            Dim StrutturaElemento As FunzioniElementi.AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBdataTran, Rappresentante.Elemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)

            If If(StrutturaElemento.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Rappresentante.Elemento)

            'Verifico se è cliente+cliente fatturazione
            If StrutturaElemento.Tipo = "CLIENTE" AndAlso StrutturaElemento.Codice = StrutturaElemento.ClienteFatturazione Then
                'Aggiungo rappresentante alle spedizioni che non abbiano definito un rappresentante
                Dim Lista As ArrayList = PrelevaListaClientiSpedizioni(DBdata, DBdataTran, StrutturaElemento.Codice, False, False, True, False, False, False)
                ' Nothing from the list lookup means failure. An empty list is valid and simply
                ' adds nothing.
                If Lista Is Nothing Then Throw New Exception("er_PrelevaListaClientiSpedizioni_" & StrutturaElemento.Codice)

                For Each Ele As AnagraficaElementi In Lista
                    'Inserisco rappresentante se prima non si è associata nessuna anagrafica
                    If Ele.RappresentanteFiscale.Chiave = 0 Then
                        ' Any single insert returning 0 or -1 aborts the whole modification. For
                        ' example, a billing customer with three destinations, one of which
                        ' already has a representative, gets two new rows carrying the same values
                        ' as the update below. The existing destination representative is left
                        ' unchanged.
                        If InserisciRappresentanteFiscale(DBdata, DBdataTran, Ele.Tipo, Ele.Codice, Denominazione, Nazione, _
                                                          PartitaIva, CodiceFiscale, Persona, Nome, Cognome, Titolo, CodEori) <= 0 Then Throw New Exception("er_inserisciRappresentanteFiscale_Ele_" & Ele.Codice)
                    End If
                Next
            End If

            ' The update matches on CHIAVE alone and rewrites the audit columns and every data
            ' column. INUSE, USERINUSE, DITTA and STATO are not touched.
            QT = "UPDATE an_enti_rappf"
            QT &= " Set PWDATA=CURRENT_TIMESTAMP,"
            QT &= " PWUTENTE=?,"
            QT &= " PWPROGRAMMA=?,"
            QT &= " DENOMINAZIONE=?,"
            QT &= " NAZIONE=?,"
            QT &= " PARTITAIVA=?,"
            QT &= " CODICEFISCALE=?,"
            QT &= " PERSONA=?,"
            QT &= " NOME=?,"
            QT &= " COGNOME=?,"
            QT &= " TITOLO=?,"
            QT &= " CODEORI=?"
            QT &= " WHERE CHIAVE=?"

            Dim Reader As New OdbcCommand(QT, DBdata, DBdataTran)
            Reader.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Reader.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Reader.Parameters.AddWithValue("@DENOMINAZIONE", Utility.ValidateString(If(Denominazione, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@NAZIONE", Nazione)
            Reader.Parameters.AddWithValue("@PARTITAIVA", Utility.ValidateString(If(PartitaIva, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@CODICEFISCALE", Utility.ValidateString(If(CodiceFiscale, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@PERSONA", Utility.ValidateString(If(Persona, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@NOME", Utility.ValidateString(If(Nome, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@COGNOME", Utility.ValidateString(If(Cognome, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@TITOLO", Utility.ValidateString(If(Titolo, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@CODEORI", Utility.ValidateString(If(CodEori, ""), TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            Reader.Parameters.AddWithValue("@CHIAVE", Chiave)
            ' Zero affected rows is treated as failure, so the caller also rolls back any
            ' destination inserts made above.
            If Reader.ExecuteNonQuery <= 0 Then Throw New Exception("er_ModificaRappresentanteFiscale_" & Chiave)

            ModificaRappresentanteFiscale = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ModificaRappresentanteFiscale = False
        End Try
    End Function


    ''' <summary>
    ''' Wraps the cancel in its own transaction so that a failed flag update is rolled back.
    ''' </summary>
    Public Function AnnullaRappresentante(ByVal Key As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If AnnullaRappresentante(DBdata, DBdataTran, Key) = False Then Throw New Exception("er_AnnullaRappresentante_" & Key)

            DBdataTran.Commit()

            DBdata.Close()

            AnnullaRappresentante = True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            AnnullaRappresentante = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Marks one representative as cancelled by setting STATO to "A", without deleting it. Filters
    ''' are raw SQL fragments: Key is an Integer, so it is concatenated as a number, and the company
    ''' code has its apostrophes doubled so it stays inside the quoted literal.
    ''' </summary>
    Public Function AnnullaRappresentante(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Key As Integer) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim Filtri As New System.Collections.Specialized.StringCollection

            Filtri.Add("CHIAVE =" & Key)
            Filtri.Add("DITTA='" & (Login.Azienda & "").Replace("'", "''") & "'")

            ' Exactly one row must be flagged. A key belonging to another company, or a key that
            ' does not exist, matches nothing and fails.
            If Utility.SetFlag(DBdata, DBdataTran, "an_enti_rappf", "A", "STATO", Filtri) <> 1 Then Throw New Exception("er_AnnullaRappresentante")

            AnnullaRappresentante = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AnnullaRappresentante = False
        End Try
    End Function


    ''' <summary>
    ''' Wraps the restore in its own transaction, following the same commit or rollback pattern as
    ''' the cancel.
    ''' </summary>
    Public Function RipristinaRappresentante(ByVal Key As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If RipristinaRappresentante(DBdata, DBdataTran, Key) = False Then Throw New Exception("er_RipristinaRappresentante")

            DBdataTran.Commit()

            DBdata.Close()

            RipristinaRappresentante = True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            RipristinaRappresentante = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restores a cancelled representative by setting STATO back to "", using the same key and
    ''' company filters as the cancel.
    ''' </summary>
    Public Function RipristinaRappresentante(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Key As Integer) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim Filtri As New System.Collections.Specialized.StringCollection


            Filtri.Add("CHIAVE=" & Key)
            Filtri.Add("DITTA='" & (Login.Azienda & "").Replace("'", "''") & "'")

            ' As with the cancel, only a single-row result counts as success.
            If Utility.SetFlag(DBdata, DBdataTran, "an_enti_rappf", "", "STATO", Filtri) <> 1 Then Throw New Exception("er_RipristinaRappresentante")

            RipristinaRappresentante = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RipristinaRappresentante = False
        End Try
    End Function


    ''' <summary>
    ''' Physically deletes one representative row in its own transaction.
    ''' </summary>
    Public Function EliminaRappresentante(ByVal Key As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If EliminaRappresentante(DBdata, DBdataTran, Key) = False Then Throw New Exception("er_EliminaRappresentante_" & Key)

            DBdataTran.Commit()

            DBdata.Close()

            EliminaRappresentante = True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            EliminaRappresentante = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Unlike the cancel and restore methods, the delete filter contains only CHIAVE and no DITTA
    ''' condition.
    ''' </summary>
    Public Function EliminaRappresentante(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Key As Integer) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim Filtri As New System.Collections.Specialized.StringCollection


            Filtri.Add("CHIAVE=" & Key)

            ' Success requires Utility.DeleteRecord to report exactly one row.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_rappf", Filtri, True) <> 1 Then Throw New Exception("er_EliminaRappresentante")


            EliminaRappresentante = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaRappresentante = False
        End Try

    End Function

#End Region


#Region "Parametri aggiuntivi elementi"


    ''' <summary>
    ''' Inserts one extra parameter in its own transaction. Here the error is logged before the
    ''' rollback, the reverse of the order used in the representative wrappers.
    ''' </summary>
    Public Function InserisciParametriAggiuntivi(ByVal Elemento As String, ByVal TipoElemento As String, ByVal Campo As String, ByVal Valore As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If InserisciParametriAggiuntivi(DBdata, DBdataTran, Elemento, TipoElemento, Campo, Valore) = False Then Throw New Exception("er_InserisciParametriAggiuntivi_" & Elemento)

            DBdataTran.Commit()


            DBdata.Close()
            InserisciParametriAggiuntivi = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            InserisciParametriAggiuntivi = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Adds one element, type, field and value row for the current company with STATO "". Nothing
    ''' here checks whether the same field already exists for that element, and no key is generated
    ''' or returned.
    ''' </summary>
    Public Function InserisciParametriAggiuntivi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Elemento As String, ByVal TipoElemento As String, ByVal Campo As String, ByVal Valore As String) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim QT As String
            ' Unlike the representative insert, USERINUSE and PRGINUSE are both stored as ''. The
            ' seven placeholders are PWUTENTE, PWPROGRAMMA, DITTA, ELEMENTO, TIPOELEMENTO, CAMPO
            ' and VALORE, in the same order as the AddWithValue calls below.
            QT = "INSERT INTO an_enti_pagg (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,ELEMENTO,TIPOELEMENTO,CAMPO,VALORE)"
            QT &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            QT &= "?,"
            QT &= "'',"
            QT &= "?,?,?,?)"

            Dim LeggiScadenzaCliente As New OdbcCommand(QT, DBdata, DBdataTran)
            LeggiScadenzaCliente.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            LeggiScadenzaCliente.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            LeggiScadenzaCliente.Parameters.AddWithValue("@DITTA", Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            ' Elemento, TipoElemento and Campo reach Utility.ValidateString directly, without the
            ' If(x, "") guard used in the representative methods.
            LeggiScadenzaCliente.Parameters.AddWithValue("@ELEMENTO", Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            LeggiScadenzaCliente.Parameters.AddWithValue("@TIPOELEMENTO", Utility.ValidateString(TipoElemento, TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            LeggiScadenzaCliente.Parameters.AddWithValue("@CAMPO", Utility.ValidateString(Campo, TelnoVan.TelnoVan.MatchType.SOLO_NUMERI_LETTERE_SPAZI) & "")
            ' The value is the only text that skips Utility.ValidateString: only Nothing is turned
            ' into "". The stored text therefore keeps any characters the caller sends.
            LeggiScadenzaCliente.Parameters.AddWithValue("@VALORE", Valore & "")
            ' Zero inserted rows counts as failure.
            If LeggiScadenzaCliente.ExecuteNonQuery <= 0 Then Throw New Exception("er_inserisciparametroaggiuntivo")


            InserisciParametriAggiuntivi = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciParametriAggiuntivi = False
        End Try
    End Function


    ''' <summary>
    ''' Deletes all extra parameters of one element in its own transaction.
    ''' </summary>
    Public Function EliminaParametriAggiuntivi(ByVal CodiceElemento As String, ByVal TipoElemento As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If EliminaParametriAggiuntivi(DBdata, DBdataTran, CodiceElemento, TipoElemento) = False Then Throw New Exception("er_EliminaParametriAggiuntivi_" & CodiceElemento)

            DBdataTran.Commit()


            DBdata.Close()
            EliminaParametriAggiuntivi = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            EliminaParametriAggiuntivi = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Deletes every an_enti_pagg row that matches company, element code and element type, whatever
    ''' the field or STATO. The filter values are quoted by doubling apostrophes, and a null code or
    ''' type is matched as "".
    ''' </summary>
    Public Function EliminaParametriAggiuntivi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String, ByVal TipoElemento As String) As Boolean

        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim Filtri As New System.Collections.Specialized.StringCollection

            Filtri.Add("DITTA='" & (Login.Azienda & "").Replace("'", "''") & "'")
            Filtri.Add("ElEMENTO='" & If(CodiceElemento, "").Replace("'", "''") & "'")
            Filtri.Add("TIPOElEMENTO='" & If(TipoElemento, "").Replace("'", "''") & "'")

            ' When no row matches, this throws, so deleting the parameters of an element that has
            ' none returns False and makes the outer overload roll back.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_pagg", Filtri, True) <= 0 Then Throw New Exception("er_eliminaparametriaggiuntivi")


            EliminaParametriAggiuntivi = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaParametriAggiuntivi = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the rows of a single field of one element in its own transaction.
    ''' </summary>
    Public Function EliminaParametroAggiuntivo(ByVal CodiceElemento As String, ByVal TipoElemento As String, ByVal Parametri As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If EliminaParametroAggiuntivo(DBdata, DBdataTran, CodiceElemento, TipoElemento, Parametri) = False Then Throw New Exception("er_EliminaParametroAggiuntivo_" & CodiceElemento)

            DBdataTran.Commit()


            DBdata.Close()
            EliminaParametroAggiuntivo = True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            EliminaParametroAggiuntivo = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the same filters as EliminaParametriAggiuntivi plus CAMPO equal to Parametri. Every row
    ''' with that field name for the element is removed, so duplicates all go together.
    ''' </summary>
    Public Function EliminaParametroAggiuntivo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String, ByVal TipoElemento As String, ByVal Parametri As String) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim Filtri As New System.Collections.Specialized.StringCollection


            Filtri.Add("DITTA='" & (Login.Azienda & "").Replace("'", "''") & "'")
            Filtri.Add("ElEMENTO='" & If(CodiceElemento, "").Replace("'", "''") & "'")
            Filtri.Add("TIPOElEMENTO='" & If(TipoElemento, "").Replace("'", "''") & "'")
            Filtri.Add("CAMPO='" & If(Parametri, "").Replace("'", "''") & "'")

            ' At least one row must be deleted for success. Deleting a field that was never stored
            ' fails.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_enti_pagg", Filtri, True) <= 0 Then Throw New Exception("er_eliminaparametriaggiuntivi")


            EliminaParametroAggiuntivo = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaParametroAggiuntivo = False
        End Try
    End Function

    ''' <summary>
    ''' Has no transaction overload. It calls the Utility.SetFlag variant that takes a connection
    ''' string, so the flag change runs outside any caller's transaction. Every matching row gets
    ''' STATO "A", and success only needs at least one row.
    ''' </summary>
    Public Function AnnullaParametriAggiuntivi(ByVal CodiceElemento As String, ByVal TipoElemento As String) As Boolean
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            Dim Filtri As New System.Collections.Specialized.StringCollection

            Filtri.Add("DITTA='" & (Login.Azienda & "").Replace("'", "''") & "'")
            Filtri.Add("ElEMENTO='" & If(CodiceElemento, "").Replace("'", "''") & "'")
            Filtri.Add("TIPOElEMENTO='" & If(TipoElemento, "").Replace("'", "''") & "'")

            If Utility.SetFlag(Login.DBAziendaString, "an_enti_pagg", "A", "STATO", Filtri) <= 0 Then Throw New Exception("er_annullaparametroaggiuntivo")


            AnnullaParametriAggiuntivi = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AnnullaParametriAggiuntivi = False
        End Try
    End Function
    ''' <summary>
    ''' Mirrors the cancel above but sets STATO back to "". With no As clause, the Boolean result
    ''' reaches callers typed as Object.
    ''' </summary>
    Public Function RipristinaParametriAggiuntivi(ByVal CodiceElemento As String, ByVal TipoElemento As String)
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            Dim Filtri As New System.Collections.Specialized.StringCollection

            Filtri.Add("DITTA='" & (Login.Azienda & "").Replace("'", "''") & "'")
            Filtri.Add("ElEMENTO='" & If(CodiceElemento, "").Replace("'", "''") & "'")
            Filtri.Add("TIPOElEMENTO='" & If(TipoElemento, "").Replace("'", "''") & "'")

            If Utility.SetFlag(Login.DBAziendaString, "an_enti_pagg", "", "STATO", Filtri) <= 0 Then Throw New Exception("er_annullaparametroaggiuntivo")


            RipristinaParametriAggiuntivi = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RipristinaParametriAggiuntivi = False
        End Try
    End Function

    ''' <summary>
    ''' Read-only, so it opens a connection without a transaction. It returns Nothing on any error
    ''' and an empty list when the company has no configuration rows.
    ''' </summary>
    Public Function RecuperaConfigurazioneParametriAggiuntivi() As ArrayList
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaConfigurazioneParametriAggiuntivi = RecuperaConfigurazioneParametriAggiuntivi(DBdata)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaConfigurazioneParametriAggiuntivi = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds one ConfigurazioneParametroAggiuntivoElementi per pw_enti_confpagg row of the current
    ''' company, in the order the reader returns them. There is no ORDER BY, so the Ordine value is
    ''' carried along but not applied here. This read has no license check, and the company code is
    ''' passed without Utility.ValidateString, unlike the inserts.
    ''' </summary>
    Public Function RecuperaConfigurazioneParametriAggiuntivi(ByRef DBdata As OdbcConnection) As ArrayList
        Try

            Dim ListaParametriAggiuntivi As New ArrayList
            Dim QT As String
            QT = "SELECT * FROM pw_enti_confpagg WHERE DITTA=?"

            ' The command has no transaction argument, so this overload cannot join a transaction
            ' opened by a caller.
            Dim Reader As New OdbcCommand(QT, DBdata)
            Reader.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim Leggi As OdbcDataReader = Reader.ExecuteReader
            While Leggi.Read
                Dim Parametro As New ConfigurazioneParametroAggiuntivoElementi

                ' Each column is read with & "", which turns a null database value into "" before
                ' assignment.
                Parametro.Campo = Leggi("CAMPO") & ""
                ' The stored TIPO code is converted into a field type by
                ' Utility.RecuperaTipologiaCampoDaCodice instead of being kept as raw text.
                Parametro.TipologiaCampo = Utility.RecuperaTipologiaCampoDaCodice(Leggi("TIPO") & "")
                Parametro.Valore = Leggi("VALORE") & ""
                Parametro.DataBase = Leggi("DB") & ""
                Parametro.CampoCodice = Leggi("CAMPOCODICE") & ""
                Parametro.CampoDescrizione = Leggi("CAMPODESCRIZIONE") & ""
                Parametro.CondizioneRicerca = Leggi("CONDIZIONE") & ""
                ' OBBLIGATORIO, ORDINE and USAFILTRO are read as text and assigned directly, so
                ' any conversion depends on the types of these properties.
                Parametro.Obbligatorio = Leggi("OBBLIGATORIO") & ""
                Parametro.Ordine = Leggi("ORDINE") & ""

                Parametro.UtilizzaComeFiltro = Leggi("USAFILTRO") & ""

                ListaParametriAggiuntivi.Add(Parametro)
            End While
            Leggi.Close()


            ' The list is returned only after the reader is closed. Any exception, including a
            ' missing column name, yields Nothing instead of a partial list.
            RecuperaConfigurazioneParametriAggiuntivi = ListaParametriAggiuntivi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaConfigurazioneParametriAggiuntivi = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the configuration of a single field on a fresh connection. It returns Nothing when
    ''' the connection or the lookup throws, and the error is logged.
    ''' </summary>
    Public Function RecuperaConfigurazioneParametroAggiuntivo(ByVal Campo As String) As ConfigurazioneParametroAggiuntivoElementi
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaConfigurazioneParametroAggiuntivo = RecuperaConfigurazioneParametroAggiuntivo(DBdata, Campo)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaConfigurazioneParametroAggiuntivo = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


#End Region

End Class
