' Manages the element master table an_enti: it builds comma-separated code lists, inserts
' elements, edits their descriptive fields, alias and linked elements, and copies one element to a
' new code. Each write has a standalone overload that opens a connection from
' login.DBAziendaString and begins a transaction. It then calls the overload taking the caller's
' connection and transaction, and commits, or rolls back and returns False. The transactional
' insert and modify overloads check login.validLicense, stamp audit columns from login, and log
' exceptions through Utility.LogRecord instead of rethrowing. Supplier inserts and edits also
' update supplier invoice notifications through FunzioniFattureFornitore within the same
' transaction.
Partial Public Class FunzioniElementi

    ''' <summary>
    ''' Restituisce la lista elementi associati ad un determinato tipo elemento
    ''' </summary>
    ''' <param name="TipoElemento">Vuota per tutti i tipi, altrimenti il tipo di elemento che si vuole recuperare</param>
    ''' <param name="IsFatturazione">Se cliente stabilisce se è un cliente di fatturazione(default Tutti)</param>
    ''' <returns>Lista dei codici trovati separati da virgola</returns>
    Public Function PrelevaListaElementiDaTipo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal TipoElemento As String,
                                                Optional ByVal IsFatturazione As TelnoVan.TelnoVan.BooleanFilter = TelnoVan.TelnoVan.BooleanFilter.Tutti) As String
        Try
            Dim listaElementiTrovati As String = ""
            ' Rows whose DITTA is blank or null are shared and always listed alongside the current
            ' company's rows.
            Dim Sql As String = "SELECT CODICE FROM an_enti WHERE  (DITTA IS NULL OR DITTA= '' OR DITTA='" & login.Azienda & "')"

            ' A blank TipoElemento skips the TIPO filter and lists codes of every type.
            If (TipoElemento & "").Trim <> "" Then
                Sql = Sql & " AND TIPO = '" & Utility.ValidateString((TipoElemento & "").Trim, TelnoVan.TelnoVan.MatchType.exact) & "'"
                ' Only TrueVal narrows clients to those that are their own billing client (CODICE
                ' = CLIENTEFATTURAZIONE). FalseVal behaves like Tutti, and the flag is ignored for
                ' any type other than CLIENTE.
                If (TipoElemento & "").Trim = "CLIENTE" AndAlso IsFatturazione = TelnoVan.TelnoVan.BooleanFilter.TrueVal Then Sql = Sql & " AND CODICE=CLIENTEFATTURAZIONE"
            End If

            ' The command is first built without a transaction and is replaced by an enlisted one
            ' when the caller passes a transaction.
            Dim cmd As New Odbc.OdbcCommand(Sql, DBdata)
            If DBdataTran IsNot Nothing Then cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim adpt As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            adpt.Fill(dt)

            Dim row As System.Collections.IEnumerator = dt.Rows.GetEnumerator
            Dim errore As String = ""
            While row.MoveNext
                ' Each code is trimmed and followed by a comma; for example, rows "A01 " and "B02"
                ' give "A01,B02,".
                listaElementiTrovati &= (row.Current("CODICE") & "").Trim & ","
            End While
            ' Trailing commas are stripped, giving "A01,B02". No rows give "", the same value
            ' returned on error.
            If (listaElementiTrovati & "").Trim.EndsWith(",") Then listaElementiTrovati = (listaElementiTrovati & "").Trim.TrimEnd(",")

            Return listaElementiTrovati

        Catch ex As Exception
            Utility.LogRecord(ex, login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la lista dei codici associati ad un codice fornitore corrispondente. I codici fornitori sono separati da virgola
    ''' </summary>
    ''' <remarks>Vuota se non sono associati a fornitori correnti, altrimenti la lista dei codici fornitore separati da virgola</remarks>
    Public Function PrelevaListaElementiDaCodFornCorr(ByVal CodFornitoreCorr As String) As String
        ' Standalone read: it opens its own connection but no transaction, and the Finally block
        ' closes it if the delegate throws.
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = login.DBAziendaString
            DBdata.Open()

            Dim Ris = PrelevaListaElementiDaCodFornCorr(DBdata, Nothing, CodFornitoreCorr)

            DBdata.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, login.Utente)
            Return ""
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the same lookup on an existing connection, outside any transaction.
    ''' </summary>
    Public Function PrelevaListaElementiDaCodFornCorr(ByRef DBdata As Odbc.OdbcConnection, ByVal CodFornitoreCorr As String) As String
        Try
            Return PrelevaListaElementiDaCodFornCorr(DBdata, Nothing, CodFornitoreCorr)
        Catch ex As Exception
            Utility.LogRecord(ex, login.Utente)
            Return ""
        End Try
    End Function

    Public Function PrelevaListaElementiDaCodFornCorr(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                      ByVal CodFornitoreCorr As String) As String
        Try
            Dim listaElementiTrovati As String = ""
            ' Reads the view vl_enti_pfin instead of an_enti, with the same shared-or-current
            ' company rule.
            Dim Sql As String = "SELECT CODICE FROM vl_enti_pfin WHERE  (DITTA IS NULL OR DITTA= '' OR DITTA='" & login.Azienda & "')"

            ' A blank supplier code applies no CODFORNCORR filter, so every code of the company is
            ' listed rather than none.
            If (CodFornitoreCorr & "").Trim <> "" Then
                Sql = Sql & " AND CODFORNCORR = '" & Utility.ValidateString((CodFornitoreCorr & "").Trim, TelnoVan.TelnoVan.MatchType.exact) & "'"
            End If

            Dim cmd As New Odbc.OdbcCommand(Sql, DBdata)
            If DBdataTran IsNot Nothing Then cmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            Dim adpt As New Odbc.OdbcDataAdapter(cmd)
            Dim dt As New DataTable
            adpt.Fill(dt)

            Dim row As System.Collections.IEnumerator = dt.Rows.GetEnumerator
            Dim errore As String = ""
            ' Builds the list the same way as PrelevaListaElementiDaTipo: trimmed codes separated
            ' by commas, with the trailing comma removed afterwards.
            While row.MoveNext
                listaElementiTrovati &= (row.Current("CODICE") & "").Trim & ","
            End While
            If (listaElementiTrovati & "").Trim.EndsWith(",") Then listaElementiTrovati = (listaElementiTrovati & "").Trim.TrimEnd(",")

            Return listaElementiTrovati

        Catch ex As Exception
            Utility.LogRecord(ex, login.Utente)
            Return ""
        End Try
    End Function

#Region "Inserimento"

    ''' <summary>
    ''' Inserisce un elemento generico in anagrafica e restituisce il valore booleano del risultato
    ''' </summary>
    Public Function InserisciElemento(ByVal Codice As String, ByVal Tipo As String, ByVal AliasCodice As String, ByVal Elemento As String,
                                      ByVal Ragione As String, ByVal PartitaIva As String,
                                      ByVal CodiceFiscale As String, ByVal Persona As String, ByVal Lingua As String,
                                      ByVal Nazione As Integer, ByVal Zona As String, ByVal Valuta As String,
                                      ByVal CategoriaAppartenenza As String,
                                      ByVal ClienteFatturazione As String, ByVal Capozona As String, ByVal Agente As String,
                                      ByVal Associazione As String, ByVal Consorzio As String, ByVal Negozio As String,
                                      ByVal Sigla As String, ByVal AreaManager As String, ByVal Stato As String, ByVal ClasseISIC As String, ByVal Fascia As String) As Boolean
        ' Standalone insert: the barcode counter update and any notification changes made by the
        ' transactional overload commit with the new row or roll back with it.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not InserisciElemento(DBdata, DBdataTran, Codice, Tipo, AliasCodice, Elemento,
                                      Ragione, PartitaIva,
                                      CodiceFiscale, Persona,
                                      Lingua, Nazione,
                                      Zona, Valuta, CategoriaAppartenenza,
                                      ClienteFatturazione, Capozona, Agente,
                                      Associazione, Consorzio, Negozio,
                                      Sigla, AreaManager, Stato, ClasseISIC, Fascia) Then
                Throw New Exception("er_InserisciElemento")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserisce un elemento generico in anagrafica e restituisce il valore booleano del risultato
    ''' </summary>
    Public Function InserisciElemento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                      ByVal Codice As String, ByVal Tipo As String, ByVal AliasCodice As String, ByVal Elemento As String,
                                      ByVal Ragione As String, ByVal PartitaIva As String,
                                      ByVal CodiceFiscale As String, ByVal Persona As String, ByVal Lingua As String,
                                      ByVal Nazione As Integer, ByVal Zona As String, ByVal Valuta As String,
                                      ByVal CategoriaAppartenenza As String,
                                      ByVal ClienteFatturazione As String, ByVal Capozona As String, ByVal Agente As String,
                                      ByVal Associazione As String, ByVal Consorzio As String, ByVal Negozio As String,
                                      ByVal Sigla As String, ByVal AreaManager As String, ByVal Stato As String, Optional ByVal ClasseISIC As String = "", Optional ByVal Fascia As String = "") As Boolean
        Try
            If Not login.validLicense Then Throw New Exception("er_validLicence")
            Dim Sql As String
            ' Columns and values must stay aligned one to one. The values start with INUSE 0 and
            ' blank PRGINUSE and USERINUSE, followed by audit, STATO, company and the caller's
            ' values. BARCODE sits between VALUTA and CATEGORIAAPPARTENENZA.
            Sql = "INSERT INTO an_enti (INUSE,PRGINUSE,USERINUSE,PWUTENTE,PWPROGRAMMA,STATO,DITTA,TIPO,CODICE,ALIASCODICE,ELEMENTO,"
            Sql &= "RAGIONE,PARTITAIVA,CODICEFISCALE,PERSONA,LINGUA,NAZIONE,ZONA,VALUTA,BARCODE,CATEGORIAAPPARTENENZA,CLIENTEFATTURAZIONE,"
            Sql &= "CAPOZONA,AGENTE,ASSOCIAZIONE,CONSORZIO,NEGOZIO,SIGLA,AREAMANAGER,CLASSEISIC,FASCIA,"
            Sql &= "PWINUSER,PWINDATE)"
            Sql &= "VALUES(0,'','',"
            Sql &= "'" & Utility.ValidateString(login.Utente & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(login.ApplicazioneDelTab & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(Stato, TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(login.Azienda & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(Tipo, TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(AliasCodice, TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(Ragione, TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(PartitaIva, TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(CodiceFiscale, TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(Persona, TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(Lingua, TelnoVan.TelnoVan.MatchType.exact) & "',"
            ' Nazione is an Integer and goes in unquoted.
            Sql &= "" & Nazione & ","
            Sql &= "'" & Utility.ValidateString(Zona, TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.exact) & "',"

            ' The barcode number is fetched here, midway through building the statement, because
            ' BARCODE's value comes right after VALUTA. A non-positive number aborts the insert
            ' before any SQL runs.
            Dim BarCode As Integer = Utility.GetNextNumber(DBdata, DBdataTran, "BARCODEELEMENTI", "", True, False, -1, "", "Funzioni Elementi")
            If BarCode <= 0 Then Throw New Exception("er_barcode")

            ' The number is zero-padded to eight digits and wrapped in asterisks; for example,
            ' 1234 becomes "*00001234*".
            Dim codice_bar = "*" & BarCode.ToString.PadLeft(8, "0") & "*"
            Sql &= "'" & Utility.ValidateString(codice_bar, TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(CategoriaAppartenenza, TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(ClienteFatturazione & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(Capozona & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(Agente & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(Associazione & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(Consorzio & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(Negozio & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(Sigla & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(AreaManager & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(ClasseISIC & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= "'" & Utility.ValidateString(Fascia & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            ' PWINUSER takes the user name and PWINDATE the database's current timestamp.
            Sql &= "'" & login.Utente & "',CURRENT_TIMESTAMP"
            Sql &= ")"

            Dim cmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            If cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_inseriscielemento")

            ' The counter is written back only after the row is inserted, so a failed insert never
            ' advances it. Both writes happen inside the caller's transaction.
            If Not Utility.SetNextNumber(DBdata, DBdataTran, "BARCODEELEMENTI", BarCode, "", -1, "") Then Throw New Exception("er_barcode2")

            'nel caso fornitore controllo se ci sono notifiche da attribuire al nuovo fornitore
            If (Tipo & "").Trim.ToUpper = "FORNITORE" Then
                Dim funzFornitore As New FunzioniFattureFornitore(login)
                ' Notifications are looked up by the new supplier's PartitaIva.
                Dim listaNotificheElementi = funzFornitore.RecuperaListaNotificaSupplDaPIvaFornitore(DBdata, DBdataTran, PartitaIva)
                If listaNotificheElementi IsNot Nothing AndAlso listaNotificheElementi.Count > 0 Then
                    For Each NotificaElemento As FunzioniFattureFornitore.NotificaFattEleSuppl In listaNotificheElementi
                        ' Only notifications still in state NessunFornitore move to
                        ' NonVisualizzata; others are left as they are. Any failed update fails
                        ' the whole insert.
                        If NotificaElemento.Visualizzato = FunzioniFattureFornitore.StatoFattura.NessunFornitore Then
                            If Not funzFornitore.AggiornaStatoFatturaElettronica(DBdata, DBdataTran, NotificaElemento.Chiave, FunzioniFattureFornitore.StatoFattura.NonVisualizzata) Then
                                Throw New Exception("er_AggiornaVisualizzazioneFatturaElettronica_" & NotificaElemento.Chiave)
                            End If
                        End If
                    Next
                End If

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, login.Utente)
            Return False
        End Try
    End Function

#End Region


#Region "MODIFICA"


    ''' <summary>
    ''' Modifica un elemento generico in anagrafica e restituisce il valore booleano del risultato
    ''' </summary>
    Public Function ModificaElemento(ByVal Codice As String, ByVal Tipo As String,
                                      ByVal Ragione As String, ByVal PartitaIva As String,
                                      ByVal CodiceFiscale As String, ByVal Persona As String, ByVal Lingua As String,
                                      ByVal Nazione As Integer, ByVal Zona As String, ByVal Valuta As String,
                                      ByVal CategoriaAppartenenza As String, ByVal Sigla As String, ByVal ClasseISIC As String, ByVal Fascia As String) As Boolean
        ' Standalone edit: a transaction wrapper whose exception text carries the element code for
        ' the log.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaElemento(DBdata, DBdataTran, Codice, Tipo, Ragione, PartitaIva, CodiceFiscale, Persona, Lingua, Nazione, Zona, Valuta, CategoriaAppartenenza, Sigla, ClasseISIC, Fascia) Then Throw New Exception("er_ModificaElemento_" & Codice)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Updates the descriptive fields of the element matching CODICE and TIPO. ClasseISIC and
    ''' Fascia default to Nothing here, which leaves them unchanged, while "" clears them.
    ''' </summary>
    Public Function ModificaElemento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                     ByVal Codice As String, ByVal Tipo As String, ByVal Ragione As String, ByVal PartitaIva As String,
                                     ByVal CodiceFiscale As String, ByVal Persona As String, ByVal Lingua As String,
                                     ByVal Nazione As Integer, ByVal Zona As String, ByVal Valuta As String,
                                     ByVal CategoriaAppartenenza As String, ByVal Sigla As String, Optional ByVal ClasseISIC As String = Nothing, Optional ByVal Fascia As String = Nothing) As Boolean
        Try

            If Not login.validLicense Then Throw New Exception("er_validLicence")
            Dim Sql As String
            Sql = "UPDATE an_enti"
            Sql &= " SET PWUTENTE='" & login.Utente & "',"
            Sql &= " PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWPROGRAMMA='" & login.ApplicazioneDelTab & "',"
            Sql &= " RAGIONE='" & Utility.ValidateString(Ragione & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= " PARTITAIVA='" & Utility.ValidateString(PartitaIva & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= " CODICEFISCALE='" & Utility.ValidateString(CodiceFiscale & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= " PERSONA='" & Utility.ValidateString(Persona & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= " LINGUA='" & Utility.ValidateString(Lingua & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= " NAZIONE=" & Nazione & ","
            Sql &= " VALUTA='" & Utility.ValidateString(Valuta & "", TelnoVan.TelnoVan.MatchType.exact) & "', "
            Sql &= " CATEGORIAAPPARTENENZA='" & Utility.ValidateString(CategoriaAppartenenza & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= " SIGLA='" & Utility.ValidateString(Sigla & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= " ZONA='" & Utility.ValidateString(Zona & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            If ClasseISIC IsNot Nothing Then Sql &= " CLASSEISIC='" & Utility.ValidateString(ClasseISIC & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            If Fascia IsNot Nothing Then Sql &= " FASCIA='" & Utility.ValidateString(Fascia & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            ' Removes the single trailing comma left by the last SET item, which may be ZONA or an
            ' optional column.
            If Sql.EndsWith(",") Then Sql = Sql.Remove(Sql.Length - 1, 1)
            ' CODICE and TIPO bind positionally in that order. The company condition is a literal
            ' that also matches shared rows with a blank or null DITTA.
            Sql &= " WHERE CODICE=? AND TIPO=?"
            Sql &= " AND (DITTA='" & login.Azienda & "' OR DITTA='' OR DITTA IS NULL)"

            Dim cmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@CODICE", Codice & "")
            cmd.Parameters.AddWithValue("@TIPO", Tipo & "")
            ' Zero affected rows means no element with that code and type exists for the company,
            ' and is treated as failure.
            If cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_modificaelemento")

            'nel caso fornitore controllo se ci sono notifiche da attribuire al nuovo fornitore
            If Tipo.Trim.ToUpper = "FORNITORE" Then
                Dim funzFornitore As New FunzioniFattureFornitore(login)
                ' For suppliers, notification states are realigned inside the same transaction. If
                ' that fails, the edit fails and the standalone overload rolls it back.
                If Not funzFornitore.AggiornaStatoNotificaConFornitoriPresenti(DBdata, DBdataTran) Then
                    Throw New Exception("er_AggiornaStatoNotificaConFornitoriPresenti")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Standalone alias change using the usual wrapper: its own connection and transaction, with
    ''' rollback and False on failure.
    ''' </summary>
    Public Function ModificaElemento_AliasCodice(ByVal Codice As String, ByVal Tipo As String, ByVal new_alias As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaElemento_AliasCodice(DBdata, DBdataTran, Codice, Tipo, new_alias) Then Throw New Exception("er_ModificaElemento_AliasCodice")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Changes only ALIASCODICE and the audit columns, locating the element by code, type and
    ''' company as ModificaElemento does.
    ''' </summary>
    Public Function ModificaElemento_AliasCodice(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                 ByVal Codice As String, ByVal Tipo As String, ByVal new_alias As String) As Boolean
        Try
            If Not login.validLicense Then Throw New Exception("er_validLicence")
            Dim Sql As String
            Sql = "UPDATE an_enti"
            Sql &= " SET PWUTENTE='" & login.Utente & "',"
            Sql &= " PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWPROGRAMMA='" & login.ApplicazioneDelTab & "',"
            Sql &= " ALIASCODICE='" & Utility.ValidateString(new_alias & "", TelnoVan.TelnoVan.MatchType.exact) & "'"
            Sql &= " WHERE CODICE=? AND TIPO=?"
            Sql &= " AND (DITTA='" & login.Azienda & "' OR DITTA='' OR DITTA IS NULL)"

            Dim cmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@CODICE", Codice & "")
            cmd.Parameters.AddWithValue("@TIPO", Tipo & "")
            If cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_modificaelemento_aliascodice")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica gli elementi collegati ad un'anagrafica di un elemento generico in anagrafica e restituisce il valore booleano del risultato
    ''' </summary>
    Public Function ModificaElemento_ElementiCollegati(ByVal Codice As String, ByVal Tipo As String,
                                                       ByVal Elemento As String,
                                                       ByVal ClienteFatturazione As String, ByVal Capozona As String,
                                                       ByVal Agente As String, ByVal Associazione As String, ByVal Consorzio As String,
                                                       ByVal Negozio As String, ByVal AreaManager As String, ByVal InserisciStorico As Boolean) As Boolean
        ' Standalone variant: the link update and the optional history row commit together or are
        ' rolled back together.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaElemento_ElementiCollegati(DBdata, DBdataTran, Codice, Tipo, Elemento, ClienteFatturazione, Capozona, Agente, Associazione, Consorzio, Negozio, AreaManager, InserisciStorico) _
                Then Throw New Exception("er_ModificaElemento_ElementiCollegati")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    Public Function ModificaElemento_ElementiCollegati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                                       ByVal Codice As String, ByVal Tipo As String, ByVal Elemento As String,
                                                       ByVal ClienteFatturazione As String, ByVal Capozona As String, ByVal Agente As String,
                                                       ByVal Associazione As String, ByVal Consorzio As String, ByVal Negozio As String,
                                                       ByVal AreaManager As String, ByVal InserisciStorico As Boolean) As Boolean
        Try
            If Not login.validLicense Then Throw New Exception("er_validLicence")

            ' The current record is read before the UPDATE because its old ClienteFatturazione is
            ' needed afterwards to detect a change of billing client. Reading it after the UPDATE
            ' would return the new value.
            Dim anag = PrelevaAnagraficaElementi(DBdata, DBdataTran, Codice, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' A blank Codice means the element was not found, so nothing is updated.
            If anag.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Codice)

            Dim Sql As String
            Sql = "UPDATE an_enti"
            Sql &= " SET PWUTENTE='" & login.Utente & "',"
            Sql &= " PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWPROGRAMMA='" & login.ApplicazioneDelTab & "',"

            ' Every linked field is always overwritten. Callers must pass the current values for
            ' links they do not mean to change, and "" clears a link.
            Sql &= " ELEMENTO='" & Utility.ValidateString(Elemento & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= " CLIENTEFATTURAZIONE='" & Utility.ValidateString(ClienteFatturazione & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= " CAPOZONA='" & Utility.ValidateString(Capozona & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= " AGENTE='" & Utility.ValidateString(Agente & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= " ASSOCIAZIONE='" & Utility.ValidateString(Associazione & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= " CONSORZIO='" & Utility.ValidateString(Consorzio & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= " NEGOZIO='" & Utility.ValidateString(Negozio & "", TelnoVan.TelnoVan.MatchType.exact) & "',"
            Sql &= " AREAMANAGER='" & Utility.ValidateString(AreaManager & "", TelnoVan.TelnoVan.MatchType.exact) & "',"

            ' AREAMANAGER is the last SET item, so its trailing comma is removed before the WHERE
            ' clause.
            If Sql.EndsWith(",") Then Sql = Sql.Remove(Sql.Length - 1, 1)
            ' CODICE and TIPO bind positionally in that order. The company condition is a literal
            ' that also accepts blank or null DITTA.
            Sql &= " WHERE CODICE=? AND TIPO=?"
            Sql &= " AND (DITTA='" & login.Azienda & "' OR DITTA='' OR DITTA IS NULL)"

            Dim cmd As New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@CODICE", Codice & "")
            cmd.Parameters.AddWithValue("@TIPO", Tipo & "")
            If cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_modificaelemento")

            'inserisce storico cliente se è variato il cliente di fatturazione
            If anag.ClienteFatturazione <> ClienteFatturazione AndAlso InserisciStorico Then
                ' Runs only when the billing client actually changed and InserisciStorico is True.
                ' Both dates are the current date formatted yyyyMMdd, the element code fills the
                ' first three code arguments, and the old then new billing clients follow. For
                ' example, a change from F10 to F20 passes F10, F20, F20. A non-positive result
                ' fails the whole modification.
                If InserisciStoricoCliente(DBdata, DBdataTran, Date.Now.ToString("yyyyMMdd"), Date.Now.ToString("yyyyMMdd"), Codice, Codice,
                                           Codice, anag.ClienteFatturazione, ClienteFatturazione, ClienteFatturazione) <= 0 Then Throw New Exception("er_InserisciStoricoCliente_" & Codice)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Copia"
    ''' <summary>
    ''' Standalone copy: it runs the transactional CopiaElemento in one transaction, so everything
    ''' that overload writes is committed together or rolled back together.
    ''' </summary>
    Public Function CopiaElemento(ByVal CodiceOri As String, ByVal CodiceNew As String, ByVal Tipo As String, ByVal AliasCodice As String, ByVal Ragione As String, ByVal PartitaIva As String,
                               ByVal CodiceFiscale As String, ByVal Persona As String, ByVal Lingua As String, ByVal Nazione As Integer, ByVal Zona As String, ByVal Valuta As String,
                               ByVal CategoriaAppartenenza As String, ByVal Sigla As String, ByVal CopiaParamFin As Boolean, ByVal CopiaPfinConta As Boolean,
                               ByVal CopiaContatti As Boolean, ByVal CopiaIndirizzi As Boolean, ByVal CopiaInvioDoc As Boolean, ByVal CopiaFlussi As Boolean,
                               ByVal CopiaNote As Boolean, ByVal ClieFatt As String, ByVal Capozona As String, ByVal Agente As String,
                               ByVal Associazione As String, ByVal Consorzio As String, ByVal Negozio As String, ByVal CopiaDatiHr As Boolean,
                               ByVal ClienteFornitore As Boolean, ByVal AreaManager As String, ByVal ClasseISIC As String, ByVal Fascia As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            'copio l'elemento nel nuovo codice
            If Not CopiaElemento(DBdata, DBdataTran, CodiceOri, CodiceNew, Tipo, AliasCodice, Ragione, PartitaIva, CodiceFiscale, Persona, Lingua, Nazione, Zona, Valuta, CategoriaAppartenenza, Sigla,
                                  CopiaParamFin, CopiaPfinConta, CopiaContatti, CopiaIndirizzi, CopiaInvioDoc, CopiaFlussi, CopiaNote, ClieFatt, Capozona, Agente,
                                  Associazione, Consorzio, Negozio, CopiaDatiHr, ClienteFornitore, AreaManager, ClasseISIC, Fascia) Then Throw New Exception("er_CopiaElemento_" & CodiceOri & " " & CodiceNew)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' Rollback comes before logging. DBdataTran is Nothing only if opening the connection
            ' or starting the transaction failed.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region

End Class
