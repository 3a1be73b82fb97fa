' Manages rows of dt_scad_antbon: it reads one row by CHIAVE or by KREGCONT, creates new rows from
' due items in dt_scad, and later binds a row to an accounting registration. Each operation comes
' in layers. The outer overload opens its own connection from Login.DBAziendaString and, for
' writes, its own transaction, which it commits or rolls back. The inner overloads work on the
' caller's connection and transaction, log exceptions through Utility.LogRecord, and report
' failure as Nothing, -1 or False instead of throwing. The insert path runs
' InserisciAnticipoBancaDaScadenza, then InserisciAnticipoBanca, then the optional accounting
' posting, then the dt_scad update and the counter update, all on one transaction.
Imports System.IO
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniScadenziari
    ''' <summary>
    ''' Copies the enumerator's current DataRow into a new structure, so MoveNext must already have
    ''' returned True. A missing column, or a DBNull in any column, makes the conversion throw, and
    ''' the method then returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAnticipoBonificoBanca(ByVal RigheDati As IEnumerator) As AnticipoBonificoBanca
        Try
            Return New AnticipoBonificoBanca With {.Chiave = CInt(RigheDati.Current("CHIAVE")),
                                           .DataRegistrazione = CInt(RigheDati.Current("DATAREGISTRAZIONE")),
                                           .NumDoc = CStr(RigheDati.Current("NUMERODOC")),
                                           .Cliente = CStr(RigheDati.Current("CLIENTE")),
                                           .Valuta = CStr(RigheDati.Current("VALUTA")),
                                           .KRegCont = CInt(RigheDati.Current("KREGCONT")),
                                           .CodBancaAzienda = CStr(RigheDati.Current("BANCAAZ")),
                                           .ContoAnt = CStr(RigheDati.Current("CONTOANT")),
                                           .ContoTransAnt = CStr(RigheDati.Current("CONTOTRANSANT")),
                                           .PercAnt = CDec(RigheDati.Current("PERCANT")),
                                           .Importo = CDec(RigheDati.Current("IMPORTO")),
                                           .ImportoRes = CDec(RigheDati.Current("IMPORTORES")),
                                           .StatoAntBon = CInt(RigheDati.Current("STATOANTBON"))
                                          }
        Catch ex As Exception
            ' Returning Nothing lets the caller's loop overwrite its result with Nothing when a
            ' row cannot be converted.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Standalone read. It opens a private connection with no transaction and passes a Nothing
    ''' transaction to the core overload, which then builds its command without one.
    ''' </summary>
    Public Function PrelevaAnticipoBonificoBanca(ByVal Chiave As Integer) As AnticipoBonificoBanca
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As Odbc.OdbcTransaction = Nothing
            Dim Scad As AnticipoBonificoBanca
            Scad = PrelevaAnticipoBonificoBanca(DBData, DBDataTran, Chiave)
            ' The Finally block closes the connection on the error path too, so no open connection
            ' outlives the call.
            DBData.Close()
            Return Scad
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
    ''' Gives callers that hold an open connection with no pending transaction a shorter signature.
    ''' It simply forwards Nothing as the transaction.
    ''' </summary>
    Public Function PrelevaAnticipoBonificoBanca(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As AnticipoBonificoBanca
        Try
            Return PrelevaAnticipoBonificoBanca(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Core lookup by CHIAVE. It returns Nothing on any error and a freshly constructed, unfilled
    ''' instance when no row matches, so callers can tell "not found" apart from "failed". Only rows
    ''' with an empty or null STATO are considered, and only those whose DITTA is empty, null or
    ''' equal to Login.Azienda.
    ''' </summary>
    Public Function PrelevaAnticipoBonificoBanca(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As AnticipoBonificoBanca
        Try
            Dim AntBon As New AnticipoBonificoBanca
            Dim SQLString As String = "SELECT * FROM dt_scad_antbon WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=" & Chiave
            Dim Comando As Odbc.OdbcCommand = Nothing
            ' When the connection has a pending local transaction, ADO.NET requires the command to
            ' carry it, otherwise execution raises InvalidOperationException. That is why the
            ' transaction is attached whenever one is supplied.
            If DBdataTran Is Nothing Then Comando = New Odbc.OdbcCommand(SQLString, DBdata) Else Comando = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            ' ODBC binds "?" placeholders by position, not by name, so this single parameter feeds
            ' the only "?" in the query. Appending "" turns a Nothing company code into an empty
            ' string.
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim MyDA As New Odbc.OdbcDataAdapter(Comando)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim MyRow As IEnumerator = MyDT.Rows.GetEnumerator()

            ' If several rows match, each one overwrites the previous result and the last row in
            ' the DataTable wins.
            While (MyRow.MoveNext())
                AntBon = RiempiStrutturaAnticipoBonificoBanca(MyRow)
            End While

            Return AntBon
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same three-layer pattern as the CHIAVE lookup, but keyed on KREGCONT, the accounting
    ''' registration stored on the row.
    ''' </summary>
    Public Function PrelevaAnticipoBonificoBancaDaKRegContabile(ByVal KRegCont As Integer) As AnticipoBonificoBanca
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As Odbc.OdbcTransaction = Nothing
            Dim Scad As AnticipoBonificoBanca
            Scad = PrelevaAnticipoBonificoBancaDaKRegContabile(DBData, DBDataTran, KRegCont)
            DBData.Close()
            Return Scad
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
    ''' Forwards to the core KREGCONT lookup with no transaction.
    ''' </summary>
    Public Function PrelevaAnticipoBonificoBancaDaKRegContabile(ByRef DBdata As Odbc.OdbcConnection, ByVal KRegCont As Integer) As AnticipoBonificoBanca
        Try
            Return PrelevaAnticipoBonificoBancaDaKRegContabile(DBdata, Nothing, KRegCont)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' New rows are inserted with KREGCONT 0, so calling this with 0 matches every row not yet
    ''' bound to a registration. Because of the loop below, it then returns the last of them.
    ''' </summary>
    Public Function PrelevaAnticipoBonificoBancaDaKRegContabile(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KRegCont As Integer) As AnticipoBonificoBanca
        Try
            Dim AntBon As New AnticipoBonificoBanca
            Dim SQLString As String = "SELECT * FROM dt_scad_antbon WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND KREGCONT=" & KRegCont
            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then Comando = New Odbc.OdbcCommand(SQLString, DBdata) Else Comando = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Dim MyDA As New Odbc.OdbcDataAdapter(Comando)
            Dim MyDT As New DataTable
            MyDA.Fill(MyDT)
            Dim MyRow As IEnumerator = MyDT.Rows.GetEnumerator()

            While (MyRow.MoveNext())
                AntBon = RiempiStrutturaAnticipoBonificoBanca(MyRow)
            End While

            Return AntBon
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Top-level insert from due items. It opens three connections: DBSys on Login.DBString for the
    ''' bank lookup, DBData with a transaction for every write, and DBDataRead with no transaction
    ''' for the accounting posting step. It commits only if every key in ChiaviScadenze succeeds;
    ''' otherwise the whole batch is rolled back.
    ''' </summary>
    Public Function InserisciAnticipoBancaDaScadenza(ByVal ChiaviScadenze As String,
                                                     ByVal DataRegistrazione As Integer,
                                                     ByVal BancaAppoggio As String) As Boolean
        Dim DBSys As New Odbc.OdbcConnection
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBDataRead As New Odbc.OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' A single transaction spans every due item in the list, so a failure on the third key
            ' also undoes the first two.
            DBDataTran = DBData.BeginTransaction

            If Not InserisciAnticipoBancaDaScadenza(DBSys, DBData, DBDataTran, DBDataRead, ChiaviScadenze, DataRegistrazione, BancaAppoggio) Then
                Throw New Exception("er_InserisciEffettiDaScadenze_" & ChiaviScadenze)
            End If

            DBDataTran.Commit()
            DBData.Close()
            DBDataRead.Close()
            DBSys.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The rollback discards the inserted dt_scad_antbon rows, the dt_scad updates and the
            ' counter updates made through DBData. Work done through DBSys or DBDataRead is not
            ' part of this transaction.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBDataRead.State <> ConnectionState.Closed Then
                DBDataRead.Close()
            End If
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' For callers that already own DBSys, DBData and the transaction. Only the read connection is
    ''' opened here. This overload neither commits nor rolls back, so on False the caller must roll
    ''' back its transaction itself.
    ''' </summary>
    Public Function InserisciAnticipoBancaDaScadenza(ByRef DBSys As Odbc.OdbcConnection,
                                                     ByRef DBdata As Odbc.OdbcConnection,
                                                     ByRef DBdataTran As Odbc.OdbcTransaction,
                                                     ByVal ChiaviScadenze As String,
                                                     ByVal DataRegistrazione As Integer,
                                                     ByVal BancaAppoggio As String) As Boolean
        Dim DBDataRead As New Odbc.OdbcConnection
        Try
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            If Not InserisciAnticipoBancaDaScadenza(DBSys, DBdata, DBdataTran, DBDataRead, ChiaviScadenze, DataRegistrazione, BancaAppoggio) Then
                Throw New Exception("er_InserisciEffettiDaScadenze_" & ChiaviScadenze)
            End If

            DBDataRead.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDataRead.State <> ConnectionState.Closed Then
                DBDataRead.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Core batch loop. For each due-item key it loads the due item, takes the next document
    ''' number, inserts the new row, optionally posts the accounting registration, marks the due
    ''' item, and advances the number counter. The first failing step throws, and the method returns
    ''' False with the earlier items already written to the caller's transaction.
    ''' </summary>
    Public Function InserisciAnticipoBancaDaScadenza(ByRef DBSys As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBdataRead As Odbc.OdbcConnection, ByVal ChiaviScadenze As String, ByVal DataRegistrazione As Integer, ByVal BancaAppoggio As String) As Boolean
        Try
            ' Only the MODCONTABILITA entry of these parameters is used below.
            Dim ParametriLogin As Dictionary(Of String, String) = Utility.GetParameters("GestioneScadenziari", "", True)
            Dim wFunzPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim wFunzioniContabilita As New FunzioniContabilita(Login)

            Dim NumeroAntBon As String = ""
            Dim ChiaveAntBon As Integer = 0
            Dim SQLString As String = ""
            Dim CMD As Odbc.OdbcCommand = Nothing

            Dim Scad As New Scadenza

            ' The bank lookup uses the DBSys connection, not the company database. A blank bank
            ' code aborts the batch before anything is written.
            Dim BancaAz As FunzioniPegasoWeb.StrutturaBancaAzienda = wFunzPegasoWeb.RecuperaBancaAzienda(DBSys, (BancaAppoggio & "").Trim, True)
            If (BancaAz.CodiceBanca & "").Trim = "" Then Throw New Exception("er_RecuperaBancaAzienda_" & (BancaAppoggio & "").Trim)

            Dim ImportoAnt As Decimal = 0

            'Leggo il modulo contabile
            Dim ModuloContabilita As FunzioniContabilita.SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.Nessuno
            ' A missing key or an unrecognised value leaves ModuloContabilita at Nessuno. Only the
            ' PegasoWeb value changes behaviour in the Select below; all other values skip the
            ' accounting posting.
            If ParametriLogin.ContainsKey("MODCONTABILITA") Then
                Select Case (ParametriLogin("MODCONTABILITA") & "").Trim
                    Case "GALDANEX_IBMACG"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.GALDANEX_IbmACG
                    Case "GALDANEX_WINLINE"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.GALDANEX_WinLine
                    Case "GARROREL_WINLINE"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.GARROREL_WinLine
                    Case "MELLALIA_TEAMSYS"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.MELLALIA_TeamSystem
                    Case "EVTEBEX_LEMCO"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.Evtebex_LEMCO
                    Case "LORRENIX_JGALILEO"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.Lorrenix_jGalileo
                    Case "PEGASOWEB"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.PegasoWeb
                    Case "AS400_ACG"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.AS400_ACG
                End Select
            End If

            ' Only the whole list is trimmed before splitting, so "12, 15" hands " 15" with its
            ' leading space to PrelevaScadenza.
            For Each ChiaveScadenza As String In (ChiaviScadenze & "").Trim.Split(","c)
                Scad = PrelevaScadenza(DBdata, DBdataTran, ChiaveScadenza)
                ' A due item whose Chiave is zero or negative is treated as not found and aborts
                ' the batch.
                If Scad.Chiave <= 0 Then Throw New Exception("er_PrelevaScadenza_ " & ChiaveScadenza)

                ' The counter is keyed on the first four digits of DataRegistrazione. A value with
                ' fewer than four digits makes Substring throw.
                NumeroAntBon = RecuperaProssimoContatoreNumeroAnticipoBanca(DBdata, DBdataTran, DataRegistrazione.ToString.Substring(0, 4))
                If (NumeroAntBon & "").Trim = "" Then Throw New Exception("er_RecuperaProssimoContatoreNumeroAnticipoBanca_" & DataRegistrazione)

                ' The amount is the due item's amount times the bank's percentage over 100, for
                ' example 1250.00 × 80 / 100 = 1000.00. It is not rounded here;
                ' InserisciAnticipoBanca rounds it to two decimals when it builds the INSERT.
                ImportoAnt = (Scad.Importo * BancaAz.PercAntBon) / 100

                ' The new document number becomes NUMERODOC, and the due item's holder becomes
                ' CLIENTE.
                ChiaveAntBon = InserisciAnticipoBanca(DBdata,
                                                   DBdataTran,
                                                   DataRegistrazione,
                                                   NumeroAntBon,
                                                   Scad.Intestatario,
                                                   Scad.Valuta,
                                                   (BancaAz.CodiceBanca & "").Trim,
                                                   BancaAz.PercAntBon,
                                                   ImportoAnt)

                ' InserisciAnticipoBanca reports failure as -1, so any key that is not positive
                ' stops the batch.
                If ChiaveAntBon <= 0 Then Throw New Exception("er_InserisciAnticipoBanca_" & Scad.Chiave)

                ' Only this branch uses DBdataRead. It receives the new row's key, the due item,
                ' the bank structure and the bank's two account codes.
                Select Case ModuloContabilita
                    Case FunzioniContabilita.SoftwareContabilita.PegasoWeb
                        If Not wFunzioniContabilita.PegasoWeb_InserisciRegAntBon(DBdata, DBdataTran, DBdataRead, ChiaveAntBon, Scad, BancaAz, (BancaAz.ContoAnticipoBon & "").Trim, (BancaAz.ContoTransAntBon & "").Trim) Then Throw New Exception("er_PegasoWeb_InserisciRegAntBon_" & ChiaveAntBon & "_KScad_" & Scad.Chiave)
                End Select

                ' Marks the due item with PAGAMENTO 'Z' and stores the new row's key in KANTBON,
                ' linking the due item to the row just inserted.
                SQLString = "UPDATE dt_scad SET "
                SQLString += " PWDATA=CURRENT_TIMESTAMP, "
                SQLString += " PWUTENTE=?,"
                SQLString += " PWPROGRAMMA=?,"
                SQLString += " PAGAMENTO='Z',"
                SQLString += " KANTBON=" & ChiaveAntBon
                SQLString += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=" & Scad.Chiave

                ' The transaction is attached for the same reason as in the read methods: commands
                ' on a connection with a pending transaction must carry it.
                If DBdataTran Is Nothing Then
                    CMD = New Odbc.OdbcCommand(SQLString, DBdata)
                Else
                    CMD = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
                End If
                ' The three parameters are added in the order of the three "?" placeholders:
                ' PWUTENTE, PWPROGRAMMA, then DITTA.
                CMD.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                CMD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                CMD.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                ' Zero rows updated, for example because DITTA does not match Login.Azienda, fails
                ' the whole batch.
                If CMD.ExecuteNonQuery <= 0 Then Throw New Exception("er_SetChiaveAntBonSuScad_" & Scad.Chiave)
                ' The counter is advanced once per due item, only after the insert and the dt_scad
                ' update succeed. It uses the same connection and transaction, so each item in the
                ' list is given its own number.
                If Not SettaContatoreNumeroAnticipoBanca(DBdata, DBdataTran, NumeroAntBon, True) Then Throw New Exception("er_SettaContatoreNumeroAnticipoBanca_" & NumeroAntBon)
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone single insert in its own transaction. It returns the new CHIAVE on success, or -1
    ''' after rolling back.
    ''' </summary>
    Public Function InserisciAnticipoBanca(ByVal DataRegistrazione As Integer,
                                          ByVal NumDoc As String,
                                          ByVal Cliente As String,
                                          ByVal Valuta As String,
                                          ByVal CodBancaAzienda As String,
                                          ByVal PercAnt As Decimal,
                                          ByVal Importo As Decimal) As Integer
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim ChiaveEff As Integer = InserisciAnticipoBanca(DBData, DBDataTran, DataRegistrazione, NumDoc, Cliente, Valuta, CodBancaAzienda, PercAnt, Importo)

            '---------------------------------------------
            If ChiaveEff > 0 Then
            Else
                ' A key of zero or less from the core insert is turned into an exception so that
                ' the Catch block rolls back.
                Throw New Exception("er_InserisciAnticipoBanca")
            End If
            '---------------------------------------------

            DBDataTran.Commit()
            DBData.Close()
            Return ChiaveEff
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Core insert. The new row has an empty STATO, so the read methods can find it. KREGCONT is 0
    ''' and both account fields are empty until LegaRegistrazioneAnticipoBanca fills them.
    ''' IMPORTORES starts equal to IMPORTO, and USERINUSE holds Login.SessionID so the key can be
    ''' read back afterwards.
    ''' </summary>
    Public Function InserisciAnticipoBanca(ByRef DBData As Odbc.OdbcConnection,
                                           ByRef DBDataTran As Odbc.OdbcTransaction,
                                           ByVal DataRegistrazione As Integer,
                                           ByVal NumDoc As String,
                                           ByVal Cliente As String,
                                           ByVal Valuta As String,
                                           ByVal CodBancaAzienda As String,
                                           ByVal PercAnt As Decimal,
                                           ByVal Importo As Decimal) As Integer
        Try
            ' The license check runs before any SQL, so an invalid license yields -1 with nothing
            ' written.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")
            Dim Comando As Odbc.OdbcCommand = Nothing

            ' The column list and the VALUES list must stay in the same order. The four "?"
            ' placeholders fall on USERINUSE, PWUTENTE, PWPROGRAMMA and DITTA.
            Dim SQLString As String = "INSERT INTO dt_scad_antbon (INUSE,USERINUSE,PRGINUSE"
            SQLString += ",PWDATA"
            SQLString += ",PWUTENTE"
            SQLString += ",PWPROGRAMMA"
            SQLString += ",DITTA"
            SQLString += ",STATO"
            SQLString += ",CHIAVE"
            SQLString += ",DATAREGISTRAZIONE"
            SQLString += ",NUMERODOC"
            SQLString += ",CLIENTE"
            SQLString += ",VALUTA"
            SQLString += ",BANCAAZ"
            SQLString += ",KREGCONT"
            SQLString += ",CONTOANT"
            SQLString += ",CONTOTRANSANT"
            SQLString += ",PERCANT"
            SQLString += ",IMPORTO"
            SQLString += ",IMPORTORES"
            SQLString += ",STATOANTBON)VALUES"
            SQLString += " (0, ?, ''"
            SQLString += ", CURRENT_TIMESTAMP"
            SQLString += ", ?"
            SQLString += ", ?"
            SQLString += ", ?"
            SQLString += ", ''"
            ' The key is computed inside the INSERT as the current maximum plus one. On an empty
            ' table COALESCE turns the NULL maximum into 1; with a maximum of 41 the new key is
            ' 42.
            SQLString += ",(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_scad_antbon AS NEWK)"
            SQLString += ", " & DataRegistrazione
            ' Text values are embedded as quoted literals after passing through
            ' Utility.ValidateString with the SoloAlfanumerici match type.
            SQLString += ", '" & Utility.ValidateString((NumDoc & "").Trim, TelnoVan.TelnoVan.MatchType.SoloAlfanumerici) & "'"
            SQLString += ", '" & Utility.ValidateString((Cliente & "").Trim, TelnoVan.TelnoVan.MatchType.SoloAlfanumerici) & "'"
            SQLString += ", '" & Utility.ValidateString((Valuta & "").Trim, TelnoVan.TelnoVan.MatchType.SoloAlfanumerici) & "'"
            SQLString += ", '" & Utility.ValidateString((CodBancaAzienda & "").Trim, TelnoVan.TelnoVan.MatchType.SoloAlfanumerici) & "'"
            SQLString += ", 0" 'KREGCONT
            SQLString += ", ''" 'CONTOANT
            SQLString += ", ''" 'CONTOTRANSANT
            ' Values are rounded to two decimals with Math.Round's default to-even rule, so 12.345
            ' becomes 12.34. The comma is replaced because a culture with a comma decimal
            ' separator would print "1000,5", which would split into two SQL values; it becomes
            ' "1000.5".
            SQLString += ", " & Math.Round(PercAnt, 2).ToString.Replace(",", ".")
            SQLString += ", " & Math.Round(Importo, 2).ToString.Replace(",", ".")
            SQLString += ", " & Math.Round(Importo, 2).ToString.Replace(",", ".") 'ImportoRes
            SQLString += ", " & 0 'StatoAntBon 0-Non legato ad una registrazione contabile
            SQLString += ")"

            If DBDataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(SQLString, DBData)
            Else
                Comando = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            ' These four values are added in the order of the four "?" placeholders in the
            ' statement.
            Comando.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Comando.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            '---------------------------------------------
            If Comando.ExecuteNonQuery > 0 Then
                'Recupero del codice
            Else
                ' A zero row count is reported as a failure through the Catch block, which returns
                ' -1.
                Throw New Exception("er_Inserisci_dt_scad_antbon")
            End If
            '---------------------------------------------

            'Recupero della chiave inserita
            SQLString = "SELECT MAX(CHIAVE) FROM dt_scad_antbon WHERE USERINUSE = ?"
            ' Reads the key back as the highest CHIAVE carrying this session's USERINUSE, which is
            ' the row just written by this session.
            Comando = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            Comando.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Comando.ExecuteScalar()
            Dim KeyTmp As Integer = 0
            ' An empty result leaves KeyTmp at 0, and the check below treats that as failure.
            Dim KeySTR As String = (Comando.ExecuteScalar & "").trim
            If KeySTR <> "" Then KeyTmp = Integer.Parse(KeySTR)

            '---------------------------------------------
            If KeyTmp > 0 Then
                'Chiave recuperata
                Return KeyTmp
            Else
                Throw New Exception("er_recuperachiave_dt_scad_antbon")
            End If
            '---------------------------------------------
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Standalone binding in its own transaction. Chiave arrives as text and is parsed in the core
    ''' overload.
    ''' </summary>
    Public Function LegaRegistrazioneAnticipoBanca(ByVal Chiave As String,
                                               ByVal KRegCont As Integer,
                                               ByVal ContoAnt As String,
                                               ByVal ContoTransAntBon As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' A False from the core overload is turned into an exception so that the Catch block
            ' rolls back.
            If Not LegaRegistrazioneAnticipoBanca(DBData, DBDataTran, Chiave, KRegCont, ContoAnt, ContoTransAntBon) Then Throw New Exception("er_LegaRegistrazioneAnticipoBanca_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Stores the accounting registration key and the two account codes on one row. Afterwards
    ''' PrelevaAnticipoBonificoBancaDaKRegContabile can find the row by that KRegCont. The WHERE
    ''' clause filters only on CHIAVE, not on DITTA or STATO, and STATOANTBON is left unchanged.
    ''' </summary>
    Public Function LegaRegistrazioneAnticipoBanca(ByRef DBdata As Odbc.OdbcConnection,
                                               ByRef DBdataTran As Odbc.OdbcTransaction,
                                               ByVal Chiave As String,
                                               ByVal KRegCont As Integer,
                                               ByVal ContoAnt As String,
                                               ByVal ContoTransAntBon As String) As Boolean
        Try
            Dim SQLString As String = "UPDATE dt_scad_antbon SET"
            SQLString += " PWDATA=CURRENT_TIMESTAMP,"
            SQLString += " PWUTENTE=?,"
            SQLString += " PWPROGRAMMA=?,"
            SQLString += " KREGCONT=" & KRegCont & ","
            SQLString += " CONTOANT='" & Utility.ValidateString((ContoAnt & "").Trim, TelnoVan.TelnoVan.MatchType.SoloAlfanumerici) & "',"
            SQLString += " CONTOTRANSANT='" & Utility.ValidateString((ContoTransAntBon & "").Trim, TelnoVan.TelnoVan.MatchType.SoloAlfanumerici) & "'"
            ' Integer.Parse throws on an empty or non-numeric Chiave; the Catch block logs it and
            ' returns False.
            SQLString += " WHERE CHIAVE=" & Integer.Parse((Chiave & "").Trim)

            Dim CMD As Odbc.OdbcCommand
            If DBdataTran Is Nothing Then
                CMD = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                CMD = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            CMD.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one row must change. No match, or more than one match, counts as failure,
            ' and the standalone overload then rolls back.
            If CMD.ExecuteNonQuery <> 1 Then Throw New Exception("er_LegaRegistrazioneAnticipoBanca_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
