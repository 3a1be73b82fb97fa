' Keeps one snapshot per sales order in dt_ordven_indi of three addresses: the holder's, the
' billing customer's and the shipping address. Each operation comes in three overloads. The first
' opens its own connection from Login.DBAziendaString. The second uses an open connection and runs
' its own transaction on it. The third does the work inside the caller's connection and
' transaction and never commits. Errors are logged through Utility.LogRecord and come back as
' Nothing or False, not as exceptions. Reads match rows whose DITTA equals Login.Azienda or is
' null or empty.
Imports System
Imports System.Data.Odbc
Imports System.Data
Imports TelnoVan
Imports System.Collections
Imports Ionic.Zip
Imports File = System.IO.File
Imports Path = System.IO.Path
Imports StreamReader = System.IO.StreamReader

Partial Public Class FunzioniOrdiniVendita


    ''' <summary>
    ''' Reads the current address snapshot on a private connection with no transaction. It returns
    ''' Nothing if anything fails, and the Finally block always releases the connection.
    ''' </summary>
    Public Function RecuperaUltimoIndizzoOrdVen(ByVal ChiaveOrdine As Integer) As IndizzoOrdineVendita
        Dim DBData As New OdbcConnection
        Try
            ' The connection is closed on the success path before returning; the Finally block
            ' closes it again only if it is still open, such as after an exception.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim RitornoRecord As IndizzoOrdineVendita
            Dim DBTran As OdbcTransaction = Nothing
            ' DBTran stays Nothing, so the worker overload builds its command without a
            ' transaction.
            RitornoRecord = RecuperaUltimoIndizzoOrdVen(DBData, DBTran, ChiaveOrdine)
            DBData.Close()
            Return RitornoRecord
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection and leaves it open. It passes Nothing as the transaction,
    ''' so the query runs outside any transaction the caller may have.
    ''' </summary>
    Public Function RecuperaUltimoIndizzoOrdVen(ByRef DBData As OdbcConnection, ByVal ChiaveOrdine As Integer) As IndizzoOrdineVendita
        Try
            Dim RitornoRecord As IndizzoOrdineVendita
            RitornoRecord = RecuperaUltimoIndizzoOrdVen(DBData, Nothing, ChiaveOrdine)
            Return RitornoRecord
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches the newest active snapshot for the order. On success it returns the first row mapped
    ''' by RiempiStrutturaIndirizzoOrdineVendita. If no row matches, it returns a new, empty
    ''' IndizzoOrdineVendita. On error it returns Nothing, so callers can tell "not found" apart
    ''' from "failed".
    ''' </summary>
    Public Function RecuperaUltimoIndizzoOrdVen(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As IndizzoOrdineVendita
        Try
            ' ChiaveOrdine is an Integer, so joining it into the text adds only digits. The single
            ' ? placeholder is the company. Rows with a non-empty STATO are left out, as are rows
            ' tagged with another company.
            Dim SQLString As String = "SELECT * FROM dt_ordven_indi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVEORDINE = " & ChiaveOrdine
            ' Sorting by PWDATA descending puts the most recently written row first. That is the
            ' only row the loop below reads.
            SQLString = SQLString & " ORDER BY PWDATA DESC"
            Dim RecordSet As DataTable
            Dim Comando As OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                Comando = New OdbcCommand(SQLString, DBData)
            Else
                Comando = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            ' OdbcCommand binds parameters by position, not by name, so this value fills the only
            ' ? in the query. Appending "" turns a Nothing company into an empty string.
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim Adattatore As OdbcDataAdapter = New OdbcDataAdapter(Comando)
            RecordSet = New DataTable
            Adattatore.Fill(RecordSet)
            Dim Enumeratore As IEnumerator
            Enumeratore = RecordSet.Rows.GetEnumerator
            Dim RicordRitornato As New IndizzoOrdineVendita
            ' The loop reads at most one row and leaves at once. When the table is empty,
            ' RicordRitornato keeps the blank instance created above.
            Do While Enumeratore.MoveNext
                RicordRitornato = RiempiStrutturaIndirizzoOrdineVendita(Enumeratore)
                Exit Do
            Loop
            Return RicordRitornato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction. It commits only when the worker reports success. A
    ''' False result is turned into an exception so that the Catch block rolls back, logs and
    ''' returns False.
    ''' </summary>
    Public Function InserisciIndirizziOrdiniVendita(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The worker has already logged its own exception before returning False, so one
            ' failure produces two log entries: the original and this marker.
            If InserisciIndirizziOrdiniVendita(DBData, DBDataTran, ChiaveOrdine) = False Then
                Throw New Exception("er_InserisciIndirizzi")
            End If
            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If Not (DBDataTran Is Nothing) Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Starts a transaction on the caller's connection, which must already be open. It commits or
    ''' rolls back that transaction itself but leaves the connection open.
    ''' </summary>
    Public Function InserisciIndirizziOrdiniVendita(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As Boolean

        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBDataTran = DBdata.BeginTransaction
            If InserisciIndirizziOrdiniVendita(DBdata, DBDataTran, ChiaveOrdine) = False Then
                Throw New Exception("er_InserisciIndirizzi")
            End If
            DBDataTran.Commit()
            Return True
        Catch ex As Exception
            If Not (DBDataTran Is Nothing) Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Loads the order header, then the holder's registry, then the billing customer's registry. It
    ''' then picks the three addresses and inserts one row inside the caller's transaction. If the
    ''' holder has no addresses, nothing is inserted and True is still returned.
    ''' </summary>
    Public Function InserisciIndirizziOrdiniVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean

        Dim StrSql As String
        Try

            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim Testata As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine)
            ' A header key of zero or less means the order could not be loaded. The exception
            ' stops the method before any registry lookups are made.
            If Testata.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataOrdineVendita_" & ChiaveOrdine)
            End If
            'recupero anagrafica cliente in fatt e intestatario 
            Dim Intestatario As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, Testata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
            If Trim(Intestatario.Codice) = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi" & Testata.IntestatarioOriginale)
            End If
            Dim ClienteFatturazione As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, Testata.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
            ' The billing customer goes through the same empty-code check.
            If Trim(ClienteFatturazione.Codice) = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & Testata.ClienteFatturazione)
            End If
            'Intestare qui gli indirrizzi
            Dim IndirizzoInt As New FunzioniElementi.AnagraficaIndirizzo
            Dim IndirizzoClieFatt As New FunzioniElementi.AnagraficaIndirizzo
            Dim IndirizzoClieSped As New FunzioniElementi.AnagraficaIndirizzo

            ' All three addresses are picked only when the holder has at least one address. The
            ' holder's first entry becomes the holder address.
            If Not Intestatario.Indirizzi Is Nothing AndAlso Intestatario.Indirizzi.Count > 0 Then

                IndirizzoInt = CType(Intestatario.Indirizzi.Item(0), FunzioniElementi.AnagraficaIndirizzo)
                ' The billing customer's first address is required; if it is missing, the
                ' er_noidirizzi_ exception aborts the insert.
                If ClienteFatturazione.Indirizzi Is Nothing OrElse ClienteFatturazione.Indirizzi.Item(0) Is Nothing Then
                    Throw New Exception("er_noidirizzi_" & ClienteFatturazione.Codice)
                Else
                    IndirizzoClieFatt = CType(ClienteFatturazione.Indirizzi.Item(0), FunzioniElementi.AnagraficaIndirizzo)
                End If
                ' A shipping key that is neither empty nor "0" is loaded as a separate address
                ' record. For example, "125" loads address 125, while "" or "0" falls back to the
                ' holder's first address. A non-numeric key makes CInt throw, which ends in the
                ' Catch block and returns False.
                If Testata.IndirizzoAlternativo & "" <> "" AndAlso Testata.IndirizzoAlternativo & "" <> "0" Then


                    IndirizzoClieSped = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBdata, DBdataTran, CInt(Testata.IndirizzoAlternativo))
                Else
                    IndirizzoClieSped = CType(Intestatario.Indirizzi.Item(0), FunzioniElementi.AnagraficaIndirizzo)

                End If

                ' The first eight values are fixed or bound. INUSE is 0, USERINUSE and PRGINUSE
                ' are empty, and PWDATA is the server's CURRENT_TIMESTAMP. The three ? are
                ' PWUTENTE, PWPROGRAMMA and DITTA in that order. STATO is an empty string, so
                ' RecuperaUltimoIndizzoOrdVen will find the new row.
                StrSql = "INSERT INTO dt_ordven_indi (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVEORDINE, CODICEINTESTATARIO, RAGIONEINTESTATARIO, DATAORDINE, NUMEROORDINE, "
                StrSql = StrSql & " KINDI_INT, DESCRIZIONE_INT,"
                StrSql = StrSql & "INDIRIZZO_INT, CIVICO_INT, LOCALITA_INT, PROVINCIA_INT, CAP_INT, NAZIONE_INT, KINDI_CLIEFATT, DESCRIZIONE_CLIEFATT, INDIRIZZO_CLIEFATT, CIVICO_CLIEFATT, LOCALITA_CLIEFATT,"
                StrSql = StrSql & "PROVINCIA_CLIEFATT, CAP_CLIEFATT, NAZIONE_CLIEFATT, KINDI_CLIESPED, DESCRIZIONE_CLIESPED, INDIRIZZO_CLIESPED, CIVICO_CLIESPED, LOCALITA_CLIESPED, PROVINCIA_CLIESPED, CAP_CLIESPED, NAZIONE_CLIESPED) VALUES ("
                StrSql = StrSql & "0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
                ' Numeric values such as the order key, the order date and the three address codes
                ' are joined in without quotes. Their string form is exactly what the database
                ' receives.
                StrSql = StrSql & Testata.Chiave & ","
                ' Each text value goes through Utility.ValidateString in DoubleQuote mode and is
                ' then wrapped in single quotes. New text columns should follow the same pattern.
                StrSql = StrSql & "'" & Utility.ValidateString(Testata.IntestatarioOriginale, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(Trim(Intestatario.RagioneSociale), TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & Testata.DataOrdine & ","
                StrSql = StrSql & "'" & Utility.ValidateString(Testata.NumeroOrdine, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"

                'sezioni campi.

                StrSql = StrSql & IndirizzoInt.Codice & ","
                ' Each address block writes seven text fields in the same order as the column
                ' list: description, then Via into the INDIRIZZO column, civic number, locality,
                ' province, CAP and nation.
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoInt.Descrizione, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoInt.Via, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoInt.Civico, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoInt.Localita, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoInt.Provincia, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoInt.CAP, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoInt.Nazione, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"

                'CLiente fatt

                StrSql = StrSql & IndirizzoClieFatt.Codice & ","
                ' The billing block mirrors the holder block and fills the _CLIEFATT columns.
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoClieFatt.Descrizione, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoClieFatt.Via, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoClieFatt.Civico, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoClieFatt.Localita, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoClieFatt.Provincia, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoClieFatt.CAP, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoClieFatt.Nazione, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"


                'cliente sped
                StrSql = StrSql & IndirizzoClieSped.Codice & ","
                ' The shipping block fills the _CLIESPED columns.
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoClieSped.Descrizione, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoClieSped.Via, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoClieSped.Civico, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoClieSped.Localita, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoClieSped.Provincia, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoClieSped.CAP, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                ' This is the last value, so it has no trailing comma, and the next line closes
                ' the VALUES list.
                StrSql = StrSql & "'" & Utility.ValidateString(IndirizzoClieSped.Nazione, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "'"
                StrSql = StrSql & ")"
                Dim Comando As New OdbcCommand(StrSql, DBdata, DBdataTran)
                ' Add parameters in the order of the ? placeholders: user, program, then company.
                ' Positional ODBC binding ignores the names given here.
                Comando.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                Comando.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                ' Database errors on the INSERT raise exceptions that reach the Catch block below.
                ' The comparison only adds a further check on the returned value.
                If Comando.ExecuteScalar < 0 Then
                    Throw New Exception("er_insermiento_" & Testata.Chiave)
                End If
            End If

            Return True
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper pattern as the insert. It reuses the er_InserisciIndirizzi marker text when the
    ''' worker reports failure.
    ''' </summary>
    Public Function ModificaIndirizziOrdineVendita(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If ModificaIndirizziOrdineVendita(DBData, DBDataTran, ChiaveOrdine) = False Then
                Throw New Exception("er_InserisciIndirizzi")
            End If
            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If Not (DBDataTran Is Nothing) Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Runs its own transaction on the caller's open connection, commits or rolls it back, and
    ''' leaves the connection open.
    ''' </summary>
    Public Function ModificaIndirizziOrdineVendita(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As Boolean

        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBDataTran = DBdata.BeginTransaction
            If ModificaIndirizziOrdineVendita(DBdata, DBDataTran, ChiaveOrdine) = False Then
                Throw New Exception("er_InserisciIndirizzi")
            End If
            DBDataTran.Commit()
            Return True
        Catch ex As Exception
            If Not (DBDataTran Is Nothing) Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Picks the same three addresses by the same rules as the insert and overwrites the snapshot
    ''' columns. An UPDATE that matches no row is not an error here, so it returns True even when no
    ''' snapshot exists. ControllaPresenzaIndirizzo is what detects that case.
    ''' </summary>
    Public Function ModificaIndirizziOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean

        Dim StrSql As String
        Try

            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim Testata As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine)
            ' Header, holder and billing-customer checks are the same as in the insert, and they
            ' fail with the same exception texts.
            If Testata.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataOrdineVendita_" & ChiaveOrdine)
            End If
            'recupero anagrafica cliente in fatt e intestatario 
            Dim Intestatario As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, Testata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
            If Trim(Intestatario.Codice) = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi" & Testata.IntestatarioOriginale)
            End If
            Dim ClienteFatturazione As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, Testata.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
            If Trim(ClienteFatturazione.Codice) = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & Testata.ClienteFatturazione)
            End If
            'Intestare qui gli indirrizzi
            Dim IndirizzoInt As New FunzioniElementi.AnagraficaIndirizzo
            Dim IndirizzoClieFatt As New FunzioniElementi.AnagraficaIndirizzo
            Dim IndirizzoClieSped As New FunzioniElementi.AnagraficaIndirizzo

            ' When the holder has no addresses, the UPDATE is skipped and True is returned, as
            ' with the insert.
            If Not Intestatario.Indirizzi Is Nothing AndAlso Intestatario.Indirizzi.Count > 0 Then

                IndirizzoInt = CType(Intestatario.Indirizzi.Item(0), FunzioniElementi.AnagraficaIndirizzo)
                If ClienteFatturazione.Indirizzi Is Nothing OrElse ClienteFatturazione.Indirizzi.Item(0) Is Nothing Then
                    Throw New Exception("er_noidirizzi_" & ClienteFatturazione.Codice)
                Else
                    IndirizzoClieFatt = CType(ClienteFatturazione.Indirizzi.Item(0), FunzioniElementi.AnagraficaIndirizzo)
                End If
                ' Same shipping rule: a key other than "" or "0" loads that address record;
                ' otherwise the holder's first address is used.
                If Testata.IndirizzoAlternativo & "" <> "" AndAlso Testata.IndirizzoAlternativo & "" <> "0" Then


                    IndirizzoClieSped = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBdata, DBdataTran, CInt(Testata.IndirizzoAlternativo))
                Else
                    IndirizzoClieSped = CType(Intestatario.Indirizzi.Item(0), FunzioniElementi.AnagraficaIndirizzo)

                End If

                ' The statement has no ? placeholders, so no parameters are added. PWDATA,
                ' PWUTENTE, PWPROGRAMMA, DITTA and STATO keep the values from the insert.
                StrSql = "UPDATE dt_ordven_indi SET "
                StrSql = StrSql & " CODICEINTESTATARIO = '" & Utility.ValidateString(Testata.IntestatarioOriginale, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " RAGIONEINTESTATARIO = '" & Utility.ValidateString(Trim(Intestatario.RagioneSociale), TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " DATAORDINE = " & Testata.DataOrdine & ","
                StrSql = StrSql & " NUMEROORDINE = '" & Utility.ValidateString(Testata.NumeroOrdine, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                'sezioni campi.
                StrSql = StrSql & " KINDI_INT = " & IndirizzoInt.Codice & ","
                StrSql = StrSql & " DESCRIZIONE_INT = '" & Utility.ValidateString(IndirizzoInt.Descrizione, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " INDIRIZZO_INT = '" & Utility.ValidateString(IndirizzoInt.Via, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " CIVICO_INT = '" & Utility.ValidateString(IndirizzoInt.Civico, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " LOCALITA_INT = '" & Utility.ValidateString(IndirizzoInt.Localita, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " PROVINCIA_INT = '" & Utility.ValidateString(IndirizzoInt.Provincia, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " CAP_INT = '" & Utility.ValidateString(IndirizzoInt.CAP, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " NAZIONE_INT = '" & Utility.ValidateString(IndirizzoInt.Nazione, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                'CLiente fatt
                StrSql = StrSql & " KINDI_CLIEFATT = " & IndirizzoClieFatt.Codice & ","
                StrSql = StrSql & " DESCRIZIONE_CLIEFATT = '" & Utility.ValidateString(IndirizzoClieFatt.Descrizione, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " INDIRIZZO_CLIEFATT = '" & Utility.ValidateString(IndirizzoClieFatt.Via, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " CIVICO_CLIEFATT = '" & Utility.ValidateString(IndirizzoClieFatt.Civico, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " LOCALITA_CLIEFATT = '" & Utility.ValidateString(IndirizzoClieFatt.Localita, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " PROVINCIA_CLIEFATT = '" & Utility.ValidateString(IndirizzoClieFatt.Provincia, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " CAP_CLIEFATT = '" & Utility.ValidateString(IndirizzoClieFatt.CAP, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " NAZIONE_CLIEFATT = '" & Utility.ValidateString(IndirizzoClieFatt.Nazione, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                'cliente sped
                StrSql = StrSql & " KINDI_CLIESPED = " & IndirizzoClieSped.Codice & ","
                StrSql = StrSql & " DESCRIZIONE_CLIESPED = '" & Utility.ValidateString(IndirizzoClieSped.Descrizione, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " INDIRIZZO_CLIESPED = '" & Utility.ValidateString(IndirizzoClieSped.Via, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " CIVICO_CLIESPED = '" & Utility.ValidateString(IndirizzoClieSped.Civico, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " LOCALITA_CLIESPED = '" & Utility.ValidateString(IndirizzoClieSped.Localita, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " PROVINCIA_CLIESPED = '" & Utility.ValidateString(IndirizzoClieSped.Provincia, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " CAP_CLIESPED = '" & Utility.ValidateString(IndirizzoClieSped.CAP, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "',"
                StrSql = StrSql & " NAZIONE_CLIESPED = '" & Utility.ValidateString(IndirizzoClieSped.Nazione, TelnoVan.TelnoVan.MatchType.DoubleQuote) & "'"

                ' The filter is only the order key, not DITTA or STATO. So every row for this
                ' order is overwritten, including rows the reads would skip.
                StrSql = StrSql & " WHERE CHIAVEORDINE = " & Testata.Chiave
                Dim Comando As New OdbcCommand(StrSql, DBdata, DBdataTran)
                ' Errors from the UPDATE surface as exceptions caught below, which log and return
                ' False.
                If Comando.ExecuteScalar < 0 Then
                    Throw New Exception("er_insermiento_" & Testata.Chiave)
                End If
            End If

            Return True
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Opens a connection and a transaction just to run the count. It returns False both when no
    ''' row exists and when the check fails, so a False result cannot tell the two apart.
    ''' </summary>
    Public Function ControllaPresenzaIndirizzo(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim RitornoBool As Boolean = ControllaPresenzaIndirizzo(DBData, DBDataTran, ChiaveOrdine)
            DBDataTran.Commit()
            DBData.Close()

            Return RitornoBool
        Catch ex As Exception
            If Not (DBDataTran Is Nothing) Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Runs its own transaction on the caller's open connection and leaves that connection open.
    ''' </summary>
    Public Function ControllaPresenzaIndirizzo(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As Boolean

        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBDataTran = DBdata.BeginTransaction
            Dim RitornoBool As Boolean = ControllaPresenzaIndirizzo(DBdata, DBDataTran, ChiaveOrdine)
            DBDataTran.Commit()
            Return RitornoBool
        Catch ex As Exception
            If Not (DBDataTran Is Nothing) Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Counts snapshot rows for the order that are visible to the current company. Unlike
    ''' RecuperaUltimoIndizzoOrdVen, it does not filter on STATO. For example, one row with STATO
    ''' 'X' gives a count of 1 and True, but the read would still return an empty structure.
    ''' </summary>
    Public Function ControllaPresenzaIndirizzo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean

        Dim StrSql As String
        Try

            StrSql = "SELECT COUNT(*) FROM dt_ordven_indi WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVEORDINE = " & ChiaveOrdine
            Dim Comando As New OdbcCommand(StrSql, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' COUNT(*) comes back from ExecuteScalar as an Object and is compared with zero. Any
            ' count of one or more gives True.
            If Comando.ExecuteScalar > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


End Class
