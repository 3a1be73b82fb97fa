' Handles the recall of AntBon advances and the ANTICIPIBANCA number counter. Most operations come
' in pairs. One overload opens its own connection on Login.DBAziendaString, starts a transaction,
' delegates, then commits or rolls back. The other runs inside the caller's connection and
' transaction and reports failure by logging and returning False or Nothing, leaving rollback to
' the caller. RichiamaAntBon drives the main path: for each advance it copies the linked due row,
' binds the copy to the original through LegaScadenzaARichiamo, may book an accounting entry, and
' sets the advance state through ImpostaStatoAntBon.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Collections.Specialized

Partial Public Class FunzioniScadenziari

    ''' <summary>
    ''' Runs the link in a dedicated transaction, so the flag update, the payment-code update and
    ''' any AntBon state change commit together. A False from the inner overload is turned into an
    ''' exception, so the catch rolls all of them back and returns False.
    ''' </summary>
    Public Function LegaScadenzaARichiamo(ByVal KScad As Integer, ByVal KScadRichiamata As Integer, ByVal TipoRichiamo As String) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            If Not LegaScadenzaARichiamo(DBAzienda, DBAziendaTran, KScad, KScadRichiamata, TipoRichiamo) Then Throw New Exception("er_LegaScadenzaARichiamo_" & KScad & "_" & KScadRichiamata)
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The rollback runs only once the transaction exists; if Open or BeginTransaction
            ' threw, DBAziendaTran is still Nothing.
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Binds the new due row KScad to the row it replaces, KScadRichiamata, and updates payment
    ''' codes. With KScadRichiamata &gt; 0 it writes the link and then sets PAGAMENTO='R' on the
    ''' replaced row. With 0 it sets a code chosen by TipoRichiamo on KScad itself; for antbon it
    ''' also resets the linked advance to StatoAntBon.Nessuno. On failure it logs and returns False,
    ''' and the caller must roll back.
    ''' </summary>
    Public Function LegaScadenzaARichiamo(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal KScad As Integer, ByVal KScadRichiamata As Integer, ByVal TipoRichiamo As String) As Boolean
        Try
            If KScadRichiamata > 0 Then
                Dim SQlColl As New Specialized.StringCollection
                ' The condition restricts SetFlag to the dt_scad row with CHIAVE=KScad. Any result
                ' other than AggiornamentoEseguito counts as failure.
                SQlColl.Add("CHIAVE=" & KScad)
                '
                If Utility.SetFlag(DBdata, DBdataTran, "dt_scad", KScadRichiamata, "KSCADRICHIAMATA", SQlColl) <> TelnoVan.TelnoVan.RitornoSetFlag.AggiornamentoEseguito Then
                    Throw New Exception("er_update_dt_scad_KSCADRICHIAMATA=" & KScadRichiamata & "_Kscad_" & KScad)
                End If
            End If
            '
            Dim SQLScadenza As String = "UPDATE dt_scad SET "
            ' Example: KScad=120 and KScadRichiamata=87 give "UPDATE dt_scad SET  PAGAMENTO='R'
            ' WHERE CHIAVE=87". Here the old row is marked, and the new row only received the link
            ' above.
            If KScadRichiamata > 0 Then
                SQLScadenza &= " PAGAMENTO='R' WHERE CHIAVE=" & KScadRichiamata
            Else
                ' TipoRichiamo is matched exactly after trimming, so case matters. For any value
                ' other than effetto or antbon no SET clause is appended, the statement cannot
                ' execute, and the method ends in False.
                If (TipoRichiamo & "").Trim = "effetto" Then
                    SQLScadenza &= " PAGAMENTO='I'"
                ElseIf (TipoRichiamo & "").Trim = "antbon" Then
                    SQLScadenza &= " PAGAMENTO='Z'"
                End If
                SQLScadenza &= " WHERE CHIAVE = " & KScad
            End If
            Dim Cmd As New OdbcCommand(SQLScadenza, DBdata, DBdataTran)
            ' Zero affected rows means the key did not match any row. That is treated as failure,
            ' so the caller rolls back.
            If Cmd.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_updateScadenza_LegaScadenzaARichiamo")
            End If
            If KScadRichiamata = 0 Then 'NON DEVE ANDARE IMPOSTATO SE RICHIAMATO TRA IL KSCAD
                ' Only the direct antbon case reads KScad back to find its KAntBon and resets that
                ' advance. In the linked case the advance state is left to the caller;
                ' RichiamaAntBon sets it to Riaperto.
                If (TipoRichiamo & "").Trim = "antbon" Then
                    Dim Scad As Scadenza
                    Scad = PrelevaScadenza(DBdata, DBdataTran, KScad)
                    ' PrelevaScadenza reports a missing row with a Chiave of zero or less rather
                    ' than by throwing.
                    If Scad.Chiave <= 0 Then
                        Throw New Exception("er_PrelevaScadenza_" & KScad)
                    End If
                    '
                    If Not ImpostaStatoAntBon(DBdata, DBdataTran, Scad.KAntBon, StatoAntBon.Nessuno) Then
                        Throw New Exception("er_ImpostaStatoAntBon_" & Scad.KAntBon)
                    End If
                End If
            End If
            '
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens three connections. DBAzienda carries the transaction for every write. DBTab points at
    ''' the same company database and serves configuration, exchange-rate and accounting reads
    ''' outside that transaction. DBSys uses Login.DBString and serves company bank data. Only the
    ''' work done on DBAzienda is rolled back on failure.
    ''' </summary>
    Public Function RichiamaAntBon(ByVal ChiaviAntBon As String, ByVal DataReg As Integer) As Boolean
        Dim DBSys As New OdbcConnection
        Dim DBTab As New OdbcConnection
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBTab.ConnectionString = Login.DBAziendaString
            DBTab.Open()
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            '
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            ' ChiaviAntBon is a comma-separated list of advance keys, all handled in this one
            ' transaction, so a failure on any key undoes the work for every key.
            If Not RichiamaAntBon(DBAzienda, DBAziendaTran, DBSys, DBTab, ChiaviAntBon, DataReg) Then Throw New Exception("er_RichiamaAntBon_" & ChiaviAntBon)
            DBAziendaTran.Commit()
            DBAzienda.Close()
            DBTab.Close()
            DBSys.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Return False
        Finally
            ' Closes whatever is still open on failure paths; the rollback has already run in the
            ' Catch.
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
            If DBTab.State <> ConnectionState.Closed Then DBTab.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function
    ''' <summary>
    ''' For each advance key it loads the advance and its due row and finds the exchange rate. It
    ''' then inserts a copy of the due row and links the copy to the original with antbon, which
    ''' marks the original. It may book an insoluto registration and attach it to the copy, and
    ''' finally sets the advance to Riaperto. Any failure throws inside, is logged and returns
    ''' False, leaving the partial writes in DBdataTran for the caller to roll back.
    ''' </summary>
    Public Function RichiamaAntBon(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByRef DBSys As System.Data.Odbc.OdbcConnection, ByRef DBDataRead As System.Data.Odbc.OdbcConnection, ByVal ChiaviAntBon As String, ByVal DataReg As Integer) As Boolean
        'RICHIAMARE SE LE TRE strutture sono state modificate nel DB 
        '
        'cambio scadenza in richiamata a fine gestione sia anticipo che estratto
        'se deve gestirlo
        '   crea reg insoluti al posto delle scadenze in richiamata
        '   scrive KRegContab su dt_scad(doc sorg)
        '
        '
        Try
            Dim Funz As New FunzioniPegasoWeb(Login)
            Dim FunzConta As New FunzioniContabilita(Login)
            '
            Dim Parametri As System.Collections.Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneScadenziari", "", True)
            '
            Dim SWGestContab As FunzioniContabilita.SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.Nessuno
            ' A missing key or an unknown value leaves SWGestContab at Nessuno. In this method
            ' only the PEGASOWEB value leads to an accounting entry; the other recognised values
            ' are mapped but change nothing further here.
            If Parametri.ContainsKey("MODCONTABILITA") Then
                Select Case (Parametri("MODCONTABILITA") & "").Trim
                    Case "GALDANEX_IBMACG" : SWGestContab = FunzioniContabilita.SoftwareContabilita.GALDANEX_IbmACG
                    Case "GALDANEX_WINLINE" : SWGestContab = FunzioniContabilita.SoftwareContabilita.GALDANEX_WinLine
                    Case "GARROREL_WINLINE" : SWGestContab = FunzioniContabilita.SoftwareContabilita.GARROREL_WinLine
                    Case "MELLALIA_TEAMSYS" : SWGestContab = FunzioniContabilita.SoftwareContabilita.MELLALIA_TeamSystem
                    Case "EVTEBEX_LEMCO" : SWGestContab = FunzioniContabilita.SoftwareContabilita.Evtebex_LEMCO
                    Case "LORRENIX_JGALILEO" : SWGestContab = FunzioniContabilita.SoftwareContabilita.Lorrenix_jGalileo
                    Case "PEGASOWEB" : SWGestContab = FunzioniContabilita.SoftwareContabilita.PegasoWeb
                    Case "AS400_ACG" : SWGestContab = FunzioniContabilita.SoftwareContabilita.AS400_ACG
                    Case Else : SWGestContab = FunzioniContabilita.SoftwareContabilita.Nessuno
                End Select
            End If
            '
            Dim CausRichAntBon As String = Funz.RecuperaValoreDefConfConta(DBDataRead, "CAUSRICHANTBON")
            ' Sets the accounting cause for the recall registration; a blank or missing
            ' configuration value falls back to GE.
            If (CausRichAntBon & "").Trim = "" Then CausRichAntBon = "GE"
            '

            Dim Msg As String = ""
            ' These are loop variables reused across keys. CollBancaAzienda caches company bank
            ' data by trimmed bank code, so each code is read from DBSys at most once per call.
            Dim AnticioBonBanca As New FunzioniScadenziari.AnticipoBonificoBanca
            Dim Scad As New FunzioniScadenziari.Scadenza
            Dim CambioValuta As Decimal = 0
            Dim KScad As Integer = 0
            Dim CollBancaAzienda As New Hashtable
            Dim DatiBancaAzienda As New FunzioniPegasoWeb.StrutturaBancaAzienda
            '

            For Each K As Integer In (ChiaviAntBon & "").Trim.ToString.Split(",")

                ' The advance must exist; a Chiave of zero or less means it was not found.
                AnticioBonBanca = PrelevaAnticipoBonificoBanca(DBdata, DBdataTran, K)
                If AnticioBonBanca.Chiave <= 0 Then
                    Throw New Exception("er_PrelevaAnticipoBonificoBanca_" & K)
                End If
                '
                Scad = PrelevaScadenzaDaKAntBon(DBdata, DBdataTran, AnticioBonBanca.Chiave)
                If Scad.Chiave <= 0 Then
                    Throw New Exception("er_PrelevaScadenzaDaKAntBon_" & AnticioBonBanca.Chiave)
                End If
                Msg = "Richiamo ant. bon. " & Scad.ChiaveDistinta
                '
                CambioValuta = 0
                If (AnticioBonBanca.Valuta & "").Trim <> (Login.ValutaAzienda & "").Trim Then
                    Utility.CambioValuta(DBDataRead, Login.ValutaAzienda, (AnticioBonBanca.Valuta & "").Trim, DataReg, 1, CambioValuta)
                Else
                    CambioValuta = 1
                End If
                '
                KScad = InserisciRigaScadenziario_Dati(DBdata, DBdataTran, _
                                                       0, Scad.TipoPagamento, Scad.Valuta, Scad.Importo, Scad.DataScadenza, Scad.TipoRata, Scad.Intestatario, _
                                                       Scad.NumeroFattura, Scad.DataFattura, Scad.Ordine, Scad.Causale, Scad.Segno, Scad.Nota, Scad.BancaAppoggio, Scad.BancaCliente, Scad.CausaleContabile, _
                    Scad.TipoScadenziario, Scad.Cambio, False, 0, Nothing, Scad.DataScadenza)

                ' A key of zero or less from the insert counts as failure.
                If KScad <= 0 Then
                    Throw New Exception("er_InserisciRigaScadenziario_Dati_" & Scad.Chiave)
                End If
                '

                If Not LegaScadenzaARichiamo(DBdata, DBdataTran, KScad, Scad.Chiave, "antbon") Then
                    Throw New Exception("er_LegaScadenzaARichiamo_" & Scad.Chiave)
                End If

                ' KScad > 0 is already guaranteed by the check above, so only the accounting mode
                ' decides this branch.
                If KScad > 0 AndAlso SWGestContab = FunzioniContabilita.SoftwareContabilita.PegasoWeb Then
                    '
                    'scrive KRegContab su dt_scad(doc sorg)
                    Dim KRegInsoluto As Integer
                    '
                    If CollBancaAzienda.ContainsKey((AnticioBonBanca.CodBancaAzienda & "").Trim) = False Then
                        DatiBancaAzienda = Funz.RecuperaBancaAzienda(DBSys, (AnticioBonBanca.CodBancaAzienda & "").Trim, True)
                        If (DatiBancaAzienda.CodiceBanca & "").Trim = "" Then
                            Throw New Exception("er_RecuperaBancaAzienda_" & (AnticioBonBanca.CodBancaAzienda & "").Trim)
                        Else
                            CollBancaAzienda.Add((AnticioBonBanca.CodBancaAzienda & "").Trim, DatiBancaAzienda)
                        End If
                    Else
                        DatiBancaAzienda = CollBancaAzienda.Item((AnticioBonBanca.CodBancaAzienda & "").Trim)
                    End If
                    '
                    KRegInsoluto = FunzConta.PegasoWeb_InserisciRegInsolutoDaAntBon(DBdata, DBdataTran, _
                                                                                    DBDataRead, DataReg, _
                                                                                    AnticioBonBanca, Scad, DatiBancaAzienda, CambioValuta, _
                                                                                    CausRichAntBon)
                    If KRegInsoluto <= 0 Then
                        Throw New Exception("er_PegasoWeb_InserisciRegInsolutoDaAntBon_" & AnticioBonBanca.Chiave & "_KSCAD_" & KScad)
                    End If
                    '
                    If LegaScadenzaAKRegContabile(DBdata, DBdataTran, KScad, KRegInsoluto) = False Then
                        Throw New Exception("er_LegaScadenzaAKRegContabile_" & KScad & "_" & KRegInsoluto)
                    End If
                End If
                '
                If ImpostaStatoAntBon(DBdata, DBdataTran, AnticioBonBanca.Chiave, StatoAntBon.Riaperto) = False Then
                    Throw New Exception("er_ImpostaStatoAntBon_" & AnticioBonBanca.Chiave)
                End If

            Next


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the state of one advance in its own committed transaction. A False from the inner
    ''' overload becomes an exception, which triggers the rollback.
    ''' </summary>
    Public Function ImpostaStatoAntBon(ByVal Chiave As String, ByVal StatoAntBon As StatoAntBon) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            If Not ImpostaStatoAntBon(DBAzienda, DBAziendaTran, Chiave, StatoAntBon) Then Throw New Exception("er_ImpostaStatoAntBon_" & Chiave)
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' ATTENZIONE: non esegue i controlli sui campi obbligatori!
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="Chiave"></param>
    ''' <param name="StatoAntBon"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ImpostaStatoAntBon(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal Chiave As String, ByVal StatoAntBon As StatoAntBon) As Boolean
        Try
            ' STATOANTBON takes the enum's numeric value, concatenated into the SQL. User, program
            ' and key go through ? placeholders; ODBC binds these by position in the order they
            ' are added, not by their @ names.
            Dim SQLStringa As String = "UPDATE dt_scad_antbon SET"
            SQLStringa &= " PWDATA=CURRENT_TIMESTAMP,"
            SQLStringa &= " PWUTENTE=?,"
            SQLStringa &= " PWPROGRAMMA=?,"
            SQLStringa &= " STATOANTBON=" & StatoAntBon
            SQLStringa &= " WHERE CHIAVE=?"
            '
            Dim Comando As OdbcCommand = Nothing
            ' Works with or without a transaction; when DBdataTran is Nothing the update runs on
            ' the bare connection.
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(SQLStringa, DBdata)
            Else
                Comando = New OdbcCommand(SQLStringa, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("@CHIAVE", Chiave & "")
            ' Exactly one row must change; zero rows (unknown key) and more than one row both
            ' count as failure.
            If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ImpostaStatoAntBon_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'Metodi per la gestione dei contatori
    Public Function RecuperaProssimoContatoreNumeroAnticipoBanca(ByVal AnnoContatore As Integer) As String
        ' Reads the next counter value in a transaction committed right away. Nothing is returned
        ' when the inner overload fails.
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            Dim Ret As String = RecuperaProssimoContatoreNumeroAnticipoBanca(DBAzienda, DBAziendaTran, AnnoContatore)
            If Ret Is Nothing Then Throw New Exception("er_RecuperaProssimoContatoreNumeroAnticipoBanca")
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return Ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds the advance number from the ANTICIPIBANCA counter of Login.Azienda for AnnoContatore.
    ''' On any failure it logs and returns Nothing.
    ''' </summary>
    Public Function RecuperaProssimoContatoreNumeroAnticipoBanca(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal AnnoContatore As Integer) As String
        Dim ProssimoNumeroContatoreTesto As String
        Dim ProssimoNumeroContatore As Integer
        Try
            ' GetNextNumber's result passes through ToString and back into an Integer. Zero or
            ' less is treated as failure.
            ProssimoNumeroContatore = Utility.GetNextNumber(DBdata, DBdataTran, "ANTICIPIBANCA", Login.Azienda, True, True, AnnoContatore, "", "Funzioni Scadenzari").ToString
            If ProssimoNumeroContatore <= 0 Then
                Throw New Exception("er_GetNextNumber")
            End If
            'costruisco la stringa finale
            ProssimoNumeroContatoreTesto = "A" & AnnoContatore.ToString.Remove(0, 2) & ProssimoNumeroContatore.ToString.PadLeft(4, "0"c)

            Return ProssimoNumeroContatoreTesto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Confirms or releases a number in its own committed transaction. A False from the inner
    ''' overload is raised, so the catch rolls back.
    ''' </summary>
    Public Function SettaContatoreNumeroAnticipoBanca(ByVal NumeroAnt As String, ByVal Confermato As Boolean) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            If Not SettaContatoreNumeroAnticipoBanca(DBAzienda, DBAziendaTran, NumeroAnt, Confermato) Then Throw New Exception("er_SettaContatoreNumeroAnticioBanca")
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Confirms or releases a number produced by RecuperaProssimoContatoreNumeroAnticipoBanca. It
    ''' parses the number back into year and sequence. It then either advances the stored counter to
    ''' that sequence, when it is next in line, or releases the counter lock. An empty number
    ''' instead releases the session's locks.
    ''' </summary>
    Public Function SettaContatoreNumeroAnticipoBanca(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal NumeroAnt As String, ByVal Confermato As Boolean) As Boolean
        Dim SQLStringa As String
        Dim Anno As Integer
        Try
            If (NumeroAnt & "").Trim <> "" Then
                ' Removes every "A", so A240037 becomes 240037. The first two characters, 24, are
                ' then the year and the rest, 0037, parses to the sequence 37.
                NumeroAnt = NumeroAnt.Replace("A", "")

                Dim NumeroSenzaAnno As Integer = Integer.Parse(NumeroAnt.Remove(0, 2))

                Dim Anno2cifre As Integer = Integer.Parse(NumeroAnt.Substring(0, 2))
                ' The two-digit year becomes a year of the current century, so 24 gives 2024.
                ' It must land on the same year that built the number.
                Anno = Date.Now.Year - Date.Now.Year Mod 100 + Anno2cifre

                'OVE ANNO E NUMERO COSTITUISCONO LA CHIAVE PER L'AGGIORNAMENTO DI DT_CONTATORI
                'BISOGNA RECUPERALRE DALLO STR NUMERO DOCUMENTO

                If Confermato Then
                    ' Reads the stored counter for this company and year; a missing row yields an
                    ' empty string through the & "".
                    SQLStringa = "SELECT NUMERO FROM pw_contatori WHERE DITTA=? AND CODICE='ANTICIPIBANCA' AND ANNO=" & Anno
                    Dim Comando As New OdbcCommand(SQLStringa, DBdata, DBdataTran)
                    Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    Dim t As String = Comando.ExecuteScalar & ""
                    ' SetNextNumber runs only when no counter value exists or the stored value is
                    ' exactly one below this number. Example: stored 36 with number 37 confirms;
                    ' stored 40 with number 37 only releases the lock. This stops an earlier
                    ' number from overwriting a later counter value.
                    If (t & "").Trim = "" OrElse Int32.Parse(t) + 1 = NumeroSenzaAnno Then
                        If Not Utility.SetNextNumber(DBdata, DBdataTran, "ANTICIPIBANCA", NumeroSenzaAnno, Login.Azienda, Anno, "") Then
                            Throw New Exception("er_SetNextNumber")
                        End If
                    Else
                        ' The number is not next in line, so nothing is written. The counter row
                        ' is unlocked only if IsDBRecordLock reports it locked.
                        Dim Chiave As New Specialized.StringCollection
                        Chiave.Add("CODICE='ANTICIPIBANCA'")
                        Chiave.Add("ANNO=" & Anno)
                        If Utility.IsDBRecordLock(DBdata, DBdataTran, Chiave, "pw_contatori", True).isLock Then
                            If Not Utility.UnlockCounter(DBdata, DBdataTran, "ANTICIPIBANCA", Anno, "", True) Then
                                Throw New Exception("er_UnlockCounter")
                            End If
                        End If
                    End If
                Else
                    ' When the number is not confirmed, it is abandoned and only the lock on the
                    ' year's counter row is released.
                    Dim Chiave As New Specialized.StringCollection
                    Chiave.Add("CODICE='ANTICIPIBANCA'")
                    Chiave.Add("ANNO=" & Anno)
                    If Utility.IsDBRecordLock(DBdata, DBdataTran, Chiave, "pw_contatori", True).isLock Then
                        If Not Utility.UnlockCounter(DBdata, DBdataTran, "ANTICIPIBANCA", Anno, "", True) Then
                            Throw New Exception("er_UnlockCounter")
                        End If
                    End If
                End If
            Else
                ' Calls the self-connecting overload, so this unlock commits in its own
                ' transaction, apart from DBdataTran. The literal SessionID selects
                ' Login.SessionID.
                If SbloccaContatoreAnticipoBanca(False, "SessionID") = False Then
                    Throw New Exception("er_SbloccaContatoreAnticipoBanca")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Releases counter locks in a dedicated committed transaction. A False from the inner overload
    ''' is raised, so the catch rolls back.
    ''' </summary>
    Public Function SbloccaContatoreAnticipoBanca(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction()
            If SbloccaContatoreAnticipoBanca(DBAzienda, DBAziendaTran, SbloccaInteroLogin, SessionID) = False Then _
                Throw New Exception("er_SbloccaContatoreAnticipoBanca")
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Releases ANTICIPIBANCA counter locks held under GETNEXTNUMBER. With SbloccaInteroLogin the
    ''' filter matches any USERINUSE starting with Login.IDLogin, which covers every session of the
    ''' login. Otherwise it matches one session: the placeholder SessionID means Login.SessionID,
    ''' and any other value is used as the session id itself.
    ''' </summary>
    Public Function SbloccaContatoreAnticipoBanca(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim SQLColl As StringCollection
        Try
            SQLColl = New StringCollection
            If SbloccaInteroLogin Then
                SQLColl.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    SQLColl.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    SQLColl.Add("USERINUSE='" & SessionID & "'")
                End If
            End If
            SQLColl.Add("PRGINUSE='GETNEXTNUMBER'")
            SQLColl.Add("CODICE='ANTICIPIBANCA'")
            ' The collected conditions pick the rows of pw_contatori to act on. A False from
            ' DBRecordLock is raised as failure.
            If Utility.DBRecordLock(DBdata, DBdataTran, "pw_contatori", SQLColl, False, "SessionID", "GETNEXTNUMBER", True) = False Then
                Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a ConfAvvisoPagamento from the current row of RigheDati, so the caller must already
    ''' have moved the enumerator onto a row. Failures are logged and return Nothing.
    ''' </summary>
    Private Function RiempiStrutturaConfAvvisoPagamento(ByVal RigheDati As IEnumerator, ByVal ListaTesti As ArrayList) As ConfAvvisoPagamento
        Dim Conf As ConfAvvisoPagamento

        Try
            Conf = New ConfAvvisoPagamento
            Conf.Chiave = RigheDati.Current("CHIAVE")
            Conf.CodCausCont = RigheDati.Current("CAUSCONT")
            Conf.Periodo = RigheDati.Current("PERIODO")
            Conf.TipoDoc = RigheDati.Current("TIPODOC")
            ' DATAULTIMAESEC is copied only when it is not DBNull; otherwise DataUltimaEsecuz
            ' keeps whatever value a new ConfAvvisoPagamento starts with.
            If RigheDati.Current("DATAULTIMAESEC") IsNot System.DBNull.Value Then _
                Conf.DataUltimaEsecuz = RigheDati.Current("DATAULTIMAESEC")
            ' Clone makes a shallow copy of the list, so adding or removing entries in the
            ' caller's ArrayList later does not change this one. Nothing gives an empty list.
            If ListaTesti IsNot Nothing Then
                Conf.TestiInLingua = ListaTesti.Clone
            Else
                Conf.TestiInLingua = New ArrayList
            End If
            Conf.TipoPagamento = RigheDati.Current("TIPOPAGAMENTO")
            Conf.UsrNotificaErroreReport = RigheDati.Current("USRNOTERREPORT")

            Return Conf
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
