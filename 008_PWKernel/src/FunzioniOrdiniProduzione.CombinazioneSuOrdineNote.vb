Imports System.Web
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports OfficeOpenXml
Imports System.IO
Imports OfficeOpenXml.ConditionalFormatting
Imports OfficeOpenXml.Style
Imports System.Drawing

Partial Public Class FunzioniOrdiniProduzione

#Region "Funzioni PUBLIC"

#Region "Combinazione presse/stampi/mescole su ordine"

    ''' <summary>
    ''' Elimina un parametro relativo alla combinazione presse stampi mescole
    ''' </summary>
    ''' <param name="Chiave">Chiave del parametro</param>
    ''' <returns>TRUE/FALSE</returns>
    Public Function EliminaCombinazionePresseStampiMescoleSuOrdine_Parametri(ByVal Chiave As String) As Boolean

        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction()

            ' The inner overload already logs and returns False. Throwing here sends control to
            ' the Catch, so the transaction is rolled back instead of committed and the failure is
            ' logged a second time.
            If EliminaCombinazionePresseStampiMescoleSuOrdine_Parametri(DB, DBTran, Chiave) = False Then Throw New Exception("er_EliminaCombinazionePresseStampiMescoleDaOrdine_Parametri")

            DBTran.Commit()
            DB.Close()

            Return True

        Catch ex As Exception
            ' DBTran is still Nothing when Open or BeginTransaction failed, so in that case there
            ' is nothing to roll back.
            If Not DBTran Is Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' This closes the connection on the error paths, where the Close after Commit was
            ' never reached.
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Elimina un parametro relativo alla combinazione presse stampi mescole
    ''' </summary>
    ''' <param name="Chiave">Chiave del parametro</param>
    ''' <returns>TRUE/FALSE</returns>
    Public Function EliminaCombinazionePresseStampiMescoleSuOrdine_Parametri(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As Boolean

        Try
            Dim Condizione As StringCollection

            ' -- Preparo la condizione per l'eliminazione
            Condizione = New StringCollection
            ' Chiave & "" turns Nothing into an empty string before validation.
            Condizione.Add("CHIAVE='" & Utility.ValidateString(Chiave & "", MatchType.TuttaStringa) & "'")
            Dim res As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_prstme_para", Condizione, True)
            ' Exactly one parameter row must be deleted. A missing key gives 0 and fails, and more
            ' than one also fails, so the caller's rollback undoes the extra deletes.
            If res <> 1 Then
                Throw New Exception("er_EliminaCombinazionePresseStampiMescoleDaOrdine_Parametri")
            End If

            ' res can only be 1 here, and the Integer-to-Boolean conversion turns it into True.
            Return res

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Elimina una combinazione presse stampi mescole da un ordine e tutti i parametri associati
    ''' </summary>
    ''' <param name="Chiave">Chiave della combinazione</param>
    ''' <returns>TRUE/FALSE</returns>
    Public Function EliminaCombinazionePresseStampiMescoleSuOrdine(ByVal Chiave As String) As Boolean

        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction()

            ' The inner overload already logs and returns False. Throwing here sends control to
            ' the Catch, so the transaction is rolled back instead of committed.
            If EliminaCombinazionePresseStampiMescoleSuOrdine(DB, DBTran, Chiave) = False Then Throw New Exception("er_EliminaCombinazionePresseStampiMescoleDaOrdine")

            DBTran.Commit()
            DB.Close()

            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Elimina una combinazione presse stampi mescole da un ordine e tutti i parametri associati
    ''' </summary>
    ''' <param name="Chiave">Chiave della combinazione</param>
    ''' <returns>TRUE/FALSE</returns>
    Public Function EliminaCombinazionePresseStampiMescoleSuOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As Boolean

        Try
            Dim Condizione As StringCollection

            ' -- Preparo la condizione per l'eliminazione
            Condizione = New StringCollection
            Condizione.Add("CHIAVECOMBINAZIONE='" & Utility.ValidateString(Chiave & "", MatchType.TuttaStringa) & "'")
            ' The parameter rows of the combination are deleted first, with no count check,
            ' because a combination may have no parameters at all. They run in the caller's
            ' transaction, so they are restored only if that transaction is rolled back.
            Dim res As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_prstme_para", Condizione, True)

            Condizione = New StringCollection
            Condizione.Add("CHIAVE='" & Utility.ValidateString(Chiave & "", MatchType.TuttaStringa) & "'")
            res = Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_prstme", Condizione, True)
            ' The combination row must match exactly one row. Zero means the key was not found,
            ' and more than one also fails. Either way, the caller's rollback undoes the parameter
            ' deletes above.
            If res <> 1 Then Throw New Exception("er_EliminaCombinazionePresseStampiMescoleDaOrdine")

            ' res can only be 1 here, and the Integer-to-Boolean conversion turns it into True.
            Return res

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Modifica un parametro relativo alla combinazione
    ''' </summary>
    ''' <param name="ChiaveParametro">Chiave del parametro</param>
    ''' <param name="CodiceParametro">Codice del parametro</param>
    ''' <param name="ValoreTestuale">Valore testuale del parametro</param>
    ''' <param name="ValoreNumerico1">Valore numerico 1 del parametro</param>
    ''' <param name="ValoreNumerico2">Valore numerico 2 del parametro</param>
    ''' <param name="TipoTolleranza">Tipo tolleranza</param>
    ''' <param name="Tolleranza">Tolleranza</param>
    ''' <returns>True/False</returns>
    Public Function ModificaCombinazionePresseStampiMescoleSuOrdine_Parametri(ByVal ChiaveParametro As Integer, ByVal CodiceParametro As String, ByVal ValoreTestuale As String, _
                                                                              ByVal ValoreNumerico1 As Decimal, ByVal ValoreNumerico2 As Decimal, _
                                                                              ByVal TipoTolleranza As TipoTolleranza, ByVal Tolleranza As Decimal) As Boolean

        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction()

            If ModificaCombinazionePresseStampiMescoleSuOrdine_Parametri(DB, DBTran, ChiaveParametro, CodiceParametro, ValoreTestuale, ValoreNumerico1, ValoreNumerico2, TipoTolleranza, Tolleranza) = False Then Throw New Exception("er_ModificaCombinazionePresseStampiMescoleDaOrdine_Parametri")

            DBTran.Commit()
            DB.Close()

            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Modifica un parametro relativo alla combinazione
    ''' </summary>
    ''' <param name="ChiaveParametro">Chiave del parametro</param>
    ''' <param name="CodiceParametro">Codice del parametro</param>
    ''' <param name="ValoreTestuale">Valore testuale del parametro</param>
    ''' <param name="ValoreNumerico1">Valore numerico 1 del parametro</param>
    ''' <param name="ValoreNumerico2">Valore numerico 2 del parametro</param>
    ''' <param name="TipoTolleranza">Tipo tolleranza</param>
    ''' <param name="Tolleranza">Tolleranza</param>
    ''' <returns>True/False</returns>
    Public Function ModificaCombinazionePresseStampiMescoleSuOrdine_Parametri(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                                              ByVal ChiaveParametro As Integer, ByVal CodiceParametro As String, ByVal ValoreTestuale As String, _
                                                                              ByVal ValoreNumerico1 As Decimal, ByVal ValoreNumerico2 As Decimal, _
                                                                              ByVal TipoTolleranza As TipoTolleranza, ByVal Tolleranza As Decimal) As Boolean

        Try

            Dim FunzioniParametriTecniciProduzione As New FunzioniAnagrafiche(Me.Login)
            ' Description, type, comparison type, unit and decimals are copied from the
            ' specification of CodiceParametro onto the parameter row. The row therefore always
            ' takes these values from the code being written, not from what it held before.
            Dim Parametro As FunzioniAnagrafiche.SpecificaTecnica = FunzioniParametriTecniciProduzione.RecuperaSpecificaTecnica(DBdata, DBdataTran, CodiceParametro)

            Dim sql As String

            sql = "UPDATE dt_ordprz_prstme_para SET "
            sql = sql & " CODICEPARAMETRO='" & Utility.ValidateString(CodiceParametro, MatchType.TuttaStringa) & "',"
            sql = sql & " DESCRIZIONEPARAMETRO='" & Utility.ValidateString(Parametro.Descrizione, MatchType.TuttaStringa) & "',"
            sql = sql & " TIPOPARAMETRO=" & CInt(Parametro.Tipo) & ","
            sql = sql & " TIPOCONFRONTOPARAMETRO=" & CInt(Parametro.TipoConfronto) & ","
            sql = sql & " UM='" & Utility.ValidateString(Parametro.Um, MatchType.TuttaStringa) & "',"
            ' Math.Round accepts only 0 to 28 decimals. A Decimali outside that range throws in
            ' the rounding below, and the method returns False.
            sql = sql & " DECIMALI=" & Parametro.Decimali & ","

            sql = sql & " VALORETESTUALE='" & Utility.ValidateString(ValoreTestuale, MatchType.TuttaStringa) & "',"
            ' The value is rounded to the decimals set on the technical specification. Then the
            ' decimal comma that Decimal.ToString gives under a comma culture is swapped for the
            ' point the SQL text needs. With Decimali = 2, 12.346 becomes "12.35". Math.Round on a
            ' Decimal rounds halves to even, so 12.345 becomes "12.34".
            sql = sql & " VALORENUMERICO1=" & Math.Round(ValoreNumerico1, Parametro.Decimali).ToString().Replace(",", ".") & ","
            sql = sql & " VALORENUMERICO2=" & Math.Round(ValoreNumerico2, Parametro.Decimali).ToString().Replace(",", ".") & ","
            sql = sql & " TIPOTOLLERANZA=" & CInt(TipoTolleranza) & ","
            ' The tolerance is rounded to the same number of decimals as the two values.
            sql = sql & " TOLLERANZA=" & Math.Round(Tolleranza, Parametro.Decimali).ToString().Replace(",", ".")

            ' ChiaveParametro is an Integer, so it goes in unquoted. The delete methods compare
            ' CHIAVE as quoted text instead.
            sql = sql & " WHERE CHIAVE=" & ChiaveParametro

            Dim Comando As New OdbcCommand(sql, DBdata, DBdataTran)
            Dim ret As Integer = Comando.ExecuteNonQuery()

            ' Exactly one row must change. A key with no row gives 0, and the method returns
            ' False.
            If ret <> 1 Then Throw New Exception("er_ModificaCombinazionePresseStampiMescoleDaordine")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Restituisce la note associate ad una combinazione presse stampi mescole
    ''' </summary>
    ''' <param name="ChiaveCombinazione">Chiave della combinazione</param>
    ''' <returns>Collection di note</returns>
    Public Function RecuperaNoteCombinazionePresseStampiMescoleSuOrdine(ByVal ChiaveCombinazione As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Dim DB As New Odbc.OdbcConnection()

        Try

            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            ' The read runs on the open connection without a transaction.
            Dim DBTran As OdbcTransaction = Nothing
            Dim Note As ArrayList = RecuperaNoteCombinazionePresseStampiMescoleSuOrdine(DB, DBTran, ChiaveCombinazione, ModalitaRestituzione)
            DB.Close()
            Return Note

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing means failure, so callers must tell it apart from a returned list of notes.
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Restituisce la note associate ad una combinazione presse stampi mescole
    ''' </summary>
    ''' <param name="ChiaveCombinazione">Chiave della combinazione</param>
    ''' <returns>Collection di note</returns>
    Public Function RecuperaNoteCombinazionePresseStampiMescoleSuOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveCombinazione As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Try
            ' Passing Nothing as the transaction makes this read run outside any transaction.
            Return RecuperaNoteCombinazionePresseStampiMescoleSuOrdine(DBdata, Nothing, ChiaveCombinazione, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la note associate ad una combinazioen presse stampi mescole
    ''' </summary>
    ''' <param name="ChiaveCombinazione">Chiave della combinazione</param>
    ''' <returns>Collection di note</returns>
    Public Function RecuperaNoteCombinazionePresseStampiMescoleSuOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCombinazione As Integer, ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim Condizione As New StringCollection
            ' The combination key is an Integer and is compared unquoted.
            Condizione.Add("CHIAVECOMBINAZIONE=" & ChiaveCombinazione)
            ' The four audit columns are passed as the fields to exclude when the notes are read.
            Dim CampiEscludere As StringCollection = New StringCollection
            CampiEscludere.Add("UTENTECREAZIONE")
            CampiEscludere.Add("DATACREAZIONE")
            CampiEscludere.Add("UTENTEMODIFICA")
            CampiEscludere.Add("DATAMODIFICA")
            Dim Note As ArrayList = FunzioniCommenti.PrelevaNote(DBdata, DBdataTran, "dt_ordprz_prstme_note", ModalitaRestituzione, Condizione, CampiEscludere, True, "", "")
            Return Note

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera una nota relativa ad una combinazione presse stampi mescole
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della nota</param>
    ''' <param name="ModalitaRestituzione">Modalità con cui restituire la nota</param>
    ''' <returns>Struttura Nota</returns>
    Public Function RecuperaNotaCombinazionePresseStampiMescoleSuOrdine(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

        Dim DB As New Odbc.OdbcConnection()

        Try

            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            Dim DBTran As OdbcTransaction = Nothing
            ' The read runs on the open connection without a transaction, and Nothing is returned
            ' on failure.
            Dim nota As FunzioniCommenti.Nota = RecuperaNotaCombinazionePresseStampiMescoleSuOrdine(DB, DBTran, ChiaveNota, ModalitaRestituzione)
            DB.Close()
            Return nota

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Recupera una nota relativa ad una combinazione presse stampi mescole
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della nota</param>
    ''' <param name="ModalitaRestituzione">Modalità con cui restituire la nota</param>
    ''' <returns>Struttura Nota</returns>
    Public Function RecuperaNotaCombinazionePresseStampiMescoleSuOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

        Try
            Return RecuperaNotaCombinazionePresseStampiMescoleSuOrdine(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recupera una nota relativa ad una combinazione presse stampi mescole
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della nota</param>
    ''' <param name="ModalitaRestituzione">Modalità con cui restituire la nota</param>
    ''' <returns>Struttura Nota</returns>
    Public Function RecuperaNotaCombinazionePresseStampiMescoleSuOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota

        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim condizione As New StringCollection
            condizione.Add("CHIAVE=" & ChiaveNota)
            Return FunzioniCommenti.PrelevaNota(DBdata, DBdataTran, "dt_ordprz_prstme_note", ModalitaRestituzione, condizione, Nothing, True, Nothing)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una nuova nota all'interno di una combinazione presse stampi mescole
    ''' </summary>
    ''' <param name="ChiaveCombinazione">Chiave della combinazione alla quale è associata la nota</param>
    ''' <param name="Nota">Testo della nota</param>
    ''' <param name="UtenteCreazione">Utente che crea la nota</param>
    ''' <param name="DataCreazione">Data in cui viene creata la nota</param>
    ''' <param name="UtenteModifica">Utente che modifica la nota</param>
    ''' <param name="DataModifica">Data di modifica della nota</param>
    ''' <returns>Chiave della nota inserita, <=0 in caso di errore</returns>
    Public Function InserisciNotaCombinazionePresseStampiMescoleSuOrdine(ByVal ChiaveCombinazione As Integer, ByVal Nota As String, ByVal UtenteCreazione As String, ByVal DataCreazione As DateTime, ByVal UtenteModifica As String, ByVal DataModifica As DateTime) As Integer

        Dim DB As New Odbc.OdbcConnection()
        Dim DBTran As Odbc.OdbcTransaction = Nothing

        Try

            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction()

            Dim ret As Integer = InserisciNotaCombinazionePresseStampiMescoleSuOrdine(DB, DBTran, ChiaveCombinazione, Nota, UtenteCreazione, DataCreazione, UtenteModifica, DataModifica)
            ' The inner overload returns the key of the new note, or a value of 0 or less on
            ' failure. A failure is turned into an exception so nothing is committed.
            If ret <= 0 Then Throw New Exception("er_InserisciNotaCombinazionePresseStampiMescoleSuOrdine")

            DBTran.Commit()
            DB.Close()

            Return ret

        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' 0 is returned only on failure, because a successful call always yields a key above
            ' 0.
            Return 0
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una nuova nota all'interno di una combinazione presse stampi mescole
    ''' </summary>
    ''' <param name="ChiaveCombinazione">Chiave della combinazione alla quale è associata la nota</param>
    ''' <param name="Nota">Testo della nota</param>
    ''' <param name="UtenteCreazione">Utente che crea la nota</param>
    ''' <param name="DataCreazione">Data in cui viene creata la nota</param>
    ''' <param name="UtenteModifica">Utente che modifica la nota</param>
    ''' <param name="DataModifica">Data di modifica della nota</param>
    ''' <returns>Chiave della nota inserita, <=0 in caso di errore</returns>
    Public Function InserisciNotaCombinazionePresseStampiMescoleSuOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCombinazione As Integer, ByVal Nota As String, ByVal UtenteCreazione As String, ByVal DataCreazione As DateTime, ByVal UtenteModifica As String, ByVal DataModifica As DateTime) As Integer

        Try
            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim campi As New Hashtable
            campi.Add("CHIAVECOMBINAZIONE", ChiaveCombinazione)
            campi.Add("UTENTECREAZIONE", UtenteCreazione)
            ' Dates go in as text in the yyyy-MM-dd HH:mm:ss form. HH is the 24-hour hour, so no
            ' AM/PM marker is written.
            campi.Add("DATACREAZIONE", DataCreazione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            campi.Add("UTENTEMODIFICA", UtenteModifica)
            campi.Add("DATAMODIFICA", DataModifica.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            Dim ret As Integer = FunzioniCommenti.InserisciNuovoCommento(DBdata, DBdataTran, "dt_ordprz_prstme_note", campi, Nota, True, "", False, "", False)
            ' A key of 0 or less means the insert failed, and the caller receives 0.
            If ret <= 0 Then Throw New Exception("er_InserisciNuovoCommento")

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Modifica la nota relativa ad una combinazione presse stampi mescole
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della nota</param>
    ''' <param name="Nota">Nuovo testo del commento</param>
    ''' <returns>True/False</returns>
    Public Function ModificaNotaCombinazionePresseStampiMescoleSuOrdine(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal UtenteModifica As String, ByVal DataModifica As DateTime) As Boolean

        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction()

            If ModificaNotaCombinazionePresseStampiMescoleSuOrdine(DB, DBTran, ChiaveNota, Nota, UtenteModifica, DataModifica) = False Then Throw New Exception("er_ModificaNotaCombinazionePresseStampiMescoleSuOrdine")

            DBTran.Commit()
            DB.Close()

            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Modifica la nota relativa ad una combinazione presse stampi mescole
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della nota</param>
    ''' <param name="Nota">Nuovo testo del commento</param>
    ''' <returns>True/False</returns>
    Public Function ModificaNotaCombinazionePresseStampiMescoleSuOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal UtenteModifica As String, ByVal DataModifica As DateTime) As Boolean

        Try

            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim CampiAggiuntivi As New StringCollection
            CampiAggiuntivi.Add("UTENTEMODIFICA='" & Utility.ValidateString(UtenteModifica & "", MatchType.TuttaStringa) & "'")
            ' The modification user and date are passed as extra SET fragments alongside the new
            ' text. The user is validated, and & "" turns Nothing into an empty string.
            CampiAggiuntivi.Add("DATAMODIFICA='" & DataModifica.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'")

            If FunzioniCommenti.ModificaCommento(DBdata, DBdataTran, "dt_ordprz_prstme_note", CStr(ChiaveNota), Nota, CampiAggiuntivi, False, True) = False Then Throw New Exception("er_ModificaCommento")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Elimina la nota relativa ad una combinazione presse stampi mescole
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della nota</param>
    ''' <returns>True/False</returns>
    Public Function EliminaNotaCombinazionePresseStampiMescoleSuOrdine(ByVal ChiaveNota As Integer) As Boolean

        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction()

            If EliminaNotaCombinazionePresseStampiMescoleSuOrdine(DB, DBTran, ChiaveNota) = False Then Throw New Exception("er_EliminaNotaCombinazionePresseStampiMescoleSuOrdine")

            DBTran.Commit()
            DB.Close()

            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Elimina la nota relativa ad una combinazione presse stampi mescole
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della nota</param>
    ''' <returns>True/False</returns>
    Public Function EliminaNotaCombinazionePresseStampiMescoleSuOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean

        Try

            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)
            Dim Condizione As New StringCollection
            Condizione.Add("CHIAVE=" & ChiaveNota)
            ' The number of deleted rows is not checked here. The result depends only on what
            ' EliminaCommento returns.
            If FunzioniCommenti.EliminaCommento(DBdata, DBdataTran, "dt_ordprz_prstme_note", Condizione) = False Then Throw New Exception("er_EliminaCommento")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Modifica il livello delle segnalazioni della combinazione presse stampi mescole
    ''' </summary>
    ''' <param name="ChiaveCombinazione">Chiave della combinazione</param>
    ''' <param name="AttivaSegnalazione">TRUE/FALSE (attivazione segnalazione)</param>
    ''' <param name="NumeroEsitiNegativi">Il numero di esiti negativi da poter avere da quando viene inserito il componente o dall'ultima soluzione</param>
    ''' <returns>True/False</returns>
    Public Function ModificaLivelloSegnalazioniCombinazionePresseStampiMescoleSuOrdine(ByVal ChiaveCombinazione As Integer, ByVal AttivaSegnalazione As Boolean, ByVal NumeroEsitiNegativi As Integer) As Boolean

        Dim DB As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction()

            If ModificaLivelloSegnalazioniCombinazionePresseStampiMescoleSuOrdine(DB, DBTran, ChiaveCombinazione, AttivaSegnalazione, NumeroEsitiNegativi) = False Then Throw New Exception("er_ModificaLivelloSegnalazioniCombinazionePresseStampiMescoleSuOrdine")

            DBTran.Commit()
            DB.Close()

            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try

    End Function

    ''' <summary>
    ''' Modifica il livello delle segnalazioni della combinazione presse stampi mescole
    ''' </summary>
    ''' <param name="ChiaveCombinazione">Chiave della combinazione</param>
    ''' <param name="AttivaSegnalazione">TRUE/FALSE (attivazione segnalazione)</param>
    ''' <param name="NumeroEsitiNegativi">Il numero di esiti negativi da poter avere da quando viene inserito il componente o dall'ultima soluzione</param>
    ''' <returns>True/False</returns>
    Public Function ModificaLivelloSegnalazioniCombinazionePresseStampiMescoleSuOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveCombinazione As Integer, ByVal AttivaSegnalazione As Boolean, ByVal NumeroEsitiNegativi As Integer) As Boolean

        Try
            ' The flag is stored as 1 when AttivaSegnalazione is True and 0 otherwise.
            Dim Attiva As Integer = 0
            If AttivaSegnalazione = True Then Attiva = 1

            Dim i As Integer
            Dim sql As String

            ' -- Costruisco la query di aggiornamento
            sql = "UPDATE dt_ordprz_prstme"
            ' PWDATA is taken from the database clock through CURRENT_TIMESTAMP. PWUTENTE and
            ' PWPROGRAMMA come from the current login, with & "" turning Nothing into an empty
            ' string.
            sql = sql & " SET PWDATA=CURRENT_TIMESTAMP,"
            sql = sql & " PWUTENTE='" & Utility.ValidateString(Login.Utente & "", MatchType.TuttaStringa) & "',"
            sql = sql & " PWPROGRAMMA='" & Utility.ValidateString(Login.ApplicazioneDelTab & "", MatchType.TuttaStringa) & "',"
            sql = sql & " ATTIVASEGNALAZIONE=" & Attiva & ","
            ' NumeroEsitiNegativi is written as given, with no range check in this method.
            sql = sql & " NUMEROESITINEGATIVI=" & NumeroEsitiNegativi
            sql = sql & " WHERE CHIAVE=" & ChiaveCombinazione

            Dim cmd As OdbcCommand = New OdbcCommand(sql, DBData, DBDataTran)
            i = cmd.ExecuteNonQuery
            ' Exactly one combination row must change. An unknown key makes the method return
            ' False, and the wrapper then rolls back.
            If i <> 1 Then Throw New Exception("er_ModificaLivelloSegnalazioniCombinazionePresseStampiMescoleSuOrdine")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#End Region

#Region "Funzioni PRIVATE"

    ''' <summary>
    ''' This reads only the row at RigheDati.Current, so the caller must have moved the enumerator
    ''' onto a row first. The four date values are not read from the row; they are copied from the
    ''' arguments.
    ''' </summary>
    Private Function RiempiStrutturaCaricoProduzione(ByVal RigheDati As IEnumerator(Of DataRow), ByVal DataInizioProgr As Integer, ByVal DataFineProgr As Integer, ByVal DataInizioFase As Integer, ByVal DataFineFase As Integer) As CaricoProduzione

        Try
            Dim FasiProgr As CaricoProduzione
            FasiProgr = New CaricoProduzione
            FasiProgr.Chiave = RigheDati.Current("CHIAVE")

            ' & "" turns a null TIPORIGA into an empty string, and Trim removes padding, so "OR "
            ' still matches. A code outside the four cases leaves TipoRiga at its default value.
            Select Case (RigheDati.Current("TIPORIGA") & "").Trim
                Case "OR"
                    FasiProgr.TipoRiga = TipoRigaCaricoProduzione.OridineProduzioneRilevato
                Case "OP"
                    FasiProgr.TipoRiga = TipoRigaCaricoProduzione.OrdineProduzioneProgrammato
                Case "OL"
                    FasiProgr.TipoRiga = TipoRigaCaricoProduzione.OridineProduzionePrevisione
                Case "PP"
                    FasiProgr.TipoRiga = TipoRigaCaricoProduzione.PropostaProduzione
            End Select

            ' Each column is assigned directly from the row. If any conversion fails, the Catch
            ' logs it and the whole record is returned as Nothing.
            FasiProgr.Data = RigheDati.Current("DATA")
            FasiProgr.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            FasiProgr.ChiaveFase = RigheDati.Current("CHIAVEFASE")
            FasiProgr.ChiaveProgramma = RigheDati.Current("CHIAVEPROGRAMMA")
            FasiProgr.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            FasiProgr.UM = RigheDati.Current("UM")
            FasiProgr.Quantita = RigheDati.Current("QUANTITA")
            FasiProgr.TempoTotale = RigheDati.Current("TEMPOTOTALE")

            FasiProgr.Impianto = RigheDati.Current("IMPIANTO")
            FasiProgr.LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")
            FasiProgr.Reparto = RigheDati.Current("REPARTO")

            FasiProgr.DataInizioProgr = DataInizioProgr
            FasiProgr.DataFineProgr = DataFineProgr
            FasiProgr.DataInizioFase = DataInizioFase
            FasiProgr.DataFineFase = DataFineFase

            Return FasiProgr

        Catch ex As Exception
            ' Callers get Nothing, never a partly filled record, when any field fails.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region


End Class
