' Declares the data structures for allestimento headers, rows, ADR lines, packing lines and queue
' entries, and manages the weekly pickup time bands kept in dt_allven_fascerit. Each band is one
' row per allestimento. Each public band operation has two overloads. One opens its own
' company-database connection and transaction, commits when the work returns True and rolls back
' when it returns False. The other runs inside a caller's connection and transaction. Copying a
' band onto an allestimento runs through a chain of four AggiungiFasciRitiroAAllestimento
' overloads, which add a separate read connection and then the loaded header before choosing the
' source band. Errors are logged and returned as False, or -1 for the insert, rather than
' rethrown.
Imports System.Data.Odbc
Imports TelnoVan
Imports Ionic.Zip
Imports PWKernel.FunzioniFiscali

Partial Public Class FunzioniAllestimentiVendita

#Region "Strutture Dati"


    ''' <summary>
    ''' Members take the default numbering 0, 1 and 2 in declaration order, so reordering them
    ''' changes the integer value of each member.
    ''' </summary>
    Public Enum Avanzamento
        NonIniziata
        Parziale
        Completata
    End Enum

    Public Enum TipoConfezione
        Singolo
        Box
        PezziXBox
    End Enum


    ''' <summary>
    ''' Header of an allestimento. AggiungiFasciRitiroAAllestimento treats a Chiave of zero or less,
    ''' as returned by RecuperaTestataAllestimentoVendita, as a header that was not found.
    ''' </summary>
    Public Structure TestataAllestimentoVendita
        Dim Chiave As Integer
        Dim NumeroAllestimento As String
        Dim DataAllestimento As Integer


        ''' <summary>
        ''' Intestatario, ClienteFatturazione and IndirizzoAlternativo are passed together to
        ''' RecuperaPrimaFasciOrariaRitiro when no earlier allestimento or order supplies the pickup
        ''' band.
        ''' </summary>
        Dim Intestatario As String
        Dim ClienteFatturazione As String
        ''' <summary>
        ''' Held as text but parsed as an integer when a pickup band is derived from the customer.
        ''' Blank means 0, and non-numeric text makes that derivation fail with False.
        ''' </summary>
        Dim IndirizzoAlternativo As String

        Dim Stampato As Boolean

        Dim Causale As String
        Dim ModalitaPagamento As String


        Dim DataConsegna As Integer

        Dim PesoNetto As Decimal ''non obbligatorio ma viene ricalcolato all uscita dell'ordine
        Dim PesoLordo As Decimal ''non obbligatorio ma viene ricalcolato all uscita dell'ordine
        Dim TotaleColli As Decimal
        Dim Pallet As Decimal ''non obbligatorio ma viene ricalcolato all uscita dell'ordine
        Dim PesoPallet As Decimal ''non obbligatorio ma viene ricalcolato all uscita dell'ordine

        ''stato avanzamento 0 =non iniziata, 1 iniziata, 2 completata
        Dim AvanzamentoBollettazione As Avanzamento

        ''se nn e' ZERO e' stata inserita almeno una volta
        Dim DataBollettazione As Integer

        Dim Valuta As String
        Dim Magazzino As String
        Dim ModalitaConsegna As String
        Dim ModalitaSpedizione As String
        Dim Vettore As String
        Dim ChiaveDDT As Integer

        Dim AvanzPrelievo As FunzioniMagazzino.AvanzPrelievo

        Dim TipoSped As String
        Dim UtenteCreazione As String
        Dim DataCreazione As DateTime

        Dim PreparatoUser As String
        Dim PreparatoData As Integer


        Dim ScontoPagamento As Decimal
        Dim TotaleVolume As Decimal

        Dim DataOraSpedizione As DateTime
        Dim ColliSfusi As Decimal

        Dim DettagliRitiro As String
        Dim AspettoBeni1 As String
        Dim AspettoBeni2 As String
        Dim Inviato As Boolean
        Dim VettCalc As TelnoVan.TelnoVan.VettoreCalcolato

        Dim TotaleVolumeTeorico As Decimal
        Dim Rotta As String
        Dim PalletTeorici As Integer
        Dim BlkDDTInFat As TelnoVan.TelnoVan.TipoBloccoMov
    End Structure

    ''' <summary>
    ''' Values are fixed explicitly at 0 and 1, so they stay the same if the members are reordered.
    ''' </summary>
    Public Enum PosizioneRiga
        Transito = 0
        Testata = 1
    End Enum

    Public Structure RigaAdr
        Dim KAll As Integer
        Dim CategAdr As String
        Dim CodOnu As String
        Dim QtaTot As Decimal
        Dim RiskTot As Decimal
        Dim UtilizzoADR As FunzioniProdotti.UtilizzareAdr
        Dim UMTecnica As String
        Dim QtaTecnica As Decimal
    End Structure

    ''' <summary>
    ''' Carries the same row data as RigaAllestimento but without ChiaveAllestimento,
    ''' NumeroAllestimento, DataAllestimento, ListaNote, KKit, VaTot and VaTotVa. Promozione is a
    ''' String here but an Integer in RigaAllestimento, so copying between the two needs a
    ''' conversion.
    ''' </summary>
    Public Structure RigaAllestimentoInTransito
        Dim Chiave As Integer
        Dim TipoProdotto As String
        Dim ChiavePadre As String
        Dim CodiceElemento As String
        Dim ClienteFatturazione As String
        Dim Valuta As String
        Dim CausaleVendita As String
        Dim Magazzino As String
        Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo
        Dim DataConsegnaRichiesta As Integer
        Dim DataCreazioneRiga As Integer
        Dim Prodotto As String
        Dim DescrizioneProdotto As String


        Dim UnitaMisura As String
        Dim Quantita As Decimal
        Dim Prezzo As Decimal

        Dim Sconto1 As Decimal
        Dim Sconto2 As Decimal
        Dim Sconto3 As Decimal
        Dim Sconto4 As Decimal
        Dim Sconto5 As Decimal
        Dim Sconto6 As Decimal
        Dim Sconto7 As Decimal
        Dim Sconto8 As Decimal
        Dim Sconto9 As Decimal
        Dim ScontoNC As Decimal

        Dim Riferimenti As String
        Dim DataRiferimenti As Integer
        Dim CodiceIva As String
        Dim Ordinamento As Integer
        Dim ChiaveOrdine As Integer
        Dim ChiaveRigaOrdine As Integer


        Dim Peso As Decimal
        Dim Colli As Decimal
        Dim Capozona As String
        Dim ProvvigioneCapozona As Decimal
        Dim Agente As String
        Dim ProvvigioneAgente As Decimal
        Dim Negozio As String
        Dim ProvvigioneNegozio As Decimal
        Dim Promozione As String
        Dim DistintaBase As String
        Dim Coupon As Integer
        Dim Omaggio As Boolean
        Dim TipoConfezione As TipoConfezione
        Dim Commessa As String
        Dim UMVendita As String
        Dim QuantitaVendita As Decimal
        Dim PrezzoVendita As Decimal
    End Structure


    Public Structure RigaAllestimento
        Dim Chiave As Integer

        Dim ChiaveAllestimento As Integer ''chiave del padre
        Dim NumeroAllestimento As String
        Dim DataAllestimento As Integer

        Dim TipoProdotto As String
        Dim ChiavePadre As String
        Dim CodiceElemento As String
        Dim ClienteFatturazione As String
        Dim Valuta As String
        Dim CausaleVendita As String
        Dim Magazzino As String
        Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo
        Dim DataConsegnaRichiesta As Integer
        Dim DataCreazioneRiga As Integer


        Dim Prodotto As String
        Dim DescrizioneProdotto As String


        Dim UnitaMisura As String
        Dim Quantita As Decimal
        Dim Prezzo As Decimal

        Dim Sconto1 As Decimal
        Dim Sconto2 As Decimal
        Dim Sconto3 As Decimal
        Dim Sconto4 As Decimal
        Dim Sconto5 As Decimal
        Dim Sconto6 As Decimal
        Dim Sconto7 As Decimal
        Dim Sconto8 As Decimal
        Dim Sconto9 As Decimal
        Dim ScontoNC As Decimal

        Dim Riferimenti As String
        Dim DataRiferimenti As Integer
        Dim CodiceIva As String
        Dim Ordinamento As Integer
        Dim ChiaveOrdine As Integer
        Dim ChiaveRigaOrdine As Integer


        Dim Peso As Decimal
        Dim Colli As Decimal
        Dim Capozona As String
        Dim ProvvigioneCapozona As Decimal
        Dim Agente As String
        Dim ProvvigioneAgente As Decimal
        Dim Negozio As String
        Dim ProvvigioneNegozio As Decimal
        Dim Promozione As Integer
        Dim DistintaBase As String
        Dim Coupon As Integer
        Dim Omaggio As Boolean
        ''' <summary>
        ''' ArrayList is a reference type, so copying the structure shares one list between the
        ''' copies unless a new ArrayList is assigned.
        ''' </summary>
        Dim ListaNote As ArrayList
        Dim TipoConfezione As TipoConfezione
        Dim KKit As Integer
        Dim Commessa As String
        Dim UMVendita As String
        Dim QuantitaVendita As Decimal
        Dim PrezzoVendita As Decimal

        Dim VaTot As Decimal
        Dim VaTotVa As Decimal

    End Structure
    Public Structure AllVenInCodaListe
        Dim ChiaveAll As Integer
        Dim NumInvii As Integer
        Dim DataIns As Integer
        Dim DataElab As Integer
        Dim Elaborato As Boolean
    End Structure

    Public Structure ImballoRigaAllestimento
        Dim Chiave As Integer
        Dim ChiaveRigaAllestimento As Integer

        Dim ChiaveAllestimento As Integer
        Dim ChiaveImballo As Integer

        Dim CodiceGruppoImballi As String
        Dim CodiceComponente As String
        Dim Magazzino As String

        Dim UM As String
        Dim QuantitaImballi As Decimal
        Dim CapacitaImballo As Decimal

        Dim QuantitaAssegnata As Decimal
        Dim ScaricoComponente As FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi
        Dim MultiploArrotondamento As Integer
        Dim TipoComponente As FunzioniAnagrafiche.TipoComponenteGruppoImballi

    End Structure


    ''' <summary>
    ''' Mirrors a dt_allven_fascerit row. Chiave is the row key, ChiaveAllestimento ties it to a
    ''' header, and each weekday is free text that passes through Utility.ValidateString before
    ''' being written.
    ''' </summary>
    Public Structure FasciaOrariaRitiro
        Dim Chiave As Integer
        Dim ChiaveAllestimento As Integer
        Dim Lunedi As String
        Dim Martedi As String
        Dim Mercoledi As String
        Dim Giovedi As String
        Dim Venerdi As String
        Dim Sabato As String
        Dim Domenica As String
    End Structure

#End Region

#Region "Gestione Fasce orarie ADR"
    ''' <summary>
    ''' Inserts one band row inside the caller's transaction and returns its key. It returns 0 if
    ''' the key cannot be read back and -1 on any logged error.
    ''' </summary>
    Private Function InserisciFasciaOrariaRitiro_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveAllestimento As Integer,
                                                      Lunedi As String, Martedi As String, Mercoledi As String, Giovedi As String, Venerdi As String, Sabato As String, Domenica As String) As Integer
        Try
            ' Checked before any SQL is built, so without a valid licence nothing is written and
            ' the result is -1.
            If (Login.validLicense = False) Then
                Throw New Exception("er_validLicence")
            End If

            Dim sTmp As String
            sTmp = "INSERT INTO dt_allven_fascerit(" &
                    "INUSE,PRGINUSE,USERINUSE,PWUTENTE,PWDATA,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEALLESTIMENTO," &
                    "LUNEDI,MARTEDI,MERCOLEDI,GIOVEDI,VENERDI,SABATO,DOMENICA)"

            ' INUSE is 0 and PRGINUSE is empty, while USERINUSE gets the session id. That session
            ' id is what the key read-back below filters on.
            sTmp = sTmp & " VALUES(0,''," &
            "'" & Login.SessionID & "'," ' CHIAVE CONNESSIONE ODBC
            sTmp = sTmp & "'" & Utility.ValidateString(If(Login.Utente, ""), TelnoVan.TelnoVan.MatchType.StringaGenerica) & "'," ' UTENTE CREATORE BDT
            sTmp = sTmp & "CURRENT_TIMESTAMP," ' DATA/ORA CREAZIONE BDT
            sTmp = sTmp & "'" & Utility.ValidateString(If(Login.ApplicazioneDelTab, ""), TelnoVan.TelnoVan.MatchType.StringaGenerica) & "'," ' PROGRAMMA CREAZIONE BDT
            ' The company goes into DITTA and STATO is written as an empty string.
            sTmp = sTmp & "'" & Utility.ValidateString(If(Login.Azienda, ""), TelnoVan.TelnoVan.MatchType.StringaGenerica) & "','',"

            ' The key is computed inside the INSERT as the highest existing key plus one. For
            ' example, with keys up to 41 the new row gets 42, and on an empty table COALESCE
            ' yields 1.
            sTmp = sTmp & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_allven_fascerit AS NEWK)," '' CHIAVE

            sTmp = sTmp & CStr(ChiaveAllestimento) & ","
            sTmp = sTmp & "'" & Utility.ValidateString(Lunedi, TelnoVan.TelnoVan.MatchType.StringaGenerica) & "',"
            sTmp = sTmp & "'" & Utility.ValidateString(Martedi, TelnoVan.TelnoVan.MatchType.StringaGenerica) & "',"
            sTmp = sTmp & "'" & Utility.ValidateString(Mercoledi, TelnoVan.TelnoVan.MatchType.StringaGenerica) & "',"
            sTmp = sTmp & "'" & Utility.ValidateString(Giovedi, TelnoVan.TelnoVan.MatchType.StringaGenerica) & "',"
            sTmp = sTmp & "'" & Utility.ValidateString(Venerdi, TelnoVan.TelnoVan.MatchType.StringaGenerica) & "',"
            sTmp = sTmp & "'" & Utility.ValidateString(Sabato, TelnoVan.TelnoVan.MatchType.StringaGenerica) & "',"
            sTmp = sTmp & "'" & Utility.ValidateString(Domenica, TelnoVan.TelnoVan.MatchType.StringaGenerica) & "')"

            ' The command is bound to the caller's transaction, so the row becomes permanent only
            ' when the caller commits.
            Dim DbCom As New OdbcCommand(sTmp, DBdata, DBdataTran)
            ' Zero affected rows is treated as failure and sent to the catch, which returns -1.
            If (DbCom.ExecuteNonQuery() <= 0) Then
                Throw New Exception("er_InserisciFasciaOrariaRitiro_Dati")
            End If

            'RECUPERO DELLA CHIAVE APPENA INSERITO SE L'INSERIMENTO E' AVVENUTO CON SUCCESSO
            Dim CodiceChiave As Integer
            Dim sTmpKey As String
            Dim ChiaveRec As String
            CodiceChiave = 0
            ' Reads back the highest key stamped with this session id. Because it runs in the same
            ' transaction, the uncommitted row just inserted is visible to it.
            sTmpKey = "SELECT MAX(CHIAVE) FROM dt_allven_fascerit WHERE USERINUSE='" & Login.SessionID & "'"
            DbCom = New OdbcCommand(sTmpKey, DBdata, DBdataTran)
            ' Concatenating with an empty string turns a NULL or DBNull scalar into "", which
            ' leaves the returned key at 0.
            ChiaveRec = DbCom.ExecuteScalar() & ""
            If ChiaveRec <> "" Then
                CodiceChiave = Integer.Parse(ChiaveRec)
            End If

            Return CodiceChiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Standalone form. It opens a connection and transaction, delegates to the transactional
    ''' overload and commits only on True. Any exception is logged, rolled back and returned as
    ''' False.
    ''' </summary>
    Public Function ModificaFasciaOrariaRitiro(Chiave As Integer, Lunedi As String, Martedi As String, Mercoledi As String,
                                               Giovedi As String, Venerdi As String, Sabato As String, Domenica As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' Assigning to the function name sets the result without leaving the method, so the
            ' commit or rollback below still runs.
            ModificaFasciaOrariaRitiro = ModificaFasciaOrariaRitiro(DBdata, DBdataTran, Chiave, Lunedi, Martedi, Mercoledi,
                                                                    Giovedi, Venerdi, Sabato, Domenica)
            If ModificaFasciaOrariaRitiro Then
                DBdataTran.Commit()
            Else
                DBdataTran.Rollback()
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Return False

        Finally
            ' State 0 is ConnectionState.Closed, so the connection is closed whenever Open
            ' succeeded, on both success and failure.
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rewrites all seven weekdays of the row with this key and stamps user, timestamp and program.
    ''' A key that matches no row affects zero rows and yields False. Nothing here commits, so the
    ''' caller owns the transaction.
    ''' </summary>
    Public Function ModificaFasciaOrariaRitiro(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                               Chiave As Integer, Lunedi As String, Martedi As String, Mercoledi As String,
                                               Giovedi As String, Venerdi As String, Sabato As String, Domenica As String) As Boolean
        Try
            If (Login.validLicense = False) Then
                Throw New Exception("er_validLicence")
            End If

            Dim sTmp As String

            sTmp = "UPDATE dt_allven_fascerit"
            sTmp = sTmp & " SET PWUTENTE='" & Utility.ValidateString(If(Login.Utente, ""), TelnoVan.TelnoVan.MatchType.StringaGenerica) & "',"
            sTmp = sTmp & " PWDATA=CURRENT_TIMESTAMP,"
            sTmp = sTmp & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' A day passed as Nothing is stored as an empty string instead of causing an error.
            sTmp = sTmp & " LUNEDI='" & Utility.ValidateString(If(Lunedi, ""), TelnoVan.TelnoVan.MatchType.StringaGenerica) & "',"
            sTmp = sTmp & " MARTEDI='" & Utility.ValidateString(If(Martedi, ""), TelnoVan.TelnoVan.MatchType.StringaGenerica) & "',"
            sTmp = sTmp & " MERCOLEDI='" & Utility.ValidateString(If(Mercoledi, ""), TelnoVan.TelnoVan.MatchType.StringaGenerica) & "',"
            sTmp = sTmp & " GIOVEDI='" & Utility.ValidateString(If(Giovedi, ""), TelnoVan.TelnoVan.MatchType.StringaGenerica) & "',"
            sTmp = sTmp & " VENERDI='" & Utility.ValidateString(If(Venerdi, ""), TelnoVan.TelnoVan.MatchType.StringaGenerica) & "',"
            sTmp = sTmp & " SABATO='" & Utility.ValidateString(If(Sabato, ""), TelnoVan.TelnoVan.MatchType.StringaGenerica) & "',"
            sTmp = sTmp & " DOMENICA='" & Utility.ValidateString(If(Domenica, ""), TelnoVan.TelnoVan.MatchType.StringaGenerica) & "' "
            sTmp = sTmp & " WHERE CHIAVE=" & CStr(Chiave)

            Dim DbCom As New OdbcCommand(sTmp, DBdata, DBDataTran)
            If (DbCom.ExecuteNonQuery() <= 0) Then
                Throw New Exception("er_ModificaFasciaOrariaRitiro")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Standalone delete by band key, using the same open, commit-on-True and rollback-on-False
    ''' pattern as ModificaFasciaOrariaRitiro.
    ''' </summary>
    Public Function EliminaFasciaRitiro(Chiave As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            EliminaFasciaRitiro = EliminaFasciaRitiro(DBdata, DBdataTran, Chiave)
            If EliminaFasciaRitiro Then
                DBdataTran.Commit()
            Else
                DBdataTran.Rollback()
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes through Utility.DeleteRecord and treats only a negative result as failure, so a key
    ''' with no matching row still returns True.
    ''' </summary>
    Public Function EliminaFasciaRitiro(ByRef DBdata As OdbcConnection, ByRef DBTrann As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim StrCondPartenza As New Collections.Specialized.StringCollection
            StrCondPartenza.Add("CHIAVE=" & CStr(Chiave))
            If Utility.DeleteRecord(DBdata, DBTrann, "dt_allven_fascerit", StrCondPartenza, True) < 0 Then
                Throw New Exception("er_EliminaFasciaRitiro_" & CStr(Chiave))
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone delete of the bands of one allestimento, using the same commit and rollback
    ''' pattern.
    ''' </summary>
    Public Function EliminaFasciaRitiroDaKAllestimento(ChiaveAllestimento As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            EliminaFasciaRitiroDaKAllestimento = EliminaFasciaRitiroDaKAllestimento(DBdata, DBdataTran, ChiaveAllestimento)
            If EliminaFasciaRitiroDaKAllestimento Then
                DBdataTran.Commit()
            Else
                DBdataTran.Rollback()
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Removes every row whose CHIAVEALLESTIMENTO matches, so an allestimento with no band, one
    ''' band or several bands all succeed. Only a negative DeleteRecord result fails.
    ''' </summary>
    Public Function EliminaFasciaRitiroDaKAllestimento(ByRef DBdata As OdbcConnection, ByRef DBTrann As OdbcTransaction, ChiaveAllestimento As Integer) As Boolean
        Try
            Dim StrCondPartenza As New Collections.Specialized.StringCollection
            StrCondPartenza.Add("CHIAVEALLESTIMENTO=" & CStr(ChiaveAllestimento))
            If Utility.DeleteRecord(DBdata, DBTrann, "dt_allven_fascerit", StrCondPartenza, True) < 0 Then
                Throw New Exception("er_EliminaFasciaRitiroDaKAllestimento_" & CStr(ChiaveAllestimento))
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Entry point of the copy chain. It opens the write connection and transaction, runs the
    ''' overloads that give the allestimento a band, and commits only on True.
    ''' </summary>
    Public Function AggiungiFasciRitiroAAllestimento(ChiaveAllestimento As Integer, KAllestimentoOri As Integer, ChiaveOrdine As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            AggiungiFasciRitiroAAllestimento = AggiungiFasciRitiroAAllestimento(DBdata, DBdataTran, ChiaveAllestimento, KAllestimentoOri, ChiaveOrdine)
            If AggiungiFasciRitiroAAllestimento Then
                DBdataTran.Commit()
            Else
                DBdataTran.Rollback()
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If

            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Adds a second connection used only to read the source band, whether from the earlier
    ''' allestimento, the order or the customer. This method closes that connection in Finally,
    ''' while the write connection remains the caller's.
    ''' </summary>
    Public Function AggiungiFasciRitiroAAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                     ChiaveAllestimento As Integer, KAllestimentoOri As Integer, ChiaveOrdine As Integer) As Boolean
        Dim DbdataRead As New OdbcConnection
        Try
            DbdataRead.ConnectionString = Login.DBAziendaString
            DbdataRead.Open()
            AggiungiFasciRitiroAAllestimento = AggiungiFasciRitiroAAllestimento(DbdataRead, DBdata, DBdataTran, ChiaveAllestimento, KAllestimentoOri,
                                                                                ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DbdataRead.State <> 0 Then
                DbdataRead.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Loads the header through the write transaction, so a header created earlier in that same
    ''' transaction is found. A Chiave of zero or less ends with False.
    ''' </summary>
    Public Function AggiungiFasciRitiroAAllestimento(ByRef DbdataRead As OdbcConnection, ByRef DBdata As OdbcConnection,
                                                     ByRef DBdataTran As OdbcTransaction, ChiaveAllestimento As Integer,
                                                     KAllestimentoOri As Integer, ChiaveOrdine As Integer) As Boolean
        Try
            Dim ObjTestataAll As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento)
            If ObjTestataAll.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & CStr(ChiaveAllestimento))
            End If

            Return AggiungiFasciRitiroAAllestimento(DbdataRead, DBdata, DBdataTran, ObjTestataAll, KAllestimentoOri, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Gives the allestimento a band only when it has none, choosing the source by priority. First
    ''' comes the band of KAllestimentoOri when that key is positive, then the order's band when
    ''' ChiaveOrdine is positive, and finally the customer's first band. A missing source band is
    ''' not an error: nothing is inserted and the result is still True.
    ''' </summary>
    Public Function AggiungiFasciRitiroAAllestimento(ByRef DbdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjTestataAll As PWKernel.FunzioniAllestimentiVendita.TestataAllestimentoVendita, KAllestimentoOri As Integer, ChiaveOrdine As Integer) As Boolean
        Try
            Dim ObjFunzioniElementi As New FunzioniElementi(Login)
            Dim ObjFncOrdini As New FunzioniOrdiniVendita(Login)

            ''se esiste gia una fascia non la aggiorno
            If (PrelevaFasciaOrariaRitiroDaKAllestimento(DBdata, DBdataTran, ObjTestataAll.Chiave).Chiave > 0) Then
                Return True
            End If

            ' The branches are exclusive. With KAllestimentoOri = 5 and ChiaveOrdine = 9, only
            ' allestimento 5 is consulted, and if it has no band the order is never tried.
            If (KAllestimentoOri > 0) Then
                ''la metto uguale a quella dell'allestimento originale
                Dim ObjFasciaOriginaria As FasciaOrariaRitiro = PrelevaFasciaOrariaRitiroDaKAllestimento(DbdataRead, KAllestimentoOri)
                If (ObjFasciaOriginaria.Chiave > 0) Then
                    ' InserisciFasciaOrariaRitiro returns the new key. Zero or less is raised as
                    ' an exception, so this method returns False and the standalone caller rolls
                    ' back.
                    If (InserisciFasciaOrariaRitiro(DBdata, DBdataTran, ObjTestataAll.Chiave, ObjFasciaOriginaria.Lunedi,
                                                    ObjFasciaOriginaria.Martedi, ObjFasciaOriginaria.Mercoledi, ObjFasciaOriginaria.Giovedi,
                                                    ObjFasciaOriginaria.Venerdi, ObjFasciaOriginaria.Sabato, ObjFasciaOriginaria.Domenica) <= 0) Then
                        Throw New Exception("er_inserisciFasciaRitiro_KAll_" & CStr(ObjTestataAll.Chiave))
                    End If
                End If
            ElseIf (ChiaveOrdine > 0) Then ''SE HO PASSATO ANCHE UNA CHIAVE ORDINE
                ' The order's band is FunzioniOrdiniVendita's own FasciaOrariaRitiro type, read on
                ' the read connection without a transaction. Its seven day fields are copied
                ' across one by one.
                Dim ObjFasciaOriginaria As FunzioniOrdiniVendita.FasciaOrariaRitiro = ObjFncOrdini.PrelevaFasciaOrariaRitiroDaKOrdine(DbdataRead, Nothing, ChiaveOrdine)
                If (ObjFasciaOriginaria.Chiave > 0) Then
                    If (InserisciFasciaOrariaRitiro(DBdata, DBdataTran, ObjTestataAll.Chiave, ObjFasciaOriginaria.Lunedi,
                                                    ObjFasciaOriginaria.Martedi, ObjFasciaOriginaria.Mercoledi, ObjFasciaOriginaria.Giovedi,
                                                    ObjFasciaOriginaria.Venerdi, ObjFasciaOriginaria.Sabato, ObjFasciaOriginaria.Domenica) <= 0) Then
                        Throw New Exception("er_inserisciFasciaRitiro_Kordine_" & CStr(ChiaveOrdine))
                    End If
                End If
            Else ''Rilevo la fascia di partenza dall'indirizzo principale e/o alternativo impostato sulla testata
                Dim IndirizzoAlternativo As Integer = 0
                ' A blank address gives 0. Otherwise the trimmed text is parsed, so " 12 " becomes
                ' 12, and non-numeric text throws and makes the whole call return False.
                If ((ObjTestataAll.IndirizzoAlternativo & "").Trim() <> "") Then
                    IndirizzoAlternativo = Integer.Parse((ObjTestataAll.IndirizzoAlternativo & "").Trim())
                End If
                Dim ObjFasciaPartenza As FunzioniElementi.FasciaOraria = ObjFunzioniElementi.RecuperaPrimaFasciOrariaRitiro(DbdataRead, ObjTestataAll.ClienteFatturazione, ObjTestataAll.Intestatario, IndirizzoAlternativo)
                ' A found customer band is recognised by a non-blank CodClieFatt. When it is
                ' blank, no band is inserted and the allestimento stays without one.
                If ((ObjFasciaPartenza.CodClieFatt & "").Trim() <> "") Then
                    If (InserisciFasciaOrariaRitiro(DBdata, DBdataTran, ObjTestataAll.Chiave, ObjFasciaPartenza.Lunedi,
                                                    ObjFasciaPartenza.Martedi, ObjFasciaPartenza.Mercoledi, ObjFasciaPartenza.Giovedi,
                                                    ObjFasciaPartenza.Venerdi, ObjFasciaPartenza.Sabato, ObjFasciaPartenza.Domenica) <= 0) Then
                        Throw New Exception("er_inserisciFasciaRitiro_Kordine_" & CStr(ObjTestataAll.Chiave))
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region

End Class
