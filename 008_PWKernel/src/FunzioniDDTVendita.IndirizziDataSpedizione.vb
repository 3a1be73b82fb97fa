' Updates the delivery and shipping dates on a sales DDT header and writes or rewrites the row in
' dt_ddtven_indi that records three addresses for that DDT: holder, billing customer and shipping.
' Several operations come as a group of overloads. One opens its own connection and transaction
' from Login.DBAziendaString, one starts a transaction on a connection the caller supplies, and
' one works inside a transaction the caller supplies. The first two delegate to the last, commit
' when it returns True and roll back when it returns False or throws. The core overloads catch
' every exception, log it with Login.Utente and return False, so callers learn of a failure only
' through the Boolean. The insert and the update of the address row choose their addresses in the
' same way, so a change to one should be repeated in the other.
Imports TelnoVan
Imports System.Collections.Specialized
Imports System.Math

Partial Public Class FunzioniDDTVendita


    'Funzioni per la modifica dei DDT di vendita
    Public Function ModificaDataConsegnaReale(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal DataConsegnaReale As Date, ByVal SovrascriviSePresente As Boolean) As Boolean
        ' Works only inside the caller's transaction and never commits or rolls back. It returns
        ' False after logging when the header cannot be read or when SetFlag does not report
        ' exactly one changed row. An existing date is replaced only when SovrascriviSePresente is
        ' True.
        Try

            'Formatto la data nel formato accettato dal database
            Dim StringaData As String = Utility.FormatDateTime(DataConsegnaReale, "yyyy-MM-dd HH:mm:ss")

            'Determino la chiave primaria sulla quale effettuare la modifica
            Dim Keys As New StringCollection
            ' Keys holds a single condition built from the DDT key and is passed to SetFlag along
            ' with the table and column to change. For example, ChiaveDDT 42 gives "CHIAVE=42".
            Keys.Add("CHIAVE=" & ChiaveDDT)


            'Recupero i dati PRIMA dell'aggiornamento
            Dim DDTVend As New FunzioniDDTVendita(Login)
            ' A second FunzioniDDTVendita built with the same Login reads the header over the
            ' connection and transaction passed in, so the read is part of the same unit of work
            ' as the update.
            Dim DatiDDT As FunzioniDDTVendita.TestataDDTVendita = DDTVend.RecuperaTestataDDTVendita(DBData, DBDataTran, ChiaveDDT)
            ' A Chiave of zero or less is taken to mean the header was not found. The exception is
            ' caught below, so the method returns False without touching the table.
            If DatiDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & ChiaveDDT)

            'Se il flag "sovrascrivi se presente" è attivo, viene sovrascritto il valore del campo DataConsegnaReale.
            'Altrimenti, il valore di default del DB (0000-00-00 00:00:00) indica che il campo non è stato ancora valorizzato.
            'Quindi, se la data risulta ancora al valore iniziale, eseguo l'aggiornamento.

            If SovrascriviSePresente Then
                'Eseguo la modifica
                If Utility.SetFlag(DBData, DBDataTran, "dt_ddtven_head", (StringaData & "").Trim, "DATACONSEGNAREALE", Keys) <> 1 Then Throw New Exception("er_ModificaDataConsegnaReale_" & ChiaveDDT)
            Else
                ' Year 1 is the year of the default .NET Date value, which is what an unset date
                ' reads as here. Any other year means a date is already stored, and without
                ' overwrite the method leaves it alone and still returns True.
                If DatiDDT.DataConsegnaReale.Year = 1 Then
                    'Eseguo la modifica
                    If Utility.SetFlag(DBData, DBDataTran, "dt_ddtven_head", (StringaData & "").Trim, "DATACONSEGNAREALE", Keys) <> 1 Then Throw New Exception("er_ModificaDataConsegnaReale_" & ChiaveDDT)
                End If
            End If

            ' True covers both cases: the date was written, or it was kept because it was already
            ' set and overwrite was off.
            Return True
        Catch ex As Exception
            ' No rollback happens here because the transaction belongs to the caller. The caller
            ' decides what to do with the work already done in it.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone overload. It owns the connection and transaction, and the date change becomes
    ''' permanent only if the core overload returns True.
    ''' </summary>
    Public Function ModificaDataOraSpedizione(ByVal ChiaveDDT As Integer, ByVal DataOraSpedizione As Date, ByVal SovrascriviSePresente As Boolean) As Boolean
        Dim CNData As New Odbc.OdbcConnection
        Dim DBTData As Odbc.OdbcTransaction = Nothing
        Try
            CNData.ConnectionString = Login.DBAziendaString
            CNData.Open()
            DBTData = CNData.BeginTransaction
            ' Turning a False result into an exception sends it to the Catch, so commit and
            ' rollback each happen in one place.
            If ModificaDataOraSpedizione(CNData, DBTData, ChiaveDDT, DataOraSpedizione, SovrascriviSePresente) = False Then Throw New Exception("er_ModificaDataOraSpedizione_" & ChiaveDDT)
            DBTData.Commit()
            CNData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBTData is still Nothing if Open or BeginTransaction failed, so the check keeps the
            ' rollback from running on a transaction that was never started.
            If Not DBTData Is Nothing Then DBTData.Rollback()
            Return False
        Finally
            ' On success the connection was already closed after Commit. This check closes it on
            ' every path that left it open.
            If CNData.State <> ConnectionState.Closed Then CNData.Close()
        End Try
    End Function

    Public Function ModificaDataOraSpedizione(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal DataOraSpedizione As Date, ByVal SovrascriviSePresente As Boolean) As Boolean
        Try

            'Formatto la data nel formato accettato dal database
            Dim StringaData As String = Utility.FormatDateTime(DataOraSpedizione, "yyyy-MM-dd HH:mm:ss")

            'Determino la chiave primaria sulla quale effettuare la modifica
            Dim Keys As New StringCollection
            Keys.Add("CHIAVE=" & ChiaveDDT)

            'Recupero i dati PRIMA dell'aggiornamento
            Dim DatiDDT As FunzioniDDTVendita.TestataDDTVendita = RecuperaTestataDDTVendita(DBData, DBDataTran, ChiaveDDT)
            ' Unlike ModificaDataConsegnaReale, the header is read through this instance. A Chiave
            ' of zero or less again means not found and leads to False.
            If DatiDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & ChiaveDDT)

            'Se il flag "sovrascrivi se presente" è attivo, viene sovrascritto il valore del campo DataOraSpedizione.
            'Altrimenti, il valore di default del DB (0000-00-00 00:00:00) indica che il campo non è stato ancora valorizzato.
            'Quindi, se la data risulta ancora al valore iniziale, eseguo l'aggiornamento.
            If SovrascriviSePresente = True OrElse DatiDDT.DataOraSpedizione = Nothing Then
                'Eseguo la modifica
                If Utility.SetFlag(DBData, DBDataTran, "dt_ddtven_head", (StringaData & "").Trim, "DATAORASPEDIZIONE", Keys) <> 1 Then Throw New Exception("er_ModificaDataOraSpedizione_" & ChiaveDDT)
            End If

            ' The unset test above compares with Nothing, which is exactly 0001-01-01 00:00:00.
            ' Any other stored value counts as set and is kept unless overwrite is requested. True
            ' is returned whether or not the row changed.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone overload of the address insert. It opens its own connection and transaction and
    ''' commits only when the core overload returns True.
    ''' </summary>
    Public Function InserisciIndirizziDDTVendita(ByVal ChiaveDDT As Integer) As Boolean
        Dim CNData As New Odbc.OdbcConnection
        Dim DBTData As Odbc.OdbcTransaction = Nothing
        Try
            CNData.ConnectionString = Login.DBAziendaString
            CNData.Open()
            DBTData = CNData.BeginTransaction
            ' A False result from the core overload is turned into an exception so the Catch below
            ' rolls back.
            If InserisciIndirizziDDTVendita(CNData, DBTData, ChiaveDDT) = False Then Throw New Exception("er_InserisciIndirizzi")
            DBTData.Commit()
            CNData.Close()
            Return True
        Catch ex As Exception
            If Not DBTData Is Nothing Then DBTData.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CNData.State <> ConnectionState.Closed Then CNData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Starts its own transaction on a connection the caller has already opened. It commits or
    ''' rolls back that transaction itself but leaves the connection open for the caller.
    ''' </summary>
    Public Function InserisciIndirizziDDTVendita(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveDDT As Integer) As Boolean
        Dim DBTData As Odbc.OdbcTransaction = Nothing
        Try
            DBTData = DBdata.BeginTransaction
            If InserisciIndirizziDDTVendita(DBdata, DBTData, ChiaveDDT) = False Then Throw New Exception("er_InserisciIndirizziDDTVendita")
            DBTData.Commit()
            Return True
        Catch ex As Exception
            If Not DBTData Is Nothing Then DBTData.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Core insert. It reads the header, loads the holder's and billing customer's records, picks
    ''' three addresses and inserts one dt_ddtven_indi row, all on the caller's transaction.
    ''' </summary>
    Public Function InserisciIndirizziDDTVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean
        Try

            ' Both records are loaded in RecuperaDefault mode with every optional flag False. The
            ' code below takes element 0 of each Indirizzi list.
            Dim FunzEl As New FunzioniElementi(Login)
            Dim Testata As FunzioniDDTVendita.TestataDDTVendita = RecuperaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT)
            Dim AnagraficaIntestatario As FunzioniElementi.AnagraficaElementi = FunzEl.PrelevaAnagraficaElementi(DBdata, DBdataTran, Testata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
            Dim AnagraficaClienteFatturazione As FunzioniElementi.AnagraficaElementi = FunzEl.PrelevaAnagraficaElementi(DBdata, DBdataTran, Testata.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)

            'Indirizzo DDT
            Dim IndirizzoDDT As FunzioniElementi.AnagraficaIndirizzo
            ' The three address objects start as new empty instances. They are used only inside
            ' the If below, which replaces all three before building the SQL.
            IndirizzoDDT = New FunzioniElementi.AnagraficaIndirizzo
            'Indirizzo fatturazione
            Dim IndirizzoFatturazione As FunzioniElementi.AnagraficaIndirizzo
            IndirizzoFatturazione = New FunzioniElementi.AnagraficaIndirizzo
            'Indirizzo Spedizione
            Dim IndirizzoSpedizione As FunzioniElementi.AnagraficaIndirizzo
            IndirizzoSpedizione = New FunzioniElementi.AnagraficaIndirizzo

            ' When the holder has no addresses, no row is inserted and the method still returns
            ' True. The caller therefore cannot tell an insert from a skip by the result.
            If Not AnagraficaIntestatario.Indirizzi Is Nothing AndAlso AnagraficaIntestatario.Indirizzi.Count > 0 Then

                'Indirizzo del DDT (sempre quello di default dell'intestatario)
                IndirizzoDDT = AnagraficaIntestatario.Indirizzi(0)

                'Indirizzo fatturazione (dal cliente fatturazione)
                If AnagraficaClienteFatturazione.Indirizzi Is Nothing OrElse AnagraficaClienteFatturazione.Indirizzi(0) Is Nothing Then Throw New Exception("er_noidirizzi_" & AnagraficaClienteFatturazione.Codice)
                ' A billing customer whose Indirizzi is Nothing, or whose first entry is Nothing,
                ' raises an exception whose message includes the customer code, so the method
                ' returns False. An empty but non-Nothing list also throws on Indirizzi(0) and
                ' ends in the same Catch.
                IndirizzoFatturazione = AnagraficaClienteFatturazione.Indirizzi(0)

                'Indirizzo spedizione (usa quello del DDT, se impostato nella testata, quello di default dell'intestatario altrimenti)
                If Testata.IndirizzoAlternativo.Trim() <> "" AndAlso Testata.IndirizzoAlternativo.Trim() <> "0" Then
                    ' IndirizzoAlternativo is text holding a numeric address key, and blank or "0"
                    ' means none. For example, "17" loads address 17. A value that cannot be
                    ' converted to Integer makes CType throw, and the method returns False.
                    IndirizzoSpedizione = FunzEl.PrelevaAnagraficaIndirizzo(DBdata, DBdataTran, CType(Testata.IndirizzoAlternativo, Integer))
                Else
                    IndirizzoSpedizione = AnagraficaIntestatario.Indirizzi(0)
                End If

                'Inserisco le informazioni dell'indirizzo
                Dim Stringa As String
                ' The column list has 37 names: 13 header and bookkeeping columns, then 8 per
                ' address in the order DDT, billing, shipping. The VALUES built below must follow
                ' the same order one for one.
                Stringa = "INSERT INTO dt_ddtven_indi (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVEDDT, CODICEINTESTATARIO, RAGIONEINTESTATARIO, DATADDT, NUMERODDT, KINDI_INT, DESCRIZIONE_INT,"
                Stringa &= "INDIRIZZO_INT, CIVICO_INT, LOCALITA_INT, PROVINCIA_INT, CAP_INT, NAZIONE_INT, KINDI_CLIEFATT, DESCRIZIONE_CLIEFATT, INDIRIZZO_CLIEFATT, CIVICO_CLIEFATT, LOCALITA_CLIEFATT,"
                Stringa &= "PROVINCIA_CLIEFATT, CAP_CLIEFATT, NAZIONE_CLIEFATT, KINDI_CLIESPED, DESCRIZIONE_CLIESPED, INDIRIZZO_CLIESPED, CIVICO_CLIESPED, LOCALITA_CLIESPED, PROVINCIA_CLIESPED, CAP_CLIESPED, NAZIONE_CLIESPED) VALUES ("
                ' The ? markers are positional ODBC parameters filled by the three AddWithValue
                ' calls further down, in the order PWUTENTE, PWPROGRAMMA, DITTA. ODBC ignores the
                ' "@" names, so the order of those calls must match the order of the markers.
                Stringa &= "0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
                ' The DDT key is appended as a bare number without quotes.
                Stringa &= Testata.Chiave & ","
                ' Each text value is passed through Utility.ValidateString with TextSearch and
                ' then wrapped in single quotes.
                Stringa &= "'" & Utility.ValidateString(Testata.IntestatarioOriginale, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString((AnagraficaIntestatario.RagioneSociale & "").Trim, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                ' DataDDT, like each Codice further down, is appended as it is, without quotes or
                ' ValidateString, so its text form goes into the SQL unchanged.
                Stringa &= Testata.DataDDT & ","
                Stringa &= "'" & Utility.ValidateString(Testata.NumeroDDT, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                'Indirizzo DDT
                Stringa &= IndirizzoDDT.Codice & ","
                Stringa &= "'" & Utility.ValidateString(IndirizzoDDT.Descrizione, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoDDT.Via, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoDDT.Civico, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoDDT.Localita, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoDDT.Provincia, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoDDT.CAP, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoDDT.Nazione, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                'Indirizzo fatturazione
                Stringa &= IndirizzoFatturazione.Codice & ","
                Stringa &= "'" & Utility.ValidateString(IndirizzoFatturazione.Descrizione, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoFatturazione.Via, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoFatturazione.Civico, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoFatturazione.Localita, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoFatturazione.Provincia, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoFatturazione.CAP, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoFatturazione.Nazione, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                'Indirizzo Spedizione
                Stringa &= IndirizzoSpedizione.Codice & ","
                Stringa &= "'" & Utility.ValidateString(IndirizzoSpedizione.Descrizione, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoSpedizione.Via, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoSpedizione.Civico, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoSpedizione.Localita, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoSpedizione.Provincia, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= "'" & Utility.ValidateString(IndirizzoSpedizione.CAP, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                ' The last value has no trailing comma because the closing parenthesis is added
                ' right after it.
                Stringa &= "'" & Utility.ValidateString(IndirizzoSpedizione.Nazione, TelnoVan.TelnoVan.MatchType.TextSearch) & "'"

                Stringa &= ")"

                ' The command is bound to the caller's connection and transaction, so the insert
                ' is committed or rolled back together with the rest of that transaction.
                Dim Comando As New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
                Comando.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                Comando.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                ' If the statement itself fails, ExecuteScalar raises an exception, which the
                ' Catch below turns into False.
                If Comando.ExecuteScalar < 0 Then Throw New Exception("er_insermiento_" & Testata.Chiave)
            End If

            ' Reached both after a successful insert and when the holder had no addresses.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone overload of the address update, with the same connection and transaction handling
    ''' as the other standalone overloads.
    ''' </summary>
    Public Function ModificaIndirizziDDTVendita(ByVal ChiaveDDT As Integer) As Boolean
        Dim CNData As New Odbc.OdbcConnection
        Dim DBTData As Odbc.OdbcTransaction = Nothing
        Try
            CNData.ConnectionString = Login.DBAziendaString
            CNData.Open()
            DBTData = CNData.BeginTransaction
            If ModificaIndirizziDDTVendita(CNData, DBTData, ChiaveDDT) = False Then Throw New Exception("er_InserisciIndirizzi")
            DBTData.Commit()
            CNData.Close()
            Return True
        Catch ex As Exception
            If Not DBTData Is Nothing Then DBTData.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CNData.State <> ConnectionState.Closed Then CNData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Starts a transaction on the caller's open connection, commits or rolls it back itself, and
    ''' leaves the connection open.
    ''' </summary>
    Public Function ModificaIndirizziDDTVendita(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveDDT As Integer) As Boolean
        Dim DBTData As Odbc.OdbcTransaction = Nothing
        Try
            DBTData = DBdata.BeginTransaction
            If ModificaIndirizziDDTVendita(DBdata, DBTData, ChiaveDDT) = False Then Throw New Exception("er_InserisciIndirizzi")

            DBTData.Commit()
            Return True
        Catch ex As Exception
            If Not DBTData Is Nothing Then DBTData.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Core update. It picks the addresses the same way as the insert but rewrites an existing row
    ''' instead of adding one.
    ''' </summary>
    Public Function ModificaIndirizziDDTVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean
        Try
            Dim FunzEl As New FunzioniElementi(Login)
            'dati testata
            Dim Testata As FunzioniDDTVendita.TestataDDTVendita = RecuperaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT)
            ' Unlike the insert, this version stops with False when the header is not found.
            If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & ChiaveDDT)
            'dati intestatario
            Dim AnagraficaIntestatario As FunzioniElementi.AnagraficaElementi = FunzEl.PrelevaAnagraficaElementi(DBdata, DBdataTran, Testata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
            'dati cliente fatturazione
            Dim AnagraficaClienteFatturazione As FunzioniElementi.AnagraficaElementi = FunzEl.PrelevaAnagraficaElementi(DBdata, DBdataTran, Testata.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)

            'Indirizzo DDT
            Dim IndirizzoDDT As FunzioniElementi.AnagraficaIndirizzo
            IndirizzoDDT = New FunzioniElementi.AnagraficaIndirizzo
            'Indirizzo fatturazione
            Dim IndirizzoFatturazione As FunzioniElementi.AnagraficaIndirizzo
            IndirizzoFatturazione = New FunzioniElementi.AnagraficaIndirizzo
            'Indirizzo Spedizione
            Dim IndirizzoSpedizione As FunzioniElementi.AnagraficaIndirizzo
            IndirizzoSpedizione = New FunzioniElementi.AnagraficaIndirizzo

            ' With no holder addresses, nothing is updated and True is still returned.
            If Not AnagraficaIntestatario.Indirizzi Is Nothing AndAlso AnagraficaIntestatario.Indirizzi.Count > 0 Then
                'Indirizzo del DDT (sempre quello di default dell'intestatario)
                IndirizzoDDT = AnagraficaIntestatario.Indirizzi(0)

                'Indirizzo fatturazione (dal cliente fatturazione)
                If AnagraficaClienteFatturazione.Indirizzi Is Nothing OrElse AnagraficaClienteFatturazione.Indirizzi(0) Is Nothing Then Throw New Exception("er_noidirizzi_" & AnagraficaClienteFatturazione.Codice)
                ' Billing address rule as in the insert: a missing list or a missing first entry
                ' leads to False.
                IndirizzoFatturazione = AnagraficaClienteFatturazione.Indirizzi(0)

                'Indirizzo spedizione (usa quello del DDT, se impostato nella testata, quello di default dell'intestatario altrimenti)
                If Testata.IndirizzoAlternativo.Trim() <> "" AndAlso Testata.IndirizzoAlternativo.Trim() <> "0" Then
                    ' A non-blank, non-"0" IndirizzoAlternativo is converted to Integer and
                    ' loaded. Otherwise the holder's first address is used for shipping.
                    IndirizzoSpedizione = FunzEl.PrelevaAnagraficaIndirizzo(DBdata, DBdataTran, CType(Testata.IndirizzoAlternativo, Integer))
                Else
                    IndirizzoSpedizione = AnagraficaIntestatario.Indirizzi(0)
                End If

                'Aggiorno le informazioni dell'indirizzo
                Dim Stringa As String
                ' Sets the same data columns as the insert. The bookkeeping columns (INUSE,
                ' PWDATA, PWUTENTE, DITTA, STATO and the others) and CHIAVEDDT are not changed,
                ' and no parameters are bound.
                Stringa = "UPDATE dt_ddtven_indi SET "
                Stringa &= " CODICEINTESTATARIO = '" & Utility.ValidateString(Testata.IntestatarioOriginale, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " RAGIONEINTESTATARIO = '" & Utility.ValidateString((AnagraficaIntestatario.RagioneSociale & "").Trim, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " DATADDT = " & Testata.DataDDT & ","
                Stringa &= " NUMERODDT = '" & Utility.ValidateString(Testata.NumeroDDT, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                'Indirizzo DDT
                Stringa &= " KINDI_INT = " & IndirizzoDDT.Codice & ","
                Stringa &= " DESCRIZIONE_INT = '" & Utility.ValidateString(IndirizzoDDT.Descrizione, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " INDIRIZZO_INT = '" & Utility.ValidateString(IndirizzoDDT.Via, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " CIVICO_INT = '" & Utility.ValidateString(IndirizzoDDT.Civico, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " LOCALITA_INT = '" & Utility.ValidateString(IndirizzoDDT.Localita, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " PROVINCIA_INT = '" & Utility.ValidateString(IndirizzoDDT.Provincia, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " CAP_INT = '" & Utility.ValidateString(IndirizzoDDT.CAP, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " NAZIONE_INT = '" & Utility.ValidateString(IndirizzoDDT.Nazione, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                'Indirizzo fatturazione
                Stringa &= " KINDI_CLIEFATT = " & IndirizzoFatturazione.Codice & ","
                Stringa &= " DESCRIZIONE_CLIEFATT = '" & Utility.ValidateString(IndirizzoFatturazione.Descrizione, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " INDIRIZZO_CLIEFATT = '" & Utility.ValidateString(IndirizzoFatturazione.Via, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " CIVICO_CLIEFATT = '" & Utility.ValidateString(IndirizzoFatturazione.Civico, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " LOCALITA_CLIEFATT = '" & Utility.ValidateString(IndirizzoFatturazione.Localita, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " PROVINCIA_CLIEFATT = '" & Utility.ValidateString(IndirizzoFatturazione.Provincia, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " CAP_CLIEFATT = '" & Utility.ValidateString(IndirizzoFatturazione.CAP, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " NAZIONE_CLIEFATT = '" & Utility.ValidateString(IndirizzoFatturazione.Nazione, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                'Indirizzo Spedizione
                Stringa &= " KINDI_CLIESPED = " & IndirizzoSpedizione.Codice & ","
                Stringa &= " DESCRIZIONE_CLIESPED = '" & Utility.ValidateString(IndirizzoSpedizione.Descrizione, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " INDIRIZZO_CLIESPED = '" & Utility.ValidateString(IndirizzoSpedizione.Via, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " CIVICO_CLIESPED = '" & Utility.ValidateString(IndirizzoSpedizione.Civico, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " LOCALITA_CLIESPED = '" & Utility.ValidateString(IndirizzoSpedizione.Localita, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " PROVINCIA_CLIESPED = '" & Utility.ValidateString(IndirizzoSpedizione.Provincia, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                Stringa &= " CAP_CLIESPED = '" & Utility.ValidateString(IndirizzoSpedizione.CAP, TelnoVan.TelnoVan.MatchType.TextSearch) & "',"
                ' The last assignment has no trailing comma, so the WHERE clause can follow
                ' directly.
                Stringa &= " NAZIONE_CLIESPED = '" & Utility.ValidateString(IndirizzoSpedizione.Nazione, TelnoVan.TelnoVan.MatchType.TextSearch) & "'"

                ' The row is matched on CHIAVEDDT alone. If no row exists, nothing changes and
                ' True is still returned, so the caller must choose between insert and update, for
                ' example by using ControllaPresenzaIndirizzo.
                Stringa &= " WHERE CHIAVEDDT = " & Testata.Chiave

                Dim Comando As New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
                ' Errors in the UPDATE surface as exceptions from ExecuteScalar and end in the
                ' Catch.
                If Comando.ExecuteScalar < 0 Then Throw New Exception("er_insermiento_" & Testata.Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone existence check. It opens a transaction even though it only reads, and the commit
    ''' simply ends that transaction.
    ''' </summary>
    Public Function ControllaPresenzaIndirizzo(ByVal ChiaveFattura As Integer) As Boolean
        Dim CNData As New Odbc.OdbcConnection
        Dim DBTData As Odbc.OdbcTransaction = Nothing
        Try
            CNData.ConnectionString = Login.DBAziendaString
            CNData.Open()
            DBTData = CNData.BeginTransaction
            ' The result is kept in a variable so the transaction can be committed and the
            ' connection closed before the method returns.
            Dim StatoIndirizzo As Boolean = ControllaPresenzaIndirizzo(CNData, DBTData, ChiaveFattura)
            DBTData.Commit()
            CNData.Close()
            Return StatoIndirizzo
        Catch ex As Exception
            If Not DBTData Is Nothing Then DBTData.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' A failure returns False, the same value as "no row", so the caller cannot tell an
            ' error from a missing row.
            Return False
        Finally
            If CNData.State <> ConnectionState.Closed Then CNData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the check inside its own transaction on the caller's open connection and leaves the
    ''' connection open.
    ''' </summary>
    Public Function ControllaPresenzaIndirizzo(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveFattura As Integer) As Boolean
        Dim DBTData As Odbc.OdbcTransaction = Nothing
        Try
            DBTData = DBdata.BeginTransaction
            Dim StatoIndirizzo As Boolean = ControllaPresenzaIndirizzo(DBdata, DBTData, ChiaveFattura)
            DBTData.Commit()
            Return StatoIndirizzo
        Catch ex As Exception
            If Not DBTData Is Nothing Then DBTData.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts the address rows for the given key that belong to the current company. For example,
    ''' with Login.Azienda "01", rows whose DITTA is NULL, '' or '01' are counted and rows with '02'
    ''' are not.
    ''' </summary>
    Public Function ControllaPresenzaIndirizzo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveFattura As Integer) As Boolean
        Try

            Dim StringaSql As String = "SELECT COUNT(*) FROM dt_ddtven_indi" _
                            & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" _
                            & " AND CHIAVEDDT = " & ChiaveFattura

            Dim Comando As New Odbc.OdbcCommand(StringaSql, DBdata, DBdataTran)
            ' The single ? marker for DITTA is filled by position with Login.Azienda. The & ""
            ' turns a Nothing value into an empty string.
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' Any count above zero gives True, so duplicate rows for the same key also count as
            ' present.
            If Comando.ExecuteScalar > 0 Then Return True

            Return False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone overload. It delegates to the overload that takes a connection, a transaction and
    ''' CodiceElemento, commits when that returns True, and rolls back and returns False when it
    ''' returns False or throws.
    ''' </summary>
    Public Function BloccaRecordDDTInTransito(ByVal CodiceElemento As String) As Boolean
        Dim CNData As New Odbc.OdbcConnection
        Dim DBTData As Odbc.OdbcTransaction = Nothing
        Try
            CNData.ConnectionString = Login.DBAziendaString
            CNData.Open()
            DBTData = CNData.BeginTransaction
            ' A False result is turned into an exception so that the rollback in the Catch handles
            ' it.
            If BloccaRecordDDTInTransito(CNData, DBTData, CodiceElemento) = False Then Throw New Exception("er_BloccaRecordDDTInTransito")
            DBTData.Commit()
            CNData.Close()
            Return True
        Catch ex As Exception
            If Not DBTData Is Nothing Then DBTData.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CNData.State <> ConnectionState.Closed Then CNData.Close()
        End Try
    End Function

End Class
