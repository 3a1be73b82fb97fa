' Manages the pickup time-window record of a sales delivery note, stored in table
' dt_ddtven_fascerit as one text value per weekday, and also looks up SUSA routing codes for a
' note's destination. Most public operations come as a pair. One overload opens its own connection
' from Login.DBAziendaString, begins a transaction, delegates, commits only on success and always
' closes the connection. The other works inside a connection and transaction supplied by the
' caller. Failures are logged with Utility.LogRecord and reported as False or -1 instead of being
' thrown. AggiungiFasciRitiroADDT fills a missing slot by copying one from the linked
' allestimento, from a referenced sales order, or from the customer's default.
Option Strict Off
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan.StrutturaLogin
Imports TelnoVan.TelnoVan

Namespace Global.PWKernel
Partial Public Class FunzioniDDTVendita



    ''' <summary>
    ''' Inserts one slot row for delivery note ChiaveDDT and returns its key. It returns 0 if the
    ''' key cannot be read back and -1 on any error, including a missing license. The audit columns
    ''' come from Login, and USERINUSE receives the session id, which the read-back below depends
    ''' on. Each day value goes through Utility.ValidateString with SpazioTr before being quoted
    ''' into the SQL.
    ''' </summary>
    Private Function InserisciFasciaOrariaRitiro_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                     ByVal ChiaveDDT As Integer, _
                                                     ByVal Lunedi As String, ByVal Martedi As String, ByVal Mercoledi As String, ByVal Giovedi As String, _
                                                     ByVal Venerdi As String, ByVal Sabato As String, ByVal Domenica As String) As Integer
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim SQLString As String
            SQLString = "INSERT INTO dt_ddtven_fascerit(INUSE,PRGINUSE,USERINUSE,PWUTENTE,PWDATA,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEDDT," & _
                        "LUNEDI,MARTEDI,MERCOLEDI,GIOVEDI,VENERDI,SABATO,DOMENICA)"
            SQLString += " VALUES(0,'','" & Login.SessionID & "',"
            SQLString += "'" & Utility.ValidateString(Login.Utente & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            SQLString += "CURRENT_TIMESTAMP,"   'pwdata
            SQLString += "'" & Utility.ValidateString(Login.ApplicazioneDelTab & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            SQLString += "'" & Utility.ValidateString(Login.Azienda & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "','',"
            ' The new key is computed inside the INSERT as the current maximum plus one, or 1 when
            ' the table is empty. For example, with existing keys up to 41 the new row gets 42.
            SQLString += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ddtven_fascerit AS NEWK),"
            SQLString += ChiaveDDT & ","
            SQLString += "'" & Utility.ValidateString(Lunedi, TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            SQLString += "'" & Utility.ValidateString(Martedi, TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            SQLString += "'" & Utility.ValidateString(Mercoledi, TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            SQLString += "'" & Utility.ValidateString(Giovedi, TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            SQLString += "'" & Utility.ValidateString(Venerdi, TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            SQLString += "'" & Utility.ValidateString(Sabato, TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            SQLString += "'" & Utility.ValidateString(Domenica, TelnoVan.TelnoVan.MatchType.SpazioTr) & "')"

            Dim Dbc1 As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Zero affected rows is treated as failure. The exception lands in the Catch and the
            ' function returns -1 without rolling back; that is left to whoever owns DBdataTran.
            If Dbc1.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciFasciaOrariaRitiro_Dati")

            '*****recupero della chiave generata
            Dim Numero As Integer = 0
            ' Reads back the highest key among rows stamped with this session id. The read runs
            ' inside the same transaction, so the uncommitted insert is visible to it.
            SQLString = "SELECT MAX(CHIAVE) FROM dt_ddtven_fascerit WHERE USERINUSE='" & Login.SessionID & "'"
            Dbc1 = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Appending "" turns a null or DBNull scalar into an empty string, which leaves Numero
            ' at 0.
            Dim newK As String = Dbc1.ExecuteScalar & ""
            If newK <> "" Then Numero = Integer.Parse(newK)
            '****
            Return Numero

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Self-contained overload that runs the update in a new transaction and commits only when the
    ''' inner overload reports success. When the inner overload returns False nothing is committed,
    ''' and closing the connection in Finally discards the open transaction.
    ''' </summary>
    Public Function ModificaFasciaOrariaRitiro(ByVal Chiave As Integer, _
                                               ByVal Lunedi As String, ByVal Martedi As String, ByVal Mercoledi As String, ByVal Giovedi As String, _
                                               ByVal Venerdi As String, ByVal Sabato As String, ByVal Domenica As String) As Boolean
        Dim Dbc1 As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            Dbc1.ConnectionString = Login.DBAziendaString
            Dbc1.Open()
            DBdataTran = Dbc1.BeginTransaction()

            Dim Esito As Boolean = ModificaFasciaOrariaRitiro(Dbc1, DBdataTran, Chiave, Lunedi, Martedi, Mercoledi, Giovedi, Venerdi, Sabato, Domenica)
            If Esito Then DBdataTran.Commit()
            Return Esito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if the failure happened before BeginTransaction, for
            ' example while opening the connection.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If Dbc1.State <> ConnectionState.Closed Then Dbc1.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the seven day values of the slot with key Chiave and refreshes the PWUTENTE,
    ''' PWDATA and PWPROGRAMMA audit columns. DITTA, STATO and CHIAVEDDT are left untouched. After
    ''' logging, it returns False on a missing license or when no row matches.
    ''' </summary>
    Public Function ModificaFasciaOrariaRitiro(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, _
                                               ByVal Lunedi As String, ByVal Martedi As String, ByVal Mercoledi As String, ByVal Giovedi As String, _
                                               ByVal Venerdi As String, ByVal Sabato As String, ByVal Domenica As String) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim sql As String
            sql = "UPDATE dt_ddtven_fascerit"
            sql += " SET PWUTENTE='" & Utility.ValidateString(Login.Utente & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            sql += " PWDATA=CURRENT_TIMESTAMP,"
            sql += " PWPROGRAMMA='" & Utility.ValidateString(Login.ApplicazioneDelTab & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            sql += " LUNEDI='" & Utility.ValidateString(Lunedi & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            sql += " MARTEDI='" & Utility.ValidateString(Martedi & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            sql += " MERCOLEDI='" & Utility.ValidateString(Mercoledi & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            sql += " GIOVEDI='" & Utility.ValidateString(Giovedi & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            sql += " VENERDI='" & Utility.ValidateString(Venerdi & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            sql += " SABATO='" & Utility.ValidateString(Sabato & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "',"
            sql += " DOMENICA='" & Utility.ValidateString(Domenica & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "' "
            sql += " WHERE CHIAVE=" & Chiave

            Dim dbc2 As New OdbcCommand(sql, DBdata, DBDataTran)
            ' A key that matches no row affects zero rows and is reported as failure, so a False
            ' result also means nothing was updated.
            If dbc2.ExecuteNonQuery <= 0 Then Throw New Exception("er_ModificaFasciaOrariaRitiro")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the slot with key Chiave in its own transaction, using the same pattern as
    ''' ModificaFasciaOrariaRitiro: open, delegate, commit on success, close.
    ''' </summary>
    Public Function EliminaFasciaRitiro(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim Esito As Boolean = EliminaFasciaRitiro(DBdata, DBdataTran, Chiave)
            If Esito Then DBdataTran.Commit()
            Return Esito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function EliminaFasciaRitiro(ByRef DBdata As OdbcConnection, ByRef DBTrann As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Filtro As New Specialized.StringCollection
            Filtro.Add("CHIAVE=" & Chiave)
            ' Only a negative result from Utility.DeleteRecord counts as failure, so a key with no
            ' matching row still yields True.
            If Utility.DeleteRecord(DBdata, DBTrann, "dt_ddtven_fascerit", Filtro, True) < 0 Then Throw New Exception("er_EliminaFasciaRitiro_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes the slot rows linked to delivery note ChiaveDDT, using its own connection and
    ''' transaction.
    ''' </summary>
    Public Function EliminaFasciaRitiroDaKDDT(ByVal ChiaveDDT As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim Esito As Boolean = EliminaFasciaRitiroDaKDDT(DBdata, DBdataTran, ChiaveDDT)
            If Esito Then DBdataTran.Commit()
            Return Esito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function EliminaFasciaRitiroDaKDDT(ByRef DBdata As OdbcConnection, ByRef DBTrann As OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean
        Try
            Dim Filtro As New Specialized.StringCollection
            ' The filter is on CHIAVEDDT rather than CHIAVE, so every row belonging to the note is
            ' matched, not a single slot.
            Filtro.Add("CHIAVEDDT=" & ChiaveDDT)
            If Utility.DeleteRecord(DBdata, DBTrann, "dt_ddtven_fascerit", Filtro, True) < 0 Then Throw New Exception("er_EliminaFasciaRitiroDaKDDT" & ChiaveDDT)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Opens two connections to the same company database and begins the transaction on DBdataRead
    ''' rather than on DBdata.
    ''' </summary>
    Public Function AggiungiFasciRitiroADDT(ByVal ChiaveDDT As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataRead As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            DBdataTran = DBdataRead.BeginTransaction

            ' The arguments map across: this method's DBdata becomes the inner DbdataRead, and
            ' DBdataRead becomes the inner DBdata. As a result, the transaction sits on the
            ' connection the inner code uses for its transactional reads and inserts, while the
            ' other connection serves the untransacted default-slot lookup.
            Dim Esito As Boolean = AggiungiFasciRitiroADDT(DBdata, DBdataRead, DBdataTran, ChiaveDDT)
            If Esito Then DBdataTran.Commit()
            Return Esito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdataRead.State <> ConnectionState.Closed Then DBdataRead.Close()
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the delivery note header by key inside the transaction and passes it to the
    ''' header-based overload. A header key of 0 or less means the note was not found, and the
    ''' method returns False.
    ''' </summary>
    Public Function AggiungiFasciRitiroADDT(ByRef DbdataRead As OdbcConnection, _
                                            ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                            ByVal ChiaveDDT As Integer) As Boolean
        Try
            Dim ObjTestataDDT As FunzioniDDTVendita.TestataDDTVendita = RecuperaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT)
            If ObjTestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & ChiaveDDT)

            Return AggiungiFasciRitiroADDT(DbdataRead, DBdata, DBdataTran, ObjTestataDDT)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' If the note already has a slot, nothing changes. Otherwise the first available source is
    ''' copied: the slot of the allestimento linked to the note, else the slot of the first
    ''' referenced sales order that has one, else the customer's default first slot. It returns True
    ''' even when no source yields a slot, and False after logging on any failed lookup or insert.
    ''' </summary>
    Public Function AggiungiFasciRitiroADDT(ByRef DbdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                            ByVal ObjTestataDDT As FunzioniDDTVendita.TestataDDTVendita) As Boolean
        Try
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)
            Dim ObjFunzioniAllestimenti As New FunzioniAllestimentiVendita(Login)
            Dim ObjFunzioniOrdiniV As New FunzioniOrdiniVendita(Login)

            Dim IsPresente As Boolean
            ' A returned Chiave greater than 0 means a slot row already exists for this note.
            IsPresente = PrelevaFasciaOrariaRitiroDaKDDT(DBdata, DBdataTran, ObjTestataDDT.Chiave).Chiave > 0
            If Not IsPresente Then
                '****recupero fascia da allestimento
                Dim ObjTestataAllestimento As FunzioniAllestimentiVendita.TestataAllestimentoVendita
                ObjTestataAllestimento = ObjFunzioniAllestimenti.RecuperaTestataAllestimentoVenditaDaChiaveDDT(DBdata, DBdataTran, ObjTestataDDT.Chiave)
                ' When an allestimento is linked, its slot is the only source tried. If that
                ' allestimento has no slot, the order and default branches below are not reached.
                If ObjTestataAllestimento.Chiave > 0 Then
                    Dim ObjFasciaOraria As FunzioniAllestimentiVendita.FasciaOrariaRitiro
                    ObjFasciaOraria = ObjFunzioniAllestimenti.PrelevaFasciaOrariaRitiroDaKAllestimento(DBdata, DBdataTran, ObjTestataAllestimento.Chiave)
                    If ObjFasciaOraria.Chiave > 0 Then
                        If InserisciFasciaOrariaRitiro(DBdata, DBdataTran, ObjTestataDDT.Chiave, _
                                                        ObjFasciaOraria.Lunedi, ObjFasciaOraria.Martedi, ObjFasciaOraria.Mercoledi, ObjFasciaOraria.Giovedi, ObjFasciaOraria.Venerdi, ObjFasciaOraria.Sabato, ObjFasciaOraria.Domenica) <= 0 Then Throw New Exception("er_inserisciFasciaRitiro_KALL_" & ObjTestataAllestimento.Chiave)
                    End If
                Else
                    '***recupero la fascia oraria dalla testata kordine
                    Dim EliminaFasciaVuota As Boolean = False
                    ' Reads the note's rows, with notes in Html mode and no other filters, to find
                    ' the sales orders they came from.
                    Dim ListaRighe As ArrayList = RecuperaRigheDDTVendita(DBdata, DBdataTran, ObjTestataDDT.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", 0, "")
                    If Not ListaRighe Is Nothing AndAlso ListaRighe.Count > 0 Then
                        Dim ListaKOrdine As New ArrayList
                        Dim ObjFasciaOrariaRitiro As New FunzioniOrdiniVendita.FasciaOrariaRitiro
                        Dim GiaInserita As Boolean = False
                        For Each ObjRigaDDT As RigaDDT In ListaRighe
                            ' ListaKOrdine ensures each order key is looked up only once, and
                            ' GiaInserita stops the search after the first order whose slot is
                            ' copied. Example: rows reference orders 5, 5 and 8, and order 5 has
                            ' no slot. Order 5 is checked once, then 8's slot is inserted and any
                            ' further rows are skipped.
                            If ObjRigaDDT.ChiaveOrdine > 0 AndAlso Not ListaKOrdine.Contains(ObjRigaDDT.ChiaveOrdine) AndAlso Not GiaInserita Then
                                ListaKOrdine.Add(ObjRigaDDT.ChiaveOrdine)

                                ObjFasciaOrariaRitiro = ObjFunzioniOrdiniV.PrelevaFasciaOrariaRitiroDaKOrdine(DBdata, DBdataTran, ObjRigaDDT.ChiaveOrdine)
                                If ObjFasciaOrariaRitiro.Chiave > 0 Then
                                    If InserisciFasciaOrariaRitiro(DBdata, DBdataTran, ObjTestataDDT.Chiave, _
                                                                    ObjFasciaOrariaRitiro.Lunedi, ObjFasciaOrariaRitiro.Martedi, _
                                                                    ObjFasciaOrariaRitiro.Mercoledi, ObjFasciaOrariaRitiro.Giovedi, _
                                                                    ObjFasciaOrariaRitiro.Venerdi, ObjFasciaOrariaRitiro.Sabato, _
                                                                    ObjFasciaOrariaRitiro.Domenica) <= 0 Then Throw New Exception("er_inserisciFasciaRitiro_KOrdine_" & ObjRigaDDT.ChiaveOrdine)

                                    GiaInserita = True
                                End If
                            End If
                        Next

                        ' The default slot is used only when no row references an order. If orders
                        ' were referenced but none of them had a slot, nothing is inserted.
                        If ListaKOrdine.Count = 0 Then EliminaFasciaVuota = True
                    Else
                        ' A null list, or a note with no rows, also falls back to the default
                        ' slot.
                        EliminaFasciaVuota = True
                    End If

                    If EliminaFasciaVuota Then
                        '****recupero la fascia oraria predefinita
                        Dim INTIDX As Integer = 0
                        ' IndirizzoAlternativo is parsed as an integer index: " 7 " gives 7 and a
                        ' blank value gives 0. A non-numeric value makes Integer.Parse throw, and
                        ' the method returns False.
                        If (ObjTestataDDT.IndirizzoAlternativo & "").Trim <> "" Then INTIDX = Integer.Parse((ObjTestataDDT.IndirizzoAlternativo & "").Trim)

                        Dim ObjFasciaOraria As FunzioniElementi.FasciaOraria
                        ' This lookup runs on DbdataRead with no transaction, so it does not see
                        ' work still uncommitted in DBdataTran.
                        ObjFasciaOraria = ObjFunzioniElementi.RecuperaPrimaFasciOrariaRitiro(DbdataRead, ObjTestataDDT.ClienteFatturazione, _
                                                                                             ObjTestataDDT.IntestatarioOriginale, INTIDX)
                        ' A blank CodClieFatt means no default slot was found, and the note is
                        ' then left without a slot.
                        If (ObjFasciaOraria.CodClieFatt & "").Trim <> "" Then
                            If InserisciFasciaOrariaRitiro(DBdata, DBdataTran, ObjTestataDDT.Chiave, ObjFasciaOraria.Lunedi, _
                                                            ObjFasciaOraria.Martedi, ObjFasciaOraria.Mercoledi, ObjFasciaOraria.Giovedi, ObjFasciaOraria.Venerdi, _
                                                            ObjFasciaOraria.Sabato, ObjFasciaOraria.Domenica) <= 0 Then Throw New Exception("er_inserisciFasciaRitiro_Kordine_" & ObjTestataDDT.Chiave)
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
    ''' Finds the SUSA routing line and zone codes for the note's destination and returns them
    ''' through CodiceLinea and CodiceZona. The carrier's FILIALE and SERVIZIO parameters come from
    ''' an_enti_pa. The destination's CAP, locality and province are mapped to a routing code in
    ''' an_susa_cappario, and that code selects a route in an_susa_routes. All queries run on DBData
    ''' without a transaction. On an exception the outputs keep the values the caller passed in.
    ''' </summary>
    Public Sub RecuperaCodiciInstradamentoSUSA(ByRef DBData As OdbcConnection, ByVal ObjTestataDDT As FunzioniDDTVendita.TestataDDTVendita, _
                                              ByRef CodiceLinea As String, ByRef CodiceZona As String)
        Try
            Dim Elementi As New FunzioniElementi(Login)
            Dim ObjFunzioniParAgg As New FunzioniParametriAggiuntivi(Login)

            Dim SQLString As String = ""
            Dim Dr1 As OdbcDataReader
            Dim dbc1 As OdbcCommand = Nothing
            '******************
            Dim AnagDestinazione As New FunzioniElementi.AnagraficaIndirizzo
            Dim Servizio As String = "", FilialeUtente As String = ""
            '*********************
            Dim ListaCampoValore As New Collections.Hashtable
            Dim ListaCampoValoreO As New ArrayList
            ListaCampoValoreO = ObjFunzioniParAgg.RecuperaListaCampoValoreParametri( _
                DBData, "an_enti_pa", FunzioniParametriAggiuntivi.keyType.codice, ObjTestataDDT.Vettore, True, 0, "")

            ' The empty loop only leaves ListaCampoValore holding the last parameter set in the
            ' list. With an empty list it stays the new, empty Hashtable.
            For Each ListaCampoValore In ListaCampoValoreO
            Next

            If Not ListaCampoValore Is Nothing Then
                ' Each entry's key and value are read late-bound, which Option Strict Off allows.
                ' Other keys are ignored, and a missing FILIALE or SERVIZIO leaves that value
                ' empty.
                For Each campo As Object In ListaCampoValore
                    Select Case (campo.key & "").Trim
                        Case "FILIALE" : FilialeUtente = (campo.value & "").Trim
                        Case "SERVIZIO" : Servizio = (campo.value & "").Trim
                    End Select
                Next
            End If
            Dim CodiceCorriere As String = "", CodiceFiliale As String = ""
            Dim AnagElemento As FunzioniElementi.AnagraficaElementi = Elementi.PrelevaAnagraficaElementi(DBData, ObjTestataDDT.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, False, False)
            ' A recipient that cannot be loaded aborts the lookup through the Catch, so the
            ' outputs are never assigned.
            If (AnagElemento.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ObjTestataDDT.IntestatarioOriginale)

            ' An alternative address takes precedence; otherwise the first address of the
            ' recipient's record is used. If neither exists, AnagDestinazione keeps its freshly
            ' constructed value, and the check below decides whether the placeholders are
            ' returned.
            If ObjTestataDDT.IndirizzoAlternativo <> "" Then
                AnagDestinazione = Elementi.PrelevaAnagraficaIndirizzo(DBData, ObjTestataDDT.IndirizzoAlternativo)
            ElseIf Not AnagElemento.Indirizzi Is Nothing AndAlso AnagElemento.Indirizzi.Count > 0 Then
                Dim AnagIndirizzoDefault As FunzioniElementi.AnagraficaIndirizzo
                AnagIndirizzoDefault = AnagElemento.Indirizzi(0)
                AnagDestinazione = AnagIndirizzoDefault
            End If

            If AnagDestinazione.Codice > 0 Then
                SQLString = "SELECT CODICEINSTR FROM an_susa_cappario WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
                SQLString += " AND CAP='" & Utility.ValidateString(AnagDestinazione.CAP & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "'"
                SQLString += " AND LOCALITA='" & Utility.ValidateString(AnagDestinazione.Localita & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "'"
                SQLString += " AND PROVINCIA='" & Utility.ValidateString(AnagDestinazione.Provincia & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "'"
                dbc1 = New OdbcCommand(SQLString, DBData)
                ' A blank routing code skips every route query, so the placeholder codes below are
                ' returned.
                Dim CodiceInstr As String = dbc1.ExecuteScalar & ""

                If (CodiceInstr & "").Trim <> "" Then
                    SQLString = "SELECT CODICELINEA,CODICEZONA FROM an_susa_routes WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
                    SQLString += " AND DESCSERVIZIO='" & Utility.ValidateString(Servizio & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "'"
                    SQLString += " AND FILIALEPARTENZA='" & Utility.ValidateString(FilialeUtente & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "'"
                    SQLString += " AND CODICEINSTR='" & Utility.ValidateString(CodiceInstr & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "'"
                    dbc1 = New OdbcCommand(SQLString, DBData)
                    Dr1 = dbc1.ExecuteReader
                    ' When several routes match, the loop keeps the values from the last row read.
                    While Dr1.Read
                        CodiceCorriere = (Dr1("CODICELINEA") & "").trim
                        CodiceFiliale = (Dr1("CODICEZONA") & "").trim
                    End While
                    Dr1.Close()

                    ' First fallback: the same branch and routing code, but with the 'standard'
                    ' service in place of the carrier's own service.
                    If (CodiceCorriere & "").Trim = "" AndAlso (CodiceFiliale & "").Trim = "" Then
                        SQLString = "SELECT CODICELINEA,CODICEZONA FROM an_susa_routes WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
                        SQLString += " AND DESCSERVIZIO='standard'"
                        SQLString += " AND FILIALEPARTENZA='" & Utility.ValidateString(FilialeUtente & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "'"
                        SQLString += " AND CODICEINSTR='" & Utility.ValidateString(CodiceInstr & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "'"
                        dbc1 = New OdbcCommand(SQLString, DBData)
                        Dr1 = dbc1.ExecuteReader
                        While Dr1.Read
                            CodiceCorriere = (Dr1("CODICELINEA") & "").trim
                            CodiceFiliale = (Dr1("CODICEZONA") & "").trim
                        End While
                        Dr1.Close()

                        '******se non trovo il codice linea con la filiale partenza provo a cercarlo senza vincolarlo alla filiale e senza vincolarlo al servizio
                        If (CodiceCorriere & "").Trim = "" AndAlso (CodiceFiliale & "").Trim = "" Then
                            SQLString = "SELECT CODICELINEA,CODICEZONA FROM an_susa_routes WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
                            SQLString += " AND DESCSERVIZIO='standard'"
                            SQLString += " AND FILIALEPARTENZA='00'"
                            SQLString += " AND CODICEINSTR='" & Utility.ValidateString(CodiceInstr & "", TelnoVan.TelnoVan.MatchType.SpazioTr) & "'"
                            dbc1 = New OdbcCommand(SQLString, DBData)
                            Dr1 = dbc1.ExecuteReader
                            While Dr1.Read
                                CodiceCorriere = (Dr1("CODICELINEA") & "").trim
                                CodiceFiliale = (Dr1("CODICEZONA") & "").trim
                            End While
                            Dr1.Close()
                        End If
                    End If
                End If
                ' Each code falls back independently, so a route with a line but no zone returns
                ' that line together with 'XXX'.
                If (CodiceCorriere & "").Trim <> "" Then
                    CodiceLinea = (CodiceCorriere & "").Trim
                Else
                    CodiceLinea = "XXXXX"
                End If

                If (CodiceFiliale & "").Trim <> "" Then
                    CodiceZona = (CodiceFiliale & "").Trim
                Else
                    CodiceZona = "XXX"
                End If
            Else
                ' Without a usable destination address, both placeholders are returned and no
                ' routing query is run.
                CodiceLinea = "XXXXX"
                CodiceZona = "XXX"
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


End Class
End Namespace
